''' <summary>
''' The program's own start in a child process, whose command line is the program's: runs init.Main
''' and prints what its windows show. ZENTAVIO_SCENARIO "exit" clicks Exit on the licence window;
''' "main" goes behind it and closes the main window once it shows. A dialog it does not expect is
''' printed and cancelled.
''' </summary>
Module Child

    Public Const EntryOnly As String = "--entry-only"

    Sub Main(ByVal args() As String)
        If args.Length = 1 AndAlso args(0) = EntryOnly Then Exit Sub
        Dim clock As New Timer With {.Interval = 200, .Enabled = True}
        AddHandler clock.Tick, AddressOf Tick
        init.Main()
        Console.WriteLine("Main returned")
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim licence As frmRegisterUser = TryCast(Application.OpenForms("frmRegisterUser"), frmRegisterUser)
        Dim menu As Form = Application.OpenForms("frmMenu")
        If licence IsNot Nothing AndAlso licence.Visible Then
            Console.WriteLine("Licence window: " & licence.txtLicenceInfo.Text & " | Continue visible: " & licence.cmdContinue.Visible & " | " & licence.txtDeviceID.Text)
            If Environment.GetEnvironmentVariable("ZENTAVIO_SCENARIO") = "exit" Then
                licence.cmdExit.PerformClick()
            Else
                licence.Hide()
            End If
        ElseIf Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal AndAlso f.Visible) Then
            Dim dialog As Form = Application.OpenForms.Cast(Of Form)().Last(Function(f) f.Modal AndAlso f.Visible)
            Console.WriteLine("Unexpected dialog: " & dialog.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)?.GetValue(dialog))
            dialog.DialogResult = DialogResult.Cancel
        ElseIf menu IsNot Nothing AndAlso menu.Visible Then
            Console.WriteLine("Main window: " & menu.Text & " | database open: " & AppOpened)
            menu.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs the child with this command line and scenario, and gives its exit code and output.
    ''' </summary>
    Function Start(ByVal scenario As String, ByVal commandLine As String) As Tuple(Of Integer, String)
        Dim info As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZENTAVIO.Tests.exe") & """ " & commandLine) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("ZENTAVIO_SCENARIO") = scenario
        Using child As Process = Process.Start(info)
            Dim output As Threading.Tasks.Task(Of String) = child.StandardOutput.ReadToEndAsync()
            Dim errors As Threading.Tasks.Task(Of String) = child.StandardError.ReadToEndAsync()
            If Not child.WaitForExit(60000) Then child.Kill()
            child.WaitForExit()
            Return Tuple.Create(child.ExitCode, output.Result & errors.Result)
        End Using
    End Function

End Module
