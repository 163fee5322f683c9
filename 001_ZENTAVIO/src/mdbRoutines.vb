Module mdbroutines

    ' These are the only ones that you need to alter for each 
    '   product and they should be the ONLY ones ALTERED 
    '   If you use other VERY similar modules - just copy these in
    Public gstrMDBPath As String
    Public cnnMDB As OleDb.OleDbConnection

    Public Sub UpgradeDB()
        ' This should be executed every time you add / chnage any data 
        '   structures in the database
        'It's not perfect but it's a start!
        ' You should not execute any DDL commands in other parts of your code

        ' A loop would be better to make structural changes - left as an exercise for the reader
        On Error Resume Next

        ' Every statement runs under Resume Next. Each one fails harmlessly once it has already
        ' been applied, so running the whole sequence on every open is repeatable.
        Dim cmd As New OleDb.OleDbCommand
        cmd.Connection = cnnMDB
        ' On an older database this adds the columns and the next two statements convert three of
        ' them to text. Once InvoiceNLCode exists the add fails as a whole, the drop finds nothing
        ' and the text add fails, so nothing changes.
        cmd.CommandText = "alter table tblAccLookup add DeptNumber int, InvoiceNLCode text(50), CreditNLCode text(50), InvoiceTaxCodeZ int, InvoiceTaxCodeNZ int"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "alter table tblAccLookup drop column DeptNumber, InvoiceTaxCodeZ, InvoiceTaxCodeNZ"
        cmd.ExecuteNonQuery()

        cmd.CommandText = "alter table tblAccLookup add DeptNo text(10), InvTaxCodeZ text(10), InvTaxCodeNZ text(10)"
        cmd.ExecuteNonQuery()

        ' Nulls are turned into empty strings so rows created before these columns existed read as
        ' blank text.
        cmd.CommandText = "update tblacclookup set InvoiceNLCode='' where InvoiceNLCode Is Null"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "update tblacclookup set CreditNLCode='' where CreditNLCode Is Null"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "update tblacclookup set Deptno='' where DeptNo Is Null"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "update tblacclookup set InvTaxCodeZ='' where InvTaxCodeZ Is Null"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "update tblacclookup set InvTaxCodeNZ='' where InvTaxCodeNZ Is Null"
        cmd.ExecuteNonQuery()

        '' Changes as part of accounts multi-currency version (15.3.0)
        cmd.CommandText = "alter table zttblStatementTrans add CurrencyCode text(10)"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "alter table zttblPaymentTrans add CurrencyCode text(10)"
        cmd.ExecuteNonQuery()

        ' Rows that predate the currency column are assumed to be in GBP.
        cmd.CommandText = "update zttblStatementTrans set CurrencyCode='GBP' where CurrencyCode Is Null"
        cmd.ExecuteNonQuery()
        cmd.CommandText = "update zttblPaymentTrans set CurrencyCode='GBP' where CurrencyCode Is Null"
        cmd.ExecuteNonQuery()

        '' Changes as part of version 16.1
        cmd.CommandText = "alter table zttblPaymentTrans add DeliverySan text(50)"
        cmd.ExecuteNonQuery()

        cmd = Nothing

    End Sub

    Public Sub OpenMDB()

        Try
            ' A connection is built only when none is held. Code that needs a new path must call
            ' CloseMDB first.
            If cnnMDB Is Nothing Then
                cnnMDB = New OleDb.OleDbConnection

                cnnMDB.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                    "Data Source=" & gstrMDBPath & ";"

                cnnMDB.Open()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
            ' Dropped, so that the next OpenMDB tries again.
            cnnMDB = Nothing
        End Try

    End Sub

    Public Sub CloseMDB()

        If Not cnnMDB Is Nothing Then cnnMDB.Close()
        cnnMDB = Nothing

    End Sub

    ''' <summary>
    ''' All errors are swallowed, including those raised before Params is loaded, so logging never
    ''' interrupts the caller.
    ''' </summary>
    Public Sub OutputToLog(ByVal pstrText As String, Optional ByVal pintLevel As Integer = 1)
        On Error GoTo ErrorHandler

        'Out put to the log
        Dim cmd As New OleDb.OleDbCommand

        OpenMDB()
        'Only output if at the correct level
        If pintLevel <=
                CInt(init.Params.Item("Config/LogLevel")) Then
            pstrText = "(" & PACKAGE_VERSION & ") " & pstrText
            cmd.Connection = cnnMDB
            ' OleDb binds ? placeholders by position, not by the parameter name given.
            cmd.CommandText = "Insert into tblLog (LogText) Values (?)"
            cmd.Parameters.AddWithValue("@LogText", pstrText)
            cmd.ExecuteNonQuery()
        End If

        cmd = Nothing
        Exit Sub

