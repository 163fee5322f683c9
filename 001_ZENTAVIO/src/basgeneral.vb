Imports System.Data.OleDb
Imports WinHttp


Module basgeneral
    'Application Certifucation Parameters
    Public Const PACKAGE_DISPLAYNAME = "Batch Integration Software"
    Public Const PACKAGE_COPYRIGHT = "Copyright  Sample Software Ltd 2026, all rights reserved"
    Public Const PACKAGE_WEBADDRESS = "www.batch.co.uk/pages/fulltext.asp?ID=32"
    Public Const PACKAGE_SUPPORTEMAIL = "Email: support@service.example, Tel: +44 (0)20 7946 0000 "
    Public Const PACKAGE_VERSION = "16.1"


    'Sage constants
    Public Const SAGECOMPANYPATH As String = "C:\ProgramData\Sage\Accounts\2025"
    Public Const SAGEVERSIONSTART = 24
    Public Const SAGEVERSIONS As Integer = 21
    Public Const SAGESERIAL As String = "YOUR_SAGE_SERIAL"
    Public Const SAGEACTIVATION As String = "YOUR_SAGE_ACTIVATION_KEY"
    Public Const SAGEAPPLICATION As String = "YOUR_SAGE_APPLICATION"
    Public Const SAGECOMPANY As String = "Batch"

    Public Const STATHEADERS As Integer = 3                 ' No of lines of header detail in the CSV
    Public Const STATTRAILERTEXTFIELDNUMBER As Integer = 0
    ''' <summary>
    ''' A row is the trailer only when field 0 equals this text exactly, case included. Its field 1
    ''' holds the expected count of data rows.
    ''' </summary>
    Public Const STATTRAILERTEXT As String = "FOOTER"
    Public Const STATTRAILERRECCOUNTFIELDNUMBER As Integer = 1

    ' New CSV layout Feb 2014
    Public Const STATBsSan = 0
    Public Const STATBsEan = 1
    Public Const STATBsName = 2
    Public Const STATPubSan = 3
    Public Const STATPubEan = 4
    Public Const STATPubName = 5
    Public Const STATDeliverySan = 6
    Public Const STATDeliveryEan = 7
    Public Const STATTransactionDate = 8
    Public Const STATTransactionNo = 9
    Public Const STATTransType = 10
    Public Const STATDueDate = 11
    Public Const STATCurrency = 12
    Public Const STATOriginalValue = 13
    Public Const STATOriginalVat = 14
    Public Const STATOsValue = 15
    Public Const STATOsVat = 16
    Public Const STATCurrentStatus = 17
    Public Const STATNewStatus = 18
    Public Const STATInvoiceNo = 19

    ''' <summary>
    ''' The text driver takes line one as column names, but rows are read by ordinal. The STAT index
    ''' constants must follow the order of these names, and inserting a name here shifts every later
    ''' index.
    ''' </summary>
    Public Const STATHedOne = "BsSan,BsEan,BsName,PubSan,PubEan,PubName,DelSan,DelEan,TransDate," & _
                              "TransNo,TransType,DueDate,Currency,OrigValue,OrigVat," & _
                              "OsValue,OsVat,CurrentStat,NewStat,InvNo"
    ''' <summary>
    ''' Twenty fields, one per column. The sample dates sit at indexes 8 and 11 and 0.0 at 13 to 16,
    ''' matching the date and value constants above. The text driver guesses column types from data
    ''' rows, so this row makes those columns read as dates and numbers rather than text.
    ''' </summary>
    Public Const STATHedTwo = ",,,,,,,,01-Jan-2014,,,01-Jan-2014,,0.0,0.0,0.0,0.0,,,"

    ''' <summary>
    ''' Same double use as STATHEADERS, for the payment file.
    ''' </summary>
    Public Const PAYHEADERS As Integer = 3                 ' No of lines of header detail in the CSV
    Public Const PAYTRAILERTEXTFIELDNUMBER As Integer = 0
    Public Const PAYTRAILERTEXT As String = "FOOTER"
    Public Const PAYTRAILERRECCOUNTFIELDNUMBER As Integer = 1
    Public Const PAYBsSan = -1
    Public Const PAYPubSan = 0
    Public Const PAYPubEan = 1
    Public Const PAYPubName = 2
    Public Const PAYTransactionDate = 3
    Public Const PAYTransactionNo = 4
    Public Const PAYCurrency = 5
    Public Const PAYTransType = 6
    Public Const PAYDueDate = 7

    Public Const PAYOriginalValue = 8
    Public Const PAYOriginalVat = 9
    Public Const PAYOsValue = 10
    Public Const PAYOsVat = 11
    Public Const PAYPaid = 12
    ''' <summary>
    ''' Thirteen names with no BsSan column, which is why PAYBsSan is -1.
    ''' </summary>
    Public Const PAYHedOne = "PubSan,PubEan,PubName,TransDate,TransNo,Currency," & _
    "TransType,DueDate,OrigValue,OrigVat,OsValue,OsVat,Paid"
    ''' <summary>
    ''' Thirteen fields, with dates at 3 and 7 and 0.0 at 8 to 11, matching the PAY date and value
    ''' constants.
    ''' </summary>
    Public Const PAYHedTwo = ",,,01-Jan-2014,,,,01-Jan-2014,0.0,0.0,0.0,0.0,"


    Public Function h2anz(ByVal pstrValue As String, ByVal pstrDefault As String) As String
        ' The default is returned for Nothing, empty or whitespace-only input.
        Return IIf(IsBlank(pstrValue), pstrDefault, pstrValue).ToString
    End Function

    Public Sub CloseForm(ByVal pstrFormName As String)
        Dim objErr As System.Exception

        Try
            ' OpenForms returns Nothing for a form that is not open. The resulting exception is
            ' caught, so closing a form that is not open does nothing.
            My.Application.OpenForms(pstrFormName).Close()
        Catch ex As Exception
            objErr = ex
        End Try
    End Sub
    Public Sub HourGlass(Optional ByVal State As Boolean = True)
        ' ******************************************
        ' Set hourglass cursor
        ' ******************************************
        Dim objErr As System.Exception

        Try
            If State = True Then
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Else
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        Catch ex As Exception
            objErr = ex
        End Try
    End Sub
    Public Function EOMDate() As String
        ' *****************************************************
        'Description
        ' Shared routine to supply the End Of Previous Month Date
        ' *****************************************************
        Dim dtmThisMonth As DateTime = DateTime.Now

        ' Subtracting today's day number steps back to the last day of the previous month. For
        ' example, on 15 March, 15 days back is the end of February. The month name follows the
        ' current culture.
        dtmThisMonth = dtmThisMonth.AddDays((DateTime.Now.Day * -1))
        Return dtmThisMonth.ToString("dd-MMM-yy")
    End Function
    Public Function DownloadAndValidateStatements(ByVal pstrMDBTable As String, _
    Optional ByVal pintSilent As Boolean = False) As Long
        ' Composite procedure called from form
        ' Download statement files, process the downloaded file
        ' Return 0 if all passed
        ' Return 1 if we download OK but the result contained undefined suppliers
        ' Return -1 otherwise
        Dim intAnswer As Long
        Dim strFileName As String
        Dim lngResult As Long
        Dim lngValResult As Long

        HourGlass(True)

        ' Stays -1 unless validation returns 0 or 1.
        DownloadAndValidateStatements = -1
        ' Check if we have already got records in the statement table
        ' If we are running from the service then set this to 2 to show no previous
        ' Otherwise ask the user if they want to reprocess

        If mdbroutines.ContainsRecords(pstrMDBTable) Then
            ' A silent run answers 2, which is not vbOK. An unfinished earlier run is therefore
            ' left in place and this run is cancelled, never cleared.
            If pintSilent Then
                intAnswer = 2
            Else
                ' DefaultButton2 makes Cancel the default, so pressing Enter keeps the existing
                ' rows.
                intAnswer = MsgBox(init.Params.get("Messages/StatIncomplete"), MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.OkCancel, "Messages/StatIncomplete")
            End If
        Else
            intAnswer = vbOK
        End If

        ' Only OK continues. The table is emptied before the download starts, so a failed download
        ' leaves it empty.
        If intAnswer = vbOK Then

            ' Clear the Statements table
            mdbroutines.ClearMDBTable(pstrMDBTable)

            ' The prefix keeps statement and payment files apart when both are made in the same
            ' second.
            strFileName = "s" & TempFileNumber()

            If DownloadStatements(strFileName, pintSilent) Then
                lngResult = ProcessStatementsStageOne(strFileName, "zttblStatementTrans")
                ' Zero data rows still counts as success. Only -1 (count mismatch) and -2 (no
                ' trailer) fail.
                If lngResult >= 0 Then
                    mdbroutines.OutputToLog(CStr(lngResult) & " statement records downloaded from Batch", 1)

                    ' Validate Statement records
                    ' Options are:1 = contains undefined suppliers
                    '             2 = contains statements not for us (BsSan incorrect)
                    '             0 = validation ok code must be in place for non-zero returns
                    lngValResult = ValidateDownload("zttblStatementTrans")

                    Select Case lngValResult
                        Case 0 ' Processing Succesful
                            DownloadAndValidateStatements = 0
                            ' All done 
                        Case 1 ' Undefined Suppliers Referenced
                            DownloadAndValidateStatements = 1
                            mdbroutines.OutputToLog("Downloaded statements contains records for undefined suppliers", 2)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/StatProcess1"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsStatProcess1")
                            End If
                        ' This case sets no result, so a file for another SAN returns -1, the same
                        ' as a failed download.
                        Case 2 ' Statements contained are not for us
                            mdbroutines.OutputToLog("Downloaded statements contains records not for us", 1)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/StatProcess2"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsStatProcess2")
                            End If
                        Case Else ' Something unknown went wrong
                            mdbroutines.OutputToLog("Unknown error code returned during statement validation", 1)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/StatProcessUK"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsStatProcessUK")
                            End If
                    End Select

                Else ' Failed to download any rows
                    mdbroutines.OutputToLog("Failed to download statements from Batch", 1)
                    If Not pintSilent Then
                        MsgBox(init.Params.get("ErrorMsgs/StatProcessDL"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsStatProcessDL = " & CStr(lngResult))
                    End If

                End If
            Else
                mdbroutines.OutputToLog("Failed to download statements from Batch", 1)
                If Not pintSilent Then
                    MsgBox(init.Params.get("ErrorMsgs/StatProcessDL"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsStatProcessDL")
                End If

            End If
        Else
            mdbroutines.OutputToLog("Statement download cancelled as previous run not complete", 1)
        End If

ExitPoint:
        HourGlass(False)
    End Function

    Public Function DownloadAndValidatePayments(ByVal pstrMDBTable As String, _
    Optional ByVal pintSilent As Boolean = False, Optional ByVal pstrPayDate As String = "") As Long
        ' Composite procedure called from calling form
        ' Download payment files, process the downloaded file
        ' Return 0 if all passed
        ' Return 1 if we download OK but the result contained undefined suppliers
        ' Return -1 otherwise
        Dim intAnswer As Long
        Dim strFileName As String
        Dim lngResult As Long
        Dim lngValResult As Long

        HourGlass(True)

        DownloadAndValidatePayments = -1
        ' Check if we have already got records in the statement table
        ' if we are running from the service then set this to 2 to show no previous
        ' Otherwise ask the user if they want to reprocess

        If mdbroutines.ContainsRecords(pstrMDBTable) Then
            If pintSilent Then
                intAnswer = 2
            Else
                intAnswer = MsgBox(init.Params.get("Messages/PayIncomplete"), MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2 + MsgBoxStyle.OkCancel, "Messages/PayIncomplete")
            End If
        Else
            intAnswer = vbOK
        End If


        If intAnswer = vbOK Then

            ' Clear the Payments table
            mdbroutines.ClearMDBTable(pstrMDBTable)

            strFileName = "p" & TempFileNumber()

            If DownloadPayments(strFileName, pintSilent, pstrPayDate) Then
                lngResult = ProcessPaymentsStageOne(strFileName, "zttblPaymentTrans")
                If lngResult >= 0 Then
                    mdbroutines.OutputToLog(CStr(lngResult) & " payment records downloaded from Batch", 1)

                    ' Validate Statement records
                    ' Options are:1 = contains undefined suppliers
                    '             2 = contains statements not for us (BsSan incorrect)
                    '             0 = validation ok code must be in place for non-zero returns
                    lngValResult = ValidateDownload("zttblPaymentTrans")

                    Select Case lngValResult
                        Case 0 ' Processing Succesful
                            DownloadAndValidatePayments = 0
                            ' All done 
                        Case 1 ' Undefined Suppliers Referenced
                            DownloadAndValidatePayments = 1
                            mdbroutines.OutputToLog("Downloaded payments contains records for undefined suppliers", 2)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/PayProcess1"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsPayProcess1")
                            End If
                        Case 2 ' Statements contained are not for us
                            mdbroutines.OutputToLog("Downloaded payments contains records not for us", 1)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/PayProcess2"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsPayProcess2")
                            End If
                        Case Else ' Something unknown went wrong
                            mdbroutines.OutputToLog("Unknown error code returned during payment validation", 1)
                            If Not pintSilent Then
                                MsgBox(init.Params.get("ErrorMsgs/PayProcessUK"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsPayProcessUK")
                            End If
                    End Select

                Else ' Failed to download any rows
                    mdbroutines.OutputToLog("Failed to download payments from Batch", 1)
                    If Not pintSilent Then
                        MsgBox(init.Params.get("ErrorMsgs/PayProcessDL"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsPayProcessDL = " & CStr(lngResult))
                    End If

                End If
            Else
                mdbroutines.OutputToLog("Failed to download payments from Batch", 1)
                If Not pintSilent Then
                    MsgBox(init.Params.get("ErrorMsgs/PayProcessDL"), MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Ref: ErrorMsgsPayProcessDL")
                End If

            End If
        Else
            mdbroutines.OutputToLog("Payment download cancelled as previous run not complete", 1)
        End If

ExitPoint:
        HourGlass(False)
    End Function
    ''' <summary>
    ''' Digits are joined without padding. Example: last year digit 6, 3 March, second 7 gives
    ''' "6337.txt". Month 1 day 12 and month 11 day 2 both give "112". Only the second of the time
    ''' is used, so names repeat, and the truncating open in the download overwrites any file of the
    ''' same name.
    ''' </summary>
    Public Function TempFileNumber() As String
        'Used to generate a temporary file extension for download files
        Return Microsoft.VisualBasic.Right(DatePart("yyyy", Now).ToString(), 1) + _
        CStr(DatePart("m", Now)) + CStr(DatePart("d", Now)) + CStr(DatePart("s", Now)) + ".txt"

    End Function
    Public Function OnCheckRemoteCallBack() As Boolean


        Return True

    End Function
    Function DownloadStatements(ByVal pstrFileName As String, _
    Optional ByVal pintSilent As Boolean = False) As Boolean
        ' Get statements via HTTPS call to Batch
        ' Return value is TRUE if all went OK

        Dim objHTTP As New WinHttpRequest
        Dim baTemp() As Byte
        Dim strSAN, strUser, strPassword, strFolder As String
        Dim strMessage As String
        Dim strLogUrl As String
        Dim strResult As String


        DownloadStatements = False


        ' The download runs only when CallHome returns True for the configured SAN.
        If frmRegisterUser.CallHome(init.Params.get("BatchDetails/SAN")) Then


            HourGlass(True)

            strSAN = init.Params.get("BatchDetails/SAN")
            strUser = init.Params.get("BatchDetails/User")
            strPassword = init.Params.get("BatchDetails/Password")
            strFolder = init.Params.get("BatchDetails/Folder")

            strMessage = init.Params.get("BatchDetails/BaseUrl") & init.Params.get("BatchDetails/StatUrl")

            strMessage = Replace(strMessage, "<FOLDER>", strFolder)
            strMessage = Replace(strMessage, "<SAN>", strSAN)
            strMessage = Replace(strMessage, "<USER>", strUser)
            strMessage = Replace(strMessage, "<PASSWORD>", strPassword)
            ' Every occurrence of the password text is masked for the log only. strMessage, with
            ' the password in it, is the URL actually sent.
            strLogUrl = Replace(strMessage, strPassword, "********")

            'Do data extraction

            Try
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                ' Redirects from the service are followed rather than returned as the response.
                objHTTP.Option(WinHttpRequestOption.WinHttpRequestOption_EnableRedirects) = True
                ' Values are milliseconds: 60 seconds each for connect, send and receive. A
                ' resolve timeout of 0 means WinHTTP waits without limit.
                objHTTP.SetTimeouts(0, 60000, 60000, 60000)
                objHTTP.Open("GET", strMessage)
                objHTTP.Send()

                ' Success is decided from the reason phrase text. The numeric Status property is
                ' not read.
                If objHTTP.StatusText = "OK" Or objHTTP.StatusText = "200" Then
                    baTemp = objHTTP.ResponseBody

                    Dim objTextFile As New TextFile

                    'create a text file 
                    objTextFile.OpenMode = TextFile.TextFileOpenMode.tfOpenTruncateWrite
                    objTextFile.Path = init.Params.get("Config/TempFolder") & pstrFileName
                    objTextFile.OpenFile()

                    ' Write header to the file
                    ' We can adjust this here to use same as burst or SDO CSV
                    objTextFile.Text = STATHedOne
                    objTextFile.OutputLine()
                    objTextFile.Text = STATHedTwo
                    objTextFile.OutputLine()
                    objTextFile.CloseFile()


                    ' The header lines are written and their file closed first. The body is then
                    ' appended byte for byte, so its encoding and line endings stay exactly as the
                    ' service sent them.
                    Dim objField As IO.FileStream
                    ''create a new filestream to access the file contents as a bytestream.

                    objField = New IO.FileStream(init.Params.get("Config/TempFolder") & pstrFileName, IO.FileMode.Append)
                    ''write the file (objResponse.ResponseBody contains the file as a 'bytearray')
                    objField.Write(baTemp, 0, baTemp.Length)

                    ''cleanup
                    objField.Close()

                    ' With three lines read, the tested line is the body's first line, which must
                    ' start with HEADER.
                    strResult = CheckDownloadFile(init.Params.get("Config/TempFolder") & pstrFileName, STATHEADERS)
                    If strResult = "OK" Then
                        DownloadStatements = True
                        mdbroutines.OutputToLog("Statements downloaded to " & init.Params.get("Config/TempFolder") & pstrFileName, 2)
                    Else
                        DownloadStatements = False
                        If Not pintSilent Then
                            MsgBox("Download failed: " & strResult, MsgBoxStyle.Critical, "Download failed")
                        End If
                        mdbroutines.OutputToLog("Statement download failed from URL: " & strLogUrl, 1)
                        mdbroutines.OutputToLog("Statement download failed with message: " & strResult, 1)
                    End If

                Else
                    mdbroutines.OutputToLog("Statement download failed from URL: " & strLogUrl, 1)
                    mdbroutines.OutputToLog("Statement download return status: " & objHTTP.StatusText, 1)

                    If Not pintSilent Then
                        MsgBox("Statement download failed with status=" & objHTTP.StatusText, MsgBoxStyle.Critical, "Download failed")
                    End If
                End If

            Catch ex As Exception
                mdbroutines.OutputToLog("Statement download exception from URL: " & strLogUrl, 1)
                mdbroutines.OutputToLog("Statement download exception msg: " & ex.Message, 1)
                If Not pintSilent Then
                    MsgBox(ex.Message)
                End If
            End Try
        Else
            If Not pintSilent Then
                MsgBox("Connection validation error, Contact system support", MsgBoxStyle.Critical, "Connection Error")
            End If
        End If


ExitPoint:
        objHTTP = Nothing
        HourGlass(False)

    End Function
    Function DownloadPayments(ByVal pstrFileName As String, _
    Optional ByVal pintSilent As Boolean = False, Optional ByVal pstrPayDate As String = "") As Boolean
        ' Get payments via HTTPS call to Batch
        ' Return value is TRUE if all went OK

        Dim objHTTP As New WinHttpRequest
        Dim baTemp() As Byte
        Dim strSAN, strUser, strPassword, strFolder As String
        Dim strMessage As String
        Dim strLogUrl As String

        DownloadPayments = False
        Dim strResult As String


        If frmRegisterUser.CallHome(init.Params.get("BatchDetails/SAN")) Then

            strSAN = init.Params.get("BatchDetails/SAN")
            strUser = init.Params.get("BatchDetails/User")
            strPassword = init.Params.get("BatchDetails/Password")
            strFolder = init.Params.get("BatchDetails/Folder")

            strMessage = init.Params.get("BatchDetails/BaseUrl") & init.Params.get("BatchDetails/PayUrl")
            strMessage = Replace(strMessage, "<FOLDER>", strFolder)
            strMessage = Replace(strMessage, "<SAN>", strSAN)
            strMessage = Replace(strMessage, "<USER>", strUser)
            strMessage = Replace(strMessage, "<PASSWORD>", strPassword)

            ' Appended with "&", so the PayUrl template must already contain a query string.
            If Not IsBlank(pstrPayDate) Then strMessage = strMessage & "&p_due_by=" & pstrPayDate
            strLogUrl = Replace(strMessage, strPassword, "********")

            'Do data extraction
            HourGlass(True)
            Try
                System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
                objHTTP.SetTimeouts(0, CInt(init.Params.get("BatchDetails/TimeoutConnect")), _
                    CInt(init.Params.get("BatchDetails/TimeoutSendReceive")), CInt(init.Params.get("BatchDetails/TimeoutSendReceive")))
                objHTTP.Open("GET", strMessage)
                objHTTP.Send()

                If objHTTP.StatusText = "OK" Or objHTTP.StatusText = "200" Then
                    baTemp = objHTTP.ResponseBody

                    Dim objTextFile As New TextFile

                    'create a text file 
                    objTextFile.OpenMode = TextFile.TextFileOpenMode.tfOpenTruncateWrite
                    objTextFile.Path = init.Params.get("Config/TempFolder") & pstrFileName
                    objTextFile.OpenFile()

                    ' Write header to the file
                    ' We can adjust this here to use same as burst or SDO CSV
                    objTextFile.Text = PAYHedOne
                    objTextFile.OutputLine()
                    objTextFile.Text = PAYHedTwo
                    objTextFile.OutputLine()
                    objTextFile.CloseFile()


                    Dim objField As IO.FileStream
                    ''create a new filestream to access the file contents as a bytestream.

                    objField = New IO.FileStream(init.Params.get("Config/TempFolder") & pstrFileName, IO.FileMode.Append)
                    ''write the file (objResponse.ResponseBody contains the file as a 'bytearray')
                    objField.Write(baTemp, 0, baTemp.Length)

                    ''cleanup
                    objField.Close()

                    strResult = CheckDownloadFile(init.Params.get("Config/TempFolder") & pstrFileName, PAYHEADERS)
                    If strResult = "OK" Then
                        DownloadPayments = True
                        mdbroutines.OutputToLog("Payments downloaded to " & init.Params.get("Config/TempFolder") & pstrFileName, 2)
                    Else
                        DownloadPayments = False
                        If Not pintSilent Then
                            MsgBox("Download failed: " & strResult, MsgBoxStyle.Critical, "Download failed")
                        End If
                        mdbroutines.OutputToLog("Payment download failed from URL: " & strLogUrl, 1)
                        mdbroutines.OutputToLog("Payment download failed with message: " & strResult, 1)
                    End If

                Else
                    mdbroutines.OutputToLog("Payment download failed from URL: " & strLogUrl, 1)
                    mdbroutines.OutputToLog("Payment download return status: " & objHTTP.StatusText, 1)

                    If Not pintSilent Then
                        MsgBox("Payment download failed with status=" & objHTTP.StatusText, MsgBoxStyle.Critical, "Download failed")
                    End If
                End If
            Catch ex As Exception
                mdbroutines.OutputToLog("Payment download exception from URL: " & strLogUrl, 1)
                mdbroutines.OutputToLog("Payment download exzception message: " & ex.Message, 1)
                If Not pintSilent Then
                    MsgBox(ex.Message)
                End If
            End Try

        Else
            If Not pintSilent Then
                MsgBox("Connection validation error, Contact system support", MsgBoxStyle.Critical, "Connection Error")
            End If

        End If


ExitPoint:
        HourGlass(False)
    End Function

    Public Function CheckDownloadFile(ByVal pstrFileName As String, ByVal pintHeaders As Integer) As String
        ' Check first line of file is as expected
        ' Check has correct number of headers

        Dim objFile As New TextFile

        objFile.Path = pstrFileName
        objFile.OpenMode = TextFile.TextFileOpenMode.tfOpenReadOnly
        objFile.OpenFile()

        While pintHeaders > 0
            objFile.ReadNext()
            pintHeaders = pintHeaders - 1
        End While

        ' The compare ignores case and includes the comma, so the first field must be exactly
        ' HEADER.
        If Left(objFile.Text, 7).ToUpper = "HEADER," Then
            CheckDownloadFile = "OK"
        Else
            ' Any other first line, such as error text from the service, is returned and shown to
            ' the user as the failure reason.
            CheckDownloadFile = objFile.Text
        End If
        objFile.CloseFile()

        objFile = Nothing

    End Function
    Public Function GetPayDate(ByVal pstrFileName As String) As String
        'Get the Pay Date from the downloaded file
        Dim objFile As New TextFile
        Dim objList As New CommaList

        objFile.Path = init.Params.get("Config/TempFolder") & pstrFileName
        objFile.OpenMode = TextFile.TextFileOpenMode.tfOpenReadOnly
        objFile.OpenFile()

        ' Three reads stop on the HEADER line, the same line CheckDownloadFile tested. The pay
        ' date is its fifth field.
        Dim i As Integer = PAYHEADERS
        While i > 0
            objFile.ReadNext()
            i = i - 1
        End While

        objList.Text = objFile.Text
        objFile.CloseFile()

        'Return the value, CommaList counts from 1
        GetPayDate = objList.Item(5)

        objList = Nothing
        objFile = Nothing

    End Function
    Public Function ProcessStatementsStageOne(ByVal pstrFileName As String, ByVal pstrMDBTable As String) As Long
        'Parse downloaded CSV file & place in the downloaded statements table
        'Returns the number of transactions downloaded or negative if error

        Dim cnnCSV As New OleDbConnection
        Dim cmdCSV As New OleDbCommand

        Dim lngTransLines As Long
        Dim lngTrailerCount As Long = -1
        Dim lngRowCount As Long

        Dim strSQLIns As String
        Dim strSQLVals As String
        Dim strFileDirectory As String


        ' From here a failing statement is skipped and the next one runs. A row whose values or
        ' insert fail sets lngTransLines to -1, so the run fails rather than counting a row that
        ' was not stored as it was read.
        On Error Resume Next

        ' Open the connections to the download CSV file and the MS Access Payments Table
        HourGlass(True)

        strFileDirectory = init.Params.get("Config/TempFolder")
        ' Config/TempFolder is joined directly to file names elsewhere, so it must end in a
        ' separator. The last character is dropped because the text driver's Data Source is the
        ' folder itself.
        strFileDirectory = strFileDirectory.Substring(0, strFileDirectory.Length - 1)

        ' The text driver treats each file in the Data Source folder as a table named by its file
        ' name. With HDR=YES, line one supplies the column names and is not returned as a row.
        cnnCSV.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFileDirectory & ";Extended Properties=""text;HDR=YES;FMT=Delimited"""
        cnnCSV.Open()

        ' Read the downloaded CSV File
        Dim adp As New OleDbDataAdapter("Select * from " & pstrFileName, cnnCSV)
        Dim ds As New DataSet("downloadrows")
        adp.Fill(ds)
        cnnCSV.Close()

        '        FOR EACH ROW OF DATA CREATE A NEW RECORD
        Dim oRow As DataRow

        ' The shared connection is not opened here and must already be open when ExecuteNonQuery
        ' runs.
        cmdCSV.Connection = mdbroutines.cnnMDB ' We will use mdbroutines common open connection to our output db
        ' Initialise some variables
        lngTransLines = 0
        lngRowCount = 0


        ' Establish the beginning of our SQL inserts here
        strSQLIns = "insert into " & pstrMDBTable & " (BsSan, BsEan, BsName, PubSan, "
        strSQLIns = strSQLIns & "PubEan, PubName, DeliverySan, DeliveryEan, Transactiondate, TransactionNo, DueDate, "
        strSQLIns = strSQLIns & "TransType, OriginalValue, VatElement, OsValue, OsVatElement, CurrentStatus, InvoiceNo, CurrencyCode) values("

        For Each oRow In ds.Tables(0).Rows()

            ' Trailer rows are never counted as data. If there are several, the count from the
            ' last one is kept.
            If ExtractField(oRow, STATTRAILERTEXTFIELDNUMBER) = STATTRAILERTEXT Then
                lngTrailerCount = ExtractField(oRow, STATTRAILERRECCOUNTFIELDNUMBER) ' Assign the value last encountered from file against the int variable
            Else

                lngRowCount = lngRowCount + 1

                If lngRowCount > STATHEADERS Then
                    'Check if this ean has a publisher name already, add it if not..
                    If mdbroutines.LookupPubEan(ExtractField(oRow, STATPubEan)) = "" Then
                        ' A name is stored only for an EAN not yet known, so the first name seen
                        ' for an EAN is kept.
                        mdbroutines.AddPubEan(ExtractField(oRow, STATPubEan), ExtractField(oRow, STATPubName))
                    End If

                    ' Massage the data in the SQL VALUES bit here
                    strSQLVals = "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"

                    ' OLE DB binds ? parameters by position, not by name. The AddWithValue calls
                    ' must follow the column list in strSQLIns exactly, including DueDate before
                    ' TransType: 19 columns and 19 placeholders.
                    cmdCSV.CommandText = strSQLIns & strSQLVals
                    ' The command object is reused for every row, so the previous row's parameters
                    ' are cleared first.
                    cmdCSV.Parameters.Clear()
                    cmdCSV.Parameters.AddWithValue("BsSan", ExtractField(oRow, STATBsSan))
                    cmdCSV.Parameters.AddWithValue("BsEan", ExtractField(oRow, STATBsEan))
                    cmdCSV.Parameters.AddWithValue("BsName", ExtractField(oRow, STATBsName))
                    cmdCSV.Parameters.AddWithValue("PubSan", ExtractField(oRow, STATPubSan))
                    cmdCSV.Parameters.AddWithValue("PubEan", ExtractField(oRow, STATPubEan))
                    cmdCSV.Parameters.AddWithValue("PubName", ExtractField(oRow, STATPubName))
                    cmdCSV.Parameters.AddWithValue("DeliverySan", ExtractField(oRow, STATDeliverySan))
                    cmdCSV.Parameters.AddWithValue("DeliveryEan", ExtractField(oRow, STATDeliveryEan))
                    cmdCSV.Parameters.AddWithValue("Transactiondate", ExtractField(oRow, STATTransactionDate))
                    cmdCSV.Parameters.AddWithValue("TransactionNo", Trim(ExtractField(oRow, STATTransactionNo)))
                    cmdCSV.Parameters.AddWithValue("DueDate", ExtractField(oRow, STATDueDate))
                    cmdCSV.Parameters.AddWithValue("TransType", ExtractField(oRow, STATTransType))
                    ' InvariantCulture makes "." the decimal separator whatever the machine's
                    ' regional settings are.
                    cmdCSV.Parameters.AddWithValue("OriginalValue", Double.Parse(ExtractField(oRow, STATOriginalValue), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("VatElement", Double.Parse(ExtractField(oRow, STATOriginalVat), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("OsValue", Double.Parse(ExtractField(oRow, STATOsValue), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("OsVatElement", Double.Parse(ExtractField(oRow, STATOsVat), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("CurrentStatus", ExtractField(oRow, STATCurrentStatus))
                    cmdCSV.Parameters.AddWithValue("InvoiceNo", ExtractField(oRow, STATInvoiceNo))
                    cmdCSV.Parameters.AddWithValue("CurrencyCode", ExtractField(oRow, STATCurrency))
                    ' Level 4 logs only the SQL text with its placeholders, not the row values.
                    mdbroutines.OutputToLog("Insert Statement sql: " & strSQLIns & strSQLVals, 4)
                    cmdCSV.ExecuteNonQuery()
                    If Err.Number <> 0 Then lngTransLines = -1


                End If ' Past header lines
            End If ' Is trailer line 

        Next ' Next row of data

        '    END LOOP


        ' Check our trailer record count matches that which we have received..
        If lngTrailerCount = -1 Then
            lngTransLines = -2
        Else
            ' Example: three skipped rows plus 25 data rows give lngRowCount 28. 28 - 3 = 25
            ' matches a trailer count of 25. Any other count gives -1, and no trailer at all gives
            ' -2. Rows already inserted stay in the table in both cases.
            If (lngRowCount - STATHEADERS) <> lngTrailerCount Then
                lngTransLines = -1
            End If
        End If


        ' Delete the temporary file
        If lngTransLines >= 0 Then
            ' Deletion needs the setting to be exactly "True", and happens only when the trailer
            ' check passed. Otherwise the temp file is kept.
            If init.Params.get("Config/DeleteTempFiles") = "True" Then
                Kill(init.Params.get("Config/TempFolder") & pstrFileName)
                mdbroutines.OutputToLog("Temp file " & init.Params.get("Config/TempFolder") & pstrFileName & " Deleted", 2)
            End If
        End If


ExitRoutine:
        cmdCSV = Nothing
        cnnCSV = Nothing

        ' A lngTransLines of 0 means every row was stored and the trailer matched, so the data row
        ' count is returned.
        ' Otherwise the negative code is returned, which callers treat as a failed download.
        ProcessStatementsStageOne = IIf(lngTransLines = 0, lngRowCount - STATHEADERS, lngTransLines)
        HourGlass(False)
    End Function
    Public Function ProcessPaymentsStageOne(ByVal pstrFileName As String, ByVal pstrMDBTable As String) As Long
        'Parse downloaded CSV file & place in the downloaded payments table
        'Returns the number of transactions downloaded or negative if error

        Dim cnnCSV As New OleDbConnection
        Dim cmdCSV As New OleDbCommand

        Dim lngTransLines As Long
        Dim lngTrailerCount As Long = -1
        Dim lngRowCount As Long
        Dim strProcDate As String
        Dim strBsSan As String

        Dim strSQLIns As String
        Dim strSQLVals As String

        HourGlass(True)
        ' This runs before On Error Resume Next, so a failure reading the pay date is raised to
        ' the caller instead of being skipped.
        strProcDate = GetPayDate(pstrFileName)
        strBsSan = init.Params.get("BatchDetails/SAN")

        On Error Resume Next

        ' Open the connections to the download CSV file and the MS Access Payments Table
        Dim strFileDirectory As String
        strFileDirectory = init.Params.get("Config/TempFolder")
        strFileDirectory = strFileDirectory.Substring(0, strFileDirectory.Length - 1)

        cnnCSV.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFileDirectory & ";Extended Properties=""text;HDR=YES;FMT=Delimited"""
        cnnCSV.Open()

        ' Read the downloaded CSV File
        Dim adp As New OleDbDataAdapter("Select * from " & pstrFileName, cnnCSV)
        Dim ds As New DataSet("downloadrows")
        adp.Fill(ds)
        cnnCSV.Close()

        '        FOR EACH ROW OF DATA CREATE A NEW RECORD
        Dim oRow As DataRow

        cmdCSV.Connection = mdbroutines.cnnMDB ' We will use mdbroutines common open connection to our output db
        ' Initialise some variables
        lngTransLines = 0
        lngRowCount = 0


        ' Establish the beginning of our SQL inserts here
        strSQLIns = "insert into " & pstrMDBTable & " (BsSan, PubSan, "
        strSQLIns = strSQLIns & "PubEan, PubName, Transactiondate, TransactionNo, DueDate, "
        strSQLIns = strSQLIns & "TransType, OriginalValue, VatElement, OsValue, OsVatElement, PaidAmount, PayDate, CurrentStatus, CurrencyCode) values ("

        For Each oRow In ds.Tables(0).Rows()

            If ExtractField(oRow, PAYTRAILERTEXTFIELDNUMBER) = PAYTRAILERTEXT Then
                lngTrailerCount = ExtractField(oRow, PAYTRAILERRECCOUNTFIELDNUMBER) ' Assign the value last encountered from file against the int variable
            Else

                lngRowCount = lngRowCount + 1

                If lngRowCount > PAYHEADERS Then
                    'Check if this ean has a publisher name already, add it if not..
                    If mdbroutines.LookupPubEan(ExtractField(oRow, PAYPubEan)) = "" Then
                        mdbroutines.AddPubEan(ExtractField(oRow, PAYPubEan), ExtractField(oRow, PAYPubName))
                    End If


                    ' Massage the data in the SQL VALUES bit here
                    strSQLVals = strSQLIns
                    strSQLVals = strSQLVals & "?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?"
                    strSQLVals = strSQLVals & ", 'A'" ' SAGE2023 Record status
                    strSQLVals = strSQLVals & ", ?"
                    strSQLVals = strSQLVals & ")"

                    ' Fourteen placeholders come first, then the literal 'A' fills CurrentStatus,
                    ' then the last placeholder takes CurrencyCode. Parameters bind by position,
                    ' so CurrencyCode must be added last and nothing may be added for
                    ' CurrentStatus.
                    cmdCSV.CommandText = strSQLVals
                    cmdCSV.Parameters.Clear()
                    ' The payment file carries no BsSan column, so the configured SAN is stored.
                    ' ValidateDownload's SAN test therefore compares that setting with itself for
                    ' payment rows.
                    If PAYBsSan = -1 Then
                        cmdCSV.Parameters.AddWithValue("BsSan", strBsSan)
                    Else
                        cmdCSV.Parameters.AddWithValue("BsSan", ExtractField(oRow, PAYBsSan))
                    End If
                    cmdCSV.Parameters.AddWithValue("PubSan", ExtractField(oRow, PAYPubSan))
                    cmdCSV.Parameters.AddWithValue("PubEan", ExtractField(oRow, PAYPubEan))
                    cmdCSV.Parameters.AddWithValue("PubName", ExtractField(oRow, PAYPubName))
                    cmdCSV.Parameters.AddWithValue("Transactiondate", ExtractField(oRow, PAYTransactionDate))
                    cmdCSV.Parameters.AddWithValue("TransactionNo", Trim(ExtractField(oRow, PAYTransactionNo)))
                    cmdCSV.Parameters.AddWithValue("DueDate", ExtractField(oRow, PAYDueDate))
                    cmdCSV.Parameters.AddWithValue("TransType", ExtractField(oRow, PAYTransType))
                    cmdCSV.Parameters.AddWithValue("OriginalValue", Double.Parse(ExtractField(oRow, PAYOriginalValue), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("VatElement", Double.Parse(ExtractField(oRow, PAYOriginalVat), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("OsValue", Double.Parse(ExtractField(oRow, PAYOsValue), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("OsVatElement", Double.Parse(ExtractField(oRow, PAYOsVat), System.Globalization.CultureInfo.InvariantCulture))
                    cmdCSV.Parameters.AddWithValue("PaidAmount", ExtractField(oRow, PAYPaid))
                    cmdCSV.Parameters.AddWithValue("PayDate", strProcDate)
                    cmdCSV.Parameters.AddWithValue("CurrencyCode", ExtractField(oRow, PAYCurrency))
                    cmdCSV.ExecuteNonQuery()
                    If Err.Number <> 0 Then lngTransLines = -1
                End If ' Past header lines
            End If ' Is trailer line 

        Next ' Next row of data

        '    END LOOP


        ' Check our trailer record count matches that which we have received..
        If lngTrailerCount = -1 Then
            lngTransLines = -2
        Else
            If (lngRowCount - PAYHEADERS) <> lngTrailerCount Then
                lngTransLines = -1
            End If
        End If


        ' Delete the temporary file
        If lngTransLines >= 0 Then
            If init.Params.get("Config/DeleteTempFiles") = "True" Then
                Kill(init.Params.get("Config/TempFolder") & pstrFileName)
                mdbroutines.OutputToLog("Temp file " & init.Params.get("Config/TempFolder") & pstrFileName & " Deleted", 2)
            End If
        End If


ExitRoutine:
        cmdCSV = Nothing
        cnnCSV = Nothing

        ProcessPaymentsStageOne = IIf(lngTransLines = 0, lngRowCount - PAYHEADERS, lngTransLines)
        HourGlass(False)
    End Function

    Public Function ValidateDownload(ByVal pstrMDBTable As String) As Integer
        ' @ parameters
        '
        ' Procedure will always assume the file is for us!
        ' @ returns - 0 Nothing Wrong
        ' @         - 1 Undefined Supplier EANs in the Download
        ' @         - 2 Mismatched SAN in the Download

        Dim strSQL As String

        HourGlass(True)

        strSQL = "SELECT DISTINCT " & pstrMDBTable & ".BsSan"
        strSQL = strSQL & " FROM " & pstrMDBTable
        ' A row with a null BsSan also counts as a mismatch.
        strSQL = strSQL & " WHERE (BsSan <> '" & init.Params.get("BatchDetails/SAN") & "' or BsSan Is Null)"

        If mdbroutines.ContainsRecords(strSQL) Then
            ' The SAN check runs first, so a file with both problems reports 2.
            ValidateDownload = 2
        Else
            ' Do we have any undefined suppliers in the download
            ' Refresh the tblAccLookup table of publisher name/EANs here
            AccountsLink.AccountsRefreshLookup()

            strSQL = "SELECT DISTINCT " & pstrMDBTable & ".PubEan"
            ' The inner join only sees EANs that already have a tblAccLookup row. Of those, it
            ' reports the ones with no AccountRef.
            strSQL = strSQL & " FROM " & pstrMDBTable & " INNER JOIN tblAccLookup ON " & pstrMDBTable & ".PubEan = tblAccLookup.PubEan"
            strSQL = strSQL & " WHERE (((tblAccLookup.AccountRef) Is Null))"

            If mdbroutines.ContainsRecords(strSQL) Then
                ValidateDownload = 1
            Else
                ValidateDownload = 0
            End If
        End If
        HourGlass(False)
    End Function

    Public Function ExtractField(ByRef dr As DataRow, ByVal plngField As Integer) As String
        Dim _retVal As String
        ' Modified 10 Jan 2014 for Batch feed change to S+P format CSV

        _retVal = dr(plngField).ToString()


        ' A DBNull field gives "" through ToString, and whitespace-only values also become "".
        If IsBlank(_retVal) Then
            _retVal = ""
        Else
            ' Only one pair of enclosing single quotes is stripped, then every remaining single
            ' quote is removed. Example: 'O'Brien' becomes O'Brien and then OBrien.
            If Left(_retVal, 1) = "'" And Right(_retVal, 1) = "'" Then
                _retVal = Mid(_retVal, 2, Len(_retVal) - 2)
            End If
        End If

        Return Replace(_retVal, "'", "")
    End Function

    Public Function IsBlank(ByVal pvar As String) As Boolean
        ' Nothing, empty and whitespace-only strings all count as blank, because Trim and Len
        ' treat Nothing as an empty string.
        IsBlank = (Len(Trim(pvar)) = 0)
    End Function

    Public Sub ShowProgress(ByVal plngValue1 As Integer, Optional ByVal pstrText1 As String = "", Optional ByVal plngValue2 As Integer = 0)
        'Show the form and pass in progress values
        On Error Resume Next
        ' Nothing is updated unless the progress form is already visible.
        If frmProgress.Visible Then
            If pstrText1 <> "" Then
                frmProgress.Label1.Text = pstrText1
            End If

            ' A value outside the bar's Minimum to Maximum range raises an error. On Error Resume
            ' Next skips it and the rest still runs.
            frmProgress.ProgressBar1.Value = plngValue1

            ' 0 leaves the second bar unchanged, and -1 hides that bar and its label.
            If plngValue2 <> 0 Then
                If plngValue2 = -1 Then
                    frmProgress.ProgressBar2.Visible = False
                    frmProgress.Label2.Visible = False
                Else
                    frmProgress.ProgressBar2.Value = plngValue2
                End If
            End If
            frmProgress.Refresh()
        End If
    End Sub

    Public Sub AppDebug(ByVal pstrMsg As String)
        ' The message box shows only when the setting is exactly "True".
        If init.Params.get("Config/AppDebug") = "True" Then
            MsgBox(pstrMsg, MsgBoxStyle.Information, "Application debuging Information")
        End If
    End Sub

End Module
