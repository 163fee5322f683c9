' Part of the Sage Data Objects stand-in: one of the company's tab-separated text files, its first
' line the field names. A file not yet written has the names its kind starts with.
Friend Class TextTable

    Private Shared ReadOnly DefaultNames As New Dictionary(Of String, String) From {
        {"users.txt", "NAME PASSWORD"},
        {"suppliers.txt", "ACCOUNT_REF NAME ANALYSIS_1 ANALYSIS_2 ANALYSIS_3"},
        {"transactions.txt", "TRAN_NUMBER TYPE ACCOUNT_REF DATE INV_REF DETAILS BANK_CODE NOMINAL_CODE DEPT_NUMBER NET_AMOUNT TAX_AMOUNT TAX_CODE"},
        {"allocations.txt", "PAYMENT_NUMBER INVOICE_NUMBER AMOUNT"}}

    Private ReadOnly mstrFile As String
    Public ReadOnly Names() As String
    Public ReadOnly Rows As New List(Of String())

    Public Sub New(ByVal pstrFile As String)
        mstrFile = pstrFile
        If File.Exists(pstrFile) Then
            Dim astrLines() As String = File.ReadAllLines(pstrFile)
            Names = astrLines(0).Split(ControlChars.Tab)
            For Each strLine As String In astrLines.Skip(1).Where(Function(s) s <> "")
                Dim astrRow() As String = strLine.Split(ControlChars.Tab)
                ReDim Preserve astrRow(Names.Length - 1)
                Rows.Add(astrRow.Select(Function(s) If(s, "")).ToArray())
            Next
        Else
            Names = DefaultNames(Path.GetFileName(pstrFile)).Split(" "c)
        End If
    End Sub

    Public Function Value(ByVal pastrRow() As String, ByVal pstrName As String) As String
        Return pastrRow(Array.IndexOf(Names, pstrName))
    End Function

    Public Sub Save()
        File.WriteAllLines(mstrFile, {String.Join(ControlChars.Tab, Names)}.Concat(Rows.Select(Function(astrRow) String.Join(ControlChars.Tab, astrRow))))
    End Sub

End Class
