' A stand-in for a game that the launcher starts; the real games are other programs that can't
' be had here. Like a game, it writes to its saves: it appends the current time to
' saves\save1.sav under its working directory (the launcher sets that to the game's
' installation folder), then exits.
Module StandInGame

    Sub Main()
        System.IO.Directory.CreateDirectory("saves")
        System.IO.File.AppendAllText(System.IO.Path.Combine("saves", "save1.sav"), DateTime.Now.ToString("O") & Environment.NewLine)
    End Sub

End Module
