' Mintrun <folder>: the calling program's part. The folder holds minin.vda and the databases it
' names; the engine writes vmint.ou2 (one line per problem) and executime.dat there.
Module Program
    Function Main(args As String()) As Integer
        If args.Length <> 1 Then
            Console.Error.WriteLine("usage: Mintrun <folder>")
            Return 1
        End If
        Dim folder = Path.GetFullPath(args(0))
        Call New Mintrun_BL.MintStart().Main(folder)
        Console.Write(File.ReadAllText(Path.Combine(folder, "vmint.ou2")))
        Return 0
    End Function
End Module
