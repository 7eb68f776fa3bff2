Imports System.IO.Compression
Imports System.Reflection

''' <summary>
''' Drives the Zip and double-click actions of the main window against real folders. The constructor
''' makes a settings .ini, an .apdb file and one log, which the window lists as items 0, 1 and 2.
''' </summary>
Public Class ZipTests
    Implements IDisposable

    Private ReadOnly m_Folders As New Folders()
    ''' <summary>
    ''' Zips go to a separate temporary folder so that Dispose can delete them apart from the
    ''' program folders.
    ''' </summary>
    Private ReadOnly m_sZipDir As String = Path.Combine(Path.GetTempPath(), "zips-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_sZipDir)
        m_Folders.MakeFile(Folders.AscomDir, "AP_V2.ini", 0, "[Main]")
        m_Folders.MakeFile(Folders.ApDir, "settings.apdb")
        m_Folders.MakeFile(Folders.LogsDir, "ap_ascom_1.log", 0, "log line")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Folders.Dispose()
        Directory.Delete(m_sZipDir, True)
    End Sub

    <Fact>
    Public Sub ZipFiles_WithoutNameOrTickedFiles_SaysSoAndWritesNothing()
        Dim f As frmMain = m_Folders.OpenMain()
        Dim oTexts As New List(Of String)

        ' The first click has no name and gets the name message. The second has a name but nothing
        ' ticked and gets the no-files message. Each Answer expects exactly one window, so neither
        ' click opens a Save dialog.
        Modal.Answer(AddressOf f.btnZipFiles.PerformClick, Modal.Message(oTexts))
        f.txtName.Text = "Ann"
        For Each lvItem As ListViewItem In f.lvwFileList.Items
            lvItem.Checked = False
        Next
        Modal.Answer(AddressOf f.btnZipFiles.PerformClick, Modal.Message(oTexts))

        Assert.Equal({"Please fill in your name (no foreign characters) first!", "No Files to ZIP!"}, oTexts)
    End Sub

    <Fact>
    Public Sub ZipFiles_WritesTickedFiles_KeepsFolder_OpensExplorerThere()
        Dim f As frmMain = m_Folders.OpenMain()
        f.txtName.Text = "Ann"
        ' Unticking item 1, the .apdb file, leaves only the .ini and the log for the archive.
        f.lvwFileList.Items(1).Checked = False
        Dim sZip As String = Path.Combine(m_sZipDir, "logs.zip")
        Dim oSaveIn As New List(Of String)

        Using oExplorer As New Recorder("explorer.exe")
            ' The first dialog, accepted as it opens, saves in the work folder the program builds with backslashes.
            Modal.Answer(AddressOf f.btnZipFiles.PerformClick, Modal.SaveAs(Nothing))
            Assert.Single(Directory.GetFiles(Folders.AscomDir, "AscomZip-Ann-*.zip"))
            ' The Recorder takes the place of explorer.exe on PATH, so each call is recorded with
            ' the folder path and a trailing slash.
            Assert.Equal({GetMyWorkDir() & "/"}, oExplorer.Calls(1))

            Modal.Answer(AddressOf f.btnZipFiles.PerformClick, Modal.SaveAs(sZip))

            Using oArchive As ZipArchive = ZipFile.OpenRead(sZip)
                Assert.Equal({"AP_V2.ini", "ap_ascom_1.log"}, oArchive.Entries.Select(Function(x) x.FullName))
                ' Entries carry only the file names; the log's content is read back from the
                ' second entry.
                Assert.Equal("log line", New StreamReader(oArchive.Entries(1).Open()).ReadToEnd())
            End Using
            ' The folder of the chosen zip is saved as LastPath. Recorded calls accumulate, so
            ' Calls(2) includes the first one.
            Assert.Equal(m_sZipDir, New classXmlProxy(Folders.SettingsFile).ReadSetting("ZipLogs", "LastPath"))
            Assert.Equal({GetMyWorkDir() & "/", m_sZipDir & "/"}, oExplorer.Calls(2))

            Modal.Answer(AddressOf f.btnZipFiles.PerformClick, Modal.SaveIn(oSaveIn))
        End Using
        ' The third dialog starts in the saved LastPath, and its Save in box shows only that
        ' folder's name.
        Assert.Equal({Path.GetFileName(m_sZipDir)}, oSaveIn)
    End Sub

    <Fact>
    Public Sub DoubleClick_HandsEachSelectedFileToNotepad()
        Dim f As frmMain = m_Folders.OpenMain()
        f.lvwFileList.Items(0).Selected = True
        f.lvwFileList.Items(2).Selected = True

        Using oNotepad As New Recorder("notepad.exe")
            ' OnMouseDoubleClick is protected, so it is invoked through reflection to raise the
            ' list's double-click as a real click would.
            GetType(Control).GetMethod("OnMouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance) _
                .Invoke(f.lvwFileList, {New MouseEventArgs(MouseButtons.Left, 2, 5, 5, 0)})

            ' The two processes may record in either order, so the lines are sorted by length. The
            ' .ini path, in the shorter ASCOM folder, comes before the log's path.
            Assert.Equal({f.lvwFileList.Items(0).Tag, f.lvwFileList.Items(2).Tag}, oNotepad.Calls(2).OrderBy(Function(x) x.Length))
        End Using
    End Sub
End Class
