<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's folders for one test, removed afterwards: an IxleRel folder already under
''' CommonApplicationData is set aside and put back, and the log files the test makes go.
''' </summary>
Public Class Folders
    Implements IDisposable

    Public Shared ReadOnly ApDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "IxleRel")
    Public Shared ReadOnly AscomDir As String = Path.Combine(ApDir, "ASCOM")
    Public Shared ReadOnly LogsDir As String = Path.Combine(AscomDir, "Logs")
    Public Shared ReadOnly SettingsFile As String = Path.Combine(AscomDir, "APPMSettings.xml")
    Public Shared ReadOnly ModelsDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "IxleRel", "APCC", "Models")

    Private ReadOnly m_SavedDir As String = ApDir & ".saved-by-tests"
    Private ReadOnly m_OldModels As New List(Of String)
    Private ReadOnly m_Forms As New List(Of Form)

    Public Sub New()
        If Directory.Exists(ApDir) Then Directory.Move(ApDir, m_SavedDir)
        Directory.CreateDirectory(LogsDir)
        If Directory.Exists(ModelsDir) Then m_OldModels.AddRange(Directory.GetFiles(ModelsDir))
    End Sub

    ''' <summary>Writes a file whose age, as the program reads it, is the given number of days.</summary>
    Public Function MakeFile(sDir As String, sName As String, Optional nDaysOld As Integer = 0, Optional sText As String = "text") As String
        Dim sFile As String = Path.Combine(sDir, sName)
        File.WriteAllText(sFile, sText)
        File.SetLastWriteTime(sFile, DateTime.Now.AddDays(-nDaysOld))
        Return sFile
    End Function

    ''' <summary>Opens the main window as the program does; it is closed on Dispose.</summary>
    Public Function OpenMain() As frmMain
        Dim f As New frmMain()
        m_Forms.Add(f)
        f.Show()
        Return f
    End Function

    Public Function NewModelsFiles() As String()
        Return Directory.GetFiles(ModelsDir).Except(m_OldModels).ToArray()
    End Function

    Public Shared Function ItemTexts(f As frmMain) As String()
        Return f.lvwFileList.Items.Cast(Of ListViewItem).Select(Function(i) i.Text).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f As Form In m_Forms
            If Not f.IsDisposed Then f.Close()
        Next
        For Each sFile As String In NewModelsFiles()
            File.Delete(sFile)
        Next
        Directory.Delete(ApDir, True)
        If Directory.Exists(m_SavedDir) Then Directory.Move(m_SavedDir, ApDir)
    End Sub
End Class
