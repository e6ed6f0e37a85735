' Stand-in for the SMS provider's gateway: an HTTP server on 127.0.0.1 that holds one
' account in memory and answers the two forms that dptools posts, /send and /query.
Public Class SmsGateway
    '收到的簡訊: 手機號碼, 內容
    Public ReadOnly Messages As New List(Of (dstaddr As String, smbody As String))
    Private ReadOnly listener As New HttpListener
    Private ReadOnly puser As String
    Private ReadOnly ppwd As String
    Private points As Integer

    Public Sub New(ByVal pport As Integer, ByVal puser As String, ByVal ppwd As String, ByVal ppoints As Integer)
        Me.puser = puser
        Me.ppwd = ppwd
        points = ppoints
        listener.Prefixes.Add("http://127.0.0.1:" & pport & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            '讀取POST參數
            Dim form = HttpUtility.ParseQueryString(New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd())
            Dim login As Boolean = form("username") = puser AndAlso form("password") = ppwd
            Dim reply As String
            Select Case ctx.Request.Url.AbsolutePath
                Case "/send"
                    reply = Send(login, form("dstaddr"), form("smbody"))
                Case "/query"
                    '取得剩餘點數
                    reply = "AccountPoint=" & points
                    If Not login Then
                        ctx.Response.StatusCode = 401
                        reply = "statuscode=1"
                    End If
                Case Else
                    ctx.Response.StatusCode = 404
                    reply = ""
            End Select
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(reply)
            ctx.Response.OutputStream.Write(byteArray, 0, byteArray.Length)
            ctx.Response.Close()
        Loop
    End Sub

    ' statuscode: 0 accepted, 1 wrong login, 2 no points left, 3 no number or body
    Private Function Send(ByVal login As Boolean, ByVal pmobtel As String, ByVal pmsg As String) As String
        Dim code As String = "0"
        Dim msgid As String = ""
        If Not login Then
            code = "1"
        ElseIf String.IsNullOrEmpty(pmobtel) OrElse String.IsNullOrEmpty(pmsg) Then
            code = "3"
        ElseIf points <= 0 Then
            code = "2"
        Else
            points -= 1
            Messages.Add((pmobtel, pmsg))
            msgid = Messages.Count.ToString()
            Console.WriteLine(pmobtel & ": " & pmsg)
        End If
        Return "msgid=" & msgid & vbCrLf & "dstaddr=" & pmobtel & vbCrLf & "statuscode=" & code
    End Function

    ' SmsGateway <port> <user> <password> <points>
    Public Shared Sub Main(ByVal args() As String)
        Dim gateway As New SmsGateway(CInt(args(0)), args(1), args(2), CInt(args(3)))
        gateway.Start()
        Console.WriteLine("SMS gateway stand-in at http://127.0.0.1:" & args(0) & "/send and /query")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Class
