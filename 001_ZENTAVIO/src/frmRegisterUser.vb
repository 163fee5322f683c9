' Checks and manages a product licence: on load it reads a stored licence number from the current
' user's registry, builds a ProductLicense from it and the application name, and fills the form's
' text boxes from that object. The Register button either submits a typed licence number or, when
' the licence object offers uninstall, de-registers it. Each success writes the new number to the
' registry and refreshes the display through getLicence. FormLoad must run before anything else
' uses h2alic, and any exception during the check shows a message and ends the program.
Imports Microsoft.Win32

Public Class frmRegisterUser
    Public AppDisplayName As String
    Public AppVersion As String = ""
    Public AppName As String
    Public NextForm As String
    Public WebAddress As String = ""
    Public SupportEmail As String = ""
    Public DeviceID As String = ""
    Public SerialValid As Boolean = False
    Public LicenceNo As String
    Public DaysRemaining As Integer
    Public ExpireDay As Long
    Public ExpireMonth As Long
    Public ExpireYear As Long
    Public ShowRegForm As Boolean
    ''' <summary>
    ''' Stays Nothing until FormLoad creates it, so CallHome, getLicence and the button handlers all
    ''' rely on FormLoad having run first.
    ''' </summary>
    Public h2alic As renvaBex.ProductLicense                      ' here we instanciate the h2aLic object that handles the h2a license checking
    ''' <summary>
    ''' Lets a caller run FormLoad before showing the form without the Load handler repeating it.
    ''' </summary>
    Private FormLoaded As Boolean = False

    ''' <summary>
    ''' Passes the current time as text, the version and the optional data to SetInfo, then returns
    ''' True whatever SetInfo does.
    ''' </summary>
    Public Function CallHome(Optional ByVal pstrData As String = "") As Boolean
        h2alic.SetInfo(DateTime.Now.ToString, AppVersion, pstrData)
        Return True
    End Function

    Private Sub cmdContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdContinue.Click
        ContinueClicked()
    End Sub

    Private Sub ContinueClicked()
        txtRegisteredUser.Text = h2alic.RegisteredUser
        txtLicenceNo.Text = LicenceNo
        Me.Hide()
        ' Len returns 0 for both an empty string and Nothing, so either one opens no further form.
        If Len(NextForm) > 0 Then
            Dim frm As New Form
            frm.Name = NextForm
            frm.Show()
        End If
    End Sub

    ''' <summary>
    ''' End stops the whole process at once, not just this form.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        End
    End Sub

    Public Sub FormLoad()
        Dim FFolder As String = ""

        Try
            If Len(AppName) = 0 Then
                AppName = Application.ProductName           ' get the name of this application
                AppDisplayName = AppName
            End If
            ShowRegForm = True                              ' by default, show the registration window if any are needed - can be used by main form if it wishes
            DaysRemaining = -1
            LicenceNo = getLicenceNo()
            ' On first run no registry value exists, so the licence object is built with an empty
            ' licence number.
            h2alic = New renvaBex.ProductLicense(LicenceNo, AppName)
            getLicence()
        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox("Unable to check licence details, possible cause internet unavailable", vbCritical, "Licence Check")
            End                                             'dont let this user into the program
        End Try
        FormLoaded = True                                   ' to determine if the form load method has been called
    End Sub

    Private Sub getLicence()

        Try
            ' Only empty values get defaults, so a caller can set WebAddress and SupportEmail
            ' before FormLoad to override them.
            If Len(WebAddress) = 0 Then WebAddress = "www.licensing-vendor.example/products.php?id=" & h2alic.ProgID          ' default the website address to the product page
            If Len(SupportEmail) = 0 Then SupportEmail = "support@licensing-vendor.example"
            Me.Text = AppDisplayName
            txtLicenceInfo.Text = h2alic.LicenceInfoText
            ' Continue appears only when the licence object reports Allowed; otherwise the user
            ' can only register or exit.
            cmdContinue.Visible = h2alic.Allowed
            txtRegisteredUser.Text = h2alic.RegisteredUser
            txtLicenceNo.Text = LicenceNo
            txtExpires.Text = "Expires: " & h2alic.Expires & ", Options: " & h2alic.Options

            cmdRegister.Text = "Register"
            ' This caption is also the mode switch read by cmdRegister_Click, so these strings
            ' must match the check there.
            If h2alic.UninstallAvailable Then cmdRegister.Text = "De-Register"
            cmdContinue.Visible = h2alic.Allowed
            Dim strR As String
            strR = "To obtain an initial or new licence for this software please contact us and inform us of the required 'Registered User' "
            txtLicenceNo.Text = h2alic.LicenceKey
            ' When nothing is stored locally but the licence object already has a key, that key is
            ' saved back to the registry.
            If LicenceNo = "" And h2alic.LicenceKey <> "" Then
                setLicenceNo(h2alic.LicenceKey)
            End If
            strR = strR & " When you have been issued with a 'Licence No' fill out the details below and click 'Register'"
            txtRegisterInfo.Text = strR
            DeviceID = h2alic.GetDeviceID
            txtDeviceID.Text = "Device ID: " & DeviceID
            ShowRegForm = h2alic.ShowRegForm
        Catch ex As Exception
            MsgBox(ex.Message)
            MsgBox("Unable to check licence details, possible cause internet unavailable", vbCritical, "Licence Check")
            End                                             'dont let this user into the program
        End Try
    End Sub

    Private Sub frmRegisterUser_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not FormLoaded Then FormLoad()
        ' Forces ShowRegForm to True, replacing the value getLicence copied from the licence
        ' object.
        ShowRegForm = True
    End Sub

    Private Sub cmdRegister_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRegister.Click
        Dim strCmd As String
        strCmd = cmdRegister.Text
        If strCmd = "Register" Then
            ' Emptiness is tested before trimming, so a code of only spaces passes here and
            ' reaches SetLicence as an empty string.
            If txtLicenceNo.Text = "" Then
                MsgBox("Must enter a licence code", vbCritical, "Code required")
                Exit Sub
            End If
            txtLicenceNo.Text = Trim(txtLicenceNo.Text)
            ' Registry and LicenceNo change only on success; on failure Lastresult is shown and
            ' the stored number is kept.
            If h2alic.SetLicence(txtLicenceNo.Text) Then  ' we are checking against the server here to register this licence number
                setLicenceNo(txtLicenceNo.Text)           ' if the setlicence was ok, then set the licence registry entry with this licence no
                LicenceNo = txtLicenceNo.Text
                getLicence()
            Else
                MsgBox("Licence details invalid: " & h2alic.Lastresult, vbCritical, "Invalid entry")
            End If
            Exit Sub
        Else
            If h2alic.Uninstall Then
                txtLicenceNo.Text = ""
                setLicenceNo(txtLicenceNo.Text)
                LicenceNo = txtLicenceNo.Text
                getLicence()
            Else
                MsgBox("Unable to de-register licence: " & h2alic.Lastresult, vbCritical, "De-register failed")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when no LicenceNo value exists; CreateSubKey opens or creates each
    ''' key, so a missing key does not fail the read.
    ''' </summary>
    Private Function getLicenceNo() As String
        Dim appregkey As RegistryKey
        Dim regapp As Object

        appregkey = Registry.CurrentUser.CreateSubKey("software\h2a computers")
        appregkey = Registry.CurrentUser.CreateSubKey("software\h2a computers\" & AppName)
        regapp = appregkey.GetValue("LicenceNo", "")
        appregkey.Close()
        Return CStr(regapp)
    End Function

    ''' <summary>
    ''' Must use the same key path and value name as getLicenceNo, or a saved number would not be
    ''' found on the next start.
    ''' </summary>
    Private Sub setLicenceNo(pstrT As String)
        Dim appregkey As RegistryKey
        appregkey = Registry.CurrentUser.CreateSubKey("software\h2a computers")
        appregkey = Registry.CurrentUser.CreateSubKey("software\h2a computers\" & AppName)
        appregkey.SetValue("LicenceNo", pstrT)
        appregkey.Close()
    End Sub
End Class
