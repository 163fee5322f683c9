' Shows the tblAccLookup rows in a grid so each publication can be matched to a supplier account,
' then writes the edits back when the form closes. On load, the adapter fills the dataset, and one
' combo column and one read-only text column are both bound to AccountRef. CellValueChanged swaps
' the supplier name that was picked for its account code. FormClosing runs UpdateDB, which checks
' each modified row, updates it by ID, and relinks the supplier whenever AccountRef no longer
' matches the oldcode snapshot taken at load.
Imports System.Data.OleDb

Public Class frmLookup
    Private ds As New DataSet()
    Private da As New OleDbDataAdapter()

    ''' <summary>
    ''' UpdateDB reads ds, so it has to run before the adapter and dataset are released.
    ''' </summary>
    Private Sub frmLookup_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        UpdateDB()
        da = Nothing
        ds = Nothing

    End Sub

    Private Sub frmLookup_Load(sender As Object, e As EventArgs) Handles Me.Load

        Me.MdiParent = My.Forms.frmMenu

        ' oldcode is a copy of AccountRef taken at load time, and UpdateDB compares it with the
        ' edited value to spot a supplier change.
        Dim sSQL As String = "SELECT tblAccLookup.*, tblAccLookup.AccountRef as oldcode FROM tblAccLookup order by PubName"
        da = New OleDbDataAdapter(sSQL, cnnMDB)
        ' Renames the adapter's default "Table" to "lookup", which the grid's DataMember relies
        ' on.
        da.TableMappings.Add("Table", "lookup")
        da.Fill(ds)
        DataGridView1.DataSource = ds
        DataGridView1.DataMember = "lookup"

        DataGridView1.Columns("ID").Visible = False
        DataGridView1.Columns("PubEan").ReadOnly = True
        DataGridView1.Columns("PubName").ReadOnly = True
        DataGridView1.Columns("oldcode").Visible = False

        ' Only the grid columns are removed; the dataset keeps these fields, so UpdateDB can still
        ' read and write them.
        DataGridView1.Columns.Remove("AccountRef")
        DataGridView1.Columns.Remove("InvoiceNLCode")
        DataGridView1.Columns.Remove("CreditNLCode")
        DataGridView1.Columns.Remove("DeptNo")
        DataGridView1.Columns.Remove("InvTaxCodeZ")
        DataGridView1.Columns.Remove("InvTaxCodeNZ")

        'Build Sage Supplier List
        Dim sageDT As System.Data.DataTable = New DataTable
        ' These column names must match the ValueMember and DisplayMember below, and
        ' CellValueChanged reads them too.
        Dim column As DataColumn = New DataColumn("AccountCode")
        sageDT.Columns.Add(column)
        column = New DataColumn("DisplayName")
        sageDT.Columns.Add(column)
        AccountsBuildSupplierTable(sageDT)

        Dim comboBoxColumn As DataGridViewComboBoxColumn = New DataGridViewComboBoxColumn

        With comboBoxColumn
            .DataSource = sageDT
            .ValueMember = "AccountCode"
            ' This column and the text column below both bind to AccountRef, so the text column
            ' shows the code held for the supplier that was picked.
            .DataPropertyName = "AccountRef"
            .DisplayMember = "DisplayName"
            .Name = "Sage Supplier"
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
        End With
        DataGridView1.Columns.Add(comboBoxColumn)


        Dim TextBoxColumn As DataGridViewTextBoxColumn = New DataGridViewTextBoxColumn

        With TextBoxColumn
            .Name = "Sage Account"
            .DataPropertyName = "AccountRef"
            .ReadOnly = True
        End With
        DataGridView1.Columns.Add(TextBoxColumn)

    End Sub

    ''' <summary>
    ''' The handler is empty, but handling the event stops the grid's default error dialog, for
    ''' example when AccountRef holds a value that is not in the supplier list.
    ''' </summary>
    Private Sub DataGridView1_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles DataGridView1.DataError

    End Sub

    ''' <summary>
    ''' Mono's combo box cell stores the picked supplier's display text in AccountRef; this puts
    ''' that supplier's account code in its place.
    ''' </summary>
    Private Sub DataGridView1_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGridView1.CellValueChanged
        ' Edits outside data rows, or in any column other than the supplier combo, are ignored.
        If e.RowIndex < 0 OrElse DataGridView1.Columns(e.ColumnIndex).Name <> "Sage Supplier" Then Exit Sub
        Dim cell As DataGridViewCell = DataGridView1.Rows(e.RowIndex).Cells(e.ColumnIndex)
        For Each supplier As DataRow In CType(DataGridView1.Columns(e.ColumnIndex), DataGridViewComboBoxColumn).DataSource.Rows
            ' Matching uses the exact display text, so if two suppliers share a name, the last one
            ' in the table wins.
            If supplier("DisplayName").ToString() = Convert.ToString(cell.Value) Then cell.Value = supplier("AccountCode")
        Next
    End Sub

    Private Sub UpdateDB()
        Dim cmd As OleDbCommand = New OleDbCommand()
        Dim dr As DataRow
        Dim good As Boolean = True
        cmd.Connection = cnnMDB

        ' Only rows in the Modified state are written; unchanged rows send no command.
        For Each dr In ds.Tables(0).Rows()
            If dr.RowState = DataRowState.Modified Then
                ' An empty value passes this check, but a value such as "A1" skips the whole row
                ' and sets good to False.
                If (dr("DeptNo").ToString() <> "" And Not IsNumeric(dr("DeptNo").ToString())) Or
                  (dr("InvTaxCodeZ").ToString() <> "" And Not IsNumeric(dr("InvTaxCodeZ").ToString())) Or
                  (dr("InvTaxCodeNZ").ToString() <> "" And Not IsNumeric(dr("InvTaxCodeNZ").ToString())) Then
                    good = False
                Else
                    ' OleDb binds the ? markers by position, so the AddWithValue calls must stay
                    ' in this order, with ID last.
                    cmd.CommandText = "update tblAccLookup set AccountRef= ?, DeptNo= ?, InvoiceNLCode= ?, CreditNLCode= ?, InvTaxCodeZ= ?, InvTaxCodeNZ= ? where ID = ?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", dr("AccountRef").ToString())
                    cmd.Parameters.AddWithValue("?", dr("DeptNo").ToString())
                    cmd.Parameters.AddWithValue("?", dr("InvoiceNLCode").ToString())
                    cmd.Parameters.AddWithValue("?", dr("CreditNLCode").ToString())
                    cmd.Parameters.AddWithValue("?", dr("InvTaxCodeZ").ToString())
                    cmd.Parameters.AddWithValue("?", dr("InvTaxCodeNZ").ToString())
                    cmd.Parameters.AddWithValue("?", dr("ID"))
                    cmd.ExecuteNonQuery()
                    cmd.Parameters.Clear()
                    OutputToLog("Updated lookup table for " & dr("PubEan").ToString(), 3)
                    ' The supplier link is changed only when the code differs from its load-time
                    ' value.
                    If dr("oldcode").ToString() <> dr("AccountRef").ToString() Then
                        AccountsUpdateSupplierLink(dr("PubEan").ToString(), dr("oldcode").ToString(), dr("AccountRef").ToString)
                    End If
                    ' Sometimes the DB gets given an off length string, this sets them all to nulls
                    cmd.CommandText = "update tblAccLookup set AccountRef= null where AccountRef=''"
                    cmd.ExecuteNonQuery()
                End If
            End If
        Next
        ' One message covers every skipped row, and the form still closes afterwards, so the edits
        ' in those rows are not saved.
        If good = False Then
            MsgBox("Some rows contained invalid numeric data in Department or Tax Codes and have not been updated")
        End If

    End Sub

End Class
