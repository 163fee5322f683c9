<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenu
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileOpen = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileCompact = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileSaveLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileClearLog = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFileExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatements = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatDownload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuStatAbort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPayments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPayDownload = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPayImport = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPayAbort = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsConfig = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsWizard = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsLookup = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuStatements, Me.mnuPayments, Me.mnuSettings})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(784, 24)
        Me.MenuStrip1.TabIndex = 0
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFileOpen, Me.mnuFileCompact, Me.mnuFileSaveLog, Me.mnuFileClearLog, Me.mnuFileExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Text = "&File"
        '
        'mnuFileOpen
        '
        Me.mnuFileOpen.Name = "mnuFileOpen"
        Me.mnuFileOpen.Text = "&Open..."
        '
        'mnuFileCompact
        '
        Me.mnuFileCompact.Name = "mnuFileCompact"
        Me.mnuFileCompact.Text = "&Compact database"
        '
        'mnuFileSaveLog
        '
        Me.mnuFileSaveLog.Name = "mnuFileSaveLog"
        Me.mnuFileSaveLog.Text = "&Save log..."
        '
        'mnuFileClearLog
        '
        Me.mnuFileClearLog.Name = "mnuFileClearLog"
        Me.mnuFileClearLog.Text = "C&lear log"
        '
        'mnuFileExit
        '
        Me.mnuFileExit.Name = "mnuFileExit"
        Me.mnuFileExit.Text = "E&xit"
        '
        'mnuStatements
        '
        Me.mnuStatements.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStatDownload, Me.mnuStatImport, Me.mnuStatAbort})
        Me.mnuStatements.Name = "mnuStatements"
        Me.mnuStatements.Text = "&Statements"
        '
        'mnuStatDownload
        '
        Me.mnuStatDownload.Name = "mnuStatDownload"
        Me.mnuStatDownload.Text = "&Download"
        '
        'mnuStatImport
        '
        Me.mnuStatImport.Name = "mnuStatImport"
        Me.mnuStatImport.Text = "&Import"
        '
        'mnuStatAbort
        '
        Me.mnuStatAbort.Name = "mnuStatAbort"
        Me.mnuStatAbort.Text = "&Abort"
        '
        'mnuPayments
        '
        Me.mnuPayments.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPayDownload, Me.mnuPayImport, Me.mnuPayAbort})
        Me.mnuPayments.Name = "mnuPayments"
        Me.mnuPayments.Text = "&Payments"
        '
        'mnuPayDownload
        '
        Me.mnuPayDownload.Name = "mnuPayDownload"
        Me.mnuPayDownload.Text = "&Download"
        '
        'mnuPayImport
        '
        Me.mnuPayImport.Name = "mnuPayImport"
        Me.mnuPayImport.Text = "&Import"
        '
        'mnuPayAbort
        '
        Me.mnuPayAbort.Name = "mnuPayAbort"
        Me.mnuPayAbort.Text = "&Abort"
        '
        'mnuSettings
        '
        Me.mnuSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSettingsConfig, Me.mnuSettingsWizard, Me.mnuSettingsLookup})
        Me.mnuSettings.Name = "mnuSettings"
        Me.mnuSettings.Text = "S&ettings"
        '
        'mnuSettingsConfig
        '
        Me.mnuSettingsConfig.Name = "mnuSettingsConfig"
        Me.mnuSettingsConfig.Text = "&Configuration"
        '
        'mnuSettingsWizard
        '
        Me.mnuSettingsWizard.Name = "mnuSettingsWizard"
        Me.mnuSettingsWizard.Text = "Configuration &Wizard"
        '
        'mnuSettingsLookup
        '
        Me.mnuSettingsLookup.Name = "mnuSettingsLookup"
        Me.mnuSettingsLookup.Text = "&Match Suppliers"
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.Filter = "Configuration databases (*.mdb)|*.mdb|All files (*.*)|*.*"
        Me.OpenFileDialog1.Title = "Open configuration database"
        '
        'SaveFileDialog1
        '
        Me.SaveFileDialog1.Filter = "Text files (*.txt)|*.txt|All files (*.*)|*.*"
        Me.SaveFileDialog1.Title = "Save log"
        '
        'frmMenu
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(784, 561)
        Me.Controls.Add(Me.MenuStrip1)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "frmMenu"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Batch Integration Software"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileCompact As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileSaveLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileClearLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFileExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatements As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatDownload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStatAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPayments As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPayDownload As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPayImport As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPayAbort As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettingsConfig As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettingsWizard As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettingsLookup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
End Class
