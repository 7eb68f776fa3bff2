''' <summary>
''' A hidden form that reads command-line switches and opens the setup dialog of the telescope
''' driver, the focuser driver, or both, then closes itself. Load first parses every argument and
''' stops at any unknown one, then creates each requested driver by late-bound COM creation and
''' shows a message if creation fails.
''' </summary>
Public Class Form1

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Visible = False

        Dim bDoTele As Boolean = False
        Dim bDoFoc As Boolean = False
        Dim bBadOption As Boolean = False

        ' Switches are case-insensitive, and each unknown argument shows the usage box once; for
        ' example, "-F -x" sets bDoFoc and then shows usage for "-x".
        For Each sOpt As String In My.Application.CommandLineArgs
            Select Case sOpt.ToLower()
                Case "-f"
                    bDoFoc = True
                Case "-t"
                    bDoTele = True
                Case Else
                    ' Command() gives the whole command line, not only the bad switch.
                    MsgBox("APSetup: Bad option: '" & Command() & "'" & vbCrLf & _
                           "    Options:" & vbCrLf & _
                           "        'APSetup -t' (without quotes) to setup Telescope settings" & vbCrLf & _
                           "        'APSetup -f' (without quotes) to setup Focuser settings", _
                           MsgBoxStyle.MsgBoxSetForeground)
                    bBadOption = True
            End Select
        Next

        If bBadOption Then
            ' One bad option skips both dialogs, even when valid switches were also given.
            GoTo Done
        End If

        ' command-line syntax: If neither '-t' or '-f' is given, default to '-t' (Telescope)
        If bDoTele Or Not bDoFoc Then
            Dim o As Object = Nothing
            ' A driver that is not registered throws here, and o stays Nothing.
            Try
                o = CreateObject("AstroPhysicsV2.Telescope")
            Catch ex As Exception
            End Try

            If o Is Nothing Then
                MsgBox("Unable to create Astro-Physics Telescope instance!", MsgBoxStyle.MsgBoxSetForeground)
            Else
                ' SetupDialog is resolved at run time through late binding on Object.
                o.SetupDialog()
                o = Nothing
            End If
        End If

        ' With both switches, the telescope dialog runs first and the focuser dialog after it.
        If bDoFoc Then
            Dim o As Object = Nothing
            Try
                o = CreateObject("AstroPhysicsV2.Focuser")
            Catch ex As Exception
            End Try

            If o Is Nothing Then
                MsgBox("Unable to create Astro-Physics Focuser instance!", MsgBoxStyle.MsgBoxSetForeground)
            Else
                o.SetupDialog()
                o = Nothing
            End If
        End If
Done:
        Me.Close()
    End Sub
End Class
