' Stand-in for Sage 50 Accounts' Sage Data Objects, the COM engine that SageLink creates late bound
' as "SDOEngine.<version>". Sage itself is not rebuilt: a company's data is a folder of plain
' tab-separated text files, each with a first line of field names:
'   users.txt         NAME, PASSWORD
'   suppliers.txt     ACCOUNT_REF, NAME, ANALYSIS_1, ANALYSIS_2, ANALYSIS_3
'   transactions.txt  TRAN_NUMBER, TYPE, ACCOUNT_REF, DATE, INV_REF, DETAILS, BANK_CODE,
'                     NOMINAL_CODE, DEPT_NUMBER, NET_AMOUNT, TAX_AMOUNT, TAX_CODE (a line a split)
'   allocations.txt   PAYMENT_NUMBER, INVOICE_NUMBER, AMOUNT
' Third-party registration, a licence check, is always refused. Only the members that SageLink and
' the program's Sage module call.
Imports System.Runtime.InteropServices

<ProgId("SDOEngine.31")>
Public Class SDOEngine

    Public ReadOnly Property LastError As New SDOError
    Public ReadOnly Property Workspaces As New Workspaces(Me)

    Public ReadOnly Property IsRegistered As Boolean
        Get
            Return False
        End Get
    End Property

    Public Function Register(ByVal Serial As String, ByVal Key As String, ByVal Application As String, ByVal Company As String, ByVal Flags As Integer) As Boolean
        LastError.Fail("Third party registration is refused by the Sage Data Objects stand-in")
        Return False
    End Function

End Class

Public Class SDOError

    Public Property Code As Integer
    Public Property Text As String = ""

    Friend Function Fail(ByVal pstrText As String) As Boolean
        Code = 1
        Text = pstrText
        Return False
    End Function

End Class

Public Class Workspaces

    Private ReadOnly mEngine As SDOEngine

    Friend Sub New(ByVal Engine As SDOEngine)
        mEngine = Engine
    End Sub

    Public Function Add(ByVal Name As String) As Workspace
        Return New Workspace(mEngine)
    End Function

End Class

Public Class Workspace

    Private ReadOnly mEngine As SDOEngine
    Private mstrDataPath As String

    Friend Sub New(ByVal Engine As SDOEngine)
        mEngine = Engine
    End Sub

    Public Function Connect(ByVal DataPath As String, ByVal UserName As String, ByVal Password As String, ByVal Name As String) As Boolean
        If Not Directory.Exists(DataPath) Then Return mEngine.LastError.Fail("Data path not found: " & DataPath)
        Dim tfUsers As New TextTable(Path.Combine(DataPath, "users.txt"))
        If Not tfUsers.Rows.Any(Function(astrRow) tfUsers.Value(astrRow, "NAME") = UserName AndAlso tfUsers.Value(astrRow, "PASSWORD") = Password) Then
            Return mEngine.LastError.Fail("Invalid user name or password")
        End If
        mstrDataPath = DataPath
        Return True
    End Function

    Public Sub Disconnect()
        mstrDataPath = Nothing
    End Sub

    Public Function CreateObject(ByVal Name As String) As Object
        Select Case Name
            Case "PurchaseRecord"
                Return New DataRecord(TablePath("suppliers.txt"))
            Case "HeaderData"
                Return New DataRecord(TablePath("transactions.txt"))
            Case "TransactionPost"
                Return New TransactionPost(mEngine, mstrDataPath)
        End Select
        Throw New ArgumentException("Unknown object " & Name)
    End Function

    Private Function TablePath(ByVal pstrFile As String) As String
        If mstrDataPath Is Nothing Then Throw New InvalidOperationException("Workspace is not connected")
        Return Path.Combine(mstrDataPath, pstrFile)
    End Function

End Class

