' Keeps an in-memory table of application parameters, each stored as a tagged-value string under a
' Group/Name key, and persists only their values in a Jet database table. Add registers a
' parameter's type, description, default and rules. Load then reads the database rows and attaches
' a ParamValue tag to each registered key. Item returns the stored value or the default,
' normalised by FormatedValue for the parameter type, loading first when needed. SaveValue deletes
' the database row, re-inserts it only when the value differs from the default, and updates the
' cached entry.
Imports System.Data.OleDb

Public Class AppParamsMDB

    ''' <summary>
    ''' Maps "Group/Name" to the full tagged-value text of one parameter; ParamAdd replaces an
    ''' existing entry, so each key holds one entry.
    ''' </summary>
    Private mcolParams As New Hashtable
    Private mstrID As String = "prm" & CStr(CLng(Rnd() * 2147483648.0))
    ''' <summary>
    ''' Set by Load and SaveValue and reset by every Add, so the next Item call reloads values for
    ''' the newly registered set.
    ''' </summary>
    Private mboolLoaded As Boolean
    Private mstrDBPath As String
    Private mstrParamTable As String
    ''' <summary>
    ''' Used both when Add builds entry text and when every method parses it back, so it should not
    ''' change once entries exist.
    ''' </summary>
    Public mstrSepChar As String

    Public Enum ParamAmendable
        AmendOK = 0
        AmendCaution = 1
        AmendSupport = 2
    End Enum

    ''' <summary>
    ''' Add writes the numeric value into the ParamType tag, and Item and SaveValue turn it back
    ''' with Enum.Parse, which accepts the number string; ParamNumber is stored as "2".
    ''' </summary>
    Public Enum ParamType
        ParamText = 1
        ParamNumber = 2
        ParamBoolean = 3
        ParamYesNo = 4
        ParamYesNoBoolean = 5
        ParamFilePath = 6
        ParamFolderPath = 7
        ParamColorNumber = 8
        ParamDate = 9
        ParamCommaList = 10
        ParamTaggedValues = 11
        ParamPassword = 12
    End Enum

    Public Sub New()
        mcolParams = New Hashtable
        mboolLoaded = False
        mstrParamTable = "tblParams"
        mstrSepChar = "¬"
    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return mstrID
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return mcolParams.Count
        End Get
    End Property

    Public Property DBPath() As String
        Get
            Return mstrDBPath
        End Get
        Set(ByVal value As String)
            mstrDBPath = value
        End Set
    End Property

    Public Property ParamTable() As String
        Get
            Return mstrParamTable
        End Get
        Set(ByVal value As String)
            mstrParamTable = value
        End Set
    End Property

    Public ReadOnly Property Loaded() As Boolean
        Get
            Return mboolLoaded
        End Get
    End Property

    ''' <summary>
    ''' Rows with a blank value are skipped, and rows whose key was never registered give an empty
    ''' entry that fails the Count test, so only known parameters get a value.
    ''' </summary>
    Public Function Load() As Boolean
        Dim cn As New OleDbConnection
        Dim strGroupAndName As String
        Dim tvParam As New TaggedValues
        tvParam.Separator = mstrSepChar

        On Error GoTo Load_Err

        cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mstrDBPath & ";"
        cn.Open()
        Dim da As New OleDbDataAdapter("Select * from " & mstrParamTable, cn)
        Dim ds As New DataSet("paramentries")
        da.Fill(ds)
        Dim row As DataRow
        For Each row In ds.Tables(0).Rows
            If Not IsBlank(row("ParamValue").ToString) Then
                strGroupAndName = row("ParamGroup").ToString & "/" & row("ParamName").ToString
                tvParam.Text = Me.ItemString(strGroupAndName)
                ' Example: after Add("Accounts", "LinkType", ParamText, ...), a row Accounts,
                ' LinkType, Sage appends ParamValue=Sage to that key's definition text.
                If tvParam.Count > 0 Then
                    tvParam.Add("ParamValue", row("ParamValue").ToString)
                    ParamAdd(tvParam.Text, strGroupAndName)
                End If
            End If
        Next
        Load = True

' Reached on success and after an error alike, so the store is marked loaded either way; Load
' returns False after an error.
Load_CleanUp:
        mboolLoaded = True
        tvParam = Nothing
        cn.Close()
        cn = Nothing
        Exit Function

