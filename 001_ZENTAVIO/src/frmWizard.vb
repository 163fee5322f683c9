''' <summary>
''' Walks the user through nine pages of key settings, each page showing up to three parameters from
''' init.Params in reusable rows of controls numbered 0 to 2. frmWizard_Load fills two tables, keyed
''' by page number, with header texts and Group/Name key lists. SetupPage then redraws the rows for
''' lngPageNo, putting each definition in a hidden ParamString box and the shown value in the
''' ParamValue Tag. When a box loses focus, or after a picker dialog, ParamValue_Validate rereads
''' that definition, checks the text and saves it only if it differs from the Tag.
''' </summary>
Public Class frmWizard

    ''' <summary>
    ''' Page header text keyed by page number as a string, "1" to "9"; its count sets lngPageCount.
    ''' </summary>
    Dim PageHeaders As New Hashtable
    ''' <summary>
    ''' Comma list of Group/Name keys per page, using the same keys as PageHeaders; list position n
    ''' fills row n-1, so the three rows allow at most three keys per page.
    ''' </summary>
    Dim ParamGroupNames As New Hashtable
    ''' <summary>
    ''' Definition string of the row currently being filled, reused for each key in SetupPage.
    ''' </summary>
    Dim tgvParamString As New TaggedValues
    Dim lngPageCount As Long
    ''' <summary>
    ''' Page 0 is the welcome page; the value stays within 0 to lngPageCount only through the
    ''' Enabled states of Back and Next set in SetupPage.
    ''' </summary>
    Dim lngPageNo As Long

    ''' <summary>
    ''' Opens a picker for the row's parameter type and writes the result into the row's ParamValue
    ''' box, then always runs ParamValue_Validate so the new text is checked and saved like a typed
    ''' entry. Types with no picker fall through to validation unchanged.
    ''' </summary>
    Private Sub cmdBuild_Click(ByVal Index As Integer)

        Dim tgvParams As New TaggedValues
        Dim typType As AppParamsMDB.ParamType
        Dim vrtSelectedItem As Object
        Dim strSelected As String

        tgvParams.Separator = init.Params.mstrSepChar

        'Act on the ParamString
        On Error Resume Next
        ' With On Error Resume Next, any failing statement in the rest of this procedure is
        ' skipped and execution carries on. The definition comes from the hidden ParamString box
        ' filled by SetupPage, and only its ParamType tag is used here.
        tgvParams.Text = Me.Controls("ParamString" & Index.ToString).Text
        typType = tgvParams.Item("ParamType")

        tgvParams = Nothing

        Select Case typType

            Case AppParamsMDB.ParamType.ParamFilePath

                'File Path
                vrtSelectedItem = New System.Windows.Forms.OpenFileDialog
                ' Starts at the default path unless the box already holds a value, which then
                ' takes over as the start folder.
                vrtSelectedItem.InitialDirectory = init.strDefaultFilePath
                If Not IsBlank(Me.Controls("ParamValue" & Index.ToString).Text) Then
                    vrtSelectedItem.InitialDirectory = Me.Controls("ParamValue" & Index.ToString).Text
                End If
                vrtSelectedItem.Title = "Select Filename"
                vrtSelectedItem.Filter = "All Files (*.*)|*.*|"
                vrtSelectedItem.ShowDialog()

                'Make sure we have something
                If Not IsBlank(vrtSelectedItem.FileName) Then

                    ' A cancelled dialog leaves FileName blank and skips this, so the box keeps
                    ' its value.
                    Me.Controls("ParamValue" & Index.ToString).Text = Trim(vrtSelectedItem.FileName)

                Else
                    'Don't do anything at all
                End If

                vrtSelectedItem = Nothing

            Case AppParamsMDB.ParamType.ParamFolderPath

                'Folder Path
                vrtSelectedItem = New System.Windows.Forms.OpenFileDialog
                ' A file dialog serves for folders too; only the folder of the chosen file is
                ' kept.
                vrtSelectedItem.InitialDirectory = init.strDefaultFilePath
                If Not IsBlank(Me.Controls("ParamValue" & Index.ToString).Text) Then
                    vrtSelectedItem.InitialDirectory = Me.Controls("ParamValue" & Index.ToString).Text
                End If
                vrtSelectedItem.Title = "Select Foldername"
                vrtSelectedItem.Filter = "All Files (*.*)|*.*|"
                vrtSelectedItem.ShowDialog()

                'Make sure we have something
                If Not IsBlank(vrtSelectedItem.FileName) Then

                    strSelected = Trim(vrtSelectedItem.FileName)

                    'alter the function to find the top level in the current directory
                    While strSelected.Length > 0
                        ' Drops characters from the end until the last backslash, e.g.
                        ' "C:\Data\file.txt" becomes "C:\Data\"; the next step drops that
                        ' backslash and the write adds one back, giving "C:\Data\". A name with no
                        ' backslash ends empty and is written as "\".
                        If strSelected.Substring(strSelected.Length - 1, 1) = "\" Then
                            Exit While
                        End If
                        strSelected = strSelected.Substring(0, Len(strSelected) - 1)
                    End While

                    'remove the trailing "\"
                    If strSelected.Length > 0 Then strSelected = strSelected.Substring(0, strSelected.Length - 1)

                    Me.Controls("ParamValue" & Index.ToString).Text = strSelected & "\"

                Else
                    'Don't do anything at all
                End If

                vrtSelectedItem = Nothing

            Case AppParamsMDB.ParamType.ParamColorNumber

                'Colour Picker
                vrtSelectedItem = New System.Windows.Forms.ColorDialog
                ' Val of a blank or non-numeric box gives 0, so the dialog then opens on OLE
                ' colour 0. The chosen colour goes back as its OLE integer, a whole number as the
                ' ParamColorNumber check requires.
                vrtSelectedItem.Color = ColorTranslator.FromOle(Val(Me.Controls("ParamValue" & Index.ToString).Text))
                vrtSelectedItem.ShowDialog()
                Me.Controls("ParamValue" & Index.ToString).Text = ColorTranslator.ToOle(vrtSelectedItem.Color)
                vrtSelectedItem = Nothing

        End Select

        ' Runs even after a cancelled dialog; nothing is saved then, since the text still matches
        ' the Tag.
        ParamValue_Validate(Index)

    End Sub

    ''' <summary>
    ''' Checks one row's text against its type and allowable list. On success it saves the text when
    ''' it differs from the Tag; on failure it shows a message and restores the Tag. The Tag holds
    ''' the last value shown or saved, set in SetupPage and after each save.
    ''' </summary>
    Sub ParamValue_Validate(ByVal index As Integer)

        Dim boolReset As Boolean = False
        Dim vrtCheck As Object
        Dim typType As AppParamsMDB.ParamType
        Dim tgvParams As New TaggedValues

        tgvParams.Separator = init.Params.mstrSepChar

        'Get the details on the Param
        On Error Resume Next
        tgvParams.Text = Me.Controls("ParamString" & index.ToString).Text

        'Jump out if column not visible
        If Not Me.Controls("ParamValue" & index.ToString).Visible Then
            ' Rows hidden by SetupPage skip all checks and saving; only the reset step below runs,
            ' with boolReset still False.
            GoTo exit_here
        End If

        typType = tgvParams.Item("ParamType")

        'Make sure we have something
        If Not IsBlank(Me.Controls("ParamValue" & index.ToString).Text) Then
            Select Case typType
                Case AppParamsMDB.ParamType.ParamText, AppParamsMDB.ParamType.ParamPassword
                    'Do nothing
                    'Value is always Ok
                Case AppParamsMDB.ParamType.ParamNumber
                    If Not IsNumeric(Me.Controls("ParamValue" & index.ToString).Text) Then
                        MsgBox("Value entered is incorrect - Please enter a numeric value", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamBoolean
                    'Must be 0 or 1
                    If Me.Controls("ParamValue" & index.ToString).Text <> 0 And Me.Controls("ParamValue" & index.ToString).Text <> 1 Then
                        MsgBox("Value entered is incorrect - Please enter either 0 or 1", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamYesNo
                    'Must be Yes, No, Y or N
                    If UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "YES" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "NO" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "Y" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "N" Then
                        MsgBox("Value entered is incorrect - Please enter Yes, Y, No or N", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamYesNoBoolean
                    'Must be Yes, No, Y, N, 0 or 1
                    If Me.Controls("ParamValue" & index.ToString).Text <> "0" And _
                       Me.Controls("ParamValue" & index.ToString).Text <> "1" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "YES" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "NO" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "Y" And _
                       UCase(Me.Controls("ParamValue" & index.ToString).Text) <> "N" Then
                        MsgBox("Value entered is incorrect - Please enter Yes, Y, No, N, 1 or 0", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamFilePath
                    'Do nothing - no validation
                Case AppParamsMDB.ParamType.ParamFolderPath
                    'Do nothing - no validation
                Case AppParamsMDB.ParamType.ParamColorNumber
                    'Must be a whole number
                    If Not IsNumeric(Me.Controls("ParamValue" & index.ToString).Text) Or _
                        Int(Val(Me.Controls("ParamValue" & index.ToString).Text)) <> Val(Me.Controls("ParamValue" & index.ToString).Text) Then
                        ' Also reached for fractions: "12.5" gives Int 12, which differs from
                        ' 12.5.
                        MsgBox("Value entered is incorrect - Please enter an integer number", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamDate
                    'Must be valid as date
                    If Not IsDate(Me.Controls("ParamValue" & index.ToString).Text) Then
                        MsgBox("Value entered is incorrect - Please enter a valid date", vbOKOnly, "Validation error")
                        boolReset = True
                        GoTo exit_here
                    End If
                Case AppParamsMDB.ParamType.ParamCommaList
                    'Do nothing - no validation
                Case AppParamsMDB.ParamType.ParamTaggedValues
                    'Do nothing - no validation
            End Select
        End If

        'Check against allowable values
        vrtCheck = tgvParams.Item("ParamAllowable")
        ' ParamAllowable is optional, and a blank one lets any value pass. A blank value skips
        ' this check and the type checks above, yet still reaches the save step, so clearing a box
        ' saves an empty value.
        If Not IsBlank(vrtCheck) And Not IsBlank(Me.Controls("ParamValue" & index.ToString).Text) Then

            'Check...
            If Not CheckAllowable(Me.Controls("ParamValue" & index.ToString).Text, vrtCheck, typType) Then

                MsgBox("Paramater is not one of the allowable values, please correct to one of the following: " & vrtCheck, vbOKOnly, "Validation error")
                boolReset = True
                GoTo exit_here

            End If

        End If

        'Update the value
        If Me.Controls("ParamValue" & index.ToString).Text <> Me.Controls("ParamValue" & index.ToString).Tag Then
            ' The Tag comparison avoids saving when nothing changed; copying the text to the Tag
            ' afterwards makes the saved text the new reset point.
            init.Params.SaveValue(tgvParams.Item("ParamGroup"), tgvParams.Item("ParamName"), Me.Controls("ParamValue" & index.ToString).Text)
            Me.Controls("ParamValue" & index.ToString).Tag = Me.Controls("ParamValue" & index.ToString).Text
        End If

' Every failed check jumps here with boolReset set; successful and hidden rows arrive with it
' False.
exit_here:

        tgvParams = Nothing

        'Are we resting back to an original value?
        If boolReset Then
            Me.Controls("ParamValue" & index.ToString).Text = Me.Controls("ParamValue" & index.ToString).Tag
        End If

    End Sub

    ''' <summary>
    ''' Builds the page tables and shows the welcome page. Page keys must run from "1" to the count
    ''' with no gaps, since SetupPage looks them up by lngPageNo.
    ''' </summary>
    Private Sub frmWizard_Load(sender As Object, e As EventArgs) Handles Me.Load

        lblPageTrailer.Text = "You have successfully configured the most important settings for your Batch Integration Software. To fully configure or review all paramaters please select the option for Configuration on the Settings menu."

        PageHeaders.Add("1", "Enter your full company name. This is then displayed at the top of each window")
        ParamGroupNames.Add("1", "Config/CompanyName")

        PageHeaders.Add("2", "We need to know various details for linking to the Batch web site. Your SAN code and user/password details will allow us to connect to the Batch web site to download statements and payments")
        ParamGroupNames.Add("2", "BatchDetails/SAN,BatchDetails/User,BatchDetails/Password")

        PageHeaders.Add("3", "We need to know details about your Sage configuration")
        ParamGroupNames.Add("3", "SageAccounts/DataPath,SageAccounts/UserID,SageAccounts/Password")

        PageHeaders.Add("4", "These settings determine which items are imported into your accounting package following a successfull download from the batch website")
        ParamGroupNames.Add("4", "Accounts/ImportStatusType,Accounts/AllocatePayments")

        PageHeaders.Add("5", "When you first start to use the system you will probably already have manually input to your accounts some of the records that will be downloaded from the Batch Web Site. If they have been input with the correct date and invoice number it is OK, otherwise to avoid duplicate records you should enter the date from which downloaded records should be imported (this would normally be the first of the month that you start using this software)")
        ParamGroupNames.Add("5", "Accounts/IgnoreRecordsBeforeDate")

        PageHeaders.Add("6", "These settings determine how items retrieved from the batch web site will be identified within your accounting system")
        ParamGroupNames.Add("6", "SageAccounts/PaymentDetailsText,SageAccounts/BatchPaymentDesc")

        PageHeaders.Add("7", "These settings define various codes within your nominal ledger that are required for items imported into your accounting package")
        ParamGroupNames.Add("7", "SageAccounts/InvoiceNLCode,SageAccounts/PaymentBatchNLCode,SageAccounts/PaymentNLCode")

        PageHeaders.Add("8", "These settings define various VAT codes that are required for items imported into your accounting package")
        ParamGroupNames.Add("8", "SageAccounts/InvoiceTaxCodeNZ,SageAccounts/InvoiceTaxCodeZ,SageAccounts/PaymentTaxCode")

        PageHeaders.Add("9", "If you use the VAT cash accounting method then the system needs to know. Note that part payments will not be handled")
        ParamGroupNames.Add("9", "SageAccounts/VatCashAccounting")

        ' Nine pages here, so 9 is both the last page number and the page on which Next is
        ' disabled.
        lngPageCount = PageHeaders.Count
        lngPageNo = 0

        SetupPage()

    End Sub

    ''' <summary>
    ''' Redraws the three rows for lngPageNo. Every row is hidden first so rows from the previous
    ''' page disappear, then each key of the page's list fills its row.
    ''' </summary>
    Private Sub SetupPage()

        Dim typType As AppParamsMDB.ParamType
        Dim tgvParamGroups As New CommaList
        Dim lngCount As Long
        Dim lngTotal As Long

        'Top line is common
        lblPageHeader.Visible = True
        lblPageTrailer.Visible = False
        ZentavioImage.Visible = False

        'Hide all work
        For lngCount = 0 To 2
            Me.Controls("lblParamName" & lngCount.ToString()).Visible = False
            Me.Controls("ParamGroup" & lngCount.ToString()).Visible = False
            Me.Controls("ParamValue" & lngCount.ToString()).Visible = False
            Me.Controls("cmdBuild" & lngCount.ToString()).Visible = False
            Me.Controls("ParamString" & lngCount.ToString()).Visible = False
            Me.Controls("lblParamDesc" & lngCount.ToString()).Visible = False
        Next lngCount

        If lngPageNo = 0 Then
            lblPageHeader.Text = "Welcome to the Configuration wizard. This wizard will guide you through the main steps in setting up your Batch Integration Software."
            ZentavioImage.Visible = True
        Else
            'Load the actual page
            tgvParamGroups.Text = ParamGroupNames(lngPageNo.ToString())
            lngTotal = tgvParamGroups.Count
            For lngCount = 1 To lngTotal
                ' A key missing from init.Params leaves its row hidden, and later keys keep their
                ' own rows rather than moving up.
                If init.Params.Exists(tgvParamGroups.Item(lngCount)) Then
                    tgvParamString.Separator = init.Params.mstrSepChar
                    tgvParamString.Text = init.Params.ItemString(tgvParamGroups.Item(lngCount))
                    lblPageHeader.Text = PageHeaders(lngPageNo.ToString())
                    Me.Controls("lblParamName" & (lngCount - 1).ToString()).Text = tgvParamString.Item("ParamName") & ":"
                    'Get the actual type
                    typType = tgvParamString.Item("ParamType")



                    'Show the column
                    Me.Controls("ParamValue" & (lngCount - 1).ToString()).Text = DisplayValue(init.Params.Item(tgvParamGroups.Item(lngCount)), typType)
                    ' DisplayValue normalises the stored value and the Tag gets the same
                    ' normalised text, so showing "Yes" for a stored "True" does not by itself
                    ' cause a save.
                    Me.Controls("ParamValue" & (lngCount - 1).ToString()).Tag = Me.Controls("ParamValue" & (lngCount - 1).ToString()).Text
                    ' Kept in the hidden ParamString box so cmdBuild_Click and ParamValue_Validate
                    ' can reread this row's type, group, name and allowable values.
                    Me.Controls("ParamString" & (lngCount - 1).ToString()).Text = tgvParamString.Text
                    Me.Controls("ParamGroup" & (lngCount - 1).ToString()).Text = tgvParamString.Item("ParamGroup")
                    Me.Controls("lblParamDesc" & (lngCount - 1).ToString()).Text = tgvParamString.Item("ParamDesc")

                    'Show the "..." button?
                    Me.Controls("cmdBuild" & (lngCount - 1).ToString()).Visible = (typType = AppParamsMDB.ParamType.ParamColorNumber Or _
                                                                                   typType = AppParamsMDB.ParamType.ParamFilePath Or _
                                                                                   typType = AppParamsMDB.ParamType.ParamFolderPath)

                    'Text box - type depends on whether a password is required or not
                    If typType = AppParamsMDB.ParamType.ParamPassword Then
                        Select Case lngCount - 1
                            Case 0
                                ParamValue0.PasswordChar = "*"
                            Case 1
                                ParamValue1.PasswordChar = "*"
                            Case 2
                                ParamValue2.PasswordChar = "*"
                        End Select
                    Else
                        ' Rows are reused between pages, so a mask set for a password on one page
                        ' is cleared here for other types.
                        Select Case lngCount - 1
                            Case 0
                                ParamValue0.PasswordChar = Nothing
                            Case 1
                                ParamValue1.PasswordChar = Nothing
                            Case 2
                                ParamValue2.PasswordChar = Nothing
                        End Select
                    End If

                    'Make sure visible
                    Me.Controls("lblParamName" & (lngCount - 1).ToString()).Visible = True
                    Me.Controls("lblParamDesc" & (lngCount - 1).ToString()).Visible = True
                    Me.Controls("ParamValue" & (lngCount - 1).ToString()).Visible = True

                End If

            Next lngCount

        End If

        ' Next is off on page lngPageCount, the only page showing the closing text. Finish is
        ' always available because values are saved field by field.
        cmdBack.Enabled = lngPageNo > 0
        cmdNext.Enabled = lngPageNo < lngPageCount
        cmdFinish.Enabled = True
        lblPageTrailer.Visible = (lngPageNo = lngPageCount)

        tgvParamGroups = Nothing

    End Sub

    ''' <summary>
    ''' Returns True when the value is one of the comma-separated allowable entries. For
    ''' ParamCommaList every entry of the value must be allowed: with allowable "A,B", the value
    ''' "A,C" fails on C. An empty value list leaves the loop unrun and passes.
    ''' </summary>
    Function CheckAllowable(ByVal strParamValue As String, ByVal varAllowable As Object, ByVal lngParamType As AppParamsMDB.ParamType) As Object
        'The entry can be a list of allowable values, a range (0-5), etc. These
        'have to be checked

        'Vars
        Dim lngCount As Long
        Dim tgvParams As New CommaList
        Dim tgvAllowable As New CommaList

        'Load up lists
        tgvAllowable.Text = varAllowable

        'Check violation
        If lngParamType <> AppParamsMDB.ParamType.ParamCommaList Then
            'Note: uses same obj as below but as single entry
            CheckAllowable = tgvAllowable.Exists(strParamValue)
        Else
            'Want to know if entries in the param value list are the ones that are allowable
            'E.g. Batches/BatchPeriod = "16,18" - if valid values in 16,17,18,19 - then is valid, if only 16 is valid then not valid
            tgvParams.Text = strParamValue
            CheckAllowable = True
            For lngCount = 1 To tgvParams.Count
                'Have we missed it?
                If Not tgvAllowable.Exists(tgvParams.Item(lngCount)) Then
                    CheckAllowable = False
                End If
            Next lngCount
        End If

        'Tidy
        tgvParams = Nothing
        tgvAllowable = Nothing

    End Function

    ''' <summary>
    ''' Turns a stored value into the form the matching validation accepts. ParamBoolean gives "1"
    ''' for "1" or for text that converts to True, else "0". ParamYesNo gives "Yes" when the first
    ''' letter is Y or the text is "True", and ParamYesNoBoolean also maps "1" to "Yes". Other types
    ''' show as stored.
    ''' </summary>
    Private Function DisplayValue(ByVal pstrActual As String, ByVal ptyp As AppParamsMDB.ParamType)
        Select Case ptyp
            Case AppParamsMDB.ParamType.ParamBoolean
                Return IIf(pstrActual = "1" Or pstrActual, "1", "0")
            Case AppParamsMDB.ParamType.ParamYesNo
                Return IIf(pstrActual.Substring(0, 1).ToUpper = "Y" Or pstrActual = "True", "Yes", "No")
            Case AppParamsMDB.ParamType.ParamYesNoBoolean
                Return IIf(pstrActual.Substring(0, 1).ToUpper = "Y" Or pstrActual = "1" Or pstrActual = "True", "Yes", "No")
            Case Else
                Return pstrActual
        End Select
    End Function

    ''' <summary>
    ''' Values were already saved as each field was validated, so Finish only releases the page
    ''' tables and closes.
    ''' </summary>
    Private Sub cmdFinish_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdFinish.Click
        PageHeaders = Nothing
        ParamGroupNames = Nothing
        tgvParamString = Nothing
        Close()
    End Sub

    Private Sub cmdNext_Click(sender As Object, e As EventArgs) Handles cmdNext.Click
        ' No bound check here; the Enabled states set by SetupPage keep the page number in range.
        lngPageNo += 1
        SetupPage()
    End Sub

    Private Sub cmdBack_Click(sender As Object, e As EventArgs) Handles cmdBack.Click
        ' Going back to page 0 shows the welcome text again and disables Back.
        lngPageNo -= 1
        SetupPage()
    End Sub

    Private Sub cmdBuild0_Click(sender As Object, e As EventArgs) Handles cmdBuild0.Click
        ' Each "..." button in rows 0 to 2 passes its row number to the shared handler.
        cmdBuild_Click(0)
    End Sub

    Private Sub cmdBuild1_Click(sender As Object, e As EventArgs) Handles cmdBuild1.Click
        cmdBuild_Click(1)
    End Sub

    Private Sub cmdBuild2_Click(sender As Object, e As EventArgs) Handles cmdBuild2.Click
        cmdBuild_Click(2)
    End Sub

    Private Sub ParamValue0_Validated(sender As Object, e As EventArgs) Handles ParamValue0.Validated
        ' Validated fires after focus leaves the box, so each edit is checked and saved as the
        ' user moves on.
        ParamValue_Validate(0)
    End Sub

    Private Sub ParamValue1_Validated(sender As Object, e As EventArgs) Handles ParamValue1.Validated
        ParamValue_Validate(1)
    End Sub

    Private Sub ParamValue2_Validated(sender As Object, e As EventArgs) Handles ParamValue2.Validated
        ParamValue_Validate(2)
    End Sub

End Class
