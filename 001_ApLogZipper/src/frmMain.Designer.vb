<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.chkShowFullName = New System.Windows.Forms.CheckBox()
        Me.chkAscomLogFiles = New System.Windows.Forms.CheckBox()
        Me.chkApccLogFils = New System.Windows.Forms.CheckBox()
        Me.chkAppmLogFiles = New System.Windows.Forms.CheckBox()
        Me.chkAppmPNTFiles = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.nudDays = New System.Windows.Forms.NumericUpDown()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnZipFiles = New System.Windows.Forms.Button()
        Me.lvwFileList = New System.Windows.Forms.ListView()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        CType(Me.nudDays, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkShowFullName
        '
        Me.chkShowFullName.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkShowFullName.AutoSize = True
        Me.chkShowFullName.Location = New System.Drawing.Point(12, 408)
        Me.chkShowFullName.Name = "chkShowFullName"
        Me.chkShowFullName.Size = New System.Drawing.Size(117, 17)
        Me.chkShowFullName.TabIndex = 20
        Me.chkShowFullName.Text = "Show Full Filename"
        Me.chkShowFullName.UseVisualStyleBackColor = True
        '
        'chkAscomLogFiles
        '
        Me.chkAscomLogFiles.Checked = True
        Me.chkAscomLogFiles.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAscomLogFiles.Location = New System.Drawing.Point(350, 21)
        Me.chkAscomLogFiles.Name = "chkAscomLogFiles"
        Me.chkAscomLogFiles.Size = New System.Drawing.Size(221, 17)
        Me.chkAscomLogFiles.TabIndex = 19
        Me.chkAscomLogFiles.Text = "ASCOM Log Files"
        Me.chkAscomLogFiles.UseVisualStyleBackColor = True
        '
        'chkApccLogFils
        '
        Me.chkApccLogFils.Location = New System.Drawing.Point(626, 9)
        Me.chkApccLogFils.Name = "chkApccLogFils"
        Me.chkApccLogFils.Size = New System.Drawing.Size(221, 17)
        Me.chkApccLogFils.TabIndex = 18
        Me.chkApccLogFils.Text = "APCC Log Files"
        Me.chkApccLogFils.UseVisualStyleBackColor = True
        Me.chkApccLogFils.Visible = False
        '
        'chkAppmLogFiles
        '
        Me.chkAppmLogFiles.Location = New System.Drawing.Point(626, 21)
        Me.chkAppmLogFiles.Name = "chkAppmLogFiles"
        Me.chkAppmLogFiles.Size = New System.Drawing.Size(203, 17)
        Me.chkAppmLogFiles.TabIndex = 17
        Me.chkAppmLogFiles.Text = "APPM Log Files"
        Me.chkAppmLogFiles.UseVisualStyleBackColor = True
        Me.chkAppmLogFiles.Visible = False
        '
        'chkAppmPNTFiles
        '
        Me.chkAppmPNTFiles.Location = New System.Drawing.Point(524, 12)
        Me.chkAppmPNTFiles.Name = "chkAppmPNTFiles"
        Me.chkAppmPNTFiles.Size = New System.Drawing.Size(207, 17)
        Me.chkAppmPNTFiles.TabIndex = 16
        Me.chkAppmPNTFiles.Text = "APPM PNT Files"
        Me.chkAppmPNTFiles.UseVisualStyleBackColor = True
        Me.chkAppmPNTFiles.Visible = False
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(168, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 28)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Zip logs from this many previous days:"
        '
        'nudDays
        '
        Me.nudDays.Location = New System.Drawing.Point(277, 18)
        Me.nudDays.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.nudDays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudDays.Name = "nudDays"
        Me.nudDays.Size = New System.Drawing.Size(56, 20)
        Me.nudDays.TabIndex = 14
        Me.nudDays.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nudDays.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(763, 410)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 13
        Me.btnClose.Text = "&Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnZipFiles
        '
        Me.btnZipFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnZipFiles.Location = New System.Drawing.Point(682, 410)
        Me.btnZipFiles.Name = "btnZipFiles"
        Me.btnZipFiles.Size = New System.Drawing.Size(75, 23)
        Me.btnZipFiles.TabIndex = 12
        Me.btnZipFiles.Text = "&Zip Files"
        Me.btnZipFiles.UseVisualStyleBackColor = True
        '
        'lvwFileList
        '
        Me.lvwFileList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvwFileList.Location = New System.Drawing.Point(12, 44)
        Me.lvwFileList.Name = "lvwFileList"
        Me.lvwFileList.Size = New System.Drawing.Size(826, 355)
        Me.lvwFileList.TabIndex = 11
        Me.lvwFileList.UseCompatibleStateImageBehavior = False
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(12, 18)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(135, 20)
        Me.txtName.TabIndex = 21
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 2)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(121, 13)
        Me.Label2.TabIndex = 22
        Me.Label2.Text = "Please enter your name:"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Blue
        Me.Label3.Location = New System.Drawing.Point(465, 402)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(211, 41)
        Me.Label3.TabIndex = 23
        Me.Label3.Text = "NOTE: If needed E-mail Zip file to driverlogs@mountvendor.example and/or support@mountvendor.example"
        '
        'Label4
        '
        Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 428)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(199, 13)
        Me.Label4.TabIndex = 24
        Me.Label4.Text = "(Double-click a file to open it in Notepad)"
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(850, 445)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnZipFiles)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.nudDays)
        Me.Controls.Add(Me.chkShowFullName)
        Me.Controls.Add(Me.chkAscomLogFiles)
        Me.Controls.Add(Me.chkApccLogFils)
        Me.Controls.Add(Me.chkAppmLogFiles)
        Me.Controls.Add(Me.chkAppmPNTFiles)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lvwFileList)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "IxleRel V2 ASCOM Driver Log Zipper"
        CType(Me.nudDays, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents chkShowFullName As CheckBox
    Friend WithEvents chkAscomLogFiles As CheckBox
    Friend WithEvents chkApccLogFils As CheckBox
    Friend WithEvents chkAppmLogFiles As CheckBox
    Friend WithEvents chkAppmPNTFiles As CheckBox
    Friend WithEvents Label1 As Label
    Friend WithEvents nudDays As NumericUpDown
    Friend WithEvents Timer1 As Timer
    Friend WithEvents btnClose As Button
    Friend WithEvents btnZipFiles As Button
    Friend WithEvents lvwFileList As ListView
    Friend WithEvents txtName As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label4 As Label
End Class