ErrorHandler:
        Exit Sub

    End Sub

    Public Sub ClearLog()

        Dim cmd As New OleDb.OleDbCommand

        OpenMDB()

        cmd.Connection = cnnMDB
        cmd.CommandText = "Delete from tblLog"
        cmd.ExecuteNonQuery()

        cmd = Nothing

        ' Written after the delete so that the log starts with this entry, at level 2 only.
        OutputToLog("Log file cleared", 2)

    End Sub

    ''' <summary>
    ''' pstrMDBTable must name a table that has a PaidAmount column.
    ''' </summary>
    Public Sub ClearZeroPayments(ByVal pstrMDBTable As String)

        ' Deletes any payments with a 0.00 value as they are useless and can cause a problem
        '    with the accounts import files

        Dim cmd As New OleDb.OleDbCommand

        OpenMDB()

        cmd.Connection = cnnMDB
        cmd.CommandText = "Delete from " & pstrMDBTable & " where PaidAmount = 0"
        cmd.ExecuteNonQuery()

        cmd = Nothing

    End Sub

    ''' <summary>
    ''' Returns "" when no row matches. If several rows share the EAN, the last one read wins.
    ''' </summary>
    Public Function LookupPubEan(ByVal pstrEAN As String) As String

        OpenMDB()

        Dim da As New OleDb.OleDbDataAdapter _
                    ("Select PubName from tblAccLookup where PubEan = ?", _
                            cnnMDB)
        da.SelectCommand.Parameters.AddWithValue("@PubEan", If(pstrEAN, ""))
        Dim ds As New DataSet("lookup")
        Dim dr As DataRow

        LookupPubEan = ""

        da.Fill(ds)

        For Each dr In ds.Tables(0).Rows
            LookupPubEan = dr!PubName.ToString

        Next

    End Function

    Public Sub AddPubEan(ByVal pstrEAN As String, ByVal pstrName As String)

        'Add a new record to the lookup table
        Dim cmd As New OleDb.OleDbCommand

        OpenMDB()

        cmd.Connection = cnnMDB
        cmd.CommandText = "insert into tblAccLookup (PubEan, PubName) Values " & _
            "(?, ?)"
        cmd.Parameters.AddWithValue("@PubEan", If(pstrEAN, ""))
        cmd.Parameters.AddWithValue("@PubName", If(pstrName, ""))
        cmd.ExecuteNonQuery()


        cmd = Nothing

        OutputToLog("Account lookup added for " & pstrEAN & " = " & pstrName, 2)

    End Sub

    Public Sub SaveLog(ByVal pstrFile As String)

        OpenMDB()

        Dim tfFile As New TextFile

        tfFile.Path = pstrFile
        tfFile.OpenMode = TextFile.TextFileOpenMode.tfOpenTruncateWrite
        tfFile.OpenFile()

        ' ID breaks ties between entries that share the same LogDateTime.
        Dim da As New OleDb.OleDbDataAdapter("Select * from tblLog Order By LogDateTime, ID", cnnMDB)
        Dim ds As New DataSet("logentries")
        Dim dr As DataRow

        Try
            da.Fill(ds)

            For Each dr In ds.Tables(0).Rows
                tfFile.Text = dr!LogDateTime.ToString & ": " & dr!LogText.ToString
                tfFile.OutputLine()
            Next
        Finally
            tfFile.CloseFile()
        End Try

    End Sub

    Public Sub ClearMDBTable(ByVal pstrTable As String)

        ' simply removes all records from a table
        Dim cmd As New OleDb.OleDbCommand

        OpenMDB()

        cmd.Connection = cnnMDB
        cmd.CommandText = "delete * from " & pstrTable
        cmd.ExecuteNonQuery()

        cmd = Nothing

    End Sub

    ''' <summary>
    ''' The input must be day/month/year with two slashes. For example, "1/2/3" becomes "2/1/3".
    ''' With fewer parts an IndexOutOfRangeException is raised.
    ''' </summary>
    Public Function SQLDate(ByVal pstrDate As String) As String

        ' Converts from the standard date format to the Access format by swapping the day/month around
        Dim astrDate() As String = pstrDate.Split("/")


        SQLDate = astrDate(1) & "/" & astrDate(0) & "/" & astrDate(2)

    End Function

    Public Function ContainsRecords(ByVal pstrTable As String) As Boolean

        Dim strSQL As String = ""

        Try

            OpenMDB()

            ' A full SELECT statement is used as given. Anything else is treated as a table name.
            ' The seven characters include the trailing space.
            If Left$(pstrTable, 7).ToUpper = "SELECT " Then
                strSQL = pstrTable
            Else
                strSQL = "Select * from " & pstrTable
            End If

            Dim da As New OleDb.OleDbDataAdapter(strSQL, cnnMDB)
            Dim ds As New DataSet("tablerows")

            da.Fill(ds)

            ContainsRecords = (ds.Tables(0).Rows.Count > 0)

        Catch ex As Exception
            ' On failure the menu form is closed and False is returned.
            MsgBox(ex.Message)
            frmMenu.Close()

        End Try

    End Function

    Public Sub CompactMDB()

        ' There has been a serious anomoly in Access 2000 where ADO can cause spurious error messages of 
        ' duplicate records. However this error can be solved by a 'Compact database' routine 

        Dim strTemp As String
        Dim strFolder As String = ""
        Dim strName As String = ""
        Dim strDrive As String = ""
        Dim strExt As String = ""

        On Error GoTo ErrorHandler

        OutputToLog("Database compact started", 2)

        ' Close the connection:
        CloseMDB()

        strTemp = "d" & TempFileNumber()
        glrSplitPath(gstrMDBPath, strDrive, strFolder, strName, strExt)
        strTemp = strDrive & strFolder & strTemp

        ' Compact into the temporary copy, then put the copy in the database's place
        CreateObject("JRO.JetEngine").CompactDatabase("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & gstrMDBPath, _
            "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strTemp)
        Kill(gstrMDBPath)
        Rename(strTemp, gstrMDBPath)

        ' Open the connection
        OpenMDB()

        Exit Sub

ErrorHandler:
        MsgBox("Database compact failed: ")
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns the file name only, without folder or extension.
    ''' </summary>
    Public Function DBName() As String

        'Gives us the name of the current database
        Dim strFolder As String = ""
        Dim strName As String = ""
        Dim strDrive As String = ""
        Dim strExt As String = ""

        glrSplitPath(gstrMDBPath, strDrive, strFolder, strName, strExt)

        DBName = strName

    End Function

    ''' <summary>
    ''' For example, "C:\Data\Books.mdb" gives Drive "C:", Folder "\Data\", FileName "Books" and
    ''' Extension ".mdb". For "\\srv\share\f.mdb", Drive is "\\srv". With no backslash only FileName
    ''' and Extension are set.
    ''' </summary>
    Public Sub glrSplitPath(ByVal FullPath As String, ByRef Drive As String, _
                ByRef Folder As String, _
                ByRef FileName As String, ByRef Extension As String)

        'DESCRIPTION: A procedure used to get:
        '    -The drive from a string containing a full path (Example: C:)
        '    -The folder from a string containing a full path (Example: \Program Files\)
        '    -The file name from a string containing a full path (Example: MSDev.Exe)
        '    -The extension from a string containing a full path (Example: .Exe)
        'ARGUMENTS:
        '    -FULLPATH: The string containing the full path
        '    -DRIVE: The variable that will receive the drive portion
        '    -FOLDER: The variable that will receive the folder portion
        '    -FILENAME: The variable that will receive the filename portion
        '    -EXTENSION: The variable that will receive the file extension
        Dim X As Integer            'Loop counter
        Dim Pos As Integer          'Position return by Instr

        Dim TotalParts As Integer
        Dim PathParts() As String
        Dim ServerName As String

        On Error GoTo ErrorHandler

        'Initialize the variables
        Drive = vbNullString
        Folder = vbNullString
        FileName = vbNullString
        Extension = vbNullString

        'Handle server names in path...
        If Left$(FullPath, 2) = "\\" Then
            ServerName = "\\"
            'Strip out the server names
            FullPath = Mid(FullPath, 3)
        End If

        'Split the path in all the subdirectories...files
        PathParts = Split(FullPath, "\")

        'Calculate the total count of parts composing the path
        TotalParts = UBound(PathParts)

        'We have at least one part in the array
        If TotalParts >= 1 Then

            'Extract the drive portion
            Drive = ServerName & PathParts(0)

            'Build the folder part
            For X = 1 To TotalParts - 1 Step 1
                Folder = Folder & PathParts(X) & "\"
            Next X

            'Add the first and last "\" in the folder
            Folder = "\" & Folder

        End If

        'Extract the file name and extension
        FileName = PathParts(TotalParts)
        ' The extension is taken from the last dot and includes the dot, so "a.b.mdb" gives
        ' FileName "a.b".
        Pos = InStrRev(FileName, ".")

        'Extract the extension if one if found in the file name...
        If Pos > 0 Then
            Extension = Mid(FileName, Pos)
            FileName = Left$(FileName, Pos - 1)
        End If

        Exit Sub

ErrorHandler:
        X = Err.Number
        ' The error is raised again so the caller sees the original failure.
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
        Exit Sub

    End Sub

End Module
