Imports System.Collections.Concurrent
Imports System.Threading
Imports Mono.Data.Sqlite

' The program keeps one configuration database, one parameter set and one set of forms: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs test bodies on one thread that owns every window the program opens.
''' </summary>
Module UI

    Private ReadOnly Work As New BlockingCollection(Of Action)
    Private ReadOnly Worker As Thread = StartWorker()

    Private Function StartWorker() As Thread
        ' The test host has no entry assembly, which the licence library reads: the tests' exe
        ' becomes it, as the program's exe is when a user starts the program.
        AppDomain.CurrentDomain.ExecuteAssembly(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ZENTAVIO.Tests.exe"), {Child.EntryOnly})
        Dim thread As New Thread(Sub()
                                     For Each action As Action In Work.GetConsumingEnumerable()
                                         action()
                                     Next
                                 End Sub)
        thread.IsBackground = True
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        Return thread
    End Function

    Sub Run(ByVal body As Action)
        Dim failure As Exception = Nothing
        Using done As New ManualResetEventSlim
            Work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             failure = ex
                         Finally
                             done.Set()
                         End Try
                     End Sub)
            If Not done.Wait(TimeSpan.FromMinutes(1)) Then Throw New TimeoutException("The program's window thread did not return")
        End Using
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

End Module

''' <summary>
''' Answers the modal dialogs that open while it is in use, one reply each in order, and keeps each
''' one's text (a message box's message, else the window's title). A dialog beyond the replies is
''' cancelled and kept as "unexpected: ...", so that the test fails on its texts rather than hangs.
''' </summary>
Class Dialogs
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly Replies As Queue(Of Action(Of Form))
    Private ReadOnly Handled As New HashSet(Of Form)
    Private WithEvents Clock As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}

    Sub New(ByVal ParamArray replies() As Action(Of Form))
        Me.Replies = New Queue(Of Action(Of Form))(replies)
    End Sub

    ''' <summary>
    ''' A reply that clicks the dialog's button with this text.
    ''' </summary>
    Shared Function Press(ByVal buttonText As String) As Action(Of Form)
        Return Sub(frm) frm.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = buttonText).PerformClick()
    End Function

    Private Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Clock.Tick
        Dim frm As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible AndAlso Not Handled.Contains(f))
        If frm Is Nothing Then Exit Sub
        Handled.Add(frm)
        Dim message As Reflection.FieldInfo = frm.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim text As String = If(message Is Nothing, frm.Text, CStr(message.GetValue(frm)))
        If Replies.Count = 0 Then
            Texts.Add("unexpected: " & text)
            frm.DialogResult = DialogResult.Cancel
        Else
            Texts.Add(text)
            ' Outside the tick, so that a dialog the reply opens is answered in turn.
            Dim reply As Action(Of Form) = Replies.Dequeue()
            frm.BeginInvoke(Sub() reply(frm))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clock.Dispose()
    End Sub

End Class

''' <summary>
''' Configuration databases made from the program's schema, the Batch portal stand-in and Sage
''' companies of the Sage Data Objects stand-in.
''' </summary>
Module Fixture

    Friend ReadOnly Property Forms As Global.ZENTAVIO.My.MyProject.MyForms
        Get
            Return Global.ZENTAVIO.My.MyProject.Forms
        End Get
    End Property

    ''' <summary>
    ''' The folder and file of the database the current test opened.
    ''' </summary>
    Public Folder As String
    Public Database As String

    ''' <summary>
    ''' The program's own path code splits paths at backslashes; MONO_IOMAP=all maps them back.
    ''' </summary>
    Function Backslashed(ByVal path As String) As String
        Return path.Replace("/", "\")
    End Function

    Function NewDatabase() As String
        Folder = IO.Path.Combine(IO.Path.GetTempPath(), "zentavio-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Folder)
        Database = IO.Path.Combine(Folder, "Books.mdb")
        Execute(File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "schema.sql")))
        Return Database
    End Function

    ''' <summary>
    ''' A new database opened as the program opens its command line, with its own temporary folder.
    ''' </summary>
    Sub OpenNewDatabase()
        ' The program's start loads the licence window first; CallHome needs its licence object.
        If Forms.frmRegisterUser.h2alic Is Nothing Then Forms.frmRegisterUser.FormLoad()
        OpenCommand("Open=" & Backslashed(NewDatabase()))
        Params.SaveValue("Config", "TempFolder", Backslashed(Folder) & "\")
    End Sub

    Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cn As New SqliteConnection("Data Source=" & Database), cmd As New SqliteCommand(sql, cn)
            cn.Open()
            For Each value As Object In values
                cmd.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Function Query(ByVal sql As String) As DataRow()
        Dim table As New DataTable
        Using cn As New SqliteConnection("Data Source=" & Database), da As New SqliteDataAdapter(sql, cn)
            da.Fill(table)
        End Using
        Return table.Rows.Cast(Of DataRow)().ToArray()
    End Function

    Private PortalFolder As String
    Private PortalUrl As String

    ''' <summary>
    ''' Gives the Batch portal stand-in an account with these rows and points the open database at
    ''' it. The portal is started once, as its README line starts it, and ends with the test run.
    ''' </summary>
    Sub PortalAccount(ByVal san As String, ByVal password As String, ByVal statements() As String, Optional ByVal remittances() As String = Nothing)
        If PortalUrl Is Nothing Then StartPortal()
        File.AppendAllLines(IO.Path.Combine(PortalFolder, "accounts.csv"), {san & ",U1," & password})
        Directory.CreateDirectory(IO.Path.Combine(PortalFolder, san))
        File.WriteAllLines(IO.Path.Combine(PortalFolder, san, "statements.csv"), statements)
        File.WriteAllLines(IO.Path.Combine(PortalFolder, san, "remittances.csv"), If(remittances, {}))
        Params.SaveValue("BatchDetails", "BaseUrl", PortalUrl & "portal?")
        Params.SaveValue("BatchDetails", "SAN", san)
        Params.SaveValue("BatchDetails", "User", "U1")
        Params.SaveValue("BatchDetails", "Password", password)
    End Sub

    Private Sub StartPortal()
        PortalFolder = IO.Path.Combine(IO.Path.GetTempPath(), "batchportal-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(PortalFolder)
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim portal As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BatchPortal.exe") & """ " & port & " """ & PortalFolder & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() portal.Kill()
        portal.StandardOutput.ReadLine()
        PortalUrl = "http://127.0.0.1:" & port & "/"
    End Sub

    ''' <summary>
    ''' A Sage company of the Sage Data Objects stand-in with the user MANAGER and these suppliers
    ''' (account, name and analysis fields, tab separated), made the open database's accounts.
    ''' </summary>
    Function SageCompany(ByVal ParamArray suppliers() As String) As String
        Dim company As String = IO.Path.Combine(Folder, "accdata")
        Directory.CreateDirectory(company)
        File.WriteAllLines(IO.Path.Combine(company, "users.txt"), {"NAME" & vbTab & "PASSWORD", "MANAGER" & vbTab & "secret"})
        File.WriteAllLines(IO.Path.Combine(company, "suppliers.txt"), {"ACCOUNT_REF" & vbTab & "NAME" & vbTab & "ANALYSIS_1" & vbTab & "ANALYSIS_2" & vbTab & "ANALYSIS_3"}.Concat(suppliers))
        Params.SaveValue("SageAccounts", "DataPath", Backslashed(company) & "\")
        Params.SaveValue("SageAccounts", "UserID", "MANAGER")
        Params.SaveValue("SageAccounts", "Password", "secret")
        Return company
    End Function

    ''' <summary>
    ''' The reply to SageLink's own warning on every connection: the stand-in's third-party
    ''' registration is always refused.
    ''' </summary>
    ReadOnly Property SageWarning As Action(Of Form)
        Get
            Return Dialogs.Press("OK")
        End Get
    End Property

End Module
