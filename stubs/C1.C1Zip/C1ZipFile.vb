' Stand-in for the C1.C1Zip zip component, which no package registry here serves: only what
' ApLogZipper calls, doing the real work through System.IO.Compression.
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' A new zip archive at the given path; an existing file there is replaced. Close finishes it.
''' </summary>
Public Class C1ZipFile
    Private ReadOnly m_Archive As ZipArchive

    Public ReadOnly Property Entries As ZipFileEntries

    Public Sub New(ByVal fileName As String)
        m_Archive = New ZipArchive(New FileStream(fileName, FileMode.Create), ZipArchiveMode.Create)
        Entries = New ZipFileEntries(m_Archive)
    End Sub

    Public Sub Close()
        m_Archive.Dispose()
    End Sub
End Class

Public Class ZipFileEntries
    Private ReadOnly m_Archive As ZipArchive

    Friend Sub New(ByVal archive As ZipArchive)
        m_Archive = archive
    End Sub

    ''' <summary>
    ''' Adds the file under its own name, the part after the last \ or /.
    ''' </summary>
    Public Sub Add(ByVal fileName As String)
        m_Archive.CreateEntryFromFile(fileName, fileName.Split("\"c, "/"c).Last())
    End Sub
End Class
