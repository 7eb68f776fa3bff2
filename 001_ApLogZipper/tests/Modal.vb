Imports System.Reflection

''' <summary>
''' Runs a call that opens modal windows and answers each in turn, from a timer on the same
''' thread, after the tick so that a window an answer opens is seen too; a window with no answer
''' left is closed and fails the test, which never hangs on one.
''' </summary>
Public Class Modal
    Public Shared Sub Answer(doCall As Action, ParamArray aAnswers() As Action(Of Form))
        Dim oSeen As List(Of Form) = Application.OpenForms.Cast(Of Form).ToList()
        Dim oAnswers As New Queue(Of Action(Of Form))(aAnswers)
        Dim oTimer As New Timer() With {.Interval = 50}
        Dim nUnanswered As Integer = 0
        AddHandler oTimer.Tick, Sub()
                                    Dim dlg As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Visible AndAlso Not oSeen.Contains(x))
                                    If dlg Is Nothing Then Return
                                    oSeen.Add(dlg)
                                    If oAnswers.Count = 0 Then
                                        nUnanswered += 1
                                        dlg.Close()
                                    Else
                                        dlg.BeginInvoke(oAnswers.Dequeue(), dlg)
                                    End If
                                End Sub
        oTimer.Start()
        Try
            doCall()
        Finally
            oTimer.Dispose()
        End Try
        Assert.Equal(0, oAnswers.Count)
        Assert.Equal(0, nUnanswered)
    End Sub

    ''' <summary>Reads a message box's text (Mono's message box form keeps it in msgbox_text) into the list, then closes it.</summary>
    Public Shared Function Message(oTexts As List(Of String)) As Action(Of Form)
        Return Sub(dlg)
                   oTexts.Add(CStr(dlg.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dlg)))
                   dlg.Close()
               End Sub
    End Function

    ''' <summary>Types a file name into a Save dialog, unless it is Nothing, and presses Save.</summary>
    Public Shared Function SaveAs(sFile As String) As Action(Of Form)
        Return Sub(dlg)
                   If sFile IsNot Nothing Then AllControls(dlg).OfType(Of ComboBox).Single(Function(x) x.GetType() Is GetType(ComboBox) AndAlso x.DropDownStyle = ComboBoxStyle.DropDown).Text = sFile
                   ClickButton(dlg, "Save")
               End Sub
    End Function

    ''' <summary>Reads the folder a Save dialog starts in ("Save in"), then cancels it.</summary>
    Public Shared Function SaveIn(oTexts As List(Of String)) As Action(Of Form)
        Return Sub(dlg)
                   oTexts.Add(AllControls(dlg).Single(Function(x) x.GetType().Name = "DirComboBox").Text)
                   ClickButton(dlg, "Cancel")
               End Sub
    End Function

    Private Shared Sub ClickButton(dlg As Form, sText As String)
        AllControls(dlg).OfType(Of Button).Single(Function(x) x.Text = sText).PerformClick()
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function
End Class

''' <summary>
''' A script put first on PATH under a program's name, which records the arguments of each call
''' as one line.
''' </summary>
Public Class Recorder
    Implements IDisposable

    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), "recorder-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_sRecord As String = Path.Combine(m_sDir, "calls.txt")
    Private ReadOnly m_sOldPath As String = Environment.GetEnvironmentVariable("PATH")

    Public Sub New(sProgram As String)
        Directory.CreateDirectory(m_sDir)
        Dim sScript As String = Path.Combine(m_sDir, sProgram)
        File.WriteAllText(sScript, "#!/bin/sh" & vbLf & "printf '%s\n' ""$*"" >> '" & m_sRecord & "'" & vbLf)
        Process.Start("chmod", "+x " & sScript).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", m_sDir & Path.PathSeparator & m_sOldPath)
    End Sub

    ''' <summary>Waits for the given number of calls (bounded, so a missing call fails).</summary>
    Public Function Calls(nCount As Integer) As String()
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Do While oWatch.Elapsed.TotalSeconds < 60
            If File.Exists(m_sRecord) AndAlso File.ReadAllLines(m_sRecord).Length >= nCount Then Exit Do
            Threading.Thread.Sleep(50)
        Loop
        Return If(File.Exists(m_sRecord), File.ReadAllLines(m_sRecord), New String() {})
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("PATH", m_sOldPath)
        Directory.Delete(m_sDir, True)
    End Sub
End Class
