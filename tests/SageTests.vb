''' <summary>
''' Checks the import of downloaded statements and payments into an accounts company. The tests read
''' the results back as tab-separated text files with a header line, in the folder that SageCompany
''' returns. Downloaded sets up the shared state: a matched portal account, a company with two
''' suppliers, department numbers by delivery SAN, per-supplier nominal and tax code overrides, and
''' a validated statement download. Import then clicks a menu item with one reply per dialog. Other
''' tests call AccountsImportStatements or AccountsImportPayments directly and call
''' AccountsCloseLink before reading the files.
''' </summary>
Public Class SageTests

    ''' <summary>
    ''' Each supplier row holds an account reference, a name and two empty fields. Putting an EAN in
    ''' the second empty field lets LinkField 2 match it.
    ''' </summary>
    Private Const Suppliers As String = "PEN001" & vbTab & "Penguin Books" & vbTab & vbTab & vbTab
    Private Const Harper As String = "HAR001" & vbTab & "Harper Books" & vbTab & vbTab & vbTab
    ''' <summary>
    ''' Holds the current test's company folder, set by Downloaded or directly, and read by Sage.
    ''' </summary>
    Private Company As String

    ''' <summary>
    ''' A matched account with its statements downloaded and a Sage company with both suppliers.
    ''' </summary>
    Private Sub Downloaded(Optional ByVal statements() As String = Nothing)
        DownloadTests.MatchedAccount(statements)
        Company = SageCompany(Suppliers, Harper)
        ' Department numbers are chosen by delivery SAN: 1234567 gets 11 and any other SAN gets
        ' the default 10.
        Params.SaveValue("SageAccounts", "DeptNumber", "default=10;1234567=11;")
        ' The invoice's supplier gets its own nominal code and no tax code. The credit's supplier
        ' gets no credit nominal code but tax code 2.
        Execute("update tblAccLookup set InvoiceNLCode = '5001', InvTaxCodeNZ = '' where AccountRef = 'PEN001'")
        Execute("update tblAccLookup set CreditNLCode = '', InvTaxCodeNZ = '2' where AccountRef = 'HAR001'")
        Assert.Equal(0, DownloadAndValidateStatements("zttblStatementTrans", True))
    End Sub

    ''' <summary>
    ''' The company's text file as rows of named fields.
    ''' </summary>
    Private Function Sage(ByVal file As String) As List(Of Dictionary(Of String, String))
        ' A missing file means nothing was posted, so an empty list is returned.
        Dim path As String = IO.Path.Combine(Company, file)
        If Not IO.File.Exists(path) Then Return New List(Of Dictionary(Of String, String))
        Dim lines() As String = IO.File.ReadAllLines(path)
        ' The first line names the columns, and each later line is paired with those names by
        ' position. The names must be unique for ToDictionary.
        Dim names() As String = lines(0).Split(ControlChars.Tab)
        Return lines.Skip(1).Select(Function(line) names.Zip(line.Split(ControlChars.Tab), Function(n, v) New KeyValuePair(Of String, String)(n, v)).ToDictionary(Function(p) p.Key, Function(p) p.Value)).ToList()
    End Function

    Private Function Posted(ByVal row As Dictionary(Of String, String)) As String
        ' Joins the fields in a fixed order with spaces, so an empty field shows as a double
        ' space.
        Return String.Join(" ", {"TYPE", "ACCOUNT_REF", "DATE", "INV_REF", "NOMINAL_CODE", "DEPT_NUMBER", "NET_AMOUNT", "TAX_AMOUNT", "TAX_CODE"}.Select(Function(n) row(n)))
    End Function

    Private Function Import(ByVal menuItem As ToolStripMenuItem, ByVal ParamArray replies() As Action(Of Form)) As List(Of String)
        Forms.frmMenu.Show()
        ' Replies are used in the order the dialogs appear, and the menu is closed before the
        ' recorded texts are returned.
        Using dialogs As New Dialogs(replies)
            menuItem.PerformClick()
            Forms.frmMenu.Close()
            Return dialogs.Texts
        End Using
    End Function

    <Fact>
    Sub MatchSuppliersListsTheSuppliersAndWritesTheEanToTheChosenOne()
        UI.Run(Sub()
                   Downloaded()
                   ' With LinkField 1, matching writes the EAN into the chosen supplier's
                   ' ANALYSIS_1.
                   Params.SaveValue("SageAccounts", "LinkField", "1")
                   Forms.frmMenu.Show()
                   Using dialogs As New Dialogs(SageWarning)
                       Forms.frmMenu.mnuSettingsLookup.PerformClick()
                       Dim lookup As frmLookup = Forms.frmLookup
                       ' The supplier column offers each supplier as its reference and name.
                       Dim suppliers As DataTable = CType(lookup.DataGridView1.Columns("Sage Supplier"), DataGridViewComboBoxColumn).DataSource
                       Assert.Equal({"PEN001 - Penguin Books", "HAR001 - Harper Books"}, suppliers.Rows.Cast(Of DataRow).Select(Function(r) r("DisplayName").ToString()))
                       Dim row As DataGridViewRow = lookup.DataGridView1.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("PubEan").Value = "9780009998887")
                       ' As a user picks it: the drop-down's entry, then another row.
                       lookup.DataGridView1.CurrentCell = row.Cells("Sage Supplier")
                       lookup.DataGridView1.BeginEdit(True)
                       CType(lookup.DataGridView1.EditingControl, ComboBox).SelectedIndex = 0
                       ' Moving to another row commits the edit, which fills the account cell from
                       ' the chosen entry.
                       lookup.DataGridView1.CurrentCell = lookup.DataGridView1.Rows(If(row.Index = 0, 1, 0)).Cells("Sage Supplier")
                       Assert.Equal("PEN001", row.Cells("Sage Account").Value)
                       lookup.Close()
                       Forms.frmMenu.Close()
                       ' Exactly one further dialog is expected, whichever of the two texts it
                       ' shows.
                       Assert.Equal({"Registration Failed"}, dialogs.Texts.Select(Function(t) If(t.StartsWith("3rd Party"), "Registration Failed", t)))
                   End Using
                   Assert.Equal("PEN001", Query("select AccountRef from tblAccLookup where PubEan = '9780009998887'")(0)(0))
                   ' The chosen supplier now carries the EAN in ANALYSIS_1, while the other
                   ' supplier's field stays empty.
                   Assert.Equal("9780009998887", Sage("suppliers.txt").First(Function(s) s("ACCOUNT_REF") = "PEN001")("ANALYSIS_1"))
                   Assert.Equal("", Sage("suppliers.txt").First(Function(s) s("ACCOUNT_REF") = "HAR001")("ANALYSIS_1"))
               End Sub)
    End Sub

    <Fact>
    Sub TheLinkFieldMatchesTheEansItHolds()
        UI.Run(Sub()
                   DownloadTests.MatchedAccount()
                   Execute("delete from tblAccLookup")
                   Company = SageCompany(Suppliers, "HAR001" & vbTab & "Harper Books" & vbTab & vbTab & "9780009998887" & vbTab)
                   Params.SaveValue("SageAccounts", "LinkField", "2")
                   Using dialogs As New Dialogs(SageWarning)
                       ' Only the supplier holding the EAN is matched, so the download reports 1.
                       ' The lookup gets HAR001 for that EAN and an empty reference for the other.
                       Assert.Equal(1, DownloadAndValidateStatements("zttblStatementTrans", True))
                   End Using
                   Assert.Equal({"HAR001", ""}, Query("select AccountRef from tblAccLookup order by PubName").Select(Function(r) r(0).ToString()))
               End Sub)
    End Sub

    <Fact>
    Sub ImportStatementsPostsInvoicesAndCreditsOnce()
        UI.Run(Sub()
                   Downloaded()
                   Dim texts As List(Of String) = Import(Forms.frmMenu.mnuStatImport, Dialogs.Press("OK"), SageWarning, Dialogs.Press("OK"))
                   Assert.Equal("2 records imported to accounts", texts(2))
                   ' The invoice is type 6 with net 120 - 20 = 100, nominal 5001, default tax code
                   ' 1 and department 11 from its delivery SAN. The credit is type 7 with its -24
                   ' and -4 posted as 20 and 4, its nominal falling back to 5000, department 10
                   ' and tax code 2. Dates are written as year-month-day.
                   Assert.Equal({"6 PEN001 2026-11-05 INV1001 5001 11 100 20 1", "7 HAR001 2026-11-06 CRN2002 5000 10 20 4 2"}, Sage("transactions.txt").Select(AddressOf Posted))
                   Assert.Empty(Query("select * from zttblStatementTrans"))
                   ' A fresh download of the same lines imports nothing, so each reference is
                   ' posted only once.
                   Assert.Equal(0, DownloadAndValidateStatements("zttblStatementTrans", True))
                   texts = Import(Forms.frmMenu.mnuStatImport, Dialogs.Press("OK"), SageWarning, Dialogs.Press("OK"))
                   Assert.Equal("0 records imported to accounts", texts(2))
                   Assert.Equal(2, Sage("transactions.txt").Count)
               End Sub)
    End Sub

    <Fact>
    Sub ImportPaymentsPostsAndAllocatesThemWithTheBankTransfer()
        UI.Run(Sub()
                   Downloaded()
                   ClearMDBTable("zttblStatementTrans")
                   Params.SaveValue("SageAccounts", "PaymentBatchNLCode", "1210")
                   Assert.Equal(0, DownloadAndValidatePayments("zttblPaymentTrans", True, "31-Dec-2026"))
                   Dim texts As List(Of String) = Import(Forms.frmMenu.mnuPayImport, Dialogs.Press("OK"), SageWarning, Dialogs.Press("OK"))
                   Assert.Equal("2 records imported to accounts", texts(2))
                   Dim transactions As List(Of Dictionary(Of String, String)) = Sage("transactions.txt")
                   ' Each payment is posted gross to 1200 with tax code 9. Then 120 + (-24) = 96
                   ' appears as a pair of type 15 lines: 96 to 1200 and -96 to PaymentBatchNLCode
                   ' 1210.
                   Assert.Equal({"8 PEN001 2026-12-31 BatchPay 1200  120 0 9", "8 HAR001 2026-12-31 BatchPay 1200  -24 0 9", "15  2026-12-31 dd 1200  96  ", "15  2026-12-31 dd 1210  -96  "}, transactions.Skip(2).Select(AddressOf Posted))
                   ' The allocations tie payment 3 to transaction 1 for 120, and payment 4 to
                   ' transaction 2 for -24.
                   Assert.Equal({"3 1 120", "4 2 -24"}, Sage("allocations.txt").Select(Function(a) a("PAYMENT_NUMBER") & " " & a("INVOICE_NUMBER") & " " & a("AMOUNT")))
                   Assert.Empty(Query("select * from zttblPaymentTrans"))
               End Sub)
    End Sub

    <Fact>
    Sub AnUnmatchedRowStopsTheImportWithoutProcessPartial()
        UI.Run(Sub()
                   Downloaded()
                   ' With ProcessPartial set to No, one unmatched row stops the whole import,
                   ' leaving the rows in place and the company without transactions.
                   Params.SaveValue("Accounts", "ProcessPartial", "No")
                   Execute("update tblAccLookup set AccountRef = null where AccountRef = 'HAR001'")
                   Dim texts As List(Of String) = Import(Forms.frmMenu.mnuStatImport, Dialogs.Press("OK"), Dialogs.Press("OK"))
                   Assert.Equal({"This will import the downloaded statements to accounts", "Import failed, see the log for details"}, texts)
                   Assert.Equal(2, Query("select * from zttblStatementTrans").Length)
                   Assert.Empty(Sage("transactions.txt"))
               End Sub)
    End Sub

    <Fact>
    Sub TheImportTakesTheRowsAndReferencesTheSettingsName()
        UI.Run(Sub()
                   ' Builds an invoice line with the given date and reference, and the given
                   ' status in both status fields.
                   Dim row As Func(Of String, String, String, String) = Function(reference, status, day) DownloadTests.Invoice.Replace("05-Nov-2026,INV1001", day & "," & reference).Replace(",A,A,", "," & status & "," & status & ",")
                   ' There are four rows: status A, a 12-character reference with status V, status
                   ' X, and a row dated before the ignore date.
                   Downloaded({row("INV1001", "A", "05-Nov-2026"), row("ABCDEFGHIJ12", "V", "06-Nov-2026"), row("INV1003", "X", "07-Nov-2026"), row("INV1004", "A", "31-Oct-2026")})
                   Params.SaveValue("Accounts", "ImportStatusType", "V")
                   Params.SaveValue("Accounts", "IgnoreRecordsBeforeDate", "01-Nov-2026")
                   Params.SaveValue("SageAccounts", "LongInvRef", "Left")
                   Using dialogs As New Dialogs(SageWarning)
                       ' Only the A and V rows are imported: X is not taken under type V, and the
                       ' older row is skipped.
                       Assert.Equal(2, AccountsImportStatements("zttblStatementTrans"))
                   End Using
                   AccountsCloseLink()
                   ' With LongInvRef set to Left, the long reference keeps its first 8 characters.
                   Assert.Equal({"INV1001", "ABCDEFGH"}, Sage("transactions.txt").Select(Function(t) t("INV_REF")))
               End Sub)
    End Sub

    <Fact>
    Sub CashAccountingPaymentsCarryTheVatAndStayUnallocatedWhenAsked()
        UI.Run(Sub()
                   Downloaded()
                   ClearMDBTable("zttblStatementTrans")
                   Params.SaveValue("SageAccounts", "VatCashAccounting", "Yes")
                   Params.SaveValue("Accounts", "AllocatePayments", "No")
                   DownloadAndValidatePayments("zttblPaymentTrans", True, "31-Dec-2026")
                   Using dialogs As New Dialogs(SageWarning)
                       Assert.Equal(2, AccountsImportPayments("zttblPaymentTrans"))
                   End Using
                   AccountsCloseLink()
                   ' With cash accounting, each payment carries its net, VAT and tax code and
                   ' keeps the credit's sign. With AllocatePayments set to No, no allocations file
                   ' is written.
                   Assert.Equal({"8 PEN001 2026-12-31 BatchPay 1200  100 20 1", "8 HAR001 2026-12-31 BatchPay 1200  -20 -4 2"}, Sage("transactions.txt").Skip(2).Select(AddressOf Posted))
                   Assert.Empty(Sage("allocations.txt"))
               End Sub)
    End Sub

    <Fact>
    Sub AWrongSagePasswordFailsTheImportAndKeepsTheRows()
        UI.Run(Sub()
                   Downloaded()
                   Params.SaveValue("SageAccounts", "Password", "wrong")
                   Using dialogs As New Dialogs(Dialogs.Press("OK"))
                       ' A logon failure returns -1 with one message, and the statement rows are
                       ' kept.
                       Assert.Equal(-1, AccountsImportStatements("zttblStatementTrans"))
                       Assert.StartsWith("Failed to logon to accounts package", Assert.Single(dialogs.Texts))
                   End Using
                   AccountsCloseLink()
                   Assert.Equal(2, Query("select * from zttblStatementTrans").Length)
               End Sub)
    End Sub

End Class
