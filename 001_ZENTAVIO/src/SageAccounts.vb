''' <summary>
''' The Sage side of AccountsLink. One SageLink, connected through Sage Data Objects (late bound),
''' is kept between calls until SageAccountsCloseLink; every rule comes from the parameters that
''' init.AppOpen defines.
''' </summary>
Module SageAccounts

    ' Sage Data Objects transaction types
    Private Const sdoPI As Integer = 6      ' purchase invoice
    Private Const sdoPC As Integer = 7      ' purchase credit
    Private Const sdoPP As Integer = 8      ' purchase payment
    Private Const sdoJD As Integer = 15     ' journal, here the bank transfer

    ''' <summary>
    ''' The one link every Sage call here shares. SageAccountsOpenLink creates it when first needed,
    ''' and SageAccountsCloseLink releases it. Nothing means no link is held.
    ''' </summary>
    Private mSageLink As SageLink

    Public Function SageAccountsOpenLink() As Boolean
        ' A held link is reused while it reports Connected. Otherwise a new SageLink is made, so a
        ' dropped connection is retried on the next call. The public methods below exit, or return
        ' -1, when this gives False.
        If mSageLink Is Nothing OrElse Not mSageLink.Connected Then mSageLink = New SageLink
        Return mSageLink.Connected
    End Function

    Public Sub SageAccountsCloseLink()
        ' After this, the next SageAccountsOpenLink builds a new link. A second call finds Nothing
        ' and does nothing.
        If mSageLink IsNot Nothing Then mSageLink.Dispose()
        mSageLink = Nothing
    End Sub

    Public Sub SageBuildSupplierTable(ByRef dt As DataTable)
        ' If the link cannot be opened, dt is left as it was and nothing is logged.
        If Not SageAccountsOpenLink() Then Exit Sub
        Dim oSupplier As Object = mSageLink.Workspace.CreateObject("PurchaseRecord")
        If oSupplier.MoveFirst() Then
            Do
                ' Each supplier record adds two cells: the bare account reference and the shown
                ' text. For example, ACCOUNT_REF "ABC01" with NAME "Books Ltd" adds ("ABC01",
                ' "ABC01 - Books Ltd"). dt must already have at least these two columns.
                dt.Rows.Add(FieldText(oSupplier, "ACCOUNT_REF"), FieldText(oSupplier, "ACCOUNT_REF") & " - " & FieldText(oSupplier, "NAME"))
            Loop While oSupplier.MoveNext()
        End If
        ' Rows are appended to whatever dt already held, so the logged count includes those rows
        ' too.
        OutputToLog(dt.Rows.Count & " suppliers read from accounts", 3)
    End Sub

    ''' <summary>
    ''' With SageAccounts/LinkField 0 there is no link field and nothing is written.
    ''' </summary>
    Public Sub SageAccountsUpdateSupplierLink(ByVal pstrPubEan As String, ByVal pstrOldCode As String, ByVal pstrNewCode As String)
        Dim strField As String = LinkField()
        If strField = "" OrElse Not SageAccountsOpenLink() Then Exit Sub
        Dim oSupplier As Object = mSageLink.Workspace.CreateObject("PurchaseRecord")
        ' The old supplier is cleared before the new one is written. So when both codes are the
        ' same, the supplier ends up holding the EAN rather than a blank. A blank or unknown code
        ' skips its half, and the log line is still written.
        If FindSupplier(oSupplier, pstrOldCode) Then SetField(oSupplier, strField, "")
        If FindSupplier(oSupplier, pstrNewCode) Then SetField(oSupplier, strField, pstrPubEan)
        OutputToLog("Supplier link for " & pstrPubEan & " moved from " & pstrOldCode & " to " & pstrNewCode, 2)
    End Sub

    ''' <summary>
    ''' Matches every EAN that a supplier's link field holds to that supplier in tblAccLookup.
    ''' </summary>
    Public Sub SageAccountsRefreshLookup()
        Dim strField As String = LinkField()
        If strField = "" OrElse Not SageAccountsOpenLink() Then Exit Sub
        Dim oSupplier As Object = mSageLink.Workspace.CreateObject("PurchaseRecord")
        Dim cmd As New OleDb.OleDbCommand
        OpenMDB()
        cmd.Connection = cnnMDB
        ' OleDb matches "?" markers by position, not name. The parameters must therefore be added
        ' in this order: AccountRef first, then PubEan. Only rows already in tblAccLookup change,
        ' since no row is inserted for an EAN it lacks.
        cmd.CommandText = "update tblAccLookup set AccountRef = ? where PubEan = ?"
        If oSupplier.MoveFirst() Then
            Do
                ' The whole field text is used as one EAN. If two suppliers hold the same EAN, the
                ' one read later is the one left in the table.
                If Not IsBlank(FieldText(oSupplier, strField)) Then
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@AccountRef", FieldText(oSupplier, "ACCOUNT_REF"))
                    cmd.Parameters.AddWithValue("@PubEan", FieldText(oSupplier, strField))
                    cmd.ExecuteNonQuery()
                End If
            Loop While oSupplier.MoveNext()
        End If
        OutputToLog("Account lookup refreshed from supplier link fields", 3)
    End Sub

    ''' <summary>
    ''' Posts each wanted row of the table as a purchase invoice, or a purchase credit when its value
    ''' is negative. Returns the number posted, or -1 when Accounts/ProcessPartial stops the import
    ''' for unmatched suppliers, the link fails or a posting is refused.
    ''' </summary>
    Public Function SageAccountsImportStatements(ByVal pstrMDBTable As String) As Long
        Dim dicLookup As Dictionary(Of String, DataRow) = LookupRows()
        Dim colPost As New List(Of DataRow)
        Dim lngUnmatched As Long
        Dim lngPosted As Long
        Dim lngFailed As Long

        For Each dr As DataRow In TableRows(pstrMDBTable)
            ' Rows that fail the status or date test are neither posted nor counted as unmatched.
            If StatusWanted(dr("CurrentStatus").ToString) AndAlso DateWanted(dr("Transactiondate").ToString) Then
                ' A row counts as matched only when its PubEan has a lookup row with a non-blank
                ' AccountRef, as LookupRows builds it.
                If dicLookup.ContainsKey(dr("PubEan").ToString) Then colPost.Add(dr) Else lngUnmatched += 1
            End If
        Next
        If lngUnmatched > 0 Then
            ' Only the exact text "True" lets the import go on. Any other value stops it before
            ' anything is posted.
            If init.Params.Item("Accounts/ProcessPartial") <> "True" Then
                OutputToLog("Import stopped: " & lngUnmatched & " records are for unmatched suppliers", 1)
                Return -1
            End If
            OutputToLog(lngUnmatched & " records for unmatched suppliers ignored", 1)
        End If
        ' With nothing to post, 0 is returned before any Sage connection is attempted.
        If colPost.Count = 0 Then Return 0
        If Not SageAccountsOpenLink() Then Return -1

        ' The account and reference pairs the ledger holds are read once, before posting. Each new
        ' posting is added at the success branch below, so a repeated row in the same table is
        ' posted once.
        Dim colHeld As HashSet(Of String) = HeldReferences()
        For Each dr As DataRow In colPost
            ' This is the share already handled before this row. For example, 3 of 4 rows done
            ' gives 75, and 100 is never shown inside the loop.
            ShowProgress(CInt(100 * (lngPosted + lngFailed) / colPost.Count))
            Dim drLookup As DataRow = dicLookup(dr("PubEan").ToString)
            Dim strAccount As String = drLookup("AccountRef").ToString
            ' References are cut to 8 characters. Two transaction numbers that share the kept 8
            ' characters look like the same invoice, so the second is skipped as held.
            Dim strRef As String = InvoiceRef(dr("TransactionNo").ToString)
            ' The sign of OriginalValue picks the type, and amounts are sent unsigned. For
            ' example, value -120 with VAT -20 posts a credit of net |-120 - -20| = 100 and tax
            ' 20. A value of exactly 0 posts as an invoice.
            Dim dblValue As Double = CDbl(dr("OriginalValue"))
            Dim dblVat As Double = CDbl(dr("VatElement"))
            If colHeld.Contains(strAccount & vbTab & strRef) Then
                OutputToLog("Invoice " & strRef & " already held on account " & strAccount & ", not posted again", 2)
            Else
                Dim oPost As Object = mSageLink.Workspace.CreateObject("TransactionPost")
                With oPost.Header.Fields
                    .Item("ACCOUNT_REF").Value = strAccount
                    .Item("TYPE").Value = If(dblValue < 0, sdoPC, sdoPI)
                    .Item("DATE").Value = CDate(dr("Transactiondate"))
                    .Item("INV_REF").Value = strRef
                    .Item("DETAILS").Value = init.Params.Item("SageAccounts/InvoiceDetailsText")
                End With
                With oPost.Items.Add().Fields
                    ' The lookup row's credit or invoice nominal column, and the matching
                    ' SageAccounts parameter, are chosen by the same sign test as TYPE.
                    .Item("NOMINAL_CODE").Value = h2anz(drLookup(If(dblValue < 0, "CreditNLCode", "InvoiceNLCode")).ToString, init.Params.Item(If(dblValue < 0, "SageAccounts/CreditNLCode", "SageAccounts/InvoiceNLCode")))
                    .Item("DEPT_NUMBER").Value = h2anz(drLookup("DeptNo").ToString, DeptNumber(dr("DeliverySan").ToString))
                    .Item("DETAILS").Value = init.Params.Item("SageAccounts/InvoiceDetailsText")
                    .Item("NET_AMOUNT").Value = Math.Abs(dblValue - dblVat)
                    .Item("TAX_AMOUNT").Value = Math.Abs(dblVat)
                    .Item("TAX_CODE").Value = InvoiceTaxCode(drLookup, dblVat)
                End With
                ' A refused posting does not stop the loop, so later rows still post. The function
                ' then returns -1 even though some postings went through.
                If oPost.Update() Then
                    lngPosted += 1
                    colHeld.Add(strAccount & vbTab & strRef)
                    OutputToLog(If(dblValue < 0, "Credit ", "Invoice ") & strRef & " posted to account " & strAccount & " for " & dblValue, 2)
                Else
                    lngFailed += 1
                    OutputToLog("Posting of " & strRef & " to account " & strAccount & " failed: " & mSageLink.LastErrorText, 1)
                End If
            End If
        Next
        OutputToLog(lngPosted & " records imported to accounts from " & pstrMDBTable, 1)
        Return If(lngFailed > 0, -1, lngPosted)
    End Function

    ''' <summary>
    ''' Posts a supplier payment for each paid row, allocated to its invoice or credit when
    ''' Accounts/AllocatePayments is Yes, then the bank transfer of the total from
    ''' PaymentBatchNLCode to PaymentNLCode when the two differ. Returns the number of payments
    ''' posted, or -1 when the link fails or a posting is refused.
    ''' </summary>
    Public Function SageAccountsImportPayments(ByVal pstrMDBTable As String) As Long
        Dim dicLookup As Dictionary(Of String, DataRow) = LookupRows()
        ' Unlike statements, payments apply no status or date filter and have no ProcessPartial
        ' check. Paid rows for unmatched suppliers are dropped silently. Val reads text that does
        ' not start with a number as 0, so such rows are skipped too.
        Dim colRows As List(Of DataRow) = TableRows(pstrMDBTable).Where(Function(dr) Val(dr("PaidAmount").ToString) <> 0 AndAlso dicLookup.ContainsKey(dr("PubEan").ToString)).ToList()
        Dim strBank As String = init.Params.Item("SageAccounts/PaymentNLCode")
        Dim strBatchBank As String = init.Params.Item("SageAccounts/PaymentBatchNLCode")
        Dim dblTotal As Double
        ' Each row's PayDate overwrites this value, so the bank transfer below carries the date of
        ' the last row handled.
        Dim dtePaid As Date = Today
        Dim lngPosted As Long
        Dim lngFailed As Long

        If colRows.Count = 0 Then Return 0
        If Not SageAccountsOpenLink() Then Return -1
        For Each dr As DataRow In colRows
            ShowProgress(CInt(100 * (lngPosted + lngFailed) / colRows.Count))
            Dim drLookup As DataRow = dicLookup(dr("PubEan").ToString)
            Dim strAccount As String = drLookup("AccountRef").ToString
            Dim dblPaid As Double = Val(dr("PaidAmount").ToString)
            ' VAT is split out only when VatCashAccounting is exactly "True". For example, paid
            ' 120 with VatElement 20 gives net 100 and tax 20. Otherwise the whole 120 is net with
            ' tax 0.
            Dim dblVat As Double = If(init.Params.Item("SageAccounts/VatCashAccounting") = "True", CDbl(dr("VatElement")), 0)
            dtePaid = CDate(dr("PayDate"))
            Dim oPost As Object = mSageLink.Workspace.CreateObject("TransactionPost")
            With oPost.Header.Fields
                .Item("ACCOUNT_REF").Value = strAccount
                .Item("TYPE").Value = sdoPP
                .Item("DATE").Value = dtePaid
                ' Every payment header carries the same PaymentTransNo reference.
                .Item("INV_REF").Value = init.Params.Item("SageAccounts/PaymentTransNo")
                .Item("DETAILS").Value = init.Params.Item("SageAccounts/PaymentDetailsText")
                .Item("BANK_CODE").Value = strBank
            End With
            With oPost.Items.Add().Fields
                .Item("NOMINAL_CODE").Value = strBank
                .Item("DETAILS").Value = init.Params.Item("SageAccounts/PaymentDetailsText")
                .Item("NET_AMOUNT").Value = dblPaid - dblVat
                .Item("TAX_AMOUNT").Value = dblVat
                .Item("TAX_CODE").Value = If(init.Params.Item("SageAccounts/VatCashAccounting") = "True", InvoiceTaxCode(drLookup, CDbl(dr("VatElement"))), init.Params.Item("SageAccounts/PaymentTaxCode"))
                ' The row's shortened invoice reference goes on the line only when
                ' AllocatePayments is exactly "True".
                If init.Params.Item("Accounts/AllocatePayments") = "True" Then .Item("INV_REF").Value = InvoiceRef(dr("TransactionNo").ToString)
            End With
            If oPost.Update() Then
                lngPosted += 1
                ' Only payments that posted are added to the total, so a refused payment is left
                ' out of the transfer.
                dblTotal += dblPaid
                OutputToLog("Payment of " & dblPaid & " posted to account " & strAccount & " for " & dr("TransactionNo").ToString, 2)
            Else
                lngFailed += 1
                OutputToLog("Payment to account " & strAccount & " for " & dr("TransactionNo").ToString & " failed: " & mSageLink.LastErrorText, 1)
            End If
        Next

        ' For example, payments of 100 and 50 posted and one of 30 refused gives a total of 150.
        ' The lines are then +150 on PaymentNLCode and -150 on PaymentBatchNLCode, which balance
        ' to zero. Equal codes, or nothing posted, skip the transfer.
        If strBatchBank <> strBank And dblTotal <> 0 Then
            Dim oTransfer As Object = mSageLink.Workspace.CreateObject("TransactionPost")
            With oTransfer.Header.Fields
                .Item("TYPE").Value = sdoJD
                .Item("DATE").Value = dtePaid
                .Item("INV_REF").Value = init.Params.Item("SageAccounts/PaymentBatchTransNo")
                .Item("DETAILS").Value = init.Params.Item("SageAccounts/BatchPaymentDesc")
            End With
            With oTransfer.Items.Add().Fields
                .Item("NOMINAL_CODE").Value = strBank
                .Item("NET_AMOUNT").Value = dblTotal
            End With
            With oTransfer.Items.Add().Fields
                .Item("NOMINAL_CODE").Value = strBatchBank
                .Item("NET_AMOUNT").Value = -dblTotal
            End With
            If oTransfer.Update() Then
                OutputToLog("Bank transfer of " & dblTotal & " from " & strBatchBank & " to " & strBank & " posted", 2)
            Else
                ' A refused transfer also makes the result -1, even when every payment posted.
                lngFailed += 1
                OutputToLog("Bank transfer from " & strBatchBank & " to " & strBank & " failed: " & mSageLink.LastErrorText, 1)
            End If
        End If
        OutputToLog(lngPosted & " payments imported to accounts", 1)
        Return If(lngFailed > 0, -1, lngPosted)
    End Function

    ''' <summary>
    ''' The analysis field named by SageAccounts/LinkField, or "" for 0.
    ''' </summary>
    Private Function LinkField() As String
        If init.Params.Item("SageAccounts/LinkField") = "0" Then Return ""
        ' Any value other than exactly "0" is appended as it stands. For example, "2" names
        ' ANALYSIS_2.
        Return "ANALYSIS_" & init.Params.Item("SageAccounts/LinkField")
    End Function

    Private Function FieldText(ByVal oRecord As Object, ByVal pstrField As String) As String
        ' Concatenating with "" turns a field holding Nothing into an empty string before CStr.
        Return CStr(oRecord.Fields.Item(pstrField).Value & "")
    End Function

    Private Function FindSupplier(ByVal oSupplier As Object, ByVal pstrCode As String) As Boolean
        ' A blank code returns False without searching, which leaves the record where it was.
        If IsBlank(pstrCode) Then Return False
        ' The key is set on the record and then searched, so on success the record sits on that
        ' supplier for SetField.
        oSupplier.Fields.Item("ACCOUNT_REF").Value = pstrCode
        Return oSupplier.Find(False)
    End Function

    Private Sub SetField(ByVal oSupplier As Object, ByVal pstrField As String, ByVal pstrValue As String)
        oSupplier.Edit()
        oSupplier.Fields.Item(pstrField).Value = pstrValue
        ' The result of Update is not checked here, so a refused change goes unreported.
        oSupplier.Update()
    End Sub

    Private Function TableRows(ByVal pstrMDBTable As String) As List(Of DataRow)
        Dim ds As New DataSet("importrows")
        OpenMDB()
        ' The table name is joined into the SQL text as given. All rows are loaded into memory,
        ' and changes made to them are not written back.
        Dim da As New OleDb.OleDbDataAdapter("Select * from " & pstrMDBTable, cnnMDB)
        da.Fill(ds)
        Return ds.Tables(0).Rows.Cast(Of DataRow).ToList()
    End Function

    ''' <summary>
    ''' The matched rows of tblAccLookup by PubEan; as in LookupPubEan, the last row read wins.
    ''' </summary>
    Private Function LookupRows() As Dictionary(Of String, DataRow)
        Dim dicLookup As New Dictionary(Of String, DataRow)
        For Each dr As DataRow In TableRows("tblAccLookup")
            ' A row with a blank AccountRef is left out, so its EAN counts as unmatched in the
            ' imports.
            If Not IsBlank(dr("AccountRef").ToString) Then dicLookup(dr("PubEan").ToString) = dr
        Next
        Return dicLookup
    End Function

    ''' <summary>
    ''' Accounts/ImportStatusType: blank takes every row, V rows with status V or A, A only A.
    ''' </summary>
    Private Function StatusWanted(ByVal pstrStatus As String) As Boolean
        ' UCase lets "v" and "a" work. Any value other than V or A, not only a blank, takes every
        ' row.
        Select Case UCase(init.Params.Item("Accounts/ImportStatusType"))
            Case "V"
                Return UCase(pstrStatus) = "V" Or UCase(pstrStatus) = "A"
            Case "A"
                Return UCase(pstrStatus) = "A"
        End Select
        Return True
    End Function

    Private Function DateWanted(ByVal pstrDate As String) As Boolean
        Dim strIgnoreBefore As String = init.Params.Item("Accounts/IgnoreRecordsBeforeDate")
        ' When the parameter is blank, OrElse stops before the row date is parsed. Otherwise CDate
        ' parses both dates, and a row dated on the cut-off day itself is kept.
        Return IsBlank(strIgnoreBefore) OrElse CDate(pstrDate) >= CDate(strIgnoreBefore)
    End Function

    ''' <summary>
    ''' A reference over 8 characters keeps the end that SageAccounts/LongInvRef names.
    ''' </summary>
    Private Function InvoiceRef(ByVal pstrTransactionNo As String) As String
        If Len(pstrTransactionNo) <= 8 Then Return pstrTransactionNo
        ' For example, "1234567890" gives "12345678" with LEFT, compared ignoring case. Any other
        ' setting gives "34567890".
        If UCase(init.Params.Item("SageAccounts/LongInvRef")) = "LEFT" Then Return Left(pstrTransactionNo, 8)
        Return Right(pstrTransactionNo, 8)
    End Function

    ''' <summary>
    ''' SageAccounts/DeptNumber: the tag for the delivery SAN, else the default tag, else the plain
    ''' value when it holds no tags.
    ''' </summary>
    Private Function DeptNumber(ByVal pstrDeliverySan As String) As String
        Dim strDept As String = init.Params.Item("SageAccounts/DeptNumber")
        Dim tvDept As New TaggedValues
        If InStr(strDept, "=") = 0 Then Return strDept
        tvDept.Text = strDept
        ' For example, with "default=10;123456=11", SAN 123456 gives 11 and any other SAN gives
        ' 10. With no default tag, an unlisted SAN gives "". Tags match ignoring case.
        Return tvDept.Item(pstrDeliverySan, tvDept.Item("default"))
    End Function

    Private Function InvoiceTaxCode(ByVal drLookup As DataRow, ByVal pdblVat As Double) As String
        ' Only VAT of exactly 0 picks the Z codes. Any other amount, including the negative VAT of
        ' a credit, picks the NZ codes.
        If pdblVat = 0 Then Return h2anz(drLookup("InvTaxCodeZ").ToString, init.Params.Item("SageAccounts/InvoiceTaxCodeZ"))
        Return h2anz(drLookup("InvTaxCodeNZ").ToString, init.Params.Item("SageAccounts/InvoiceTaxCodeNZ"))
    End Function

    ''' <summary>
    ''' Account and reference of every purchase invoice and credit the accounts already hold.
    ''' </summary>
    Private Function HeldReferences() As HashSet(Of String)
        Dim colHeld As New HashSet(Of String)
        ' Every header in the ledger is read on each import. Only types 6 and 7 are kept.
        Dim oHeader As Object = mSageLink.Workspace.CreateObject("HeaderData")
        If oHeader.MoveFirst() Then
            Do
                If Val(FieldText(oHeader, "TYPE")) = sdoPI Or Val(FieldText(oHeader, "TYPE")) = sdoPC Then
                    ' The key must be built exactly as the import builds it: account, a tab, then
                    ' the reference.
                    colHeld.Add(FieldText(oHeader, "ACCOUNT_REF") & vbTab & FieldText(oHeader, "INV_REF"))
                End If
            Loop While oHeader.MoveNext()
        End If
        Return colHeld
    End Function

End Module
