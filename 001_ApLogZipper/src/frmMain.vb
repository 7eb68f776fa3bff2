' Collects settings and log files from several work folders into a checklist and zips the checked
' ones into one archive. Load fixes the thread culture, creates any missing work folders, opens
' the logger, reads the day count and user name from the XML settings proxy, then builds the list.
' UpdateFileList clears the list and calls AddFilesTOListView once per file group. That helper
' filters one folder by name prefix and suffix and keeps each file's full path in the item Tag.
' Zipping and double-click both work from those Tag paths. _FormLoaded keeps the handlers that
' fire during Load from writing values back to settings.
Imports System.IO

Public Class frmMain

    ''' <summary>
    ''' Holds the FixChars-filtered name. If it is empty, zipping is refused; otherwise it becomes
    ''' part of the default zip file name.
    ''' </summary>
    Public Property UserName() As String = ""
    Public g_Settings As classXmlProxy = Nothing

    ''' <summary>
    ''' Set only at the end of Load, so the nudDays and txtName handlers, which fire while Load
    ''' assigns stored values, skip saving settings until then.
    ''' </summary>
    Private _FormLoaded As Boolean = False

    ''' <summary>
    ''' The four columns match the order of the subitems added in AddFilesTOListView: name, type,
    ''' date, size. Checkboxes are what btnZipFiles_Click reads to choose the files.
    ''' </summary>
    Private Sub InitListViews()
        With lvwFileList
            .View = View.Details
            .LabelEdit = False
            .AllowColumnReorder = False
            .AllowDrop = False
            .CheckBoxes = True
            .FullRowSelect = True
            .GridLines = True
            .Columns.Clear()
            .Columns.Add("File Name", 300, HorizontalAlignment.Left)
            .Columns.Add("File Type", 40, HorizontalAlignment.Left)
            .Columns.Add("Date", 80, HorizontalAlignment.Center)
            .Columns.Add("Size", 90, HorizontalAlignment.Center)
        End With
    End Sub

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim sApccDir As String
        Dim sApcc As String
        Dim sWorkDir As String

        Dim WorkDirException As Exception
        Dim ApccDirException As Exception
        Dim LogsDirException As Exception

        Dim NudProcessingException As Exception
        Dim NameProcessingException As Exception

        Dim oVer As System.Diagnostics.FileVersionInfo

        oVer = System.Diagnostics.FileVersionInfo.GetVersionInfo(Application.ExecutablePath)

        g_sAppVersion = "v" & oVer.FileMajorPart & "." & oVer.FileMinorPart & "." & oVer.FileBuildPart & "." & oVer.FilePrivatePart
        Me.Text &= " - " & g_sAppVersion

        ' Forcing en-US keeps CDec/CStr of the Days setting and the date text in the list in one
        ' format, whatever the machine's regional settings are.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        System.Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")

        sWorkDir = GetMyWorkDir()

        'Create my work directory if it does not exist
        If Not Directory.Exists(sWorkDir) Then
            ' A failure is only reported; Load carries on, and the caught exception is kept in a
            ' local only.
            Try
                Directory.CreateDirectory(sWorkDir)
            Catch ex As Exception
                WorkDirException = ex
                MsgBox("Unable to create work directory: " & sWorkDir, MsgBoxStyle.Exclamation, g_sAppName)
            End Try
        End If

        'Create APCC work directory if it does not exist
        sApccDir = GetAPCCWorkDir()

        If Not Directory.Exists(sApccDir) Then
            Try
                Directory.CreateDirectory(sApccDir)
            Catch ex As Exception
                ApccDirException = ex
                MsgBox("Unable to create apcc directory: " & sApccDir, MsgBoxStyle.Exclamation, g_sAppName)
            End Try
        End If

        ' AP Point Mapper directory

        ' Log related stuff, start log file etc., create log directory if not present
        g_Logger = New classLogManager()
        ' The logger writes into the Models subfolder of the APCC work folder. That folder is
        ' created below, before OpenLogFile is called.
        sApcc = GetAPCCWorkDir() & "\Models"
        g_Logger.Directory = sApcc
        g_Logger.FilenamePreFix = "ApPointMapperLog"

        If Not Directory.Exists(sApcc) Then
            Try
                Directory.CreateDirectory(sApcc)
            Catch ex As Exception
                LogsDirException = ex
                MsgBox("Unable to create Logs directory: " & sApcc, MsgBoxStyle.Exclamation, g_sAppName)
            End Try
        End If

        g_Logger.OpenLogFile()
        ' The settings file path comes from the VB registry settings for this app, defaulting to
        ' APPMSettings.xml in the work folder.
        g_sSettingsFile = GetSetting(g_sAppName, "Settings", "SettingsFile", sWorkDir & "\APPMSettings.xml")

        g_Settings = New classXmlProxy(g_sSettingsFile)

        ' assign values
        Try
            ' If the stored text is not a number or falls outside nudDays' range, the assignment
            ' throws and 7 is used. The ValueChanged this raises does not save, because
            ' _FormLoaded is still False.
            nudDays.Value = CDec(g_Settings.ReadSetting("ZipLogs", "Days", "7"))
        Catch ex As Exception
            NudProcessingException = ex
            nudDays.Value = 7
        End Try

        Try
            ' Setting Text raises TextChanged, so UserName is filled through FixChars even during
            ' Load; only the save is skipped.
            txtName.Text = g_Settings.ReadSetting("ZipLogs", "Username", "")
        Catch ex As Exception
            NameProcessingException = ex
        End Try

        InitListViews()

        ' Runs after InitListViews, because the subitems need the columns to exist.
        UpdateFileList()
        _FormLoaded = True

    End Sub

    ''' <summary>
    ''' Saves the new day count, then rebuilds the list so the new age cutoff is applied.
    ''' </summary>
    Private Sub nudDays_ValueChanged(sender As Object, e As EventArgs) Handles nudDays.ValueChanged
        If _FormLoaded Then
            g_Settings.SetSetting("ZipLogs", "Days", CStr(nudDays.Value))
            UpdateFileList()
        End If
    End Sub

    ''' <summary>
    ''' These checkbox handlers are not gated by _FormLoaded; they only rebuild the list and store
    ''' nothing.
    ''' </summary>
    Private Sub chkAppmPNTFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkAppmPNTFiles.CheckedChanged
        UpdateFileList()
    End Sub

    Private Sub chkAscomLogFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkAscomLogFiles.CheckedChanged
        UpdateFileList()
    End Sub

    Private Sub chkApccLogFils_CheckedChanged(sender As Object, e As EventArgs) Handles chkApccLogFils.CheckedChanged
        UpdateFileList()
    End Sub

    Private Sub chkAppmLogFiles_CheckedChanged(sender As Object, e As EventArgs) Handles chkAppmLogFiles.CheckedChanged
        UpdateFileList()
    End Sub

    Private Sub chkShowFullName_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowFullName.CheckedChanged
        UpdateFileList()
    End Sub

    ''' <summary>
    ''' Timer1_Tick stops the timer before sizing the columns, so sizing runs once on a later tick
    ''' instead of inside this call.
    ''' </summary>
    Private Sub UpdateFileList()

        lvwFileList.Items.Clear()

        AddAscomSettingsFile()
        AddAscomLogFiles()

        Application.DoEvents()
        lvwFileList.Refresh()

        Timer1.Start()
    End Sub

    ''' <summary>
    ''' When chk is Nothing, every matching file is added with no age filter and no label change.
    ''' Otherwise a file is added only if chk is checked and the file was created within nudDays
    ''' days. Any exception, such as a missing folder, is swallowed, leaving whatever was added so
    ''' far. The result is always False.
    ''' </summary>
    Private Function AddFilesTOListView(sDir As String, _
                                        sStartsWith As String, _
                                        sEndWith As String, _
                                        sType As String, _
                                        chk As CheckBox, _
                                        sCheckPrefix As String) As Boolean
        Dim aryFiles() As String
        Dim iFileCount As Integer
        Dim iShownFile As Integer
        Dim sFileName As String
        Dim sFile As String
        Dim dtCreateDate As DateTime
        Dim oFinfo As FileInfo
        Dim lvItem As ListViewItem
        Dim sString As String

        Try
            aryFiles = Directory.GetFiles(sDir)
            iFileCount = 0
            iShownFile = 0
            ' Matching is case-insensitive because both the patterns and the names are lowercased;
            ' an empty prefix matches any name.
            sStartsWith = sStartsWith.ToLower
            sEndWith = sEndWith.ToLower

            'Sort the file names in reverse order
            Array.Sort(aryFiles)
            ' Sorting and then reversing lists files in descending path order, so "b.log" comes
            ' before "a.log".
            Array.Reverse(aryFiles)

            For Each sFile In aryFiles
                sFileName = StripFileName(sFile)

                If sFileName.ToLower.StartsWith(sStartsWith) And sFileName.ToLower.EndsWith(sEndWith) = True Then
                    iShownFile += 1
                    If (chk Is Nothing) OrElse chk.Checked Then
                        dtCreateDate = File.GetCreationTime(sFile)
                        ' Age cutoff example: with nudDays at 7, a file created more than 7×24
                        ' hours before now is skipped. The check applies only to
                        ' checkbox-controlled groups.
                        If Not (chk Is Nothing) AndAlso (dtCreateDate < DateTime.Now.Subtract(New TimeSpan(nudDays.Value, 0, 0, 0, 0))) Then
                            Continue For
                        End If

                        oFinfo = New FileInfo(sFile)
                        ' The display text follows chkShowFullName, but Tag always holds the full
                        ' path for zipping and opening.
                        sString = IIf(chkShowFullName.Checked, sFile, StripFileName(sFile))
                        lvItem = New ListViewItem(sString)
                        lvItem.Checked = True
                        lvItem.Tag = sFile
                        lvItem.SubItems.Add(sType)
                        lvItem.SubItems.Add(dtCreateDate)

                        ' file size
                        If oFinfo.Length < 1000 Then
                            lvItem.SubItems.Add(oFinfo.Length)
                        Else
                            lvItem.SubItems.Add(CInt(oFinfo.Length / 1000) & "K")
                        End If

                        lvwFileList.Items.Add(lvItem)
                        iFileCount += 1
                    End If
                End If
            Next

            If Not (chk Is Nothing) Then
                ' Produces a label such as "ASCOM Log Files ( 3 / 12 )". The second number counts
                ' every file in the folder, not just the matching ones.
                chk.Text = sCheckPrefix & " ( " & iFileCount & " / " & aryFiles.Count & " )"
            End If

        Catch ex As Exception

        End Try

        Return False

    End Function

    Private Sub AddAppmSettingsFile()
        AddFilesTOListView(GetAPPMWorkDirDir(), "appmsettings", ".xml", "APPM Settings", Nothing, "")
    End Sub

    Private Sub AddApccSettingsFiles()
        AddFilesTOListView(GetAPCCWorkDir(), "Settings", ".apcc", "APCC Settings", Nothing, "")
        AddFilesTOListView(GetAPCCWorkDir(), "Sitelist", ".xml", "Site list", Nothing, "")
        AddFilesTOListView(GetAPCCWorkDir(), "", ".mlm", "Meridian Limits", Nothing, "")
    End Sub

    Private Sub AddAscomSettingsFile()
        AddFilesTOListView(GetMyWorkDir(), "ap", ".ini", "ASCOM INI", Nothing, "")
        AddFilesTOListView(GetAPWorkDir(), "settings", ".apdb", "A-P Database", Nothing, "")
    End Sub

    Private Sub AddAppmPntFiles()
        AddFilesTOListView(GetAPCCWorkDir() & "\Models", "", ".pnt", "PNT", chkAppmPNTFiles, "APPM PNT Files")
    End Sub

    Private Sub AddAppmLogFiles()
        AddFilesTOListView(GetAPCCWorkDir() & "\Models", "appointmapper", ".txt", "APPM Log", chkAppmLogFiles, "APPM Log Files")
    End Sub

    Private Sub AddAppcLogFiles()
        AddFilesTOListView(GetAPCCWorkDir() & "\Logs", "apcc-", ".txt", "APCC Log", chkApccLogFils, "APCC LOG Files")
    End Sub

    Private Sub AddAscomLogFiles()
        AddFilesTOListView(GetMyWorkDir() & "\Logs", "ap_ascom_", ".log", "ASCOM Log", chkAscomLogFiles, "ASCOM Log Files")
    End Sub

    Private Sub btnZipFiles_Click(sender As Object, e As EventArgs) Handles btnZipFiles.Click
        Dim iNumFiles As Integer
        Dim lvItemFile As ListViewItem
        Dim oFileDialog As SaveFileDialog
        Dim oZipFile As C1.C1Zip.C1ZipFile
        Dim lvItem As ListViewItem
        Dim sSuffix As String
        Dim dt As DateTime

        Dim sStripped As String

        ' Catches a name that FixChars reduced to nothing, for example one made only of
        ' punctuation.
        If UserName = "" Then
            MsgBox("Please fill in your name (no foreign characters) first!", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground)
            Return
        End If

        For Each lvItemFile In lvwFileList.Items
            If lvItemFile.Checked = True Then
                iNumFiles += 1
            End If
        Next

        If (iNumFiles > 0) Then
            oFileDialog = New SaveFileDialog
            oFileDialog.Filter = "Save ZIP File (*.ZIP)|*.ZIP|" & "All files (*.*)|*.*"
            oFileDialog.FilterIndex = 1

            dt = DateTime.Now
            ' The suffix is year-month-day-HHmmss with two-digit padding, so a time of 9:05:03
            ' becomes "090503".
            sSuffix = dt.Year & "-" & dt.Month.ToString.PadLeft(2, "0"c) & "-" & dt.Day.ToString.PadLeft(2, "0"c) & _
                       "-" & dt.Hour.ToString.PadLeft(2, "0"c) & dt.Minute.ToString.PadLeft(2, "0"c) & _
                       dt.Second.ToString.PadLeft(2, "0"c) & ".zip"

            ' UserName cannot be empty here because of the check above, so the default name always
            ' includes it.
            oFileDialog.FileName = "AscomZip-" & IIf(UserName = "", "", UserName & "-") & sSuffix

            oFileDialog.RestoreDirectory = True
            ' Starts the dialog in the last folder saved to, or in the work folder the first time.
            oFileDialog.InitialDirectory = g_Settings.ReadSetting("ZipLogs", "LastPath", GetMyWorkDir())

            Try
                If (oFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK) Then

                    g_Settings.SetSetting("ZipLogs", "LastPath", Path.GetDirectoryName(oFileDialog.FileName))

                    ' Each checked item's Tag path is added as an entry. The archive is closed
                    ' before Explorer is opened on its folder.
                    oZipFile = New C1.C1Zip.C1ZipFile(oFileDialog.FileName)
                    For Each lvItem In lvwFileList.Items
                        If lvItem.Checked = True Then
                            oZipFile.Entries.Add(lvItem.Tag)
                        End If
                    Next
                    oZipFile.Close()

                    sStripped = StripFileName(oFileDialog.FileName)
                    ' Cuts the StripFileName part off the end of the chosen path and opens
                    ' Explorer on what remains, quoted so spaces survive.
                    Diagnostics.Process.Start("explorer.exe", """" & oFileDialog.FileName.Substring(0, oFileDialog.FileName.Length - sStripped.Length) & """")

                End If
            Catch ex As Exception
                ' One handler reports failures from the dialog, the settings write, the zipping or
                ' the Explorer launch.
                MsgBox("The file could not be Saved or error processing file: " & ex.Message, MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground)
            End Try
        Else
            MsgBox("No Files to ZIP!", MsgBoxStyle.Critical Or MsgBoxStyle.Question Or MsgBoxStyle.MsgBoxSetForeground)
        End If

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Stopping first makes the tick one-shot, so columns are sized once per UpdateFileList.
        Timer1.Stop()
        AutoSizeListViewColumns(lvwFileList)
    End Sub

    Private Sub lvwFileList_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles lvwFileList.MouseDoubleClick
        Dim lvItem As ListViewItem
        Dim sFile As String

        ' Opens every selected item's Tag path in Notepad, quoted so paths with spaces work.
        For Each lvItem In lvwFileList.SelectedItems
            sFile = lvItem.Tag
            Diagnostics.Process.Start("notepad.exe", """" & sFile & """")
        Next
    End Sub

    Private Sub lvwFileList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvwFileList.SelectedIndexChanged

    End Sub

    Private Sub txtName_TextChanged(sender As Object, e As EventArgs) Handles txtName.TextChanged
        ' UserName is refreshed on every keystroke. The raw text is what gets saved, while the
        ' filtered value is used for the zip name.
        UserName = FixChars(txtName.Text)
        If _FormLoaded Then g_Settings.SetSetting("ZipLogs", "Username", txtName.Text)
    End Sub

    ''' <summary>
    ''' Trims the name, keeps letters and digits (non-ASCII letters such as "é" included), turns
    ''' inner whitespace into "_" and drops everything else: " Jo Smith!" becomes "Jo_Smith".
    ''' </summary>
    Private Function FixChars(sName As String) As String
        Dim cCharacter As Char
        Dim sNewName As String

        sName = sName.Trim()
        sNewName = ""

        For Each cCharacter In sName
            If Char.IsLetterOrDigit(cCharacter) = True Then
                sNewName &= cCharacter
            ElseIf Char.IsWhiteSpace(cCharacter) = True Then
                sNewName &= "_"
            End If
        Next

        Return sNewName

    End Function
End Class
