''' <summary>
''' Drives the main menu window and the settings forms as a user would, by clicking menu items on
''' the default form instances. Dialogs is given one reply per expected modal window, in the order
''' the windows appear, and it records each window's text. The assertions on dialogs.Texts therefore
''' check both which prompts were shown and their order. The tests set up the database through
''' OpenNewDatabase or DownloadTests.MatchedAccount and read results back from the tables and
''' Params. One test instead starts the program as a child process and checks its output and exit
''' code.
''' </summary>
Public Class MainWindowTests

    <Fact>
    Sub ProgramStartOpensTheMainWindowOnTheCommandLineDatabase()
        Dim database As String = NewDatabase()
        ' The company name is stored before the program starts, so the child's main window title
        ' can show it.
        Execute("insert into tblParams values ('Config', 'CompanyName', 'Acme Books Ltd')")
        ' The whole Open=path argument is quoted so that it reaches the child as one argument. The
        ' "Main returned" line and exit code 0 show that the program closed normally.
        Dim result As Tuple(Of Integer, String) = Child.Start("main", """Open=" & Backslashed(database) & """")
        Assert.Contains("Main window: Acme Books Ltd | database open: True", result.Item2)
        Assert.Contains("Main returned", result.Item2)
        Assert.Equal(0, result.Item1)
    End Sub

    <Fact>
    Sub MenusWaitForADatabaseAndTheTitleNamesIt()
        UI.Run(Sub()
                   ' AppClose runs first so that no database is open. The title is then the
                   ' product name and all four database menus are disabled.
                   AppClose()
                   Dim menu As frmMenu = Forms.frmMenu
                   menu.Show()
                   Assert.Equal("Batch Integration Software", menu.Text)
                   ' Or evaluates all four flags, so the check fails if any one of them is
                   ' enabled.
                   Assert.False(menu.mnuStatements.Enabled Or menu.mnuPayments.Enabled Or menu.mnuSettings.Enabled Or menu.mnuFileCompact.Enabled)
                   menu.OpenFileDialog1.FileName = NewDatabase()
                   ' Pressing Open accepts the file name set above. Afterwards gstrMDBPath holds
                   ' that path with backslashes, the title changes and the menus become enabled.
                   Using dialogs As New Dialogs(Dialogs.Press("Open"))
                       menu.mnuFileOpen.PerformClick()
                   End Using
                   Assert.Equal(Backslashed(Database), gstrMDBPath)
                   Assert.Equal("Books", menu.Text)
                   Assert.True(menu.mnuStatements.Enabled And menu.mnuPayments.Enabled And menu.mnuSettings.Enabled And menu.mnuFileCompact.Enabled)
                   menu.Close()
               End Sub)
    End Sub

    <Fact>
    Sub CancelOnAConfirmationDoesNothing()
        UI.Run(Sub()
                   DownloadTests.MatchedAccount()
                   ' Both tables are filled first and LogLevel is raised to 2, so any job that ran
                   ' despite Cancel would show up as changed rows or new log lines.
                   Params.SaveValue("Config", "LogLevel", "2")
                   DownloadAndValidateStatements("zttblStatementTrans", True)
                   DownloadAndValidatePayments("zttblPaymentTrans", True)
                   Dim menu As frmMenu = Forms.frmMenu
                   menu.Show()
                   Dim items() As ToolStripMenuItem = {menu.mnuStatDownload, menu.mnuStatImport, menu.mnuStatAbort, menu.mnuPayDownload, menu.mnuPayImport, menu.mnuPayAbort, menu.mnuFileCompact}
                   ' One Cancel is queued per item, because each of the seven menu items shows
                   ' exactly one confirmation, whose text comes from its Messages/Confirm
                   ' parameter.
                   Using dialogs As New Dialogs(items.Select(Function(i) Dialogs.Press("Cancel")).ToArray())
                       For Each item As ToolStripMenuItem In items
                           item.PerformClick()
                       Next
                       Assert.Equal({"ConfirmStatDownload", "ConfirmStatImport", "ConfirmStatAbort", "ConfirmPayDownload", "ConfirmPayImport", "ConfirmPayAbort", "ConfirmCompact"}.Select(Function(m) Params.Item("Messages/" & m)), dialogs.Texts)
                   End Using
                   menu.Close()
                   Assert.Equal(2, Query("select * from zttblStatementTrans").Length)
                   Assert.Equal(2, Query("select * from zttblPaymentTrans").Length)
                   Assert.Empty(Query("select * from tblLog where LogText like '%Statement Import%' or LogText like '%compact%' or LogText like '%cancelled%'"))
               End Sub)
    End Sub

    <Fact>
    Sub EachMenuItemRunsItsJob()
        UI.Run(Sub()
                   DownloadTests.MatchedAccount()
                   Params.SaveValue("Config", "LogLevel", "2")
                   ' With PayDatePrompt on, the payments download asks for a date in a form. The
                   ' payDate reply types into that form's first TextBox and then presses OK.
                   Params.SaveValue("BatchDetails", "PayDatePrompt", "Yes")
                   Dim menu As frmMenu = Forms.frmMenu
                   menu.Show()
                   Dim payDate As Action(Of Form) = Sub(frm)
                                                        frm.Controls.OfType(Of TextBox)().First().Text = "30-Nov-2026"
                                                        Dialogs.Press("OK")(frm)
                                                    End Sub
                   ' Replies are used in order: three confirmations, then the pay date form. A
                   ' successful download or abort shows nothing after its confirmation, so four
                   ' texts are recorded in all.
                   Using dialogs As New Dialogs(Dialogs.Press("OK"), Dialogs.Press("OK"), Dialogs.Press("OK"), payDate)
                       menu.mnuStatDownload.PerformClick()
                       Assert.Equal(2, Query("select * from zttblStatementTrans").Length)
                       menu.mnuStatAbort.PerformClick()
                       Assert.Empty(Query("select * from zttblStatementTrans"))
                       menu.mnuPayDownload.PerformClick()
                       ' The prompted date leaves only the invoice row, and that date becomes its
                       ' PayDate.
                       Assert.Equal("30-Nov-2026", Assert.Single(Query("select PayDate from zttblPaymentTrans"))(0))
                       Assert.Equal({"ConfirmStatDownload", "ConfirmStatAbort", "ConfirmPayDownload"}.Select(Function(m) Params.Item("Messages/" & m)).Concat({"Batch Integration Software"}), dialogs.Texts)
                   End Using
                   menu.SaveFileDialog1.FileName = Path.Combine(Folder, "log.txt")
                   ' Pay abort and compact are each confirmed with OK. The save-log dialog is
                   ' accepted with Save, which writes the log to the file name set above.
                   Using dialogs As New Dialogs(Dialogs.Press("OK"), Dialogs.Press("OK"), Dialogs.Press("Save"))
                       menu.mnuPayAbort.PerformClick()
                       menu.mnuFileCompact.PerformClick()
                       menu.mnuFileSaveLog.PerformClick()
                       Assert.Equal(3, dialogs.Texts.Count)
                   End Using
                   Assert.Empty(Query("select * from zttblPaymentTrans"))
                   ' At LogLevel 2, compact's start line reaches the saved log file.
                   Assert.Contains(File.ReadAllLines(Path.Combine(Folder, "log.txt")), Function(line) line.EndsWith("(16.1) Database compact started"))
                   menu.mnuFileClearLog.PerformClick()
                   ' Clearing the log leaves only the line that records it was cleared.
                   Assert.Equal({"(16.1) Log file cleared"}, Query("select LogText from tblLog").Select(Function(r) r(0).ToString()))
                   menu.mnuFileExit.PerformClick()
                   ' Exit disposes the menu form rather than just hiding it.
                   Assert.True(menu.IsDisposed)
               End Sub)
    End Sub

    <Fact>
    Sub TheWizardStepsThroughItsPagesAndRefusesBadValues()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Dim seen As New List(Of String)
                   ' The walk reply runs the whole wizard while it is shown modally. It records
                   ' the state of each page into seen so the expected values can be compared after
                   ' the wizard closes.
                   Dim walk As Action(Of Form) = Sub(frm)
                                                     Dim wizard As frmWizard = frm
                                                     ' Joins the three parameter name labels, so an empty
                                                     ' slot adds nothing to the result.
                                                     Dim slots As Func(Of String) = Function() wizard.lblParamName0.Text & wizard.lblParamName1.Text & wizard.lblParamName2.Text
                                                     ' The first page shows the image with Back disabled.
                                                     ' The next page shows only CompanyName, and the one
                                                     ' after that shows SAN, User and Password, with the
                                                     ' third box masked by an asterisk.
                                                     seen.Add(wizard.ZentavioImage.Visible & " " & wizard.cmdBack.Enabled)
                                                     wizard.cmdNext.PerformClick()
                                                     seen.Add(wizard.lblParamName0.Text)
                                                     wizard.cmdNext.PerformClick()
                                                     seen.Add(slots() & wizard.ParamValue2.PasswordChar)
                                                     wizard.cmdBack.PerformClick()
                                                     ' Going back to the single-parameter page hides the
                                                     ' second value box again.
                                                     seen.Add(wizard.lblParamName0.Text & wizard.ParamValue1.Visible)
                                                     ' Seven more Next clicks reach the page with the
                                                     ' three tax code slots.
                                                     For page As Integer = 2 To 8
                                                         wizard.cmdNext.PerformClick()
                                                     Next
                                                     seen.Add(slots())
                                                     wizard.ParamValue0.Text = "abc"
                                                     ' Validation rejects "abc" as not numeric, shows a
                                                     ' message and puts 1 in the box.
                                                     wizard.ParamValue_Validate(0)
                                                     seen.Add(wizard.ParamValue0.Text)
                                                     ' Three Backs reach the page whose first slot takes
                                                     ' a date. An impossible day is refused there, so
                                                     ' IgnoreRecordsBeforeDate stays empty.
                                                     wizard.cmdBack.PerformClick()
                                                     wizard.cmdBack.PerformClick()
                                                     wizard.cmdBack.PerformClick()
                                                     wizard.ParamValue0.Text = "31-Feb-2026"
                                                     wizard.ParamValue_Validate(0)
                                                     ' One more Back reaches the status type, which
                                                     ' accepts only V or A: X is refused and A is stored.
                                                     wizard.cmdBack.PerformClick()
                                                     wizard.ParamValue0.Text = "X"
                                                     wizard.ParamValue_Validate(0)
                                                     wizard.ParamValue0.Text = "A"
                                                     wizard.ParamValue_Validate(0)
                                                     wizard.cmdFinish.PerformClick()
                                                 End Sub
                   Forms.frmMenu.Show()
                   ' The wizard's own caption is the first recorded text, followed by one OK for
                   ' each refused value.
                   Using dialogs As New Dialogs(walk, Dialogs.Press("OK"), Dialogs.Press("OK"), Dialogs.Press("OK"))
                       Forms.frmMenu.mnuSettingsWizard.PerformClick()
                       Assert.Equal({"Configuration Wizard", "Value entered is incorrect - Please enter a numeric value", "Value entered is incorrect - Please enter a valid date",
                                     "Paramater is not one of the allowable values, please correct to one of the following: V,A"}, dialogs.Texts)
                   End Using
                   Forms.frmMenu.Close()
                   Assert.Equal({"True False", "CompanyName:", "SAN:User:Password:*", "CompanyName:False", "InvoiceTaxCodeNZ:InvoiceTaxCodeZ:PaymentTaxCode:", "1"}, seen)
                   Assert.Equal("A", Params.Item("Accounts/ImportStatusType"))
                   Assert.Equal("", Params.Item("Accounts/IgnoreRecordsBeforeDate"))
               End Sub)
    End Sub

    <Fact>
    Sub TheConfigurationFormSavesAValueAndRefusesASupportChange()
        UI.Run(Sub()
                   OpenNewDatabase()
                   Dim linkTypeReadOnly As Boolean
                   Dim edit As Action(Of Form) = Sub(frm)
                                                     Dim config As frmConfig = frm
                                                     ' Finds a grid row by the group and name in its
                                                     ' first two cells and returns that row's value cell.
                                                     Dim cell As Func(Of String, DataGridViewCell) = Function(name) config.grdParams.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells(0).Value & "/" & r.Cells(1).Value = name).Cells(config.colValue.Index)
                                                     cell("Config/CompanyName").Value = "Acme"
                                                     ' LinkType is read-only. Setting its value anyway
                                                     ' brings the system support message, and the stored
                                                     ' value is kept.
                                                     linkTypeReadOnly = cell("Accounts/LinkType").ReadOnly
                                                     cell("Accounts/LinkType").Value = "Other"
                                                     ' LogLevel 7 is outside 1 to 4 and is refused.
                                                     ' TimeoutConnect 1000 brings a warning that is
                                                     ' answered Cancel, so the default 150000 stays.
                                                     cell("Config/LogLevel").Value = "7"
                                                     cell("BatchDetails/TimeoutConnect").Value = "1000"
                                                     config.cmdClose.PerformClick()
                                                 End Sub
                   Forms.frmMenu.Show()
                   Using dialogs As New Dialogs(edit, Dialogs.Press("OK"), Dialogs.Press("OK"), Dialogs.Press("Cancel"))
                       Forms.frmMenu.mnuSettingsConfig.PerformClick()
                       Assert.Equal({"Configuration", "This setting can only be changed by system support", "Paramater is not one of the allowable values, please correct to one of the following: 1,2,3,4",
                                     "Too short a value will result in timeout errors"}, dialogs.Texts)
                   End Using
                   ' The saved company name becomes the menu title.
                   Assert.Equal("Acme", Forms.frmMenu.Text)
                   Forms.frmMenu.Close()
                   Assert.True(linkTypeReadOnly)
                   Assert.Equal({"Acme", "Sage", "1", "150000"}, {"Config/CompanyName", "Accounts/LinkType", "Config/LogLevel", "BatchDetails/TimeoutConnect"}.Select(Function(n) Params.Item(n)))
               End Sub)
    End Sub

End Class
