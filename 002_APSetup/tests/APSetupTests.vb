Imports System.IO

''' <summary>
''' Runs the built APSetup.exe with its options on the test's display (My.Application.CommandLineArgs
''' holds the process's own arguments), answering each window it shows with Return.
''' </summary>
Public Class APSetupTests
    Private Shared ReadOnly s_Titles() As String = {"Telescope Setup", "Focuser Setup", "APSetup"}

    <Fact>
    Public Sub NoOptionOrT_ShowsTelescopeSetupOnly()
        Assert.Equal({"Telescope Setup"}, Run(""))
        Assert.Equal({"Telescope Setup"}, Run("-t"))
    End Sub

    <Fact>
    Public Sub F_ShowsFocuserSetupOnly()
        Assert.Equal({"Focuser Setup"}, Run("-F"))
    End Sub

    <Fact>
    Public Sub TAndF_ShowsTelescopeThenFocuser()
        Assert.Equal({"Telescope Setup", "Focuser Setup"}, Run("-t -f"))
    End Sub

    <Fact>
    Public Sub BadOption_ShowsTheOptionsAndNoDriverSetup()
        Assert.Equal({"APSetup"}, Run("-x"))
        Assert.Equal({"APSetup"}, Run("-t -x"))
    End Sub

    <Fact>
    Public Sub DriverNotRegistered_SaysSoForEachAndEnds()
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "apsetup-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Try
            ' Without the driver's classes beside it, CreateObject finds neither.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "APSetup.exe"), Path.Combine(sDir, "APSetup.exe"))
            Assert.Equal({"APSetup", "APSetup"}, Run("-t -f", sDir))
        Finally
            Directory.Delete(sDir, True)
        End Try
    End Sub

    ''' <summary>
    ''' The titles of the windows that APSetup.exe in sDir (by default the test's own folder) shows,
    ''' in the order they came; fails unless the program ends by itself once they are closed. Every
    ''' wait is bounded, and the program is ended at the last.
    ''' </summary>
    Private Shared Function Run(sOptions As String, Optional sDir As String = Nothing) As List(Of String)
        Dim sExe As String = Path.Combine(If(sDir, AppDomain.CurrentDomain.BaseDirectory), "APSetup.exe")
        Dim oProc As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """ " & sOptions) With {.UseShellExecute = False})
        Dim oShown As New List(Of String)
        Dim oWatch As Stopwatch = Stopwatch.StartNew()
        Try
            Do Until oProc.WaitForExit(100) OrElse oWatch.Elapsed.TotalSeconds > 120
                For Each sTitle As String In s_Titles
                    Dim sId As String = VisibleWindow(sTitle)
                    If sId = "" Then Continue For
                    oShown.Add(sTitle)
                    Do While VisibleWindow(sTitle) = sId AndAlso oWatch.Elapsed.TotalSeconds < 120
                        Xdotool("key --window " & sId & " Return")
                        Threading.Thread.Sleep(200)
                    Loop
                Next
            Loop
            Assert.True(oProc.HasExited, "APSetup did not end by itself")
        Finally
            If Not oProc.HasExited Then oProc.Kill()
        End Try
        Return oShown
    End Function

    Private Shared Function VisibleWindow(sTitle As String) As String
        Return Xdotool("search --onlyvisible --name ""^" & sTitle & "$""").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).FirstOrDefault()
    End Function

    Private Shared Function Xdotool(sArgs As String) As String
        Dim oProc As Process = Process.Start(New ProcessStartInfo("xdotool", sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        Dim sOut As String = oProc.StandardOutput.ReadToEnd()
        oProc.WaitForExit()
        Return sOut.Trim()
    End Function
End Class
