' Stand-in for the Batch web site (book trade clearing house portal) that the
' program downloads statement and remittance CSV files from.
' Usage: BatchPortal.exe <port> <dataFolder>
'   <dataFolder>/accounts.csv            SAN,User,Password (one account a line)
'   <dataFolder>/<SAN>/statements.csv    statement rows (20 fields)
'   <dataFolder>/<SAN>/remittances.csv   remittance rows (13 fields)

Module Program

    Private Const STATEMENT_TITLES As String = "BsSan,BsEan,BsName,PubSan,PubEan,PubName,DelSan,DelEan,TransDate,TransNo,TransType,DueDate,Currency,OrigValue,OrigVat,OsValue,OsVat,CurrentStat,NewStat,InvNo"
    Private Const REMITTANCE_TITLES As String = "PubSan,PubEan,PubName,TransDate,TransNo,Currency,TransType,DueDate,OrigValue,OrigVat,OsValue,OsVat,Paid"
    Private Const DATE_FORMAT As String = "dd-MMM-yyyy"

    Private strDataFolder As String

    Sub Main(ByVal args As String())
        Dim strPrefix As String = "http://127.0.0.1:" & args(0) & "/"
        Dim objListener As New HttpListener()

        strDataFolder = args(1)
        objListener.Prefixes.Add(strPrefix)
        objListener.Start()
        Console.WriteLine("Batch portal stand-in listening on " & strPrefix)
        Console.Out.Flush()

        Do
            Dim objContext As HttpListenerContext = objListener.GetContext()
            Try
                Dim baAnswer As Byte() = Encoding.UTF8.GetBytes(Answer(objContext.Request.RawUrl))
                objContext.Response.StatusCode = 200
                objContext.Response.ContentType = "text/plain"
                objContext.Response.ContentLength64 = baAnswer.Length
                objContext.Response.OutputStream.Write(baAnswer, 0, baAnswer.Length)
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString())
            Finally
                objContext.Response.Close()
            End Try
        Loop
    End Sub

    ' Builds the whole answer for one request; every line ends with CRLF.
    Private Function Answer(ByVal strRawUrl As String) As String
        Dim dicQuery As Dictionary(Of String, String) = ParseQuery(strRawUrl)
        Dim strPage As String = QueryValue(dicQuery, "ppage")
        Dim strSan As String = QueryValue(dicQuery, "ploginid")
        Dim strToday As String = DateTime.Today.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)
        Dim lstLines As New List(Of String)
        Dim lstRows As List(Of String)

        If Not IsValidLogin(strSan, QueryValue(dicQuery, "puser"), QueryValue(dicQuery, "ppassword")) Then
            lstLines.Add("Invalid login details")
        ElseIf strPage = "bchstatement_all.csv" Then
            lstRows = ReadLines(Path.Combine(Path.Combine(strDataFolder, strSan), "statements.csv"))
            lstLines.Add("HEADER,STATEMENT," & strSan & "," & strToday)
            lstLines.Add(STATEMENT_TITLES)
            lstLines.AddRange(lstRows)
            lstLines.Add("FOOTER," & lstRows.Count)
        ElseIf strPage = "bchremittance.csv" Then
            Dim strDueBy As String = QueryValue(dicQuery, "p_due_by")
            lstRows = ReadLines(Path.Combine(Path.Combine(strDataFolder, strSan), "remittances.csv"))
            If strDueBy <> "" Then lstRows = RowsDueBy(lstRows, strDueBy)
            lstLines.Add("HEADER,REMITTANCE," & strSan & "," & strToday & "," & If(strDueBy <> "", strDueBy, strToday))
            lstLines.Add(REMITTANCE_TITLES)
            lstLines.AddRange(lstRows)
            lstLines.Add("FOOTER," & lstRows.Count)
        Else
            lstLines.Add("Unknown page: " & strPage)
        End If

        Return String.Join(vbCrLf, lstLines) & vbCrLf
    End Function

    ' Remittance rows whose DueDate (field index 7) is on or before strDueBy.
    Private Function RowsDueBy(ByVal lstRows As List(Of String), ByVal strDueBy As String) As List(Of String)
        Dim lstResult As New List(Of String)
        Dim dtDueBy As DateTime
        Dim dtRow As DateTime

        If Not DateTime.TryParse(strDueBy, CultureInfo.InvariantCulture, DateTimeStyles.None, dtDueBy) Then Return lstResult
        For Each strRow As String In lstRows
            Dim strFields As String() = strRow.Split(","c)
            If strFields.Length > 7 AndAlso DateTime.TryParse(strFields(7), CultureInfo.InvariantCulture, DateTimeStyles.None, dtRow) Then
                If dtRow <= dtDueBy Then lstResult.Add(strRow)
            End If
        Next
        Return lstResult
    End Function

    Private Function IsValidLogin(ByVal strSan As String, ByVal strUser As String, ByVal strPassword As String) As Boolean
        For Each strLine As String In ReadLines(Path.Combine(strDataFolder, "accounts.csv"))
            Dim strFields As String() = strLine.Split(New Char() {","c}, 3)
            If strFields.Length = 3 AndAlso strFields(0) = strSan AndAlso strFields(1) = strUser AndAlso strFields(2) = strPassword Then
                Return True
            End If
        Next
        Return False
    End Function

    ' Non-blank lines of a file; a missing file gives no lines.
    Private Function ReadLines(ByVal strFile As String) As List(Of String)
        Dim lstLines As New List(Of String)
        If File.Exists(strFile) Then
            For Each strLine As String In File.ReadAllLines(strFile)
                If strLine.Trim() <> "" Then lstLines.Add(strLine)
            Next
        End If
        Return lstLines
    End Function

    ' Name=value pairs after the "?" (or after the last "/" when there is no "?").
    ' Only %xx escapes are decoded, so a "+" in a password stays a "+".
    Private Function ParseQuery(ByVal strRawUrl As String) As Dictionary(Of String, String)
        Dim dicQuery As New Dictionary(Of String, String)
        Dim lngPos As Integer = strRawUrl.IndexOf("?"c)
        Dim strQuery As String

        If lngPos < 0 Then lngPos = strRawUrl.LastIndexOf("/"c)
        strQuery = strRawUrl.Substring(lngPos + 1)
        For Each strPair As String In strQuery.Split("&"c)
            Dim lngEquals As Integer = strPair.IndexOf("="c)
            If lngEquals > 0 Then
                dicQuery(Uri.UnescapeDataString(strPair.Substring(0, lngEquals))) = Uri.UnescapeDataString(strPair.Substring(lngEquals + 1))
            End If
        Next
        Return dicQuery
    End Function

    Private Function QueryValue(ByVal dicQuery As Dictionary(Of String, String), ByVal strName As String) As String
        If dicQuery.ContainsKey(strName) Then Return dicQuery(strName)
        Return ""
    End Function

End Module
