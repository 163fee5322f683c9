''' <summary>
''' Routes each accounts-package operation to its Sage implementation according to the
''' Accounts/LinkType parameter read through init.Params. With any other value, AccountsOpenLink
''' returns False and the subs do nothing. The two import functions wrap the Sage import with
''' progress, hourglass and log reporting. They clear the staging table named by pstrMDBTable only
''' after a non-negative result. Payment import runs the statement import first and tells it to keep
''' the table, so both passes read the same rows.
''' </summary>
Module AccountsLink

    Public Function AccountsOpenLink() As Boolean
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                Return SageAccountsOpenLink()
        End Select
        Return False
    End Function

    Public Sub AccountsCloseLink()
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                SageAccountsCloseLink()
        End Select
    End Sub

    Public Sub AccountsBuildSupplierTable(ByRef dt As DataTable)
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                SageBuildSupplierTable(dt)
        End Select
    End Sub

    Public Sub AccountsUpdateSupplierLink(ByVal pstrPubEan As String, ByVal pstrOldCode As String, ByVal pstrNewCode As String)
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                SageAccountsUpdateSupplierLink(pstrPubEan, pstrOldCode, pstrNewCode)
        End Select
    End Sub

    Public Sub AccountsRefreshLookup()
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                SageAccountsRefreshLookup()
        End Select
    End Sub

    Public Function AccountsImportPayments(ByVal pstrMDBTable As String) As Long
        ClearZeroPayments(pstrMDBTable)
        ShowProgress(0, "Checking statement records", 30)
        ' Statements are imported first with pintClearTable False so the staging table survives
        ' for the payment pass; a negative result skips payments and is returned unchanged.
        Dim lngResult As Long = AccountsImportStatements(pstrMDBTable, False)
        ShowProgress(0, "Importing payment records", 60)
        If Not (lngResult < 0) Then
            HourGlass(True)
            OutputToLog("Payment Import started", 2)
            Select Case init.Params.Item("Accounts/LinkType")
                Case "Sage"
                    lngResult = SageAccountsImportPayments(pstrMDBTable)
            End Select
            ShowProgress(0, "Clearing temporary files", 90)
            ' Example: statement import gives 5 and payment import gives -1, so the table stays
            ' and -1 is returned; with a link type other than Sage the statement result stays in
            ' lngResult and decides the clear.
            If Not (lngResult < 0) Then ClearMDBTable(pstrMDBTable)
        End If
        AccountsImportPayments = lngResult
        HourGlass(False)
    End Function

    Public Function AccountsImportStatements(ByVal pstrMDBTable As String, Optional ByVal pintClearTable As Boolean = True) As Long
        HourGlass(True)
        OutputToLog("Statement Import started", 2)
        ShowProgress(0, "Importing statement records", 30)
        Dim lngResult As Long
        Select Case init.Params.Item("Accounts/LinkType")
            Case "Sage"
                lngResult = SageAccountsImportStatements(pstrMDBTable)
        End Select
        ShowProgress(0, "Clearing temporary files", 90)
        ' The table is cleared only for a non-negative result when the caller has not passed
        ' False.
        If lngResult >= 0 And pintClearTable Then ClearMDBTable(pstrMDBTable)
        AccountsImportStatements = lngResult
        HourGlass(False)
    End Function

End Module
