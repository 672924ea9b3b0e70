' Stand-in for updater.exe, the program that the launcher starts: it writes the arguments it got
' to started.txt in its working folder, so a run can see that and how it was started.
Module Program
    Sub Main(args As String())
        IO.File.WriteAllText("started.txt", String.Join(" ", args))
    End Sub
End Module
