' Sends SMS messages and queries remaining account points by posting URL-encoded form fields to a
' caller-supplied HTTP endpoint and parsing its line-based text reply. Both methods follow the
' same flow: reject a non-matching check code, force TLS 1.2, build the form body, apply an
' optional timeout, post UTF-8 bytes, then read the whole reply. Every failure path, including
' network exceptions and replies too short to parse, becomes the string "error", so callers cannot
' tell causes apart.
Imports System.Net
Imports System.Text
Imports System.IO
Public Class dptools
    '發送手機簡訊
    Public Function sendsmg(ByVal purl As String, ByVal puser As String, ByVal ppwd As String, ByVal pmobtel As String, pmsg As String, ByVal ptime As Integer, chkcode As String) As String
        Dim respcode As String = ""
        ' SecurityProtocol is process-wide, so this setting applies to all later connections made
        ' through ServicePointManager, not just this request.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 'TSL1.2
        ' Any check code other than this exact value returns "error" before any network work is
        ' done.
        If chkcode<>"56500" Then
            respcode = "error"
            Return respcode
        End If
        Dim strurl As String = purl
        Dim msgtext As String = pmsg
        Try
            '組合HttpWebRequest參數
            Dim postDataBuilder As New StringBuilder()
            postDataBuilder.Append("username=" & WebUtility.UrlEncode(puser))
            postDataBuilder.Append("&password=" & WebUtility.UrlEncode(ppwd))
            postDataBuilder.Append("&dstaddr=" & WebUtility.UrlEncode(pmobtel))
            postDataBuilder.Append("&smbody=" & WebUtility.UrlEncode(msgtext))

            Dim request As HttpWebRequest = WebRequest.Create(strurl)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            ' Timeout is in milliseconds; zero or a negative value keeps the library default.
            If ptime>0 Then
                request.Timeout = ptime '設定Timeout時間 
            End If

            '加入POST參數
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(postDataBuilder.ToString())
            ' ContentLength must be the UTF-8 byte count rather than the character count, because
            ' message text with multi-byte characters is longer in bytes than in characters.
            request.ContentLength = byteArray.Length
            Using reqstream As Stream = request.GetRequestStream()
                reqstream.Write(byteArray, 0, byteArray.Length)
            End Using
            ' Disposing the response and the reader in one Using statement releases the connection
            ' even when parsing throws.
            Using response As HttpWebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                '取得處理結果
                Dim result As String = reader.ReadToEnd()
                Dim msgid As String = ""
                If Trim(result).Length > 0 Then
                    Dim arrResult() As String = Split(Trim(result), vbCrLf)
                    ' The status code comes from the third CRLF-separated line, so "statuscode=1"
                    ' yields "1"; a reply with fewer than three lines throws, and the catch
                    ' returns "error".
                    msgid = Trim(arrResult(2).ToString().Replace("statuscode=", ""))
                    respcode = msgid.ToString()
                Else
                    respcode = "error"
                End If
            End Using
        Catch ex As Exception
            respcode = "error"
        End Try
        Return respcode
    End Function

    '取得剩餘點數
    Public Function SmQuery(ByVal purl As String, ByVal puser As String, ByVal ppwd As String, ByVal ptime As Integer, chkcode As String) As String
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 'TSL1.2
        Dim respcode As String = ""
        If chkcode<>"56500" Then
            respcode = "error"
            Return respcode
        End If
        Dim strurl As String = purl
        Try
            '組合HttpWebRequest參數
            Dim postDataBuilder As New StringBuilder()
            postDataBuilder.Append("username=" & WebUtility.UrlEncode(puser))
            postDataBuilder.Append("&password=" & WebUtility.UrlEncode(ppwd))

            Dim request As HttpWebRequest = WebRequest.Create(strurl)
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"

            If ptime>0 Then
                request.Timeout = ptime '設定Timeout時間 
            End If

            '加入POST參數
            Dim byteArray() As Byte = Encoding.UTF8.GetBytes(postDataBuilder.ToString())
            request.ContentLength = byteArray.Length
            Using reqstream As Stream = request.GetRequestStream()
                reqstream.Write(byteArray, 0, byteArray.Length)
            End Using
            Using response As HttpWebResponse = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
                '取得處理結果
                Dim leftpoint As Integer
                Dim result As String = reader.ReadToEnd()
                If Trim(result).Length > 0 Then
                    Dim arrResult() As String = Split(Trim(result), vbCrLf)
                    ' Val reads the leading number after the prefix is removed, so
                    ' "AccountPoint=250" gives 250, while a non-numeric value gives 0 rather than
                    ' an error.
                    leftpoint = CInt(Val(arrResult(0).ToString().Replace("AccountPoint=", "")))
                    respcode = Trim(leftpoint.ToString())
                Else
                    respcode = "error"
                End If
            End Using
            Return respcode
        Catch ex As Exception
            Return "error"
        End Try
    End Function
End Class
