''' <summary>
''' Each test writes the settings that frmMain reads beside the program, shows the form and
''' clicks its game buttons; the games are copies of the stand-in from stubs/ in a fresh folder.
''' </summary>
Public Class frmMainTests
    Implements IDisposable

    ''' <summary>
    ''' Tab-separated fields: the first four are the window's x, y, width and height, the next four
    ''' place the settings button, and each group ends with an image path.
    ''' </summary>
    Private Const FormDat As String = "30" & vbTab & "40" & vbTab & "300" & vbTab & "200" & vbTab & "%app_path%/images/background.png" & vbTab &
                                      "5" & vbTab & "6" & vbTab & "70" & vbTab & "20" & vbTab & "%app_path%/images/settings.png"

    ''' <summary>
    ''' Each test instance gets its own random folder under the temp directory for the game copies,
    ''' and Dispose deletes it.
    ''' </summary>
    Private ReadOnly strGamesPath As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private frmTest As frmMain

    ''' <summary>
    ''' Closes any form from earlier in the test, so a test can show several forms one after
    ''' another. The settings folder beside the program must already exist, because WriteAllText
    ''' does not create folders.
    ''' </summary>
    Private Function ShowForm(strFormDat As String, ParamArray arrGames As String()) As frmMain
        If frmTest IsNot Nothing Then frmTest.Close()
        File.WriteAllText(Path.Combine(Application.StartupPath, "settings", "form.dat"), strFormDat)
        ' The lines are joined without a trailing break, so a test that wants one appends it to
        ' the last line.
        File.WriteAllText(Path.Combine(Application.StartupPath, "settings", "games.dat"), String.Join(vbCrLf, arrGames))
        frmTest = New frmMain
        frmTest.Show()
        Return frmTest
    End Function

    ' A games.dat line for a copy of the stand-in whose saves folder holds save1.sav ("v0") and notes.txt.
    Private Function Game(strKey As String, blnPreRun As Boolean, blnPostRun As Boolean, Optional intX As Integer = 12) As String
        ' The key is the folder name, so reusing a key in one test makes File.Copy fail on the
        ' existing exe.
        Dim strInstallationPath As String = Path.Combine(strGamesPath, strKey)
        Directory.CreateDirectory(Path.Combine(strInstallationPath, "saves"))
        File.Copy(Path.Combine(Application.StartupPath, "StandInGame.exe"), Path.Combine(strInstallationPath, "StandInGame.exe"))
        File.WriteAllText(Save(strKey, "save1.sav"), "v0" & vbCrLf)
        File.WriteAllText(Save(strKey, "notes.txt"), "v0" & vbCrLf)
        ' The pattern matches save1.sav but not notes.txt. The other fields are the pre-run,
        ' during-run and post-run flags, then the button's x, y, width, height and image.
        Return String.Join(vbTab, strKey, strInstallationPath, "StandInGame.exe", Path.Combine(strInstallationPath, "saves"), "^save\d+\.sav$",
                           blnPreRun, False, blnPostRun, intX, 12, 120, 60, "%app_path%/images/gta3.png")
    End Function

    Private Function Save(strKey As String, strName As String) As String
        Return Path.Combine(strGamesPath, strKey, "saves", strName)
    End Function

    Private Sub Click(strKey As String)
        ' frmMain names each launch button "btnLaunch" followed by the game's key.
        CType(frmTest.Controls("btnLaunch" & strKey), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub Window_StandsWhereFormDatSays_OrCentredWhenXIsEmpty()
        ' form.dat may end with a line break, as text files do.
        Dim frm As frmMain = ShowForm(FormDat & vbCrLf, Game("A", False, False))
        Assert.Equal(New Rectangle(30, 40, 300, 200), frm.Bounds)
        Assert.Equal(New Rectangle(5, 6, 70, 20), frm.Controls("SettingsButton").Bounds)

        Dim rectScreen As Rectangle = Screen.PrimaryScreen.Bounds
        ' Mid(FormDat, 3) drops "30" and leaves the x field empty. For a 1920x1080 screen, the
        ' 300x200 window is expected at (810, 440).
        frm = ShowForm(Mid(FormDat, 3), Game("B", False, False))
        Assert.Equal(New Point(rectScreen.Width / 2 - 150, rectScreen.Height / 2 - 100), frm.Location)
    End Sub

    <Fact>
    Public Sub Buttons_OnePerGameAtItsPlace()
        ' games.dat may end with a line break, as text files do.
        Dim frm As frmMain = ShowForm(FormDat, Game("A", False, False), Game("B", False, False, 142) & vbCrLf)
        Assert.Equal(New Rectangle(12, 12, 120, 60), frm.Controls("btnLaunchA").Bounds)
        Assert.Equal(New Rectangle(142, 12, 120, 60), frm.Controls("btnLaunchB").Bounds)
    End Sub

    <Fact>
    Public Sub Launch_ClickReturnsAfterTheGameRanInItsFolder()
        ShowForm(FormDat, Game("A", False, False))
        Click("A")
        Assert.Equal(2, File.ReadAllLines(Save("A", "save1.sav")).Length)
    End Sub

    <Fact>
    Public Sub Backup_ChangedSavesRotateChildParentGrandparentArchive()
        ShowForm(FormDat, Game("A", True, True))
        Click("A")
        ' The pre-run backup copied "v0" into child, and the post-run backup then moved it to
        ' parent.
        Assert.Equal("v0" & vbCrLf, File.ReadAllText(Save("A", "backups\parent\save1.sav")))
        Assert.Equal(File.ReadAllText(Save("A", "save1.sav")), File.ReadAllText(Save("A", "backups\child\save1.sav")))
        Assert.False(File.Exists(Save("A", "backups\child\notes.txt")))
        ' The .dat fields are the save's MD5 in hex (bytes without leading zeros), the
        ' day-month-year date without padding, and a third dash-joined number.
        Dim arrData As String() = File.ReadAllText(Save("A", "backups\child\save1.sav.dat")).Split(vbTab)
        Dim arrHash As Byte() = Security.Cryptography.MD5.Create().ComputeHash(File.ReadAllBytes(Save("A", "save1.sav")))
        Assert.Equal(String.Concat(Array.ConvertAll(arrHash, Function(bytHash) Hex(bytHash))), arrData(0))
        Assert.Equal(Now.Day & "-" & Now.Month & "-" & Now.Year, arrData(1))
        Assert.Matches("^\d+-\d+-\d+$", arrData(2))

        ' The pre-run backup finds the save unchanged, so only the post-run backup rotates.
        Click("A")
        ' The post-run backup shifts child to parent and parent to grandparent, so "v0" has moved
        ' two places after two runs.
        Assert.Equal("v0" & vbCrLf, File.ReadAllText(Save("A", "backups\grandparent\save1.sav")))
        Assert.Empty(Directory.GetFiles(Save("A", "backups\archive")))
        ' This .dat is read before the third click because its date fields name the archive.
        arrData = File.ReadAllText(Save("A", "backups\grandparent\save1.sav.dat")).Split(vbTab)

        Click("A")
        ' The third click pushes the grandparent copy out of the rotation into a gzip file named
        ' after the save and its date fields.
        Dim strArchive As String = Save("A", "backups\archive\save1.sav " & arrData(1) & " " & arrData(2) & ".gz")
        Assert.Single(Directory.GetFiles(Save("A", "backups\archive")))
        Using srArchive As New StreamReader(New GZipStream(File.OpenRead(strArchive), CompressionMode.Decompress))
            Assert.Equal("v0" & vbCrLf, srArchive.ReadToEnd())
        End Using
    End Sub

    <Fact>
    Public Sub Backup_OnlyOnTheSidesOfTheRunThatAreTrue()
        ' Post's button sits at x 142, so it does not overlap Pre's.
        ShowForm(FormDat, Game("Pre", True, False), Game("Post", False, True, 142))
        Click("Pre")
        Click("Post")
        Assert.Equal("v0" & vbCrLf, File.ReadAllText(Save("Pre", "backups\child\save1.sav")))
        Assert.Equal(File.ReadAllText(Save("Post", "save1.sav")), File.ReadAllText(Save("Post", "backups\child\save1.sav")))
        Assert.False(File.Exists(Save("Pre", "backups\parent\save1.sav")))
        Assert.False(File.Exists(Save("Post", "backups\parent\save1.sav")))
    End Sub

    ''' <summary>
    ''' xunit makes a new instance for each test, so this runs after every test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        frmTest.Close()
        Directory.Delete(strGamesPath, True)
    End Sub

End Class
