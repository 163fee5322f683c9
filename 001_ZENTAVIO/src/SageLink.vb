''' <summary>
''' Opens a late-bound link to a Sage accounting engine by trying each SDOEngine version from newest
''' to oldest until a workspace connects with the configured data path and credentials. The
''' constructor does all the work: it creates the engine, registers it if needed, adds a workspace
''' and connects, then records the version that succeeded. Failures are logged, and a message box is
''' shown. Callers should use Workspace only when Connected is true and read engine errors through
''' the LastError properties. Dispose disconnects the workspace and releases both objects.
''' </summary>
Public Class SageLink

  Private oSDO As Object
  Private oWS As Object
  Private lngVersion As Integer
  Private mintConnected As Boolean

  Public ReadOnly Property Workspace() As Object
    Get
      Return oWS
    End Get
  End Property

  Public ReadOnly Property Connected() As Boolean
    Get
      Return mintConnected
    End Get
  End Property

  Public ReadOnly Property Version() As Integer
    Get
      Return lngVersion
    End Get
  End Property

  Public ReadOnly Property LastErrorCode() As Integer
    Get
      Return oSDO.LastError.Code
    End Get
  End Property

  Public ReadOnly Property LastErrorText() As String
    Get
      Return oSDO.LastError.Text
    End Get
  End Property

  Public Sub New()

    On Error GoTo Add_Error

    OutputToLog("Attempting connections to " & SAGEVERSIONS & " sage versions (from version " & SAGEVERSIONSTART & ")", 3)

    Dim I As Integer = SAGEVERSIONS

Next_Version:
    Do While I > 0

      oSDO = Nothing
      oWS = Nothing

      I = I - 1

10:   OutputToLog("Attempt to link to sage version " & SAGEVERSIONSTART + I & " (SDOEngine." & SAGEVERSIONSTART + I & ")", 3)

11:   oSDO = CreateObject("SDOEngine." & SAGEVERSIONSTART + I)

30:   If Not oSDO.IsRegistered Then

32:     If oSDO.Register("SAGESDO", "YOUR_SDO_KEY", "ExampleBatch", "Batch", 10) Then
34:       OutputToLog("3rd Party Integration has been enabled for version " & SAGEVERSIONSTART + I, 1)

        Else
36:       OutputToLog("3rd Party Integration has NOT been enabled for version " & SAGEVERSIONSTART + I & ", Error=" & oSDO.LastError.Code, 1)

        End If

      End If

38:   oWS = oSDO.Workspaces.Add("SageLink")

40:   If oWS.Connect(Params.Item("SageAccounts/DataPath"), Params.Item("SageAccounts/UserID"), Params.Item("SageAccounts/Password"), "Supplier") Then

41:     If Not oSDO.IsRegistered Then
42:       MsgBox("3rd Party Integration has not been enabled", vbCritical, "Registration Failed")
        End If

50:     mintConnected = True
        lngVersion = SAGEVERSIONSTART + I

55:     I = -1

      End If

    Loop

Add_Finish:

    If Not mintConnected Then
      MsgBox("Failed to logon to accounts package, check user name, password and path to Sage data files (view log file for analysis)", MsgBoxStyle.Critical, "Logon Error," & Erl())
      mdbroutines.OutputToLog("Failed to logon to accounts package, Check username/password and path to Sage data files", 1)
      mdbroutines.OutputToLog("Datapath=" & Params.Item("SageAccounts/DataPath"), 3)
      mdbroutines.OutputToLog("User/Pwd=" & Params.Item("SageAccounts/UserID") & "/" & "********", 3)

    Else
      mdbroutines.OutputToLog("Connected to accounts package " & lngVersion, 3)
      mdbroutines.OutputToLog("Datapath=" & Params.Item("SageAccounts/DataPath"), 3)

    End If

    Exit Sub

Add_Error:

    Dim lngErr As Long, lngErl As Long

    lngErr = Err.Number

    lngErl = Erl()
    OutputToLog("Error=" & lngErr & " at line " & lngErl & " in sage initialize", 3)

    ' Erl gives the last numbered line reached. A value below 30 means the failure happened while
    ' creating the engine, before any engine call could report its own error.
    If lngErl < 30 Then
      OutputToLog("Unable to assign Sage Data Object, possible cause is required sdo dll missing", 3)

    Else
      OutputToLog("Sage error=" & oSDO.LastError.Code & ", " & oSDO.LastError.Text, 3)

    End If

    If I > 0 Then Resume Next_Version

    Resume Add_Finish

  End Sub

  Public Sub Dispose()
    ' disconnect the Workspace object from its database
    OutputToLog("Sage Link closing", 3)
    Try
      ' Disconnect is called only on a connected workspace. Any exception it raises is ignored, so
      ' both objects are still released.
      If mintConnected Then oWS.Disconnect()
      mintConnected = False

    Catch p_Exception As Exception

    End Try

    ' release the Workspace object
    oWS = Nothing

    ' release the SDOEngine object
    oSDO = Nothing

  End Sub

End Class
