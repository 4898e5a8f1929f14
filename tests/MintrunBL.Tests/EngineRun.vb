''' <summary>
''' Runs the engine the way its calling program does: a fresh copy of the shipped data folder,
''' the test's minin.vda (and any extra file) written into it, New MintStart().Main(folder),
''' then vmint.ou2 read back.
''' </summary>
Public Module EngineRun

    ''' <summary>The shipped data folder, 002_MintrunBL/data, found above the test's bin folder.</summary>
    Public Function DataFolder() As String
        Dim d = AppDomain.CurrentDomain.BaseDirectory
        While d IsNot Nothing
            Dim p = Path.Combine(d, "002_MintrunBL", "data")
            If Directory.Exists(p) Then Return p
            d = Path.GetDirectoryName(d.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Throw New DirectoryNotFoundException("002_MintrunBL/data")
    End Function

    ''' <summary>A fresh temporary copy of the data folder with minin.vda and the extra files written in it.</summary>
    Public Function PrepareFolder(minin As String, ParamArray extraFiles() As String) As String
        Dim folder = Path.Combine(Path.GetTempPath(), "mintrun-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(DataFolder())
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        WriteCrLf(Path.Combine(folder, "minin.vda"), minin)
        ' extraFiles holds name, text pairs.
        For i = 0 To extraFiles.Length - 2 Step 2
            WriteCrLf(Path.Combine(folder, extraFiles(i)), extraFiles(i + 1))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' One problem of the plain minin.vda layout (ENGINE.md §2.2) on the shipped databases:
    ''' flags are fields 12-24, outputList (first problem of a file only) and components one entry a
    ''' line (counts added here),
    ''' typeLines the type blocks (the empty field that ends them and the closing "end" are added).
    ''' </summary>
    Public Function PlainMinin(flags As String, tempC As Double, outputList As String, components As String,
                               typeLines As String, Optional fions As Double = 0,
                               Optional thermo As String = "thermo.vdb") As String
        Dim outs = outputList.Trim().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim comps = components.Trim().Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' Only the first problem of a file carries the output list; later ones pass outputList "".
        Dim list = If(outs.Length = 0, "", """Output list""" & vbLf & outs.Length & vbLf & String.Join(vbLf, outs) & vbLf)
        Dim types = If(typeLines.Trim() = "", "", typeLines.Trim() & vbLf)
        Return String.Join(vbLf, {"""plain input file""", "0", """-""", """" & thermo & """", """type6.vdb""",
            """comp.vdb""", """no""", tempC.ToString(inv), """Celsius""", fions.ToString(inv), """-""", flags,
            """MULTI / SWEEP""", """Only multi""", "1"}) & vbLf & list & "0,0,0" & vbLf & """Components""" & vbLf &
            comps.Length & vbLf & String.Join(vbLf, comps) & vbLf & """end of components""" & vbLf & types &
            """""" & vbLf & """end""" & vbLf
    End Function

    ''' <summary>
    ''' The minin.vda header literal of a layout version (e.g. "2.3", "3.1") as the engine compares it
    ''' (modMaindrive.Input.vb), taken from the engine's source so that no test file carries it.
    ''' </summary>
    Public Function HeaderLiteral(version As String) As String
        Dim src = File.ReadAllText(Path.Combine(DataFolder(), "..", "src", "modMaindrive.Input.vb"))
        Return Text.RegularExpressions.Regex.Match(src, """([^""]*" & version.Replace(".", "\.") & " input file)""").Groups(1).Value
    End Function

    ''' <summary>actual within a relative tolerance of expected (1e-4 unless given).</summary>
    Public Sub Near(expected As Double, actual As Double, Optional relative As Double = 0.0001)
        Assert.True(Math.Abs(actual - expected) <= relative * Math.Abs(expected),
                    $"expected {expected:R}, got {actual:R}")
    End Sub

    ''' <summary>actual within an absolute tolerance of expected (1e-4 unless given).</summary>
    Public Sub NearAbs(expected As Double, actual As Double, Optional tolerance As Double = 0.0001)
        Assert.True(Math.Abs(actual - expected) <= tolerance, $"expected {expected:R}, got {actual:R}")
    End Sub

    Public Function Lines(ParamArray items() As String) As String
        Return String.Join(vbLf, items)
    End Function

    Public Sub WriteCrLf(fileName As String, text As String)
        File.WriteAllText(fileName, text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
    End Sub

    ''' <summary>Runs MintStart.Main on a prepared folder and returns the parsed vmint.ou2.</summary>
    Public Function Run(minin As String, ParamArray extraFiles() As String) As EngineOutput
        Dim folder = PrepareFolder(minin, extraFiles)
        Try
            Call New Mintrun_BL.MintStart().Main(folder)
            Return EngineOutput.Read(Path.Combine(folder, "vmint.ou2"))
        Finally
            Directory.Delete(folder, True)
        End Try
    End Function
End Module

''' <summary>
''' vmint.ou2: "Sweep output", then (with an output list) the count line, the names line, the
''' types line, and one line of values per problem ending with the error message.
''' </summary>
Public Class EngineOutput
    Public ReadOnly Lines As New List(Of List(Of String))

    Public Shared Function Read(fileName As String) As EngineOutput
        Dim o As New EngineOutput()
        For Each line In File.ReadAllLines(fileName).Skip(1)
            If line.Trim() <> "" Then o.Lines.Add(SplitFields(line))
        Next
        Return o
    End Function

    Public ReadOnly Property Names As List(Of String)
        Get
            Return Lines(1)
        End Get
    End Property

    Public ReadOnly Property Types As List(Of String)
        Get
            Return Lines(2)
        End Get
    End Property

    ''' <summary>Number of result lines (problems).</summary>
    Public ReadOnly Property ProblemCount As Integer
        Get
            Return Lines.Count - 3
        End Get
    End Property

    ''' <summary>The value of entry (name, type) in result line problem (0 = first problem).</summary>
    Public Function Value(problem As Integer, name As String, Optional type As String = Nothing) As Double
        For k = 0 To Names.Count - 1
            If Names(k) = name AndAlso (type Is Nothing OrElse Types(k) = type) Then
                Return Double.Parse(Lines(3 + problem)(k), Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Throw New KeyNotFoundException(name & " / " & type)
    End Function

    ''' <summary>The error message of result line problem ("no" when there is none).</summary>
    Public Function Message(problem As Integer) As String
        Return Lines(3 + problem)(Names.IndexOf("Error message?"))
    End Function

    Private Shared Function SplitFields(line As String) As List(Of String)
        Dim fields As New List(Of String)
        Dim cur As New Text.StringBuilder()
        Dim quoted = False
        For Each ch In line
            If ch = """"c Then
                quoted = Not quoted
            ElseIf ch = ","c AndAlso Not quoted Then
                fields.Add(cur.ToString())
                cur.Clear()
            Else
                cur.Append(ch)
            End If
        Next
        fields.Add(cur.ToString())
        Return fields
    End Function
End Class
