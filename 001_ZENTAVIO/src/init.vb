''' <summary>
''' Starts the application and manages which configuration database is open. Main creates a folder
''' under the user's Documents, shows a registration dialog when required, passes the command-line
''' text to OpenCommand, and then runs the menu form as the main window. OpenCommand treats that
''' text either as a database path or as tagged values carrying an Open key, and calls AppClose
''' before each AppOpen so the shared connection in mdbroutines is rebuilt for the new path. AppOpen
''' sets gstrMDBPath, opens and upgrades the database, declares the parameter set with its defaults,
''' and sets AppOpened only when the parameters load. Params is also read by OutputToLog in
''' mdbroutines.
''' </summary>
Module init
    ''' <summary>
    ''' Shared parameter set built by AppOpen and dropped by AppClose. Other code reads values by a
    ''' "Section/Name" key, as OutputToLog does with "Config/LogLevel", so renaming a section or
    ''' name passed to Params.Add below breaks such lookups.
    ''' </summary>
    Public Params As AppParamsMDB
    ''' <summary>
    ''' Set to True only after Params.Load succeeds in AppOpen, and set back to False only in
    ''' AppClose. AppOpen relies on AppClose having run first so that the flag is left False after a
    ''' failed load.
    ''' </summary>
    Public AppOpened As Boolean

    ''' <summary>
    ''' Folder under the user's Documents that Main creates on start-up, before anything else runs.
    ''' </summary>
    Public strDefaultFilePath As String

    Sub Main()
        Debug.Print("---------------------------------------")

        strDefaultFilePath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) &
                            "\ZENTAVIO Configuration"
        Try
            ' MkDir raises an error when the folder already exists, so the catch below is what
            ' lets every start after the first carry on.
            MkDir(strDefaultFilePath)
        Catch ex As Exception
            ' No handling just mute the error
        End Try

        'Register user
        frmRegisterUser.AppDisplayName = "Batch Integration Software"
        frmRegisterUser.AppVersion = "16.1"
        frmRegisterUser.WebAddress = "www.vendor.example/pages/fulltext.asp?ID=32"
        frmRegisterUser.SupportEmail = "Email: support@vendor.example, Tel: +44 (0)20 7946 0000 "
        ' FormLoad is called after the display properties are set and before ShowRegForm is read.
        ' When that flag is True the dialog is shown modally, so Main waits for it to close before
        ' reading the command line.
        frmRegisterUser.FormLoad()
        If frmRegisterUser.ShowRegForm = True Then
            frmRegisterUser.ShowDialog()
        End If

        ' Command returns the program's command-line argument text as one string, which may be
        ' empty. OpenCommand runs before Application.Run so that a database named there is opened
        ' before the menu form is shown.
        OpenCommand(Command)

        ' Application.Run blocks until frmMenu closes, after which Main returns and the process
        ' ends. The menu is shown whether or not a database was opened.
        Application.Run(frmMenu)
    End Sub

    ''' <summary>
    ''' Reacts to command-line text. A quoted or unquoted path to an existing file is opened
    ''' directly: for example, "C:\Data\Shop.mdb" with its quotes is stripped to C:\Data\Shop.mdb
    ''' and, if that file exists, replaces the open database. Otherwise the text is handed to
    ''' TaggedValues, and a new database is opened only when the Open entry tests True.
    ''' </summary>
    Public Sub OpenCommand(ByVal pstrCommand As String)
        Dim tvCommand As New TaggedValues
        ' The quotes are stripped before parsing as well, so a command line wrapped in one pair of
        ' quotes is read the same as an unwrapped one.
        tvCommand.Text = StripQuotes(pstrCommand)

        If MyFileExists(StripQuotes(pstrCommand)) Then
            ' AppClose comes first because OpenMDB only builds a new connection when cnnMDB is
            ' Nothing. Without it, the old connection would stay open while gstrMDBPath pointed at
            ' the new file.
            AppClose()
            AppOpen(StripQuotes(pstrCommand))
        Else
            ' The default indexer is tested as a flag and Item supplies the path. That path is not
            ' checked for existence here, so a failure to open it surfaces through OpenMDB's
            ' message box inside AppOpen.
            If tvCommand("Open") Then
                AppClose()
                AppOpen(tvCommand.Item("Open"))
            End If

            If AppOpened Then
                If tvCommand("Run") = True Then
                    ' Outdated command key - keep for backward compatability
                End If
            End If
        End If


        tvCommand = Nothing
    End Sub

    ''' <summary>
    ''' Returns True only when the path names an existing file whose name and extension match what
    ''' Dir reports.
    ''' </summary>
    Public Function MyFileExists(ByVal pstr As String) As Boolean

        Dim strOrig, strText As String
        Dim strDrive, strPath, strName, strExt As String

        strDrive = ""
        strPath = ""
        strName = ""
        strExt = ""

        ' Any error raised by Dir, or re-raised by glrSplitPath, lands in ErrorHandler and yields
        ' False rather than reaching the caller.
        On Error GoTo ErrorHandler

        ' Blank input returns False before Dir is called.
        If IsBlank(pstr) = True Then
            MyFileExists = False
            Exit Function
        End If

        strText = StripQuotes(pstr)

        strOrig = Dir(strText, vbNormal)

        glrSplitPath(strText, strDrive, strPath, strName, strExt)

        ' Dir returns only the file name, in its on-disk case: for example, "Shop.mdb" for
        ' C:\Data\SHOP.MDB, while the split gives SHOP and .MDB. Upper-casing both sides makes
        ' them equal. With a wildcard such as C:\Data\*.mdb, Dir might give "a.mdb" against
        ' "*.MDB", so the result is False. A missing file gives an empty result, which is also
        ' False.
        If strOrig.ToUpper = strName.ToUpper & strExt.ToUpper Then
            MyFileExists = True
        Else
            MyFileExists = False
        End If

        Exit Function

ErrorHandler:
        MyFileExists = False

    End Function


    ''' <summary>
    ''' Removes one pair of double quotes only when the text both starts and ends with one. "a b" in
    ''' quotes becomes a b, while text with only a leading quote comes back unchanged, as does an
    ''' empty string.
    ''' </summary>
    Public Function StripQuotes(ByVal pstr As String) As String

        If Left(pstr, 1) = Chr(34) And Right(pstr, 1) = Chr(34) Then
            StripQuotes = Mid(pstr, 2, Len(pstr) - 2)
        Else
            StripQuotes = pstr
        End If

    End Function


    ''' <summary>
    ''' Opens the database at the given path and builds the parameter set. gstrMDBPath is set first
    ''' because OpenMDB builds its connection string from it, and CompactMDB and DBName read it
    ''' later. OpenMDB shows any failure in a message box and leaves cnnMDB Nothing rather than
    ''' raising, so this routine carries on to UpgradeDB and Params.Load either way. UpgradeDB runs
    ''' on every open and ignores each failed statement, so changes already applied pass through.
    ''' Whether the application counts as open rests on the Load result alone.
    ''' </summary>
    Public Sub AppOpen(pstrMDBPath As String)

        gstrMDBPath = pstrMDBPath

        'Open the data file and some local settings
        OpenMDB()

        '' Add changes to database
        UpgradeDB()

        'Open the Parameters and Settings
        Params = New AppParamsMDB
        ' The path is handed to Params separately from the shared connection. The Add calls below
        ' each pass, in order: a section, a name, a value type, a description and an amendability
        ' level. These are optionally followed by a caution note, a comma-separated list of
        ' allowed values and a default. Every default is passed as text, even for number and
        ' yes/no types.
        Params.DBPath = gstrMDBPath

        ' V and A are the listed choices, and blank, which the description also covers, is the
        ' default passed here.
        Params.Add("Accounts", "ImportStatusType", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Blank=Import all statements, V=Import verified statements and authorised statements, A=Import authorised statements only", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "V,A", "")
        Params.Add("Accounts", "LinkType", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Which accounts type to link to", _
                    AppParamsMDB.ParamAmendable.AmendSupport, _
                    "", "Sage", _
                    "Sage")
        Params.Add("Accounts", "ProcessPartial", _
                    AppParamsMDB.ParamType.ParamYesNo, _
                    "If set to yes will import those records with matched suppliers even if some codes are unmatched (the unmatched records will be ignored)", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", _
                    "Yes")
        Params.Add("Accounts", "AllocatePayments", _
                    AppParamsMDB.ParamType.ParamYesNo, _
                    "If set to no payments will be imported to the accounts system but they will not be allocated to invoices", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", _
                    "Yes")
        ' Only five arguments are passed, so no allowed-value list or default is given for this
        ' date.
        Params.Add("Accounts", "IgnoreRecordsBeforeDate", _
                    AppParamsMDB.ParamType.ParamDate, _
                    "If set then any downloaded invoices/credits prior to this date will be ignored and assumed to have been input manually", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "This will only effect future imports")

        ' SAN, User and Password are given without a note, choice list or default. Their names
        ' match the SAN, USER and PASSWORD tokens in the StatUrl and PayUrl defaults.
        Params.Add("BatchDetails", "SAN", _
                    AppParamsMDB.ParamType.ParamText, _
                    "SAN code for link to batch web site", _
                    AppParamsMDB.ParamAmendable.AmendCaution)
        Params.Add("BatchDetails", "User", _
                    AppParamsMDB.ParamType.ParamText, _
                    "User number for link to batch", _
                    AppParamsMDB.ParamAmendable.AmendCaution)
        ' The BaseUrl default ends at the ?, and the StatUrl and PayUrl defaults start just after
        ' it, as their descriptions require, so the two parts join with nothing between them.
        Params.Add("BatchDetails", "BaseUrl", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The base URL for link to Batch, everything up to AND INCLUDING the ?", _
                    AppParamsMDB.ParamAmendable.AmendCaution, "", "", _
                    "https://www.vendor.example/portal/bchutl2.directcall?")
        Params.Add("BatchDetails", "StatUrl", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The statements query string for link to Batch, everything after the ?", _
                    AppParamsMDB.ParamAmendable.AmendCaution, "", "", _
                    "ppage=bchstatement_all.csv&ploginid=<SAN>&puser=<USER>&ppassword=<PASSWORD>")
        Params.Add("BatchDetails", "PayUrl", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The payments query string for link to Batch, everything after the ?", _
                    AppParamsMDB.ParamAmendable.AmendCaution, "", "", _
                    "ppage=bchremittance.csv&ploginid=<SAN>&puser=<USER>&ppassword=<PASSWORD>")

        ' Folder is limited to the three listed names, with live as the default.
        Params.Add("BatchDetails", "Folder", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The folder for retrieval from", _
                    AppParamsMDB.ParamAmendable.AmendCaution, "", _
                    "dev,test,live", _
                    "live")

        Params.Add("BatchDetails", "Password", _
                    AppParamsMDB.ParamType.ParamPassword, _
                    "Password for link to batch", _
                    AppParamsMDB.ParamAmendable.AmendCaution)

        Params.Add("BatchDetails", "PayDatePrompt", _
             AppParamsMDB.ParamType.ParamYesNo, _
             "Prompt for a payment date on download", _
             AppParamsMDB.ParamAmendable.AmendOK, _
             "", "", "No")

        ' 150000 milliseconds is 150 seconds; both timeouts share this default.
        Params.Add("BatchDetails", "TimeoutConnect", _
             AppParamsMDB.ParamType.ParamNumber, _
             "Timeout length in milliseconds for connection to Batch Web site", _
             AppParamsMDB.ParamAmendable.AmendCaution, _
             "Too short a value will result in timeout errors", _
             "", "150000")
        Params.Add("BatchDetails", "TimeoutSendReceive", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "Timeout length in milliseconds for send/receive to Batch Web site", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "Too short a value will result in timeout errors", _
                    "", "150000")

        ' The default is the TEMP environment variable with a backslash appended, so the stored
        ' folder ends in a separator, as the DataPath default from FindSageDataPath also does.
        Params.Add("Config", "TempFolder", _
                    AppParamsMDB.ParamType.ParamFolderPath, _
                    "Folder for temporary files", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", Environment.GetEnvironmentVariable("TEMP") & "\") 'Why check the variable - it's set by windows!
        Params.Add("Config", "DeleteTempFiles", _
                    AppParamsMDB.ParamType.ParamYesNo, _
                    "Delete temporary files when not needed", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Yes")
        Params.Add("Config", "CompanyName", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Name to display in title bar, if no company name is entered then the configuration file name will be displayed", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "")
        ' OutputToLog writes a message only when its level is at most this value, converted with
        ' CInt. With the default of 1, level-2 calls such as the "Log file cleared" entry from
        ' ClearLog are dropped, while a setting of 2 or more records them.
        Params.Add("Config", "LogLevel", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "Level of logging required (1=summary, 2=detailed, 3=debug, 4=detailed debug)", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "1,2,3,4", "1")
        Params.Add("Config", "AppDebug", _
                    AppParamsMDB.ParamType.ParamYesNo, _
                    "Switches on application debugging, use only under direction from system support", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "Will result in various system debuging information being displayed that may interupt normal processing", _
                    "", "No")

        Params.Add("ErrorMsgs", "PayProcess1", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for unrecognised suppliers during payment download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Downloaded payments contain records for unrecognised suppliers")
        Params.Add("ErrorMsgs", "PayProcess2", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for downloaded payments cotains records not for us", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Downloaded payments contain records not for us")
        Params.Add("ErrorMsgs", "PayProcessUK", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for unknown error during payment processing stage one", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Undefined error detected during payment processing stage one")
        Params.Add("ErrorMsgs", "PayProcessDL", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for failed to download payment", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Failed to download payments")
        Params.Add("ErrorMsgs", "StatProcess1", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for unrecognised suppliers during statement download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Downloaded statements contain records for unrecognised suppliers")
        Params.Add("ErrorMsgs", "StatProcess2", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for downloaded statements cotains records not for us", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Downloaded statements contain records not for us")
        Params.Add("ErrorMsgs", "StatProcessUK", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for unknown error during statement processing stage one", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Undefined error detected during statement processing stage one")
        Params.Add("ErrorMsgs", "StatProcessDL", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for failed to download statements", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Failed to download statements")


        Params.Add("Messages", "PayIncomplete", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for incomplete payment download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Previous payment download run has not been completed, if you continue the previous run will be cancelled")
        Params.Add("Messages", "StatIncomplete", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Message for incomplete statement download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Previous statement download run has not been completed, if you continue the previous run will be cancelled")
        Params.Add("Messages", "AccountsFilterOn", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Caption on command button when filter on", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "All Records")
        Params.Add("Messages", "AccountsFilterOff", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Caption on command button when filter off", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Missing Records")
        Params.Add("Messages", "ConfirmStatAbort", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm abort", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will abort the current downloaded statements")
        Params.Add("Messages", "ConfirmStatImport", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm import", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will import the downloaded statements to accounts")
        Params.Add("Messages", "ConfirmStatDownload", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will download statements from the Batch website")
        Params.Add("Messages", "ConfirmPayAbort", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm abort", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will abort the current downloaded payments")
        Params.Add("Messages", "ConfirmPayImport", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm import", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will import the downloaded payments to accounts")
        Params.Add("Messages", "ConfirmPayDownload", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm download", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will download payments from the Batch website")
        Params.Add("Messages", "ConfirmCompact", _
                    AppParamsMDB.ParamType.ParamText, _
                    "The message to display to confirm database compact", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "This will compact the database")


        ' FindSageDataPath is evaluated as an argument here, so it reads the company file on every
        ' AppOpen, whatever value the parameter already holds.
        Params.Add("SageAccounts", "DataPath", _
                    AppParamsMDB.ParamType.ParamFolderPath, _
                    "Path to folder containing your accounts data", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "", "", init.FindSageDataPath)
        Params.Add("SageAccounts", "UserID", _
                    AppParamsMDB.ParamType.ParamText, _
                    "If the UserID or password is left blank then the system will ask you for it whenever it is required", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "", "", "")
        Params.Add("SageAccounts", "Password", _
                    AppParamsMDB.ParamType.ParamPassword, _
                    "The password for sage user", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "", "", "")
        ' The allowed values are 0 to 3, with 0 as the default.
        Params.Add("SageAccounts", "LinkField", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "The analysis field to use as PubEan number lookup, or 0 if not used", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "", "0,1,2,3", _
                    "0")
        Params.Add("SageAccounts", "InvoiceDetailsText", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Text to appear as the details for invoices imported into the accounts system", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Batch Import")
        ' Typed as tagged values rather than a number, so the default of 0 is a single plain value
        ' instead of the tagged form that the description shows.
        Params.Add("SageAccounts", "DeptNumber", _
            AppParamsMDB.ParamType.ParamTaggedValues, _
            "Department Number, can be a series of taggedvalues of default=yy;deliverysan=xx; eg default=10;123456=11;789014=12;", _
            AppParamsMDB.ParamAmendable.AmendOK, _
            "", "", "0")
        Params.Add("SageAccounts", "PaymentDetailsText", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Text to appear as the details on a supplier account for payments", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Payment via Batch")
        Params.Add("SageAccounts", "PaymentTransNo", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Transaction Number for payment posting", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "BatchPay")

        Params.Add("SageAccounts", "PaymentBatchTransNo", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Transaction Number for payment to batch", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "dd")

        Params.Add("SageAccounts", "PaymentNLCode", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Bank Code for payment posting to suppliers, could be say 1201 which should be created as a bank", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "1200")

        Params.Add("SageAccounts", "PaymentBatchNLCode", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Bank Code for direct debit payments to Batch, if this is the same as the code for payment to suppliers then no bank transfer will be created", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "1200")

        Params.Add("SageAccounts", "BatchPaymentDesc", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Description for payment transfer to Batch", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "Payment to Batch")
        Params.Add("SageAccounts", "InvoiceNLCode", _
                    AppParamsMDB.ParamType.ParamText, _
                    "NL Code for invoice posting", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "5000")
        Params.Add("SageAccounts", "CreditNLCode", _
                    AppParamsMDB.ParamType.ParamText, _
                    "NL Code for credit posting", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "5000")
        Params.Add("SageAccounts", "InvoiceTaxCodeZ", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "Tax code number for invoice postings with zero vat", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "0")
        Params.Add("SageAccounts", "InvoiceTaxCodeNZ", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "Tax code number for invoice postings with non-zero vat", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", "1")
        Params.Add("SageAccounts", "PaymentTaxCode", _
                    AppParamsMDB.ParamType.ParamNumber, _
                    "Tax code number for invoice payments", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "", _
                    "9")
        Params.Add("SageAccounts", "VatCashAccounting", _
                    AppParamsMDB.ParamType.ParamYesNo, _
                    "If Yes then payments will be output with vat amounts and vat codes, PART payments are not handled", _
                    AppParamsMDB.ParamAmendable.AmendCaution, _
                    "", "", _
                    "No")
        Params.Add("SageAccounts", "LongInvRef", _
                    AppParamsMDB.ParamType.ParamText, _
                    "Which end of Invoice numbers to use when length greater than 8", _
                    AppParamsMDB.ParamAmendable.AmendOK, _
                    "", "Right,Left", _
                    "Right")


        'Load the Parameters into memory
        If Params.Load Then
            AppOpened = True
        Else
            ' On a failed load the connection is closed again, but Params stays set and
            ' gstrMDBPath keeps the path. Any later routine that calls OpenMDB therefore reopens
            ' that file.
            CloseMDB()
        End If

    End Sub

    ''' <summary>
    ''' Works out the default accounts data folder from the company-path constant. When a company
    ''' file exists there, its first non-empty line is taken as the company folder; otherwise the
    ''' company.000 subfolder is assumed. Both branches end the result with \accdata\.
    ''' </summary>
    Public Function FindSageDataPath() As String
        Dim f As New TextFile
        f.Path = SAGECOMPANYPATH & "\company"
        If f.Exists Then
            f.OpenMode = TextFile.TextFileOpenMode.tfOpenReadOnly
            f.OpenFile()
            Dim strText As String
            ' At least one line is read. Reading continues past empty lines until a line has text
            ' or the end of the file is reached, and strText keeps the last line read.
            Do
                f.ReadNext()
                strText = f.Text
            Loop While Len(f.Text) = 0 And f.EndOfFile = False
            ' If no non-empty line was found, the constant itself is used as the company folder.
            If Len(strText) = 0 Then
                strText = SAGECOMPANYPATH
            End If
            ' A trailing backslash is trimmed so the join below never doubles it: both D:\Acc\Co1
            ' and D:\Acc\Co1\ give D:\Acc\Co1\accdata\.
            If Right(strText, 1) = "\" Then
                strText = Left(strText, Len(strText) - 1)
            End If
            FindSageDataPath = strText & "\accdata\"
            f.CloseFile()
            f = Nothing

        Else
            FindSageDataPath = SAGECOMPANYPATH & "\company.000\accdata\"
            f = Nothing
        End If
    End Function

    ''' <summary>
    ''' Closes the shared connection and drops the parameter set, but leaves gstrMDBPath as it was.
    ''' A later OutputToLog, or any other mdbroutines call, reopens that database through OpenMDB.
    ''' OutputToLog then finds Params is Nothing, and its error handler skips the write without any
    ''' message.
    ''' </summary>
    Public Sub AppClose()

        CloseMDB()
        Params = Nothing

        AppOpened = False

    End Sub

End Module
