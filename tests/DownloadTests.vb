''' <summary>
''' Exercises the statement and payment downloads from the portal into the work tables
''' zttblStatementTrans and zttblPaymentTrans. Each test builds a fresh database through
''' MatchedAccount, which registers a portal account serving fixed CSV lines and maps both publisher
''' EANs in tblAccLookup. It then varies one input and checks the return code: 0 when every row
''' validates, 1 when a supplier is still unmatched, and -1 when the run fails. A True second
''' argument runs without any dialog, and Dialogs queues the presses for the runs that do show them.
''' </summary>
Public Class DownloadTests

    ''' <summary>
    ''' The fields the tests rely on are these: the first is the account SAN, the fifth is the
    ''' publisher EAN matched against tblAccLookup, and the seventh is the delivery SAN. Then come
    ''' the date and reference, four amounts, and the two A status codes.
    ''' </summary>
    Public Const Invoice As String = "1234567,5012345678900,Bookshop Ltd,7654321,9780001112223,Penguin Books,1234567,5012345678900,05-Nov-2026,INV1001,INV,05-Dec-2026,GBP,120.00,20.00,120.00,20.00,A,A,INV1001"
    ''' <summary>
    ''' The publisher name is quoted because it holds a comma, and the download keeps it as one
    ''' field. That is why the row's later fields still line up, with delivery SAN 7777777 and value
    ''' -24.
    ''' </summary>
    Public Const Credit As String = "1234567,5012345678900,Bookshop Ltd,7650000,9780009998887,""Harper Books, UK"",7777777,5012345678901,06-Nov-2026,CRN2002,CRN,06-Dec-2026,GBP,-24.00,-4.00,-24.00,-4.00,A,A,CRN2002"
    ''' <summary>
    ''' These are payment lines for the same two references. None of them carries the account SAN,
    ''' which the payments download takes from the portal account instead (BsSan 1234567).
    ''' </summary>
    Public Const InvoicePaid As String = "7654321,9780001112223,Penguin Books,05-Nov-2026,INV1001,GBP,INV,30-Nov-2026,120.00,20.00,0.00,0.00,120.00"
    Public Const CreditPaid As String = "7650000,9780009998887,Harper Books,06-Nov-2026,CRN2002,GBP,CRN,15-Dec-2026,-24.00,-4.00,0.00,0.00,-24.00"

    ''' <summary>
    ''' A new database whose Batch account has the invoice and credit, both suppliers matched.
    ''' </summary>
    Shared Sub MatchedAccount(Optional ByVal statements() As String = Nothing)
        OpenNewDatabase()
        ' The payment lines stay the same whatever statements are passed, so tests that vary the
        ' statements still have two payments to download.
        PortalAccount("1234567", "pw", If(statements, {Invoice, Credit}), {InvoicePaid, CreditPaid})
        ' Mapping both publisher EANs to an account reference is what lets validation return 0.
        ' Deleting one mapping makes it return 1.
        Execute("insert into tblAccLookup (PubEan, PubName, AccountRef) values ('9780001112223', 'Penguin Books', 'PEN001'), ('9780009998887', 'Harper Books', 'HAR001')")
    End Sub

    <Fact>
    Sub StatementsDownloadFillsTheTableAndValidates()
        UI.Run(Sub()
                   MatchedAccount()
                   Assert.Equal(0, DownloadAndValidateStatements("zttblStatementTrans", True))
                   Dim rows() As DataRow = Query("select * from zttblStatementTrans order by ID")
                   Assert.Equal({"INV1001", "CRN2002"}, rows.Select(Function(r) r("TransactionNo").ToString()))
                   Assert.Equal(-24.0, rows(1)("OriginalValue"))
                   Assert.Equal("7777777", rows(1)("DeliverySan"))
                   ' The log line carries the number of rows downloaded, 2 here.
                   Assert.Single(Query("select * from tblLog where LogText = '(16.1) 2 statement records downloaded from Batch'"))
                   ' The download must leave no text file behind in the test folder.
                   Assert.Empty(Directory.GetFiles(Folder, "*.txt"))
               End Sub)
    End Sub

    <Fact>
    Sub ASupplierNotYetMatchedGivesOne()
        UI.Run(Sub()
                   MatchedAccount()
                   Execute("delete from tblAccLookup where PubEan = '9780009998887'")
                   Assert.Equal(1, DownloadAndValidateStatements("zttblStatementTrans", True))
                   ' The unmatched publisher is still recorded, under the full quoted name taken
                   ' from the credit line.
                   Assert.Equal("Harper Books, UK", LookupPubEan("9780009998887"))
               End Sub)
    End Sub

    <Fact>
    Sub RowsForAnotherSanGiveTwo()
        UI.Run(Sub()
                   ' Only the credit's leading account SAN is changed, so one of the two rows
                   ' belongs to another account.
                   MatchedAccount({Invoice, Credit.Replace("1234567,5012345678900,Bookshop", "9999999,5012345678900,Bookshop")})
                   Assert.Equal(-1, DownloadAndValidateStatements("zttblStatementTrans", True))
                   ' Running ValidateDownload again on the same table reports 2 for the row with
                   ' the other SAN.
                   Assert.Equal(2, ValidateDownload("zttblStatementTrans"))
               End Sub)
    End Sub

    <Fact>
    Sub AWrongPasswordFailsWithTheServersText()
        UI.Run(Sub()
                   MatchedAccount()
                   ' This run is not silent, so the server's refusal text comes up first and the
                   ' general failure message second. Both are answered OK, and nothing is written
                   ' to the table.
                   Params.SaveValue("BatchDetails", "Password", "wrong")
                   Using dialogs As New Dialogs(Dialogs.Press("OK"), Dialogs.Press("OK"))
                       Assert.Equal(-1, DownloadAndValidateStatements("zttblStatementTrans"))
                       Assert.Equal({"Download failed: Invalid login details", "Failed to download statements"}, dialogs.Texts)
                   End Using
                   Assert.Empty(Query("select * from zttblStatementTrans"))
               End Sub)
    End Sub

    <Fact>
    Sub ASilentRunKeepsTheRowsOfAnUnfinishedRun()
        UI.Run(Sub()
                   MatchedAccount({Invoice})
                   ' The first silent run leaves one row in the table. The second run, with two
                   ' lines on offer, is refused and logs the cancellation, and the table keeps its
                   ' single row.
                   DownloadAndValidateStatements("zttblStatementTrans", True)
                   PortalAccount("1234567", "pw", {Invoice, Credit})
                   Assert.Equal(-1, DownloadAndValidateStatements("zttblStatementTrans", True))
                   Assert.Single(Query("select * from zttblStatementTrans"))
                   Assert.Single(Query("select * from tblLog where LogText like '%Statement download cancelled as previous run not complete'"))
               End Sub)
    End Sub

    <Fact>
    Sub ARowWithABlankAmountFailsTheDownload()
        UI.Run(Sub()
                   ' Blanks the invoice's second tax amount. Only the last amount pair is followed
                   ' by ",A", so the first pair is left as it is.
                   MatchedAccount({Invoice.Replace("120.00,20.00,A", "120.00,,A")})
                   Assert.Equal(-1, DownloadAndValidateStatements("zttblStatementTrans", True))
                   ' Repeats the check for payments, with the paid line's tax amount blanked.
                   PortalAccount("1234567", "pw", {}, {InvoicePaid.Replace("20.00,0.00", ",0.00")})
                   Assert.Equal(-1, DownloadAndValidatePayments("zttblPaymentTrans", True))
               End Sub)
    End Sub

    <Fact>
    Sub ASilentRunShowsNoDialogWhenThePortalCannotBeReached()
        UI.Run(Sub()
                   MatchedAccount()
                   ' Points the base URL at a port nothing listens on. A silent run of either
                   ' download must then return -1 without raising any dialog.
                   Params.SaveValue("BatchDetails", "BaseUrl", "http://127.0.0.1:1/portal?")
                   Using dialogs As New Dialogs()
                       Assert.Equal(-1, DownloadAndValidateStatements("zttblStatementTrans", True))
                       Assert.Equal(-1, DownloadAndValidatePayments("zttblPaymentTrans", True))
                       Assert.Empty(dialogs.Texts)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Sub PaymentsDownloadTakesThePayDateFromTheFile()
        UI.Run(Sub()
                   MatchedAccount()
                   Assert.Equal(0, DownloadAndValidatePayments("zttblPaymentTrans", True))
                   ' Without a pay date, each row gets today's date as dd-MMM-yyyy. The invariant
                   ' culture keeps the month names in English.
                   Dim today As String = Date.Today.ToString("dd-MMM-yyyy", Globalization.CultureInfo.InvariantCulture)
                   Assert.Equal({today, today}, Query("select PayDate from zttblPaymentTrans").Select(Function(r) r(0).ToString()))
                   ClearMDBTable("zttblPaymentTrans")
                   ' Passing the invoice's paid date leaves only the invoice row, with 120 paid
                   ' and the account SAN as BsSan.
                   Assert.Equal(0, DownloadAndValidatePayments("zttblPaymentTrans", True, "30-Nov-2026"))
                   Dim rows() As DataRow = Query("select * from zttblPaymentTrans")
                   Assert.Equal("30-Nov-2026", Assert.Single(rows)("PayDate"))
                   Assert.Equal(120.0, rows(0)("PaidAmount"))
                   Assert.Equal("1234567", rows(0)("BsSan"))
               End Sub)
    End Sub

End Class
