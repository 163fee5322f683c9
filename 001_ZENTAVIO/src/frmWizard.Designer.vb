<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmWizard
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmWizard))
        Me.ZentavioImage = New System.Windows.Forms.PictureBox()
        Me.lblPageHeader = New System.Windows.Forms.Label()
        Me.lblPageTrailer = New System.Windows.Forms.Label()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdFinish = New System.Windows.Forms.Button()
        Me.cmdNext = New System.Windows.Forms.Button()
        Me.lblParamName0 = New System.Windows.Forms.Label()
        Me.ParamValue0 = New System.Windows.Forms.TextBox()
        Me.cmdBuild0 = New System.Windows.Forms.Button()
        Me.lblParamDesc0 = New System.Windows.Forms.Label()
        Me.ParamGroup0 = New System.Windows.Forms.TextBox()
        Me.ParamString0 = New System.Windows.Forms.TextBox()
        Me.ParamString1 = New System.Windows.Forms.TextBox()
        Me.ParamGroup1 = New System.Windows.Forms.TextBox()
        Me.lblParamDesc1 = New System.Windows.Forms.Label()
        Me.cmdBuild1 = New System.Windows.Forms.Button()
        Me.ParamValue1 = New System.Windows.Forms.TextBox()
        Me.lblParamName1 = New System.Windows.Forms.Label()
        Me.ParamString2 = New System.Windows.Forms.TextBox()
        Me.ParamGroup2 = New System.Windows.Forms.TextBox()
        Me.lblParamDesc2 = New System.Windows.Forms.Label()
        Me.cmdBuild2 = New System.Windows.Forms.Button()
        Me.ParamValue2 = New System.Windows.Forms.TextBox()
        Me.lblParamName2 = New System.Windows.Forms.Label()
        CType(Me.ZentavioImage, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ZentavioImage
        '
        Me.ZentavioImage.Image = CType(resources.GetObject("ZentavioImage.Image"), System.Drawing.Image)
        Me.ZentavioImage.Location = New System.Drawing.Point(97, 91)
        Me.ZentavioImage.Name = "ZentavioImage"
        Me.ZentavioImage.Size = New System.Drawing.Size(306, 201)
        Me.ZentavioImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ZentavioImage.TabIndex = 0
        Me.ZentavioImage.TabStop = False
        '
        'lblPageHeader
        '
        Me.lblPageHeader.Location = New System.Drawing.Point(14, 9)
        Me.lblPageHeader.Name = "lblPageHeader"
        Me.lblPageHeader.Size = New System.Drawing.Size(436, 61)
        Me.lblPageHeader.TabIndex = 1
        Me.lblPageHeader.Text = "Label1"
        '
        'lblPageTrailer
        '
        Me.lblPageTrailer.Location = New System.Drawing.Point(14, 348)
        Me.lblPageTrailer.Name = "lblPageTrailer"
        Me.lblPageTrailer.Size = New System.Drawing.Size(436, 57)
        Me.lblPageTrailer.TabIndex = 2
        Me.lblPageTrailer.Text = "Label1"
        '
        'cmdBack
        '
        Me.cmdBack.Location = New System.Drawing.Point(192, 408)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(75, 23)
        Me.cmdBack.TabIndex = 3
        Me.cmdBack.Text = "Back"
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdFinish
        '
        Me.cmdFinish.Location = New System.Drawing.Point(366, 408)
        Me.cmdFinish.Name = "cmdFinish"
        Me.cmdFinish.Size = New System.Drawing.Size(75, 23)
        Me.cmdFinish.TabIndex = 4
        Me.cmdFinish.Text = "Finish"
        Me.cmdFinish.UseVisualStyleBackColor = True
        '
        'cmdNext
        '
        Me.cmdNext.Location = New System.Drawing.Point(273, 408)
        Me.cmdNext.Name = "cmdNext"
        Me.cmdNext.Size = New System.Drawing.Size(75, 23)
        Me.cmdNext.TabIndex = 5
        Me.cmdNext.Text = "Next"
        Me.cmdNext.UseVisualStyleBackColor = True
        '
        'lblParamName0
        '
        Me.lblParamName0.Location = New System.Drawing.Point(24, 77)
        Me.lblParamName0.Name = "lblParamName0"
        Me.lblParamName0.Size = New System.Drawing.Size(189, 22)
        Me.lblParamName0.TabIndex = 6
        Me.lblParamName0.Text = "Label1"
        '
        'ParamValue0
        '
        Me.ParamValue0.Location = New System.Drawing.Point(233, 77)
        Me.ParamValue0.Name = "ParamValue0"
        Me.ParamValue0.Size = New System.Drawing.Size(188, 20)
        Me.ParamValue0.TabIndex = 7
        '
        'cmdBuild0
        '
        Me.cmdBuild0.Location = New System.Drawing.Point(427, 76)
        Me.cmdBuild0.Name = "cmdBuild0"
        Me.cmdBuild0.Size = New System.Drawing.Size(32, 23)
        Me.cmdBuild0.TabIndex = 8
        Me.cmdBuild0.Text = "..."
        Me.cmdBuild0.UseVisualStyleBackColor = True
        '
        'lblParamDesc0
        '
        Me.lblParamDesc0.Location = New System.Drawing.Point(24, 99)
        Me.lblParamDesc0.Name = "lblParamDesc0"
        Me.lblParamDesc0.Size = New System.Drawing.Size(397, 52)
        Me.lblParamDesc0.TabIndex = 9
        Me.lblParamDesc0.Text = "Label1"
        '
        'ParamGroup0
        '
        Me.ParamGroup0.Location = New System.Drawing.Point(427, 105)
        Me.ParamGroup0.Name = "ParamGroup0"
        Me.ParamGroup0.Size = New System.Drawing.Size(51, 20)
        Me.ParamGroup0.TabIndex = 10
        '
        'ParamString0
        '
        Me.ParamString0.Location = New System.Drawing.Point(427, 131)
        Me.ParamString0.Name = "ParamString0"
        Me.ParamString0.Size = New System.Drawing.Size(51, 20)
        Me.ParamString0.TabIndex = 11
        '
        'ParamString1
        '
        Me.ParamString1.Location = New System.Drawing.Point(427, 212)
        Me.ParamString1.Name = "ParamString1"
        Me.ParamString1.Size = New System.Drawing.Size(51, 20)
        Me.ParamString1.TabIndex = 17
        '
        'ParamGroup1
        '
        Me.ParamGroup1.Location = New System.Drawing.Point(427, 186)
        Me.ParamGroup1.Name = "ParamGroup1"
        Me.ParamGroup1.Size = New System.Drawing.Size(51, 20)
        Me.ParamGroup1.TabIndex = 16
        '
        'lblParamDesc1
        '
        Me.lblParamDesc1.Location = New System.Drawing.Point(24, 180)
        Me.lblParamDesc1.Name = "lblParamDesc1"
        Me.lblParamDesc1.Size = New System.Drawing.Size(397, 52)
        Me.lblParamDesc1.TabIndex = 15
        Me.lblParamDesc1.Text = "Label1"
        '
        'cmdBuild1
        '
        Me.cmdBuild1.Location = New System.Drawing.Point(427, 157)
        Me.cmdBuild1.Name = "cmdBuild1"
        Me.cmdBuild1.Size = New System.Drawing.Size(32, 23)
        Me.cmdBuild1.TabIndex = 14
        Me.cmdBuild1.Text = "..."
        Me.cmdBuild1.UseVisualStyleBackColor = True
        '
        'ParamValue1
        '
        Me.ParamValue1.Location = New System.Drawing.Point(233, 158)
        Me.ParamValue1.Name = "ParamValue1"
        Me.ParamValue1.Size = New System.Drawing.Size(188, 20)
        Me.ParamValue1.TabIndex = 13
        '
        'lblParamName1
        '
        Me.lblParamName1.Location = New System.Drawing.Point(24, 158)
        Me.lblParamName1.Name = "lblParamName1"
        Me.lblParamName1.Size = New System.Drawing.Size(189, 22)
        Me.lblParamName1.TabIndex = 12
        Me.lblParamName1.Text = "Label1"
        '
        'ParamString2
        '
        Me.ParamString2.Location = New System.Drawing.Point(427, 298)
        Me.ParamString2.Name = "ParamString2"
        Me.ParamString2.Size = New System.Drawing.Size(51, 20)
        Me.ParamString2.TabIndex = 23
        '
        'ParamGroup2
        '
        Me.ParamGroup2.Location = New System.Drawing.Point(427, 272)
        Me.ParamGroup2.Name = "ParamGroup2"
        Me.ParamGroup2.Size = New System.Drawing.Size(51, 20)
        Me.ParamGroup2.TabIndex = 22
        '
        'lblParamDesc2
        '
        Me.lblParamDesc2.Location = New System.Drawing.Point(24, 266)
        Me.lblParamDesc2.Name = "lblParamDesc2"
        Me.lblParamDesc2.Size = New System.Drawing.Size(397, 52)
        Me.lblParamDesc2.TabIndex = 21
        Me.lblParamDesc2.Text = "Label1"
        '
        'cmdBuild2
        '
        Me.cmdBuild2.Location = New System.Drawing.Point(427, 243)
        Me.cmdBuild2.Name = "cmdBuild2"
        Me.cmdBuild2.Size = New System.Drawing.Size(32, 23)
        Me.cmdBuild2.TabIndex = 20
        Me.cmdBuild2.Text = "..."
        Me.cmdBuild2.UseVisualStyleBackColor = True
        '
        'ParamValue2
        '
        Me.ParamValue2.Location = New System.Drawing.Point(233, 244)
        Me.ParamValue2.Name = "ParamValue2"
        Me.ParamValue2.Size = New System.Drawing.Size(188, 20)
        Me.ParamValue2.TabIndex = 19
        '
        'lblParamName2
        '
        Me.lblParamName2.Location = New System.Drawing.Point(24, 244)
        Me.lblParamName2.Name = "lblParamName2"
        Me.lblParamName2.Size = New System.Drawing.Size(189, 22)
        Me.lblParamName2.TabIndex = 18
        Me.lblParamName2.Text = "Label1"
        '
        'frmWizard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(505, 451)
        Me.Controls.Add(Me.ParamString2)
        Me.Controls.Add(Me.ParamGroup2)
        Me.Controls.Add(Me.lblParamDesc2)
        Me.Controls.Add(Me.cmdBuild2)
        Me.Controls.Add(Me.ParamValue2)
        Me.Controls.Add(Me.lblParamName2)
        Me.Controls.Add(Me.ParamString1)
        Me.Controls.Add(Me.ParamGroup1)
        Me.Controls.Add(Me.lblParamDesc1)
        Me.Controls.Add(Me.cmdBuild1)
        Me.Controls.Add(Me.ParamValue1)
        Me.Controls.Add(Me.lblParamName1)
        Me.Controls.Add(Me.ParamString0)
        Me.Controls.Add(Me.ParamGroup0)
        Me.Controls.Add(Me.lblParamDesc0)
        Me.Controls.Add(Me.cmdBuild0)
        Me.Controls.Add(Me.ParamValue0)
        Me.Controls.Add(Me.lblParamName0)
        Me.Controls.Add(Me.cmdNext)
        Me.Controls.Add(Me.cmdFinish)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.lblPageTrailer)
        Me.Controls.Add(Me.lblPageHeader)
        Me.Controls.Add(Me.ZentavioImage)
        Me.Name = "frmWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configuration Wizard"
        CType(Me.ZentavioImage, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ZentavioImage As System.Windows.Forms.PictureBox
    Friend WithEvents lblPageHeader As System.Windows.Forms.Label
    Friend WithEvents lblPageTrailer As System.Windows.Forms.Label
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdFinish As System.Windows.Forms.Button
    Friend WithEvents cmdNext As System.Windows.Forms.Button
    Friend WithEvents lblParamName0 As System.Windows.Forms.Label
    Friend WithEvents ParamValue0 As System.Windows.Forms.TextBox
    Friend WithEvents cmdBuild0 As System.Windows.Forms.Button
    Friend WithEvents lblParamDesc0 As System.Windows.Forms.Label
    Friend WithEvents ParamGroup0 As System.Windows.Forms.TextBox
    Friend WithEvents ParamString0 As System.Windows.Forms.TextBox
    Friend WithEvents ParamString1 As System.Windows.Forms.TextBox
    Friend WithEvents ParamGroup1 As System.Windows.Forms.TextBox
    Friend WithEvents lblParamDesc1 As System.Windows.Forms.Label
    Friend WithEvents cmdBuild1 As System.Windows.Forms.Button
    Friend WithEvents ParamValue1 As System.Windows.Forms.TextBox
    Friend WithEvents lblParamName1 As System.Windows.Forms.Label
    Friend WithEvents ParamString2 As System.Windows.Forms.TextBox
    Friend WithEvents ParamGroup2 As System.Windows.Forms.TextBox
    Friend WithEvents lblParamDesc2 As System.Windows.Forms.Label
    Friend WithEvents cmdBuild2 As System.Windows.Forms.Button
    Friend WithEvents ParamValue2 As System.Windows.Forms.TextBox
    Friend WithEvents lblParamName2 As System.Windows.Forms.Label
End Class
