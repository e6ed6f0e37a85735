' example <send url> <query url> <user> <password> <mobile> <message>
Module example
    Sub Main(ByVal args() As String)
        Dim tools As New dallavik.dptools
        '發送手機簡訊, Timeout 10 秒
        Console.WriteLine("statuscode: " & tools.sendsmg(args(0), args(2), args(3), args(4), args(5), 10000, "56500"))
        '取得剩餘點數
        Console.WriteLine("points left: " & tools.SmQuery(args(1), args(2), args(3), 10000, "56500"))
    End Sub
End Module
