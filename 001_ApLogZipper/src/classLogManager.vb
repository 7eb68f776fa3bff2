Imports System.IO
Imports System.Threading

' Class to manage application logging
'
' Public Enum LogLevel [integer]
'   LogDebug = 0
'   LogInformational = 1
'   LogWarning = 2
'   LogError = 3
'   LogSevereError = 4
'   LogException = 5
'   LogFatal = 6
' End Enum
'
' Public Property FilenamePreFix
'   Sets or returns the filename prefix (default is the application name)
'
' Public Property Directory
'   Sets or returns the directory where the logfile will be stored
'
' Public Property EnableLogging 
'   Sets or returns whether or not logging is enabled
'
' Public Sub OpenLogFile()
'   Opens the logfile if it has not yet been opened
'   If the filename has been assigned then uses it
'    Otherwise, creates a new filename using  the base filename and the current date and time, and logs to the log directory
'
' Public Sub WriteLogFile(nErrorLevel As LogLevel, nErrorNum As Integer, sOriginatingDevice As String, sErrorText As String)
'   Writes the given error text to the logfile
'   Nothing is written if logging is disabled or no log file is open
'
' Public Sub CloseLogFile()
'   Closes an open logfile
'

Public Class classLogManager

    ' Class to manage app logging
    Enum LogLevel
        ''' <summary>
        ''' Values run from 0 to 6 in this order, and the minimum-level check in WriteLogFile
        ''' depends on that order.
        ''' </summary>
        LogDebug
        LogInformational
        LogWarning
        LogError
        LogSevereError
        LogException
        LogFatal
    End Enum

    Private m_sFilenamePrefix As String = "" ' Filename prefix (default to application name)
    Private m_LogFileOut As StreamWriter = Nothing
    Private m_bLogFileOpen As Boolean = False    ' Whether or not the log file is open
    Private m_WriteMutex As Mutex      ' Make log writing thread-safe
    Private m_sRootDir As String = "."           ' Directory where logfile will reside
    ''' <summary>
    ''' Compared against LogLevel values, and 0 lets every level through.
    ''' </summary>
    Private m_MinimumLoggingErrorLevel As Integer = 0 ' Minimum level for logging an error
    Private m_bLoggingEnabled As Boolean = True
    Private m_sFileName As String = "" ' Filename of the logfile
    Private m_nLineNum As Integer = 0 ' Log line number
    Private m_StopWatch As Stopwatch = Nothing
    Private m_tStart As Date

    Public Property FilenamePreFix() As String
        Get
            Return m_sFilenamePrefix
        End Get
        Set(value As String)
            m_sFilenamePrefix = value
        End Set
    End Property

    Public Property Directory() As String
        Get
            Return m_sRootDir
        End Get
        Set(value As String)
            m_sRootDir = value
        End Set
    End Property

    Public Property EnableLogging() As Boolean
        Get
            Return m_bLoggingEnabled
        End Get
        Set(value As Boolean)
            m_bLoggingEnabled = value
        End Set
    End Property

    Public Property Filename() As String
        Get
            Return m_sFileName
        End Get
        Set(value As String)
            m_sFileName = value
        End Set
    End Property

    ' Opens the log file
    Public Sub OpenLogFile()
        ' A second call while the file is open does nothing.
        If (m_bLogFileOpen) Then Exit Sub
        On Error GoTo ErrorHandler

        m_tStart = Date.Now
        m_StopWatch = Stopwatch.StartNew

        Dim sLogfile As String = ""
        ' Line numbering restarts at 1 each time a file is opened.
        m_nLineNum = 1
        ' An empty prefix is replaced with g_sAppName, and later reads of FilenamePreFix
        ' return that value.
        If (m_sFilenamePrefix = "") Then m_sFilenamePrefix = g_sAppName

        If (m_sFileName = "") Then
            ' Produces Directory\prefix-YYYY-MM-DD-HHMMSS.txt, so each open in a different
            ' second gets a new file.
            sLogfile = m_sRootDir & "\" & m_sFilenamePrefix & "-" & m_tStart.Year & "-" & Format(m_tStart.Month, "00") & "-" & Format(m_tStart.Day, "00") & "-" & Format(m_tStart.Hour, "00") & Format(m_tStart.Minute, "00") & Format(m_tStart.Second, "00") & ".txt"
        Else
            ' An explicit Filename is taken relative to Directory and is reused on every open.
            sLogfile = m_sRootDir & "\" & m_sFileName
        End If
        ' AppendText adds to an existing file, so repeated opens with the same name share one
        ' file.
        m_LogFileOut = File.AppendText(sLogfile)
        WriteNextLine("# AP Point Mapper " & g_sAppVersion)
        WriteNextLine("# " & m_sFilenamePrefix & " Log Starting: " & m_tStart.ToString)
        m_LogFileOut.Flush()
        m_WriteMutex = New Mutex(False)
        ' The open flag is set last, so WriteLogFile never sees it as True before the writer
        ' and mutex exist.
        m_bLogFileOpen = True
        Exit Sub

ErrorHandler:
        If (m_bLogFileOpen) Then
            m_bLogFileOpen = False
            On Error Resume Next
            m_LogFileOut.Close()
            m_WriteMutex.Close()
        End If
        MsgBox("Failed to create or write to log file: " & sLogfile)
    End Sub

    ' Closes the log file
    Public Sub CloseLogFile()
        If (Not m_bLogFileOpen) Then Exit Sub
        ' The footer lines are written before the writer is closed.
        WriteNextLine("# " & m_sFilenamePrefix & " Log Stopping: " & Date.Now)
        WriteNextLine("#################################################")
        ' Errors while closing are ignored, and the open flag is still cleared.
        On Error Resume Next
        m_LogFileOut.Close()
        m_bLogFileOpen = False
        m_WriteMutex.Close()
    End Sub

    ' Writes a new line w/ line number
    Private Sub WriteNextLine(sOut As String)
        ' Write failures are ignored, but the line number still advances, so a lost line shows
        ' up as a gap in the numbering.
        Try
            ' Line numbers are zero-padded to seven digits, so 42 is written as 0000042.
            m_LogFileOut.WriteLine(m_nLineNum.ToString.PadLeft(7, "0"c) & " " & sOut)
            m_LogFileOut.Flush()
        Catch ex As Exception
        End Try
        m_nLineNum = m_nLineNum + 1
    End Sub

    ' Writes to the log file (if applicable)
    Public Sub WriteLogFile(nErrorLevel As LogLevel, nErrorNum As Integer, sOriginatingDevice As String, sErrorText As String)
        If (Not m_bLoggingEnabled) Then Exit Sub
        If (m_bLogFileOpen And nErrorLevel >= m_MinimumLoggingErrorLevel) Then
            ' Holding the mutex across formatting and WriteNextLine keeps line numbers in the
            ' same order as lines in the file.
            m_WriteMutex.WaitOne()
            Dim sLogLevel As String = ""
            Dim sLogText As String = ""
            Dim sTime As String
            ' Time is the start time plus stopwatch elapsed time, so entries stay in order
            ' even if the system clock is changed.
            Dim tCurrentTime As Date = m_tStart.Add(m_StopWatch.Elapsed)
            sTime = tCurrentTime.Year.ToString & "-" & tCurrentTime.Month.ToString.PadLeft(2, "0"c) & "-" & tCurrentTime.Day.ToString.PadLeft(2, "0"c) & " " & Format(tCurrentTime.Hour, "00") & ":" & Format(tCurrentTime.Minute, "00") & ":" & Format(tCurrentTime.Second, "00") & "." & Format(tCurrentTime.Millisecond, "000")

            Select Case nErrorLevel
                Case LogLevel.LogDebug
                    sLogLevel = "Debug"
                Case LogLevel.LogError
                    sLogLevel = "Error"
                Case LogLevel.LogFatal
                    sLogLevel = "Fatal"
                Case LogLevel.LogInformational
                    sLogLevel = "Info"
                Case LogLevel.LogSevereError
                    sLogLevel = "Severe"
                Case LogLevel.LogWarning
                    sLogLevel = "Warning"
                Case LogLevel.LogException
                    sLogLevel = "Exception"
                ' Values outside the enum are written as their number, so 9 becomes "9".
                Case Else
                    sLogLevel = Format(nErrorLevel, "0")
            End Select
            ' Fields are right-aligned to fixed widths, and longer values are not cut, so
            ' those rows shift their columns.
            sLogText = sTime.PadLeft(20) & ": " & sLogLevel.PadLeft(10) & ", " & sOriginatingDevice.PadLeft(15) & ", " & Format(nErrorNum, "0").PadLeft(8) & ", " & sErrorText
            WriteNextLine(sLogText)
            m_WriteMutex.ReleaseMutex()
        End If
    End Sub

End Class
