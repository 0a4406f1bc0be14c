''' <summary>
''' Builds a launcher window from tab-separated settings files, placing one image button per game,
''' and on a click runs that game's executable, blocking until it exits, with optional save-file
''' backups before and after. Form load reads the window layout first, then each game line; each
''' game's settings object is kept in a keyed collection, and its button's Tag carries the same key
''' so the click handler can find it again. Backups keep child, parent and grandparent copies in a
''' backups folder beside the saves. Each copy is paired with a .dat file holding its MD5 hex and
''' the date and time it was taken, and the oldest copy is moved to an archive folder and gzipped. A
''' new child copy is made only when a save's checksum differs from the one recorded for the current
''' child.
''' </summary>
Public Class frmMain

    ''' <summary>
    ''' Holds one clsGameSettings per game line, keyed by that line's first field; Collection keys
    ''' must be unique, so two lines with the same key make Add throw.
    ''' </summary>
    Private colGames As New Collection

    Private Sub frmMain_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load

        Call LoadFormSettings()
        Call LoadGames()

    End Sub

    ''' <summary>
    ''' form.dat is one tab-separated record: form X, Y, width, height, background image path, then
    ''' the settings button's X, Y, width, height and image path. The numeric text is converted
    ''' implicitly when passed to Point and Size, and non-numeric text throws.
    ''' </summary>
    Private Sub LoadFormSettings()

        Dim arrSettings As String() = Split(ReadEntireFile(Application.StartupPath & "\settings\form.dat"), vbTab)

        With Me
            ' Size is set before the location branch because CenterForm reads the form's current
            ' Width and Height.
            .Size = New System.Drawing.Size(arrSettings(2), arrSettings(3))

            ' An empty X or Y field centers the form instead of restoring a saved position.
            If arrSettings(0) = vbNullString Or arrSettings(1) = vbNullString Then
                Call CenterForm()
            Else
                .Location = New System.Drawing.Point(arrSettings(0), arrSettings(1))
            End If
            .BackgroundImage = System.Drawing.Bitmap.FromFile(ReplacePathVariables(arrSettings(4)))
        End With

        With Me.SettingsButton
            .Location = New System.Drawing.Point(arrSettings(5), arrSettings(6))
            .Size = New System.Drawing.Size(arrSettings(7), arrSettings(8))
            .BackgroundImage = System.Drawing.Bitmap.FromFile(ReplacePathVariables(arrSettings(9)))
            .BackgroundImageLayout = ImageLayout.Center
        End With

    End Sub

    ''' <summary>
    ''' Example: a 1920x1080 screen at origin and an 800x600 form give (960 - 400, 540 - 300) =
    ''' (560, 240); the divisions yield Double, which is converted to Integer for the Point.
    ''' </summary>
    Private Sub CenterForm()

        Dim rectScreenBounds As Rectangle = Screen.FromControl(Me).Bounds

        With Me
            .Location = New Point(rectScreenBounds.X + (rectScreenBounds.Width / 2) - (.Width / 2), rectScreenBounds.Y + (rectScreenBounds.Height / 2) - (.Height / 2))
        End With

    End Sub

    Private Sub LoadGames()

        ' One game per CRLF-separated line; lines separated only by LF stay joined into one
        ' record.
        Dim arrGames As String() = Split(ReadEntireFile(Application.StartupPath & "\settings\games.dat"), vbCrLf)

        For Each strGame As String In arrGames
            Call LoadGameSettings(strGame)
        Next

    End Sub

    ''' <summary>
    ''' Field order: key, installation path, EXE name, saved games path, file name regex, three
    ''' backup flags, button X, Y, width, height, image path. The flags go through CBool, so "True",
    ''' "False" or numbers work and other text throws.
    ''' </summary>
    Private Sub LoadGameSettings(strGame As String)

        ' Each line needs all 13 tab-separated fields. A blank line between games has too few and
        ' throws.
        Dim arrGameSettings As String() = Split(strGame, vbTab)
        Dim objGameSettings As clsGameSettings

        ' The object is added first and then fetched back by key; the same key is also stored in
        ' .Key and in the button's Tag.
        colGames.Add(New clsGameSettings, arrGameSettings(0))

        objGameSettings = colGames.Item(arrGameSettings(0))
        With objGameSettings
            .Key = arrGameSettings(0)
            .InstallationPath = ReplacePathVariables(arrGameSettings(1))
            .EXEName = arrGameSettings(2)
            .SavedGamesPath = ReplacePathVariables(arrGameSettings(3))
            .SavedGameFileNamePattern = arrGameSettings(4)
            .BackupPreRun = CBool(arrGameSettings(5))
            .BackupDuringRun = CBool(arrGameSettings(6))
            .BackupPostRun = CBool(arrGameSettings(7))

            ' Every game button shares the RunGame handler; the Tag set below is the only thing
            ' telling it which game was clicked.
            With .Button
                .Name = "btnLaunch" & arrGameSettings(0)
                .Location = New System.Drawing.Point(arrGameSettings(8), arrGameSettings(9))
                .Size = New System.Drawing.Size(arrGameSettings(10), arrGameSettings(11))

                .BackgroundImage = System.Drawing.Bitmap.FromFile(ReplacePathVariables(arrGameSettings(12)))
                .BackgroundImageLayout = ImageLayout.Center

                .Tag = arrGameSettings(0)

                AddHandler .Click, AddressOf RunGame
            End With

            Me.Controls.Add(.Button)
        End With

    End Sub

    ''' <summary>
    ''' Throws if the file is missing, which stops form or game loading at that point.
    ''' </summary>
    Private Function ReadEntireFile(strPath As String) As String
        Dim srStream As New System.IO.StreamReader(strPath)
        Dim strReturn As String

        ' A line break at the end of the file, as text files ordinarily have, is not part of its data.
        strReturn = srStream.ReadToEnd().TrimEnd(ControlChars.Cr, ControlChars.Lf)
        srStream.Close()

        Return strReturn
    End Function

    ''' <summary>
    ''' Placeholders are replaced case-sensitively, e.g. "%my_documents%\Saves" becomes the user's
    ''' Documents folder followed by "\Saves".
    ''' </summary>
    Private Function ReplacePathVariables(strPath As String) As String

        Dim strNew As String = strPath

        strNew = Replace(strNew, "%app_path%", Application.StartupPath)
        strNew = Replace(strNew, "%program_files%", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles))
        strNew = Replace(strNew, "%program_files_x86%", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86))
        strNew = Replace(strNew, "%my_documents%", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments))
        strNew = Replace(strNew, "%local_app_data%", Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData))

        Return strNew

    End Function

    ''' <summary>
    ''' The key in the clicked button's Tag selects the game. Because LaunchEXE waits for the
    ''' process to exit, the post-run backup happens only after the game closes, and the window is
    ''' unresponsive meanwhile.
    ''' </summary>
    Public Sub RunGame(sender As Object, e As EventArgs)

        Dim objGame As clsGameSettings

        objGame = colGames.Item(sender.Tag)

        'Do Pre-Run Backup
        If objGame.BackupPreRun Then Call DoBackup_v2(objGame)

        'Launch game EXE
        Call LaunchEXE(objGame)

        'Do Post-Run Backup
        If objGame.BackupPostRun Then Call DoBackup_v2(objGame)
    End Sub

    Private Sub LaunchEXE(ByRef objGameSettings As clsGameSettings)

        Dim objEXE As New Process

        ' The working directory is the installation folder so the game resolves its relative files
        ' there.
        objEXE.StartInfo = New ProcessStartInfo(objGameSettings.InstallationPath & "\" & objGameSettings.EXEName)
        objEXE.StartInfo.WorkingDirectory = objGameSettings.InstallationPath

        objEXE.Start()
        objEXE.WaitForExit()

    End Sub

    ''' <summary>
    ''' Copies every file in the saves folder whose full path matches the regex into a new date and
    ''' time subfolder returned by GetFolderStructure.
    ''' </summary>
    Private Sub DoBackup(ByRef objGameSettings As clsGameSettings)

        Dim strFolderStructure As String = GetFolderStructure(objGameSettings.SavedGamesPath)

        For Each strFile As String In System.IO.Directory.GetFiles(objGameSettings.SavedGamesPath)
            If System.Text.RegularExpressions.Regex.IsMatch(strFile, objGameSettings.SavedGameFileNamePattern) Then
                ' The text after the last backslash is the bare file name; File.Copy throws if
                ' that name already exists in the target folder.
                System.IO.File.Copy(strFile, objGameSettings.SavedGamesPath & "\" & strFolderStructure & "\" & Mid(strFile, InStrRev(strFile, "\") + 1))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Creates backup\day-month-year\hour-minute-second under the saves folder if missing and
    ''' returns that relative path. The numbers are not zero-padded, so 9:05:03 yields "9-5-3".
    ''' </summary>
    Private Function GetFolderStructure(strSavedGamesPath As String) As String

        Dim strDate As String
        Dim strTime As String

        strDate = DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year
        strTime = DateTime.Now.Hour & "-" & DateTime.Now.Minute & "-" & DateTime.Now.Second

        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backup") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backup")
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backup\" & strDate) Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backup\" & strDate)
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backup\" & strDate & "\" & strTime) Then
            System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backup\" & strDate & "\" & strTime)
        End If

        Return "backup\" & strDate & "\" & strTime

    End Function

    ''' <summary>
    ''' Only top-level files whose name matches the regex are considered, so the backups subfolders
    ''' are never rescanned. A save is copied when no child copy exists or when its checksum differs
    ''' from the child's recorded one; unchanged saves are left alone.
    ''' </summary>
    Private Sub DoBackup_v2(ByRef objGameSettings As clsGameSettings)

        Call CheckFolderStructure(objGameSettings.SavedGamesPath)

        Dim arrBackupData As String()
        Dim arrPreviousBackupData As String()

        For Each objFile As System.IO.FileInfo In New System.IO.DirectoryInfo(objGameSettings.SavedGamesPath).GetFiles()
            If System.Text.RegularExpressions.Regex.IsMatch(objFile.Name, objGameSettings.SavedGameFileNamePattern) Then
                arrBackupData = GetBackupData(objFile)

                If System.IO.File.Exists(objGameSettings.SavedGamesPath & "\backups\child\" & objFile.Name) Then
                    arrPreviousBackupData = GetPreviousBackupData(objFile, "\backups\child\")

                    ' The checksums are compared as hex text produced by the same GetFileCheckSum
                    ' routine.
                    If arrBackupData(0) <> arrPreviousBackupData(0) Then
                        Call SortPreviousBackups(objFile)
                        Call BackupSaveGame(objFile, arrBackupData)
                    End If
                Else
                    Call BackupSaveGame(objFile, arrBackupData)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Ensures all five rotation folders exist before any Move or Copy targets them.
    ''' </summary>
    Private Sub CheckFolderStructure(strSavedGamesPath As String)

        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backups") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backups")
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backups\child") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backups\child")
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backups\parent") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backups\parent")
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backups\grandparent") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backups\grandparent")
        If Not System.IO.Directory.Exists(strSavedGamesPath & "\backups\archive") Then System.IO.Directory.CreateDirectory(strSavedGamesPath & "\backups\archive")

    End Sub

    ''' <summary>
    ''' Hashes the whole file with MD5 and joins each byte's Hex text; Hex adds no leading zero, so
    ''' a byte of 10 becomes "A".
    ''' </summary>
    Private Function GetFileCheckSum(strFilePath As String) As String

        Dim arrHash As Byte()
        Dim objMD5 As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim fsFile As New System.IO.FileStream(strFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        objMD5 = New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim strReturn As String = Nothing

        arrHash = objMD5.ComputeHash(fsFile)
        fsFile.Close()

        For Each bytHash As Byte In arrHash
            strReturn &= Hex(bytHash)
        Next

        Return strReturn

    End Function

    Private Function GetBackupData(ByRef objFileInfo As System.IO.FileInfo) As String()

        ' Four slots, 0 to 3: checksum, day-month-year, hour-minute-second; slot 3 is never filled
        ' or written out.
        Dim arrReturn(3) As String

        arrReturn(0) = GetFileCheckSum(objFileInfo.FullName)
        arrReturn(1) = DateTime.Now.Day & "-" & DateTime.Now.Month & "-" & DateTime.Now.Year
        arrReturn(2) = DateTime.Now.Hour & "-" & DateTime.Now.Minute & "-" & DateTime.Now.Second

        Return arrReturn

    End Function

    ''' <summary>
    ''' strBackupPath is relative to the save's folder and needs leading and trailing backslashes,
    ''' e.g. "\backups\child\" reads "&lt;saves&gt;\backups\child\&lt;name&gt;.dat".
    ''' </summary>
    Private Function GetPreviousBackupData(ByRef objFileInfo As System.IO.FileInfo, strBackupPath As String) As String()

        Dim strData As String = ReadEntireFile(objFileInfo.DirectoryName & strBackupPath & objFileInfo.Name & ".dat")

        Return Split(strData, vbTab)

    End Function

    ''' <summary>
    ''' Order matters: the grandparent is archived first, then parent moves to grandparent and child
    ''' to parent, each with its .dat, so no File.Move lands on an existing file, which would throw.
    ''' Afterwards the child slot is empty for BackupSaveGame.
    ''' </summary>
    Private Sub SortPreviousBackups(objSavedGame As System.IO.FileInfo)

        With objSavedGame
            If System.IO.File.Exists(.DirectoryName & "\backups\child\" & .Name) Then
                If System.IO.File.Exists(.DirectoryName & "\backups\parent\" & .Name) Then
                    If System.IO.File.Exists(.DirectoryName & "\backups\grandparent\" & .Name) Then Call ArchiveSave(.DirectoryName & "\backups\archive", New System.IO.FileInfo(.DirectoryName & "\backups\grandparent\" & .Name))

                    System.IO.File.Move(.DirectoryName & "\backups\parent\" & .Name, .DirectoryName & "\backups\grandparent\" & .Name)
                    System.IO.File.Move(.DirectoryName & "\backups\parent\" & .Name & ".dat", .DirectoryName & "\backups\grandparent\" & .Name & ".dat")
                End If

                System.IO.File.Move(.DirectoryName & "\backups\child\" & .Name, .DirectoryName & "\backups\parent\" & .Name)
                System.IO.File.Move(.DirectoryName & "\backups\child\" & .Name & ".dat", .DirectoryName & "\backups\parent\" & .Name & ".dat")
            End If
        End With

    End Sub

    ''' <summary>
    ''' The archive name appends the grandparent's recorded date and time, e.g. "&lt;name&gt;
    ''' &lt;day-month-year&gt; &lt;hour-minute-second&gt;", so repeated archives of one save get
    ''' distinct names unless taken in the same second.
    ''' </summary>
    Private Sub ArchiveSave(strArchivePath As String, objSavedGame As System.IO.FileInfo)

        Dim strBackupData As String = ReadEntireFile(objSavedGame.FullName & ".dat")
        Dim strArchiveFile As String
        Dim arrBackupData As String()

        arrBackupData = strBackupData.Split(ControlChars.Tab)

        strArchiveFile = strArchivePath & "\" & objSavedGame.Name & " " & arrBackupData(1) & " " & arrBackupData(2)

        System.IO.File.Move(objSavedGame.FullName, strArchiveFile)
        System.IO.File.Delete(objSavedGame.FullName & ".dat")

        Call CompressFile(strArchiveFile, True)

    End Sub

    ''' <summary>
    ''' Streams the whole file through GZip into the same path plus ".gz"; closing gzStream writes
    ''' the gzip trailer before the target file is closed.
    ''' </summary>
    Private Sub CompressFile(strFilePath As String, Optional blnDeleteOriginal As Boolean = True)

        Dim fsSource As New System.IO.FileStream(strFilePath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim fsTarget As New System.IO.FileStream(strFilePath & ".gz", System.IO.FileMode.Create)
        Dim gzStream As New System.IO.Compression.GZipStream(fsTarget, System.IO.Compression.CompressionMode.Compress)

        fsSource.CopyTo(gzStream)
        fsSource.Close()

        If blnDeleteOriginal Then System.IO.File.Delete(strFilePath)

        gzStream.Close()
        fsTarget.Close()
        fsSource.Close()

    End Sub

    ''' <summary>
    ''' Writes the .dat first, then copies the save into the child folder. The copy does not
    ''' overwrite, so it relies on SortPreviousBackups having moved any earlier child away.
    ''' </summary>
    Private Sub BackupSaveGame(ByRef objFileInfo As System.IO.FileInfo, ByRef strBackupInfo As String())

        Dim swWriter As New System.IO.StreamWriter(objFileInfo.DirectoryName & "\backups\child\" & objFileInfo.Name & ".dat")

        With swWriter
            ' Field order must match the readers: index 0 is the checksum compared in DoBackup_v2,
            ' while 1 and 2 form the archive name in ArchiveSave.
            .Write(strBackupInfo(0) & vbTab & strBackupInfo(1) & vbTab & strBackupInfo(2))
        End With
        swWriter.Close()

        System.IO.File.Copy(objFileInfo.FullName, objFileInfo.DirectoryName & "\backups\child\" & objFileInfo.Name)

    End Sub

End Class
