''' <summary>
''' Checks the main window's start-up, file list and saved settings against real program folders.
''' xUnit builds a new instance for each test, so the Folders field sets aside any existing program
''' folder and makes an empty Logs folder before every test, and Dispose puts the old one back. Each
''' test writes the files it needs first and only then calls OpenMain, because the window reads its
''' settings and lists files as it opens. Saved values are checked by reading the settings file back
''' under the ZipLogs section.
''' </summary>
Public Class FrmMainTests
    Implements IDisposable

    Private ReadOnly m_Folders As New Folders()

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Folders.Dispose()
    End Sub

    ''' <summary>
    ''' The default "none" means a setting that was never written fails the comparison instead of
    ''' matching a value the program would also use.
    ''' </summary>
    Private Shared Function ReadSaved(sName As String) As String
        Return New classXmlProxy(Folders.SettingsFile).ReadSetting("ZipLogs", sName, "none")
    End Function

    <Fact>
    Public Sub Start_ShowsSavedSettingsAndWritesLogHeader()
        ' The settings file has to exist before OpenMain, since the window reads Days and Username
        ' only at start-up.
        File.WriteAllText(Folders.SettingsFile, "<?xml version=""1.0""?><root><ZipLogs><Days>3</Days><Username>Ann Lee</Username></ZipLogs></root>")

        Dim f As frmMain = m_Folders.OpenMain()

        Assert.Equal(3D, f.nudDays.Value)
        Assert.Equal("Ann Lee", f.txtName.Text)
        ' UserName is derived from the typed name, with the inner space turned into an underscore,
        ' while the text box keeps the raw text.
        Assert.Equal("Ann_Lee", f.UserName)
        ' Opening the window starts a log in the Models folder. NewModelsFiles leaves out files
        ' that were there before the test, so Single fails if no new log was made or more than one
        ' was.
        Dim aLines() As String = File.ReadAllLines(m_Folders.NewModelsFiles().Single())
        Assert.StartsWith("0000001 # AP Point Mapper v", aLines(0))
        Assert.StartsWith("0000002 # ApPointMapperLog Log Starting: ", aLines(1))
    End Sub

    <Fact>
    Public Sub Start_WithoutSettingsFile_WritesDefaultDays()
        Dim f As frmMain = m_Folders.OpenMain()

        Assert.Equal(7D, f.nudDays.Value)
        ' With no settings file the window falls back to 7 days and writes that back, so the file
        ' exists once it has started.
        Assert.Equal("7", ReadSaved("Days"))
    End Sub

    <Fact>
    Public Sub List_SettingsAlways_LogsNewerThanDaysNewestFirst()
        ' The two settings files are 400 days old and are still listed. The 30-day log is past the
        ' default 7 days, and other.ini and notes.txt match no listed name, so all three stay out.
        m_Folders.MakeFile(Folders.AscomDir, "AP_V2.ini", 400)
        m_Folders.MakeFile(Folders.AscomDir, "other.ini")
        m_Folders.MakeFile(Folders.ApDir, "settings-site.apdb", 400)
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_2026-01-01.log", 1)
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_2026-01-03.log", 2)
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_2025-12-01.log", 30)
        m_Folders.MakeFile(Folders.LogsDir, "notes.txt")

        Dim f As frmMain = m_Folders.OpenMain()

        ' The 2-day-old log comes before the 1-day-old one, so "newest" here follows the names,
        ' not the write times.
        Assert.Equal({"AP_V2.ini", "settings-site.apdb", "ap_ascom_2026-01-03.log", "ap_ascom_2026-01-01.log"}, Folders.ItemTexts(f))
        ' The second count is 4, which is every file in the Logs folder, notes.txt included; the
        ' first count is the 2 logs that are listed.
        Assert.Equal("ASCOM Log Files ( 2 / 4 )", f.chkAscomLogFiles.Text)
        Assert.All(f.lvwFileList.Items.Cast(Of ListViewItem), Sub(i) Assert.True(i.Checked))
        ' Tag holds the full path. It is built with backslashes, so they are turned into slashes
        ' before comparing with LogsDir.
        Assert.Equal(Path.Combine(Folders.LogsDir, "ap_ascom_2026-01-01.log"), f.lvwFileList.Items(3).Tag.ToString().Replace("\", "/"))
    End Sub

    <Fact>
    Public Sub DaysChanged_SavesAndFiltersAgain()
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_new.log", 1)
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_old.log", 5)
        Dim f As frmMain = m_Folders.OpenMain()
        Assert.Equal(2, f.lvwFileList.Items.Count)

        ' Both logs (1 and 5 days old) pass the default 7 days. A value of 3 drops the 5-day one,
        ' and the new value is saved at once.
        f.nudDays.Value = 3

        Assert.Equal({"ap_ascom_new.log"}, Folders.ItemTexts(f))
        Assert.Equal("3", ReadSaved("Days"))
    End Sub

    <Fact>
    Public Sub AscomLogFilesUnticked_LogsLeaveTheList()
        m_Folders.MakeFile(Folders.AscomDir, "ap.ini")
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_1.log")
        Dim f As frmMain = m_Folders.OpenMain()

        f.chkAscomLogFiles.Checked = False

        ' Unticking removes only the logs; the settings file stays listed.
        Assert.Equal({"ap.ini"}, Folders.ItemTexts(f))
    End Sub

    <Fact>
    Public Sub ShowFullFilename_ItemsShowFullPath()
        Dim sFile As String = m_Folders.MakeFile(Folders.AscomDir, "ap.ini")
        Dim f As frmMain = m_Folders.OpenMain()

        f.chkShowFullName.Checked = True

        Assert.Equal(sFile, Folders.ItemTexts(f).Single().Replace("\", "/"))
    End Sub

    <Fact>
    Public Sub NameTyped_SavesRawTextAndFixesUserName()
        Dim f As frmMain = m_Folders.OpenMain()

        ' Expected: the outer spaces are trimmed, the inner space becomes an underscore, the
        ' hyphen is dropped and the non-ASCII letter is kept. The settings file stores the text
        ' untouched.
        f.txtName.Text = "  Jö Name-2 "

        Assert.Equal("Jö_Name2", f.UserName)
        Assert.Equal("  Jö Name-2 ", ReadSaved("Username"))
    End Sub

    <Fact>
    Public Sub Close_ClosesTheWindow()
        Dim f As frmMain = m_Folders.OpenMain()

        ' Once the window is disposed, Folders.Dispose skips it because it checks IsDisposed.
        f.btnClose.PerformClick()

        Assert.True(f.IsDisposed)
    End Sub
End Class
