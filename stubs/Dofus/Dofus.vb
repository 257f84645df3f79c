' Stand-in for the game, Dofus.exe, which is not rebuilt. Launcher starts it last, from the
' current folder (the game's install folder); this one prints the folder it was started in and exits.
Module Game
    Sub Main()
        Console.WriteLine("Dofus started in " & Environment.CurrentDirectory)
    End Sub
End Module
