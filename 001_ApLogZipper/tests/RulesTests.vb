Imports System.Text.RegularExpressions

''' <summary>
''' Exercises the settings proxy, the log writer and the modGlobals helpers without opening a
''' window. Each test gets its own temporary folder, named from a new GUID, which Dispose deletes
''' with everything in it.
''' </summary>
Public Class RulesTests
    Implements IDisposable

    Private ReadOnly m_sDir As String = Path.Combine(Path.GetTempPath(), "ApLogZipperTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_sDir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_sDir, True)
    End Sub

    <Fact>
    Public Sub XmlProxy_WritesAndReadsBack_NamesWithoutCase_EmptyValueNotWritten()
        Dim sFile As String = Path.Combine(m_sDir, "s.xml")
        Dim oWriter As New classXmlProxy(sFile)
        ' Section and key names match without regard to case, so the second call writes into the
        ' same section. The empty value for the third key is not written at all.
        oWriter.SetSetting("ZipLogs", "Days", "12")
        oWriter.SetSetting("zIPlOGS", "LastPath", "C:\zips")
        oWriter.SetSetting("ZipLogs", "Username", "")

        Dim oReader As New classXmlProxy(sFile)
        Assert.Equal("12", oReader.ReadSetting("ziplogs", "DAYS", "7"))
        Assert.Equal("C:\zips", oReader.ReadSetting("ZipLogs", "lastpath"))
        Assert.DoesNotContain("Username", File.ReadAllText(sFile))
        ' A key that is missing from the file returns the default passed in.
        Assert.Equal("5", oReader.ReadSetting("ZipLogs", "Username", "5"))
        Assert.True(oReader.Write())
        Assert.True(oReader.Read())
    End Sub

    <Fact>
    Public Sub XmlProxy_NamesWithSpaces_ReadBackWithoutError()
        Dim sFile As String = Path.Combine(m_sDir, "s.xml")
        Dim sValue As String = Nothing

        ' No answers are given, so any window the proxy opens, such as an error message, is closed
        ' and fails the test. This shows that names with spaces write and read back without
        ' complaint.
        Modal.Answer(Sub()
                         Dim oWriter As New classXmlProxy(sFile)
                         oWriter.SetSetting("Main Form", "Left Edge", "100")
                         sValue = New classXmlProxy(sFile).ReadSetting("Main Form", "Left Edge", "5")
                     End Sub)

        Assert.Equal("100", sValue)
    End Sub

    Private ReadOnly Property LogFile As String
        Get
            Return Path.Combine(m_sDir, "log.txt")
        End Get
    End Property

    ''' <summary>A log named log.txt in the test's folder, with the prefix Test, opened.</summary>
    Private Function OpenLog() As classLogManager
        Dim oLog As New classLogManager()
        oLog.Directory = m_sDir
        oLog.Filename = "log.txt"
        oLog.FilenamePreFix = "Test"
        ' Directory, Filename and the prefix are set before OpenLogFile. The prefix appears in the
        ' header lines, as in "Test Log Starting".
        oLog.OpenLogFile()
        Return oLog
    End Function

    <Fact>
    Public Sub LogManager_LaysOutAndNumbersLines()
        Dim oLog As classLogManager = OpenLog()
        ' Lines are numbered to seven digits, counting the header lines, and are stamped to the
        ' millisecond. The level, device and id are right-aligned to fixed widths.
        oLog.WriteLogFile(classLogManager.LogLevel.LogWarning, 42, "Mount", "slew done")
        ' A level outside the enum, here 9, is written as its number in the level's width. A
        ' device name longer than its width is written whole.
        oLog.WriteLogFile(CType(9, classLogManager.LogLevel), 7, "A-Very-Long-Device-Name", "x")
        oLog.CloseLogFile()

        Dim aLines() As String = File.ReadAllLines(LogFile)
        ' Six lines: two header lines, the two entries, the stopping line and a closing row of #
        ' signs.
        Assert.Equal(6, aLines.Length)
        Assert.StartsWith("0000002 # Test Log Starting: ", aLines(1))
        Assert.Matches("^0000003 \d{4}-\d\d-\d\d \d\d:\d\d:\d\d\.\d{3}:    Warning,           Mount,       42, slew done$", aLines(2))
        Assert.Matches("^0000004 .{23}:          9, A-Very-Long-Device-Name,        7, x$", aLines(3))
        Assert.StartsWith("0000005 # Test Log Stopping: ", aLines(4))
        Assert.Equal("0000006 #################################################", aLines(5))
    End Sub

    <Fact>
    Public Sub LogManager_DisabledWritesNothing()
        Dim oLog As classLogManager = OpenLog()
        ' With logging off the entry is dropped, so only the two start lines remain. The log is
        ' closed only after the check, so the stop lines don't count.
        oLog.EnableLogging = False
        oLog.WriteLogFile(classLogManager.LogLevel.LogFatal, 1, "Mount", "lost")

        Assert.Equal(2, File.ReadAllLines(LogFile).Length)
        oLog.CloseLogFile()
    End Sub

    <Fact>
    Public Sub StripFileName_KeepsThePartAfterTheLastSeparator()
        ' Expected: the result is the part after the last \ or /, even with mixed separators. A
        ' trailing separator gives "", no separator returns the input, and Nothing gives "".
        Assert.Equal("b.log", modGlobals.StripFileName("C:\a\b.log"))
        Assert.Equal("b.log", modGlobals.StripFileName("/usr/share\a/b.log"))
        Assert.Equal("", modGlobals.StripFileName("C:\a\"))
        Assert.Equal("b.log", modGlobals.StripFileName("b.log"))
        Assert.Equal("", modGlobals.StripFileName(Nothing))
    End Sub

    <Fact>
    Public Sub Format_MapsPatternsInvariantly()
        Assert.Equal("07", modGlobals.Format(7, "00"))
        Assert.Equal("007", modGlobals.Format(7, "000"))
        ' An unknown pattern gives the text "Error". With pattern "0", 1.5 comes out with two
        ' decimals.
        Assert.Equal("Error", modGlobals.Format(7, "Q"))
        Assert.Equal("1.50", modGlobals.Format(1.5, "0"))
        ' Halves at a whole number go to the even digit: 2.5 gives 02 and 3.5 gives 04.
        Assert.Equal("02", modGlobals.Format(2.5, "00"))
        Assert.Equal("04", modGlobals.Format(3.5, "00"))
        Assert.Equal("1.235", modGlobals.Format(1.2345, "0.000"))
        Assert.Equal("05.25", modGlobals.Format(5.25, "00.00"))
        ' With no pattern the value is returned unchanged.
        Assert.Equal("as is", modGlobals.Format("as is"))
    End Sub
End Class
