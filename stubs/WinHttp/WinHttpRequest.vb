' Stand-in for the interop assembly of Windows' WinHTTP COM library
' ("WinHttp.WinHttpRequest.5.1"), which Mono lacks. Only the members the
' program uses; the request itself is made with System.Net.HttpWebRequest.

Public Enum WinHttpRequestOption
    WinHttpRequestOption_EnableRedirects = 6
End Enum

Public Class WinHttpRequest

    Private blnEnableRedirects As Boolean = True
    ''' <summary>
    ''' Timeouts start at 0, no limit, where WinHTTP starts at 60 seconds to connect and 30 to send
    ''' and receive.
    ''' </summary>
    Private lngConnectTimeout As Integer = 0
    Private lngSendTimeout As Integer = 0
    Private lngReceiveTimeout As Integer = 0
    Private strVerb As String = "GET"
    Private strUrl As String = ""
    Private strStatusText As String = ""
    Private baResponseBody As Byte() = New Byte() {}

    Public Property [Option](ByVal opt As WinHttpRequestOption) As Object
        Get
            If opt = WinHttpRequestOption.WinHttpRequestOption_EnableRedirects Then
                Return blnEnableRedirects
            End If
            ' Other options read as Nothing and are ignored when set, unlike WinHTTP.
            Return Nothing
        End Get
        Set(ByVal value As Object)
            If opt = WinHttpRequestOption.WinHttpRequestOption_EnableRedirects Then
                blnEnableRedirects = CBool(value)
            End If
        End Set
    End Property

    ' Milliseconds; 0 means no limit.
    Public Sub SetTimeouts(ByVal lngResolve As Integer, ByVal lngConnect As Integer, ByVal lngSend As Integer, ByVal lngReceive As Integer)
        ' lngResolve is ignored, whereas WinHTTP limits name resolution by it.
        lngConnectTimeout = lngConnect
        lngSendTimeout = lngSend
        lngReceiveTimeout = lngReceive
    End Sub

    Public Sub Open(ByVal verb As String, ByVal url As String)
        strVerb = verb
        strUrl = url
        strStatusText = ""
        baResponseBody = New Byte() {}
    End Sub

    Public Sub Send()
        Dim objRequest As HttpWebRequest = CType(WebRequest.Create(strUrl), HttpWebRequest)
        Dim lngReadWrite As Integer = Math.Max(lngSendTimeout, lngReceiveTimeout)
        Dim objResponse As HttpWebResponse

        objRequest.Method = strVerb
        objRequest.AllowAutoRedirect = blnEnableRedirects
        objRequest.Timeout = If(lngConnectTimeout = 0, Timeout.Infinite, lngConnectTimeout)
        objRequest.ReadWriteTimeout = If(lngReadWrite = 0, Timeout.Infinite, lngReadWrite)

        Try
            objResponse = CType(objRequest.GetResponse(), HttpWebResponse)
        Catch ex As WebException
            If ex.Response Is Nothing Then Throw
            objResponse = CType(ex.Response, HttpWebResponse)
        End Try

        Using objResponse
            strStatusText = objResponse.StatusDescription
            Using objStream As Stream = objResponse.GetResponseStream()
                Using objBuffer As New MemoryStream()
                    objStream.CopyTo(objBuffer)
                    baResponseBody = objBuffer.ToArray()
                End Using
            End Using
        End Using
    End Sub

    Public ReadOnly Property StatusText As String
        Get
            Return strStatusText
        End Get
    End Property

    Public ReadOnly Property ResponseBody As Byte()
        Get
            Return baResponseBody
        End Get
    End Property

End Class
