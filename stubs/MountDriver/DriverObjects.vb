' Stand-in for the mount's ASCOM driver objects, COM servers for a device that are not rebuilt:
' each class carries the driver's ProgId and the one member APSetup calls, SetupDialog, which
' shows a modal dialog naming the driver setup it stands for.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

<ProgId("AstroPhysicsV2.Telescope")>
Public Class Telescope
    Public Sub SetupDialog()
        MessageBox.Show("Stand-in for the mount driver's Telescope setup dialog.", "Telescope Setup")
    End Sub
End Class

<ProgId("AstroPhysicsV2.Focuser")>
Public Class Focuser
    Public Sub SetupDialog()
        MessageBox.Show("Stand-in for the mount driver's Focuser setup dialog.", "Focuser Setup")
    End Sub
End Class
