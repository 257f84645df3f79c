' Stand-in for Windows' RunDll32.exe, which this machine lacks. Launcher starts it as
' "RunDll32.exe InetCpl.cpl,ClearMyTracksByProcess 8" to clear the browser's temporary files;
' this one clears nothing: it prints that it ran, with the arguments it was given, and exits.
Module RunDll32
    Sub Main(ByVal args() As String)
        Console.WriteLine("RunDll32 ran with: " & String.Join(" ", args))
    End Sub
End Module
