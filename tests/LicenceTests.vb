Imports Microsoft.Win32

Public Class LicenceTests

    <Fact>
    Sub ProgramStartShowsTheRefusedLicenceAndExitEndsTheProgram()
        ' Starts the program as a child process with the exit argument. The output must show the
        ' licence window refusing, the Continue button hidden and a device ID of four hex groups,
        ' and Main must never report returning.
        Dim result As Tuple(Of Integer, String) = Child.Start("exit", "")
        Assert.Equal(0, result.Item1)
        Assert.Contains("Licence window: Licence status: Refused", result.Item2)
        Assert.Contains("Continue visible: False | Device ID: ", result.Item2)
        Assert.Matches("Device ID: [0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}-[0-9A-F]{4}", result.Item2)
        Assert.DoesNotContain("Main returned", result.Item2)
    End Sub

    <Fact>
    Sub RegisterNeedsANumberAndTheServerRefusesIt()
        UI.Run(Sub()
                   Dim licence As frmRegisterUser = Forms.frmRegisterUser
                   Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("software\h2a computers\" & Application.ProductName)
                   licence.Show()
                   Using dialogs As New Dialogs(Dialogs.Press("OK"), Dialogs.Press("OK"))
                       licence.txtLicenceNo.Text = ""
                       ' An empty number is rejected locally. A non-empty one reaches the server,
                       ' whose refusal text is shown, and no LicenceNo is written to the registry.
                       licence.cmdRegister.PerformClick()
                       licence.txtLicenceNo.Text = "ABCD-1234"
                       licence.cmdRegister.PerformClick()
                       Assert.Equal({"Must enter a licence code", "Licence details invalid: The licence server refuses every licence"}, dialogs.Texts)
                   End Using
                   Assert.Equal("", key.GetValue("LicenceNo", ""))
                   Assert.False(licence.h2alic.Allowed)
                   licence.Hide()
               End Sub)
    End Sub

    <Fact>
    Sub CallHomeStillReturnsTrue()
        UI.Run(Sub()
                   ' FormLoad runs before CallHome, and CallHome must still return True even
                   ' though the server refuses every licence.
                   Forms.frmRegisterUser.FormLoad()
                   Assert.True(Forms.frmRegisterUser.CallHome("1234567"))
               End Sub)
    End Sub

End Class
