''' <summary>
''' One game read from a line of games.dat, with the launch button that LoadGameSettings adds
''' to the form.
''' </summary>
Public Class clsGameSettings

    Public Property Key As String
    Public Property InstallationPath As String
    Public Property EXEName As String
    Public Property SavedGamesPath As String
    Public Property SavedGameFileNamePattern As String
    Public Property BackupPreRun As Boolean
    Public Property BackupDuringRun As Boolean
    Public Property BackupPostRun As Boolean
    Public Property Button As New Button

End Class
