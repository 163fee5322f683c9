''' <summary>
''' The main window, an MDI container whose menus reach every job. Menus that need a configuration
''' database stay disabled until one is open.
''' </summary>
Public Class frmMenu

    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ShowDatabase()
    End Sub

    Private Sub frmMenu_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' The accounts link is closed on exit only when a configuration is open.
        If AppOpened Then AccountsCloseLink()
    End Sub

    ''' <summary>
    ''' The title is Config/CompanyName, or the configuration file's name when that is blank.
    ''' </summary>
    Private Sub ShowDatabase()
        Me.Text = PACKAGE_DISPLAYNAME
        ' The menus below need an open configuration database, so they follow AppOpened each time
        ' the window is refreshed.
        If AppOpened Then Me.Text = h2anz(init.Params.Item("Config/CompanyName"), DBName())
        mnuFileCompact.Enabled = AppOpened
        mnuFileSaveLog.Enabled = AppOpened
        mnuFileClearLog.Enabled = AppOpened
        mnuStatements.Enabled = AppOpened
        mnuPayments.Enabled = AppOpened
        mnuSettings.Enabled = AppOpened
    End Sub

    ''' <summary>
    ''' Asks the Messages/ text OK or Cancel.
    ''' </summary>
    Private Function Confirmed(ByVal pstrMessage As String) As Boolean
        ' The text comes from the open configuration under Messages/. This is why the menus that
        ' call it are enabled only while one is open.
        Return MsgBox(init.Params.Item("Messages/" & pstrMessage), MsgBoxStyle.OkCancel + MsgBoxStyle.Question, PACKAGE_DISPLAYNAME) = MsgBoxResult.Ok
    End Function

    ''' <summary>
    ''' Runs an import with the progress form shown, then closes the accounts link and tells the
    ''' user how it ended.
    ''' </summary>
    Private Sub ImportToAccounts(ByVal pboolPayments As Boolean)
        Dim lngResult As Long
        ' The progress form is shown modeless and owned by this window. The import then runs on
        ' the same thread until it returns.
        frmProgress.Show(Me)
        If pboolPayments Then
            ' These table names must be the same ones the download menus fill.
            lngResult = AccountsImportPayments("zttblPaymentTrans")
        Else
            lngResult = AccountsImportStatements("zttblStatementTrans")
        End If
        frmProgress.Close()
        ' The link is closed after every import, so the next import connects afresh.
        AccountsCloseLink()
        ' A negative result is the failure signal from either import, even when some records were
        ' posted before it.
        If lngResult < 0 Then
            MsgBox("Import failed, see the log for details", MsgBoxStyle.Exclamation, PACKAGE_DISPLAYNAME)
        Else
            MsgBox(lngResult & " records imported to accounts", MsgBoxStyle.Information, PACKAGE_DISPLAYNAME)
        End If
    End Sub

    Private Sub mnuFileOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileOpen.Click
        OpenFileDialog1.InitialDirectory = strDefaultFilePath
        If OpenFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            ' The link belongs to the configuration being closed, so it is closed before AppClose
            ' and before the new file is opened.
            If AppOpened Then AccountsCloseLink()
            AppClose()
            ' The program's own path code splits paths at backslashes.
            AppOpen(OpenFileDialog1.FileName.Replace(IO.Path.DirectorySeparatorChar, "\"c))
            ShowDatabase()
        End If
    End Sub

    Private Sub mnuFileCompact_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileCompact.Click
        If Confirmed("ConfirmCompact") Then CompactMDB()
    End Sub

    Private Sub mnuFileSaveLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileSaveLog.Click
        SaveFileDialog1.InitialDirectory = strDefaultFilePath
        If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then SaveLog(SaveFileDialog1.FileName)
    End Sub

    Private Sub mnuFileClearLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileClearLog.Click
        ClearLog()
    End Sub

    Private Sub mnuFileExit_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuFileExit.Click
        Close()
    End Sub

    Private Sub mnuStatDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStatDownload.Click
        If Confirmed("ConfirmStatDownload") Then DownloadAndValidateStatements("zttblStatementTrans")
    End Sub

    Private Sub mnuStatImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStatImport.Click
        If Confirmed("ConfirmStatImport") Then ImportToAccounts(False)
    End Sub

    Private Sub mnuStatAbort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuStatAbort.Click
        If Confirmed("ConfirmStatAbort") Then ClearMDBTable("zttblStatementTrans")
    End Sub

    Private Sub mnuPayDownload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPayDownload.Click
        Dim strPayDate As String = ""
        If Not Confirmed("ConfirmPayDownload") Then Exit Sub
        If init.Params.Item("BatchDetails/PayDatePrompt") = "True" Then
            ' The end-of-month date is offered as the default. Cancel or an empty answer gives "",
            ' which stops the download.
            strPayDate = InputBox("Download payments due by", PACKAGE_DISPLAYNAME, EOMDate())
            If IsBlank(strPayDate) Then Exit Sub
        End If
        ' When the prompt is off, an empty date is passed.
        DownloadAndValidatePayments("zttblPaymentTrans", False, strPayDate)
    End Sub

    Private Sub mnuPayImport_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPayImport.Click
        If Confirmed("ConfirmPayImport") Then ImportToAccounts(True)
    End Sub

    Private Sub mnuPayAbort_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuPayAbort.Click
        If Confirmed("ConfirmPayAbort") Then ClearMDBTable("zttblPaymentTrans")
    End Sub

    Private Sub mnuSettingsConfig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSettingsConfig.Click
        Using frm As New frmConfig
            frm.ShowDialog(Me)
        End Using
        ' The title and menus are refreshed because the dialog may have changed the company name
        ' or the open configuration.
        ShowDatabase()
    End Sub

    Private Sub mnuSettingsWizard_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSettingsWizard.Click
        Using frm As New frmWizard
            frm.ShowDialog(Me)
        End Using
        ShowDatabase()
    End Sub

    Private Sub mnuSettingsLookup_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuSettingsLookup.Click
        ' The window is an MDI child from the start, as its Load makes it (Mono reloads a window
        ' whose MDI parent changes while it loads).
        frmLookup.MdiParent = Me
        ' The default instance is used, so choosing the menu again shows the window already open
        ' rather than a second one.
        frmLookup.Show()
    End Sub

End Class
