' Stand-in for System.Data.OleDb with the Jet provider, which Mono does not implement.
' Compiled into the program where the build is not on Windows; Visual Basic binds these classes
' before System.Data's. The Access file that Data Source names is an SQLite database here, opened
' through Debian's Mono.Data.Sqlite; a connection whose Extended Properties name Jet's text driver
' has a folder as Data Source and reads its files as tables. Only the members the program calls.
Imports System.Data.Common
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection

        Public Property ConnectionString As String
        Friend Property Database As SqliteConnection
        ''' <summary>
        ''' The folder of Jet's text driver; Nothing for a database connection.
        ''' </summary>
        Friend Property TextFolder As String

        Public Sub Open()
            Dim csbConnection As New DbConnectionStringBuilder With {.ConnectionString = ConnectionString}
            Dim strSource As String = LocalPath(csbConnection("Data Source"))
            If csbConnection.ContainsKey("Extended Properties") AndAlso
               csbConnection("Extended Properties").ToString.StartsWith("text", StringComparison.OrdinalIgnoreCase) Then
                TextFolder = strSource
            Else
                ' Jet refuses a file that is not there, where SQLite would make a new one.
                If Not File.Exists(strSource) Then Throw New FileNotFoundException("Could not find file '" & strSource & "'.")
                Database = New SqliteConnection("Data Source=" & strSource)
                Database.Open()
            End If
        End Sub

        Public Sub Close()
            If Database IsNot Nothing Then Database.Close()
        End Sub

        ''' <summary>
        ''' SQLite is native code and knows nothing of MONO_IOMAP, so backslashes become slashes.
        ''' </summary>
        Friend Shared Function LocalPath(ByVal pstrPath As String) As String
            Return pstrPath.Replace("\", "/")
        End Function

    End Class

    Public Class OleDbCommand

        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = SqliteCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' Parameters bind to the ? placeholders in the order they were added. Access's
        ''' "delete * from" is the one form the program uses that SQLite does not take.
        ''' </summary>
        Friend Function SqliteCommand() As SqliteCommand
            Dim cmd As New SqliteCommand(Regex.Replace(CommandText, "^\s*delete\s+\*\s+from\s", "delete from ", RegexOptions.IgnoreCase), Connection.Database)
            For Each objValue As Object In Parameters.Values
                cmd.Parameters.Add(New SqliteParameter With {.Value = objValue})
            Next
            Return cmd
        End Function

    End Class

    Public Class OleDbParameterCollection

        Friend ReadOnly Property Values As New List(Of Object)

        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub

        Public Sub Clear()
            Values.Clear()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Public Property SelectCommand As OleDbCommand
        Public ReadOnly Property TableMappings As New DataTableMappingCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand With {.CommandText = selectCommandText, .Connection = selectConnection}
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            If SelectCommand.Connection.TextFolder IsNot Nothing Then Return FillFromText(dataSet)
            Using cmd As SqliteCommand = SelectCommand.SqliteCommand(), da As New SqliteDataAdapter(cmd)
                For Each dtm As DataTableMapping In TableMappings
                    da.TableMappings.Add(dtm.SourceTable, dtm.DataSetTable)
                Next
                Return da.Fill(dataSet)
            End Using
        End Function

        ''' <summary>
        ''' Jet's text driver with HDR=YES: "Select * from name" reads the file name in the folder;
        ''' its first line names the columns, every other line is a row of text values, a field in
        ''' double quotes is kept whole and a short line is padded with empty values.
        ''' </summary>
        Private Function FillFromText(ByVal dataSet As DataSet) As Integer
            Dim strFile As String = Regex.Match(SelectCommand.CommandText, "^\s*select\s+\*\s+from\s+(.+?)\s*$", RegexOptions.IgnoreCase).Groups(1).Value
            Dim astrLines() As String = File.ReadAllLines(Path.Combine(SelectCommand.Connection.TextFolder, OleDbConnection.LocalPath(strFile)))
            Dim dtTable As DataTable = dataSet.Tables.Add("Table")
            For Each strName As String In SplitCsv(astrLines(0))
                dtTable.Columns.Add(strName, GetType(String))
            Next
            For Each strLine As String In astrLines.Skip(1)
                If strLine <> "" Then
                    Dim drRow As DataRow = dtTable.NewRow()
                    Dim astrFields() As String = SplitCsv(strLine)
                    For lngField As Integer = 0 To Math.Min(astrFields.Length, dtTable.Columns.Count) - 1
                        drRow(lngField) = astrFields(lngField)
                    Next
                    dtTable.Rows.Add(drRow)
                End If
            Next
            Return dtTable.Rows.Count
        End Function

        Private Shared Function SplitCsv(ByVal pstrLine As String) As String()
            Return Regex.Matches(pstrLine, "(?<=^|,)(""(?:[^""]|"""")*""|[^,]*)").Cast(Of Match)().
                Select(Function(m) If(m.Value.StartsWith(""""), m.Value.Substring(1, m.Value.Length - 2).Replace("""""", """"), m.Value)).ToArray()
        End Function

    End Class

End Namespace

Namespace Global.JRO

    ''' <summary>
    ''' Stand-in for the Jet and Replication Objects engine that compacts an Access file: here it
    ''' copies the SQLite database into a new, compacted file.
    ''' </summary>
    <Runtime.InteropServices.ProgId("JRO.JetEngine")>
    Public Class JetEngine

        Public Sub CompactDatabase(ByVal SourceConnection As String, ByVal DestConnection As String)
            Dim cnSource As New Data.OleDb.OleDbConnection With {.ConnectionString = SourceConnection}
            cnSource.Open()
            Using cmd As New SqliteCommand("vacuum into ?", cnSource.Database)
                cmd.Parameters.Add(New SqliteParameter With {.Value = Data.OleDb.OleDbConnection.LocalPath(New DbConnectionStringBuilder With {.ConnectionString = DestConnection}("Data Source"))})
                cmd.ExecuteNonQuery()
            End Using
            cnSource.Database.Close()
        End Sub

    End Class

End Namespace
