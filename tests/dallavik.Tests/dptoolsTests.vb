' dptools against the gateway stand-in from stubs/, started on a free loopback port.
Public Class dptoolsTests
    Implements IDisposable
    Private ReadOnly tools As New dallavik.dptools
    Private ReadOnly gateway As stubs.SmsGateway
    Private ReadOnly sendurl As String
    Private ReadOnly queryurl As String

    Public Sub New()
        ' Binding a listener to port 0 lets the OS pick an unused loopback port; freeport reads
        ' that port and releases it so the gateway can claim it. Because xUnit builds a new
        ' instance per test, each test gets its own gateway and point count.
        Dim port As Integer = freeport()
        sendurl = "http://127.0.0.1:" & port & "/send"
        queryurl = "http://127.0.0.1:" & port & "/query"
        ' The gateway starts with 3 points, which QueryAnswersPointsLeft relies on, and with the
        ' login that every passing call below sends.
        gateway = New stubs.SmsGateway(port, "dalla", "secret", 3)
        gateway.Start()
    End Sub

    ''' <summary>
    ''' Closing the gateway's listener makes GetContext throw in its serve loop, which ends the
    ''' worker thread.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        gateway.Stop()
    End Sub

    Private Shared Function freeport() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub SendsEachMessageAsSent()
        Assert.Equal("0", tools.sendsmg(sendurl, "dalla", "secret", "0912345678", "測試簡訊 a&b=c", 5000, "56500"))
        Assert.Equal("0", tools.sendsmg(sendurl, "dalla", "secret", "0987654321", "second", 5000, "56500"))
        ' The first body holds non-ASCII text plus & and =, so this only passes if it survives the
        ' form encoding and the stub's ParseQueryString unchanged; Messages keeps arrival order.
        Assert.Equal({("0912345678", "測試簡訊 a&b=c"), ("0987654321", "second")}, gateway.Messages)
    End Sub

    <Fact>
    Public Sub QueryAnswersPointsLeft()
        Assert.Equal("3", tools.SmQuery(queryurl, "dalla", "secret", 5000, "56500"))
        tools.sendsmg(sendurl, "dalla", "secret", "0912345678", "hello", 5000, "56500")
        ' Each accepted send uses one point, so 3 becomes 2.
        Assert.Equal("2", tools.SmQuery(queryurl, "dalla", "secret", 5000, "56500"))
    End Sub

    <Fact>
    Public Sub WrongCheckCodeSendsNothing()
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/"
        ' The check code here is "12345" rather than "56500", so both calls must give "error", and
        ' Pending() being false shows no connection reached the port.
        Assert.Equal("error", tools.sendsmg(url, "dalla", "secret", "0912345678", "hello", 500, "12345"))
        Assert.Equal("error", tools.SmQuery(url, "dalla", "secret", 500, "12345"))
        Assert.False(silent.Pending())
        silent.Stop()
    End Sub

    <Fact>
    Public Sub GatewayFaultsAnswerError()
        '閘道不在
        Dim gone As String = "http://127.0.0.1:" & freeport() & "/send"
        Assert.Equal("error", tools.sendsmg(gone, "dalla", "secret", "0912345678", "hello", 5000, "56500"))
        Assert.Equal("error", tools.SmQuery(gone, "dalla", "secret", 5000, "56500"))
        '回覆不足三行
        Assert.Equal("error", tools.sendsmg(queryurl, "dalla", "secret", "0912345678", "hello", 5000, "56500"))
        '閘道不回覆, Timeout 時間內結束
        Dim silent As New TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim url As String = "http://127.0.0.1:" & CType(silent.LocalEndpoint, IPEndPoint).Port & "/"
        ' This listener accepts TCP connections into its backlog but never replies, so only the
        ' 500 ms timeout can end these calls within the 5000 ms bound.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Assert.Equal("error", tools.sendsmg(url, "dalla", "secret", "0912345678", "hello", 500, "56500"))
        Assert.Equal("error", tools.SmQuery(url, "dalla", "secret", 500, "56500"))
        Assert.True(watch.ElapsedMilliseconds < 5000)
        silent.Stop()
    End Sub
End Class