''' <summary>
''' The fields of a record or of a posting, each read and set through Item(name).Value.
''' </summary>
Public Class Fields

    Friend ReadOnly Values As New Dictionary(Of String, Field)(StringComparer.OrdinalIgnoreCase)

    Default Public ReadOnly Property Item(ByVal Name As String) As Field
        Get
            If Not Values.ContainsKey(Name) Then Values(Name) = New Field
            Return Values(Name)
        End Get
    End Property

    ''' <summary>
    ''' The value as the files keep it: dates as yyyy-MM-dd, numbers with a decimal point.
    ''' </summary>
    Friend Function Text(ByVal Name As String) As String
        If Not Values.ContainsKey(Name) Then Return ""
        If TypeOf Values(Name).Value Is Date Then Return CDate(Values(Name).Value).ToString("yyyy-MM-dd")
        Return Convert.ToString(Values(Name).Value, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class

Public Class Field
    Public Property Value As Object
End Class

''' <summary>
''' A table read as records: MoveFirst and MoveNext step through it, Find looks up the key (its
''' first field) set in Fields, and Update writes the current record's fields back to the file.
''' </summary>
Public Class DataRecord

    Private ReadOnly mTable As TextTable
    Private mlngRow As Integer = -1
    Public ReadOnly Property Fields As New Fields

    Friend Sub New(ByVal pstrFile As String)
        mTable = New TextTable(pstrFile)
    End Sub

    Public Function MoveFirst() As Boolean
        Return MoveTo(0)
    End Function

    Public Function MoveNext() As Boolean
        Return MoveTo(mlngRow + 1)
    End Function

    Public Function Find(ByVal PartialMatch As Boolean) As Boolean
        Dim strKey As String = Fields.Text(mTable.Names(0))
        Return MoveTo(mTable.Rows.FindIndex(Function(astrRow) If(PartialMatch, astrRow(0).StartsWith(strKey), astrRow(0) = strKey)))
    End Function

    Public Function Edit() As Boolean
        Return mlngRow >= 0
    End Function

    Public Function Update() As Boolean
        For lngField As Integer = 0 To mTable.Names.Length - 1
            mTable.Rows(mlngRow)(lngField) = Fields.Text(mTable.Names(lngField))
        Next
        mTable.Save()
        Return True
    End Function

    Private Function MoveTo(ByVal plngRow As Integer) As Boolean
        If plngRow < 0 OrElse plngRow >= mTable.Rows.Count Then Return False
        mlngRow = plngRow
        For lngField As Integer = 0 To mTable.Names.Length - 1
            Fields(mTable.Names(lngField)).Value = mTable.Rows(plngRow)(lngField)
        Next
        Return True
    End Function

End Class

''' <summary>
''' A transaction to post: Header fields and one Items entry a split. Update checks the supplier
''' account, allocates a split that names an invoice's INV_REF to that invoice and writes it all.
''' </summary>
Public Class TransactionPost

    Private ReadOnly mEngine As SDOEngine
    Private ReadOnly mstrDataPath As String
    Public ReadOnly Property Header As New PostData
    Public ReadOnly Property Items As New Items

    Friend Sub New(ByVal Engine As SDOEngine, ByVal pstrDataPath As String)
        mEngine = Engine
        mstrDataPath = pstrDataPath
    End Sub

    Public Function Update() As Boolean
        Dim strAccount As String = Header.Fields.Text("ACCOUNT_REF")
        Dim tfTrans As New TextTable(Path.Combine(mstrDataPath, "transactions.txt"))
        Dim tfAllocations As New TextTable(Path.Combine(mstrDataPath, "allocations.txt"))
        Dim tfSuppliers As New TextTable(Path.Combine(mstrDataPath, "suppliers.txt"))
        If Items.Count = 0 Then Return mEngine.LastError.Fail("Nothing to post")
        If strAccount <> "" AndAlso Not tfSuppliers.Rows.Any(Function(astrRow) astrRow(0) = strAccount) Then
            Return mEngine.LastError.Fail("Account " & strAccount & " not found")
        End If
        Dim lngNumber As Integer = tfTrans.Rows.Select(Function(astrRow) CInt(tfTrans.Value(astrRow, "TRAN_NUMBER"))).DefaultIfEmpty(0).Max()
        For Each pdItem As PostData In Items
            Dim fldItem As Fields = pdItem.Fields
            lngNumber += 1
            Dim strAllocate As String = fldItem.Text("INV_REF")
            If strAllocate <> "" Then
                Dim astrInvoice() As String = tfTrans.Rows.LastOrDefault(Function(astrRow) tfTrans.Value(astrRow, "ACCOUNT_REF") = strAccount AndAlso tfTrans.Value(astrRow, "INV_REF") = strAllocate)
                If astrInvoice Is Nothing Then Return mEngine.LastError.Fail("No transaction " & strAllocate & " on account " & strAccount & " to allocate to")
                tfAllocations.Rows.Add({CStr(lngNumber), tfTrans.Value(astrInvoice, "TRAN_NUMBER"), (Val(fldItem.Text("NET_AMOUNT")) + Val(fldItem.Text("TAX_AMOUNT"))).ToString(Globalization.CultureInfo.InvariantCulture)})
            End If
            tfTrans.Rows.Add(tfTrans.Names.Select(Function(strName) If(strName = "TRAN_NUMBER", CStr(lngNumber), If(Header.Fields.Values.ContainsKey(strName), Header.Fields.Text(strName), fldItem.Text(strName)))).ToArray())
        Next
        tfTrans.Save()
        tfAllocations.Save()
        Return True
    End Function

End Class

Public Class PostData
    Public ReadOnly Property Fields As New Fields
End Class

Public Class Items
    Inherits List(Of PostData)

    Public Overloads Function Add() As PostData
        Dim pdItem As New PostData
        MyBase.Add(pdItem)
        Return pdItem
    End Function

End Class
