' Stand-in for the companion program that FLPMenu starts, which is not in this repository: it prints
' the verb it was given and the paths that FLPMenu wrote to the temp file.
Module FileLockPro
    Sub Main(ByVal args As String())
        Console.WriteLine(args(0) & ": " & String.Join(", ", IO.File.ReadAllLines(IO.Path.Combine(IO.Path.GetTempPath(), "flpmenuargs.tmp"))))
    End Sub
End Module
