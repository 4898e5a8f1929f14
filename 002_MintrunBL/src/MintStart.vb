''' <summary>
''' Runs one model pass in the folder Filedir: it opens minin.vda on unit 1 and analyt09.vdb on unit
''' 7, calls Reinitiate_Therest then maind, and writes the sweep results and Ermsg to vmint.ou2 and
''' the elapsed seconds to executime.dat. Data moves through shared module state such as
''' Rundirectory2, Countess, Sweepvalue and Ermsg. A failed open is caught by FileError, which sets
''' response to "Y" so the check before the model calls jumps straight to the output.
''' </summary>
Public Class MintStart
    Public Sub Main(ByVal Filedir As String)

        D2exist = True

        Dim strFILE_NAME As String
        Dim response As String
        Dim Mintrunstarttime As Double
        Dim Mintruntime As Double
        Dim endtime As Double
        Dim i As Integer
        Mintrunstarttime = Timer


        Rundirectory2 = Filedir

        SHM_DissFArat = 1.0#

        response = "N"

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'open input files
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ChDir(Rundirectory2)
        ' Units 1 and 7 are closed first so the opens below do not fail on a number left open by
        ' an earlier run.
        FileClose(1)
        FileClose(7)
        '''''''
        ' A missing input file goes to FileError, which puts its message in Ermsg and ends the run.
        On Error GoTo FileError
        strFILE_NAME = Rundirectory2 & "\minin.vda"
        FileOpen(1, strFILE_NAME, OpenMode.Input)
        strFILE_NAME = Rundirectory2 & "\analyt09.vdb"
        FileOpen(7, strFILE_NAME, OpenMode.Input)
        On Error GoTo 0
        ''''''
        FileClose(25)
        FileOpen(25, Rundirectory2 & "\vmint.ou2", OpenMode.Output)
        WriteLine(25, "Sweep output")
        ' Only FileError sets "Y"; otherwise response keeps the "N" set above.
        If response = "Y" Then
            GoTo GetExecuteTime
        End If
        Beenhere = False

        Call Reinitiate_Therest()
        Call maind()


GetExecuteTime:
        endtime = Timer
        ' Timer counts seconds, so a start of 100.5 and an end of 130.25 give 29.75.
        Mintruntime = endtime - Mintrunstarttime
        For i = 1 To Countess
            Write(25, Sweepvalue(i))
        Next
        Write(25, Ermsg)
        WriteLine(25, " ")
        FileClose(3)
        FileClose(25)
        FileOpen(3, Rundirectory2 & "\executime.dat", OpenMode.Output)
        WriteLine(3, Mintruntime)
        ' With no argument FileClose closes every open unit, including input units 1 and 7.
        FileClose()

        GoTo EndofProgram

FileError:
        Select Case Err.Number
            Case 53
                response = "The required file " & strFILE_NAME & " is not present in the correct folder. Consult the installation instructions"
            Case 58
                response = "The file " & strFILE_NAME & " already exists in your folder. Rename it to some other name or move it and try again."
            Case Else
                response = "There was an error when the file " & strFILE_NAME & " was accessed"
        End Select
        ' The message goes to vmint.ou2 with the result line (a message box needs a desktop).
        Ermsg = response
        response = "Y"

        Resume Next


        'get here to end program execution
EndofProgram:


    End Sub
End Class
