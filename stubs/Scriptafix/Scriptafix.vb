' Stand-in for the program that the updater installs and starts (Scriptafix.exe), which can't be had here.
' It only leaves a trace of its start: a line in started.txt in its working directory.
Module Scriptafix
    Sub Main()
        IO.File.AppendAllText("started.txt", "Scriptafix started" & vbCrLf)
    End Sub
End Module
