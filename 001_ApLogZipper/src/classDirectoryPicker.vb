Option Explicit On
Imports System.Runtime.InteropServices 'Needed for API calls

Public Class classDirectoryPicker


    '-- Declare the functions we need to use the Folder Browse dialog
    Private Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lParam As String) As Integer
    Private Declare Function SHBrowseForFolder Lib "shell32" (ByRef lpbi As BrowseInfo) As Integer
    ''' <summary>
    ''' VBByRefStr lets the native call write into the string, so the caller must pass a buffer
    ''' that is already long enough.
    ''' </summary>
    Private Declare Function SHGetPathFromIDList Lib "shell32" (ByVal pidList As Integer, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpBuffer As String) As Integer
    Private Declare Function lstrcat Lib "kernel32" Alias "lstrcatA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString1 As String, <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpString2 As String) As Integer
    '-- Constants we need too
    Private Const CSIDL_NETWORK = &H12
    Private Const CSIDL_PRINTERS = &H4
    Private Const BIF_DONTGOBELOWDOMAIN = 2
    Private Const BIF_RETURNONLYFSDIRS = 1
    Private Const BIF_STATUSTEXT = &H4
    Private Const BIF_RETURNFSANCESTORS = &H8
    Private Const BIF_EDITBOX = &H10
    Private Const BIF_VALIDATE = &H20 '  insist on valid result (or CANCEL)
    Private Const BIF_NEWDIALOGSTYLE = &H40
    ''' <summary>
    ''' The two flags are separate bits, so the sum &amp;H40 + &amp;H10 = &amp;H50 equals
    ''' combining them with Or.
    ''' </summary>
    Private Const BIF_USENEWUI = BIF_NEWDIALOGSTYLE + BIF_EDITBOX
    Private Const BIF_BROWSEINCLUDEURLS = &H80
    Private Const BIF_UAHINT = &H100
    Private Const BIF_NONEWFOLDERBUTTON = &H200
    Private Const BIF_BROWSEFORCOMPUTER = &H1000
    Private Const BIF_BROWSEFORPRINTER = &H2000
    Private Const BIF_BROWSEINCLUDEFILES = &H4000
    Private Const BIF_SHAREABLE = &H8000
    Private Const MAX_PATH As Short = 1000
    Private Const WM_USER As Short = 1024
    Private Const BFFM_INITIALIZED As Short = 1
    Private Const BFFM_SELCHANGED As Short = 2
    ''' <summary>
    ''' These are the ANSI message codes, 1024 + 100 = 1124 and 1024 + 102 = 1126, to match
    ''' SendMessageA.
    ''' </summary>
    Private Const BFFM_SETSTATUSTEXT As Integer = (WM_USER + 100)
    Private Const BFFM_SETSELECTION As Integer = (WM_USER + 102)

    '-- A UDT to store the folder information that we need.
    Private Structure BrowseInfo
        ''' <summary>
        ''' Field order and types must match the native BROWSEINFO layout, so fields cannot be
        ''' reordered or retyped.
        ''' </summary>
        Public hWndOwner As Integer
        Public pIDLRoot As Integer
        Public pszDisplayName As Integer
        Public lpszTitle As String
        Public ulFlags As Integer
        ''' <summary>
        ''' Marshaled as a function pointer, so the delegate instance must stay referenced for
        ''' as long as the dialog is open.
        ''' </summary>
        Public lpfnCallback As SubClassProcDelegate
        Public lParam As Integer
        Public iImage As Integer
    End Structure

    ''' <summary>
    ''' Read when the dialog sends BFFM_INITIALIZED, so it must be set before the dialog opens.
    ''' </summary>
    Dim m_CurrentDirectory As String

    '-- Callback for the folder browser dialog
    Private Function BrowseCallbackProc(ByVal hWnd As Integer, _
    ByVal uMsg As Integer, ByVal lp As Integer, _
    ByVal pData As Integer) As Integer
        ' Errors are swallowed here so that none escapes from this callback into the dialog's
        ' native code.
        On Error Resume Next
        Dim RetVal As Integer
        Select Case uMsg
            ' A wParam of 1 tells the dialog that lParam is a path string rather than an item
            ' ID list.
            Case BFFM_INITIALIZED
                '-- If a folder's pre-selected we must tell the
                '-- dialog box to select it with the BFFM_SETSELECTION message
                SendMessage(hWnd, BFFM_SETSELECTION, 1, m_CurrentDirectory)
            ' Items with no file-system path make SHGetPathFromIDList fail, and then the
            ' status text is left as it was.
            Case BFFM_SELCHANGED
                '-- Indicates the selection has changed
                '-- Set up a temporary variable to hold the currently selected path
                Dim s_Temp As String
                '-- Make the temp variable long enough to hold the path.
                s_Temp = Space(MAX_PATH)
                '-- Get the path from the ID
                RetVal = SHGetPathFromIDList(lp, s_Temp)
                '-- Make sure we have something to work with
                If RetVal = 1 Then
                    '-- Show the current selected folder in the dialog's status area
                    SendMessage(hWnd, BFFM_SETSTATUSTEXT, 0, s_Temp)
                End If
        End Select

        ' The dialog expects zero back from the callback for these messages.
        Return (0)
    End Function

    Private Function GetAddressofFunction(ByRef add As SubClassProcDelegate) As SubClassProcDelegate
        Return add
    End Function

    ''' <summary>
    ''' Parameters follow the browse callback order: window, message, message data, then
    ''' application data.
    ''' </summary>
    Delegate Function SubClassProcDelegate(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
End Class