Load_Err:
        Load = False
        Resume Load_CleanUp
    End Function

    ''' <summary>
    ''' Shows one message box per key, in sorted key order, with the raw tagged-value text.
    ''' </summary>
    Public Sub DebugShow()
        Dim colKeys As ICollection = mcolParams.Keys
        Dim aryKeys(mcolParams.Count - 1) As String
        colKeys.CopyTo(aryKeys, 0)
        Array.Sort(aryKeys)
        For Each strKey As String In aryKeys
            MsgBox(strKey & " is set to " & mcolParams(strKey).ToString, MsgBoxStyle.OkOnly)
        Next
    End Sub

    Public Sub SaveValue(ByVal ParamGroup As String, ByVal ParamName As String, ByVal ParamValue As String)
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strGroupAndName As String
        Dim tvParam As New TaggedValues
        tvParam.Separator = mstrSepChar

        On Error GoTo SaveValue_Err

        ' Stored values are loaded first, so that marking the store loaded below holds true.
        If Not mboolLoaded Then Load()
        cn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & mstrDBPath & ";"
        cn.Open()
        cmd.Connection = cn
        ' Any existing row for the parameter is removed first, so saving replaces earlier rows
        ' rather than adding to them.
        cmd.CommandText = "delete * from " & mstrParamTable & " where ParamGroup=? and ParamName=?"
        cmd.Parameters.AddWithValue("@ParamGroup", ParamGroup)
        cmd.Parameters.AddWithValue("@ParamName", ParamName)
        cmd.ExecuteNonQuery()
        strGroupAndName = ParamGroup & "/" & ParamName
        tvParam.Text = Me.ItemString(strGroupAndName)
        ' A row is written only for a non-empty value whose normalised form differs from the
        ' normalised default. Example: a ParamBoolean with default "0" saved as "0" gives False on
        ' both sides and leaves no row, while "1" gives True and is inserted. An unregistered key
        ' has an empty ParamType, so Enum.Parse throws and the error handler shows its message.
        If ParamValue <> "" AndAlso FormatedValue(ParamValue, CType([Enum].Parse(GetType(ParamType), tvParam.Item("ParamType", "")), ParamType)) <> FormatedValue(tvParam.Item("ParamDefault", ""), CType([Enum].Parse(GetType(ParamType), tvParam.Item("ParamType", "")), ParamType)) Then
            ' The insert names no columns, so the table must have exactly the group, name and
            ' value columns in that order.
            cmd.CommandText = "insert into " & mstrParamTable & " values (?, ?, ?)"
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ParamGroup", ParamGroup)
            cmd.Parameters.AddWithValue("@ParamName", ParamName)
            cmd.Parameters.AddWithValue("@ParamValue", ParamValue)
            cmd.ExecuteNonQuery()
        End If
        ' Only registered keys are cached; a blank value drops ParamValue so Item falls back to
        ' the default.
        If tvParam.Count > 0 Then
            tvParam.Remove("ParamValue")
            If Not IsBlank(ParamValue) Then
                tvParam.Add("ParamValue", ParamValue)
            End If
            ParamAdd(tvParam.Text, strGroupAndName)
        End If

SaveValue_CleanUp:
        mboolLoaded = True
        cmd = Nothing
        tvParam = Nothing
        cn.Close()
        cn = Nothing
        Exit Sub

SaveValue_Err:
        MsgBox("Error saving parameter value", MsgBoxStyle.OkOnly)
        Resume SaveValue_CleanUp
    End Sub

    ''' <summary>
    ''' Being the default property, Params("Group/Name") yields this raw definition text, not the
    ''' formatted value; unknown keys give an empty string.
    ''' </summary>
    Default Public ReadOnly Property ItemString(ByVal GroupAndName As String) As String
        Get
            If mcolParams.Contains(GroupAndName) Then
                Return mcolParams(GroupAndName).ToString
            Else
                Return ""
            End If
        End Get
    End Property

    Public ReadOnly Property Exists(ByVal GroupAndName As String) As Boolean
        Get
            Return mcolParams.Contains(GroupAndName)
        End Get
    End Property

    ''' <summary>
    ''' Falls back to ParamDefault when no ParamValue tag is present. An unregistered key has no
    ''' ParamType tag, so Enum.Parse receives an empty string and throws to the caller.
    ''' </summary>
    Public ReadOnly Property Item(ByVal GroupAndName As String) As String
        Get
            Dim tvParam As New TaggedValues
            tvParam.Separator = mstrSepChar
            If Not mboolLoaded Then Load()
            tvParam.Text = Me.ItemString(GroupAndName)
            Item = FormatedValue(tvParam.Item("ParamValue", tvParam.Item("ParamDefault", "")), CType([Enum].Parse(GetType(ParamType), tvParam.Item("ParamType", "")), ParamType))
            tvParam = Nothing
        End Get
    End Property

    Public Function [Get](ByVal GroupAndName As String) As String
        Return Item(GroupAndName)
    End Function

    ''' <summary>
    ''' Number uses Val, so "12abc" gives "12". Boolean is True only for "1". The yes/no types test
    ''' the first letter, so an empty string gives "False".
    ''' </summary>
    Private Function FormatedValue(ByVal strT As String, ByVal PType As ParamType) As String
        Select Case PType
            Case ParamType.ParamText, ParamType.ParamPassword
                Return strT
            Case ParamType.ParamNumber
                Return Val(strT).ToString
            Case ParamType.ParamBoolean
                Return IIf(strT = "1", "True", "False").ToString
            Case ParamType.ParamYesNo
                Return IIf(Left(strT, 1).ToUpper = "Y", "True", "False").ToString
            Case ParamType.ParamYesNoBoolean
                Return IIf(Left(strT, 1).ToUpper = "Y" Or strT = "1", "True", "False").ToString
            Case ParamType.ParamFilePath
                Return strT
            Case ParamType.ParamFolderPath
                Return strT
            Case ParamType.ParamColorNumber
                Return strT
            Case ParamType.ParamDate
                Return strT
            Case ParamType.ParamCommaList
                Return strT
            Case ParamType.ParamTaggedValues
                Return strT
            ' A numeric ParamType outside the enum still parses and lands here, giving an empty
            ' value.
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Registers or replaces a definition; any value already loaded for the key is lost because
    ''' ParamAdd overwrites the whole entry, and clearing the flag makes the next Item reload it.
    ''' </summary>
    Public Sub Add(ByVal Group As String, ByVal ParamName As String, ByVal PType As ParamType, ByVal ParamDesc As String, ByVal Amendable As ParamAmendable, Optional ByVal ParamWarning As String = "", Optional ByVal ParamAllowable As String = "", Optional ByVal ParamDefault As String = "")
        mboolLoaded = False
        ParamAdd("ParamGroup=" & Group & mstrSepChar & "ParamName=" & ParamName & mstrSepChar & "ParamType=" & PType & mstrSepChar & "ParamDesc=" & ParamDesc & mstrSepChar & "ParamAmendable=" & Amendable & mstrSepChar & "ParamWarning=" & ParamWarning & mstrSepChar & "ParamAllowable=" & ParamAllowable & mstrSepChar & "ParamDefault=" & ParamDefault, Group & "/" & ParamName)
    End Sub

    ''' <summary>
    ''' Removing first avoids the Hashtable exception on a duplicate key.
    ''' </summary>
    Private Sub ParamAdd(ByVal TextString As String, ByVal GroupAndName As String)
        Remove(GroupAndName)
        mcolParams.Add(GroupAndName, TextString)
    End Sub

    ''' <summary>
    ''' Builds a comma list of distinct groups in sorted key order, using CommaList.Exists to keep
    ''' duplicates out.
    ''' </summary>
    Public ReadOnly Property Groups() As String
        Get
            Dim clGroups As New CommaList
            Dim tvParam As New TaggedValues
            tvParam.Separator = mstrSepChar
            Dim colKeys As ICollection = mcolParams.Keys
            ' With no entries, Count - 1 is -1, which declares a zero-length array, so an empty
            ' store yields an empty list.
            Dim aryKeys(mcolParams.Count - 1) As String
            colKeys.CopyTo(aryKeys, 0)
            Array.Sort(aryKeys)
            For Each strKey As String In aryKeys
                tvParam.Text = mcolParams(strKey).ToString
                If Not clGroups.Exists(tvParam.Item("ParamGroup", "")) Then
                    clGroups.Add(tvParam.Item("ParamGroup", ""))
                End If
            Next
            Groups = clGroups.Text
            tvParam = Nothing
            clGroups = Nothing
        End Get
    End Property

    Public ReadOnly Property ItemsInGroup(ByVal Group As String) As String
        Get
            Dim clNames As New CommaList
            Dim tvParam As New TaggedValues
            tvParam.Separator = mstrSepChar
            Dim colKeys As ICollection = mcolParams.Keys
            Dim aryKeys(mcolParams.Count - 1) As String
            colKeys.CopyTo(aryKeys, 0)
            Array.Sort(aryKeys)
            For Each strKey As String In aryKeys
                tvParam.Text = mcolParams(strKey).ToString
                ' Matches on the ParamGroup tag, so names come out in key order within the
                ' requested group.
                If tvParam.Item("ParamGroup", "") = Group Then
                    clNames.Add(tvParam.Item("ParamName", ""))
                End If
            Next
            ItemsInGroup = clNames.Text
            tvParam = Nothing
            clNames = Nothing
        End Get
    End Property

    Private Sub Remove(ByVal GroupAndName As String)
        If mcolParams.Contains(GroupAndName) Then mcolParams.Remove(GroupAndName)
    End Sub

End Class
