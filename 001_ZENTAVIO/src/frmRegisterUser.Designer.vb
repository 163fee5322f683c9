<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRegisterUser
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
        Me.txtLicenceNo = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmdContinue = New System.Windows.Forms.Button()
        Me.cmdExit = New System.Windows.Forms.Button()
        Me.cmdRegister = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtRegisteredUser = New System.Windows.Forms.TextBox()
        Me.txtLicenceInfo = New System.Windows.Forms.TextBox()
        Me.txtRegisterInfo = New System.Windows.Forms.TextBox()
        Me.txtExpires = New System.Windows.Forms.TextBox()
        Me.txtDeviceID = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtLicenceNo
        '
        Me.txtLicenceNo.BackColor = System.Drawing.SystemColors.Control
        Me.txtLicenceNo.Location = New System.Drawing.Point(262, 335)
        Me.txtLicenceNo.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtLicenceNo.Name = "txtLicenceNo"
        Me.txtLicenceNo.Size = New System.Drawing.Size(474, 31)
        Me.txtLicenceNo.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(56, 341)
        Me.Label2.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(132, 25)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Licence No.:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cmdContinue
        '
        Me.cmdContinue.Location = New System.Drawing.Point(78, 446)
        Me.cmdContinue.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.cmdContinue.Name = "cmdContinue"
        Me.cmdContinue.Size = New System.Drawing.Size(171, 44)
        Me.cmdContinue.TabIndex = 5
        Me.cmdContinue.Text = "Continue"
        Me.cmdContinue.UseVisualStyleBackColor = True
        '
        'cmdExit
        '
        Me.cmdExit.Location = New System.Drawing.Point(568, 446)
        Me.cmdExit.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.cmdExit.Name = "cmdExit"
        Me.cmdExit.Size = New System.Drawing.Size(170, 44)
        Me.cmdExit.TabIndex = 6
        Me.cmdExit.Text = "Exit"
        Me.cmdExit.UseVisualStyleBackColor = True
        '
        'cmdRegister
        '
        Me.cmdRegister.Location = New System.Drawing.Point(326, 446)
        Me.cmdRegister.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.cmdRegister.Name = "cmdRegister"
        Me.cmdRegister.Size = New System.Drawing.Size(176, 44)
        Me.cmdRegister.TabIndex = 7
        Me.cmdRegister.Text = "Register"
        Me.cmdRegister.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(28, 298)
        Me.Label1.Margin = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(173, 25)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Registered User:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'txtRegisteredUser
        '
        Me.txtRegisteredUser.BackColor = System.Drawing.SystemColors.Control
        Me.txtRegisteredUser.Enabled = False
        Me.txtRegisteredUser.Location = New System.Drawing.Point(264, 292)
        Me.txtRegisteredUser.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtRegisteredUser.Name = "txtRegisteredUser"
        Me.txtRegisteredUser.Size = New System.Drawing.Size(474, 31)
        Me.txtRegisteredUser.TabIndex = 8
        '
        'txtLicenceInfo
        '
        Me.txtLicenceInfo.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.txtLicenceInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLicenceInfo.Location = New System.Drawing.Point(30, 23)
        Me.txtLicenceInfo.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtLicenceInfo.Multiline = True
        Me.txtLicenceInfo.Name = "txtLicenceInfo"
        Me.txtLicenceInfo.Size = New System.Drawing.Size(818, 98)
        Me.txtLicenceInfo.TabIndex = 11
        '
        'txtRegisterInfo
        '
        Me.txtRegisterInfo.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.txtRegisterInfo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtRegisterInfo.Location = New System.Drawing.Point(30, 133)
        Me.txtRegisterInfo.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtRegisterInfo.Multiline = True
        Me.txtRegisterInfo.Name = "txtRegisterInfo"
        Me.txtRegisterInfo.Size = New System.Drawing.Size(818, 98)
        Me.txtRegisterInfo.TabIndex = 12
        '
        'txtExpires
        '
        Me.txtExpires.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.txtExpires.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtExpires.Location = New System.Drawing.Point(26, 385)
        Me.txtExpires.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.txtExpires.Multiline = True
        Me.txtExpires.Name = "txtExpires"
        Me.txtExpires.Size = New System.Drawing.Size(818, 44)
        Me.txtExpires.TabIndex = 13
        Me.txtExpires.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtDeviceID
        '
        Me.txtDeviceID.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.txtDeviceID.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtDeviceID.Location = New System.Drawing.Point(27, 243)
        Me.txtDeviceID.Margin = New System.Windows.Forms.Padding(6)
        Me.txtDeviceID.Multiline = True
        Me.txtDeviceID.Name = "txtDeviceID"
        Me.txtDeviceID.Size = New System.Drawing.Size(818, 37)
        Me.txtDeviceID.TabIndex = 14
        '
        'frmRegisterUser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.ClientSize = New System.Drawing.Size(873, 510)
        Me.ControlBox = False
        Me.Controls.Add(Me.txtDeviceID)
        Me.Controls.Add(Me.txtExpires)
        Me.Controls.Add(Me.txtRegisterInfo)
        Me.Controls.Add(Me.txtLicenceInfo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtRegisteredUser)
        Me.Controls.Add(Me.cmdRegister)
        Me.Controls.Add(Me.cmdExit)
        Me.Controls.Add(Me.cmdContinue)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtLicenceNo)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Name = "frmRegisterUser"
        Me.Text = "frmRegisterUser"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLicenceNo As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cmdContinue As System.Windows.Forms.Button
    Friend WithEvents cmdExit As System.Windows.Forms.Button
    Friend WithEvents cmdRegister As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtRegisteredUser As System.Windows.Forms.TextBox
    Friend WithEvents txtLicenceInfo As System.Windows.Forms.TextBox
    Friend WithEvents txtRegisterInfo As System.Windows.Forms.TextBox
    Friend WithEvents txtExpires As System.Windows.Forms.TextBox
    Friend WithEvents txtDeviceID As System.Windows.Forms.TextBox
End Class
