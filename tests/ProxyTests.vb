Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

Public Class ProxyTests
    Implements IClassFixture(Of ProxyFixture)

    Private proxy As ProxyFixture
    Private sjis As Encoding = Encoding.GetEncoding("shift_jis")

    Public Sub New(ByVal fixture As ProxyFixture)
        proxy = fixture
    End Sub

    Private Function Reply(ByVal head As String, ByVal body As Byte()) As Byte()
        Return Encoding.ASCII.GetBytes(head & vbCrLf & vbCrLf).Concat(body).ToArray()
    End Function

    ''' <summary>Sends a GET for fileName through the proxy to a server that answers with serverReply.</summary>
    Private Function GetThrough(ByVal fileName As String, ByVal serverReply As Byte()) As Byte()
        Dim server As New WebServer(serverReply)
        Return proxy.Browse(Encoding.ASCII.GetBytes( _
            "GET http://localhost:" & server.Port & "/dir/" & fileName & " HTTP/1.0" & vbCrLf & vbCrLf))
    End Function

    <Fact>
    Public Sub StartListensOnTheChosenAddressAndPort()
        Dim own As String() = Dns.GetHostEntry(Dns.GetHostName()).AddressList.Select(Function(a) a.ToString()).ToArray()
        Assert.Equal(own, proxy.Addresses)
        Assert.Equal(own(0), proxy.Address)
        Dim startEnabled, comboEnabled As Boolean
        proxy.OnForm(Sub()
                         startEnabled = proxy.Form.btnStart.Enabled
                         comboEnabled = proxy.Form.ComboIP.Enabled
                     End Sub)
        Assert.False(startEnabled)
        Assert.False(comboEnabled)
        Using client As New TcpClient(proxy.Address, proxy.Port)
            Assert.True(client.Connected)
        End Using
    End Sub

    <Fact>
    Public Sub AClientThatLeavesBeforeItsRequestEndsIsClosed()
        Using client As New TcpClient(proxy.Address, proxy.Port)
            client.ReceiveTimeout = 15000
            client.GetStream().Write(Encoding.ASCII.GetBytes("GET http://"), 0, 11)
            client.Client.Shutdown(SocketShutdown.Send)
            Assert.Equal(0, client.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
    End Sub

    <Theory>
    <InlineData("GET", "")>
    <InlineData("POST", "a=1&b=2")>
    Public Sub RequestAndWholeReplyAreRelayed(ByVal method As String, ByVal body As String)
        Dim page As Byte() = Reply("HTTP/1.0 200 OK", Encoding.ASCII.GetBytes(New String("x"c, 3000)))
        Dim server As New WebServer(page)
        Dim headers As String = "Host: localhost:" & server.Port & vbCrLf & "Content-Length: " & body.Length & vbCrLf
        Dim got As Byte() = proxy.Browse(Encoding.ASCII.GetBytes( _
            method & " http://localhost:" & server.Port & "/dir/a.html HTTP/1.0" & vbCrLf & headers & vbCrLf & body))
        Assert.Equal(method & " /dir/a.html HTTP/1.0" & vbCrLf & headers & vbCrLf & body, server.Request.Result)
        Assert.Equal(page, got)
    End Sub

    <Fact>
    Public Sub ConnectReachesTheNamedHostAndPort()
        Dim answer As Byte() = Reply("HTTP/1.1 200 Connection established", New Byte() {})
        Dim server As New WebServer(answer)
        Dim got As String = proxy.Browse("CONNECT localhost:" & server.Port & " HTTP/1.1" & vbCrLf & vbCrLf)
        Assert.StartsWith("CONNECT HTTP/1.1", server.Request.Result)
        Assert.Equal(Encoding.ASCII.GetString(answer), got)
    End Sub

    <Theory>
    <InlineData("http://localhost:1/dir/setup.exe", "この拡張子のファイルはダウンロードすることはできません。")>
    <InlineData("http://localhost:1/dir/setup.v2.exe?a=1.2", "この拡張子のファイルはダウンロードすることはできません。")>
    <InlineData("http://www.xxx.com/index.html", "このドメインのWebページは閲覧することはできません。")>
    <InlineData("http://xxx.com/index.html", "このドメインのWebページは閲覧することはできません。")>
    <InlineData("http://a.www.xxx.com/index.html", "このドメインのWebページは閲覧することはできません。")>
    Public Sub BlockedRequestsGetAMessage(ByVal url As String, ByVal message As String)
        Assert.Equal("HTTP/1.1 403 Forbidden" & vbCrLf & vbCrLf & "<html><body>" & message & "</body></html>", _
            proxy.Browse("GET " & url & " HTTP/1.0" & vbCrLf & vbCrLf))
    End Sub

    <Theory>
    <InlineData("a.html", "Content-Type: text/html; charset=utf-8", "", "utf-8")>
    <InlineData("a.htm", "Content-Type: text/html", "<meta http-equiv=""Content-Type"" content=""text/html; charset=euc-jp"">", "euc-jp")>
    <InlineData("a.txt", "Content-Type: text/plain", "", "shift_jis")>
    Public Sub PagesAreRewrittenInTheirCharset(ByVal fileName As String, ByVal header As String, ByVal meta As String, ByVal charset As String)
        Dim encoder As Encoding = Encoding.GetEncoding(charset)
        Dim head As String = "HTTP/1.0 200 OK" & vbCrLf & header & vbCrLf & vbCrLf & "<html><head>" & meta & "</head>"
        Dim got As Byte() = GetThrough(fileName, encoder.GetBytes(head & "<body class=""a"">置き換えたい文字列と置き換えたい文字列</body></html>"))
        Assert.Equal(head & "<body class=""a"">ここに広告を挿入できます<br>新しい文字列と新しい文字列</body></html>", encoder.GetString(got))
    End Sub

    <Fact>
    Public Sub TheContentLengthFollowsTheRewrittenPage()
        Dim body As String = "<body>置き換えたい文字列</body>"
        Dim rewritten As String = "<body>ここに広告を挿入できます<br>新しい文字列</body>"
        Dim got As Byte() = GetThrough("a.html", Reply("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & sjis.GetByteCount(body) & vbCrLf & "Server: t", sjis.GetBytes(body)))
        Assert.Equal("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: " & sjis.GetByteCount(rewritten) & vbCrLf & "Server: t" & vbCrLf & vbCrLf & rewritten, sjis.GetString(got))
    End Sub

    <Theory>
    <InlineData("禁止文字列1")>
    <InlineData("禁止文字列2")>
    Public Sub PagesWithAForbiddenWordAreCancelled(ByVal word As String)
        Dim got As Byte() = GetThrough("a.html", Reply("HTTP/1.0 200 OK", sjis.GetBytes("<body>" & word & "</body>")))
        Assert.Equal("HTTP/1.1 403 Forbidden" & vbCrLf & vbCrLf & "不適切な文字列があるため、プロキシサーバーがページの表示をキャンセルしました", Encoding.Default.GetString(got))
    End Sub

    <Fact>
    Public Sub OtherTypesPassByteForByte()
        Dim page As Byte() = Reply("HTTP/1.0 200 OK", sjis.GetBytes("<body>禁止文字列1 置き換えたい文字列").Concat(New Byte() {0, &H82, &HFF}).ToArray())
        Assert.Equal(page, GetThrough("a.png", page))
    End Sub

    <Theory>
    <InlineData("PUT http://localhost:1/a.html HTTP/1.0")>
    <InlineData("GET /a.html HTTP/1.0")>
    <InlineData("GET http://localhost:abc/a.html HTTP/1.0")>
    Public Sub UnsupportedRequestsAreRefused(ByVal line As String)
        Assert.Equal("HTTP/1.1 501 Not Implemented" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & _
            "<html><body>プロキシサーバーが対応していないコマンドです。</body></html>", _
            proxy.Browse(line & vbCrLf & vbCrLf))
    End Sub

    <Fact>
    Public Sub AnUnknownHostGetsTheErrorPage()
        Dim message As String = Assert.ThrowsAny(Of SocketException)(Function() Dns.GetHostEntry("nosuch.invalid")).Message
        Assert.Equal("HTTP/1.0 502 Bad Gateway" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "<html><body>" & message & "</body></html>", _
            proxy.Browse("GET http://nosuch.invalid/a.html HTTP/1.0" & vbCrLf & vbCrLf))
    End Sub

    <Fact>
    Public Sub ARefusedConnectionClosesTheBrowser()
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim port As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        Assert.Empty(proxy.Browse(Encoding.ASCII.GetBytes("GET http://localhost:" & port & "/a.html HTTP/1.0" & vbCrLf & vbCrLf)))
    End Sub

    <Fact>
    Public Sub RequestsAreLoggedAndClearEmptiesTheLog()
        Dim request As String = "GET http://www.xxx.com/logged.html HTTP/1.0" & vbCrLf & "X-Test: log" & vbCrLf & vbCrLf
        proxy.Browse(request)
        Dim logged As String = "", cleared As String = ""
        proxy.OnForm(Sub()
                         logged = proxy.Form.txtList.Text
                         proxy.Form.btnClear.PerformClick()
                         cleared = proxy.Form.txtList.Text
                     End Sub)
        Assert.Contains(request, logged)
        Assert.Equal("", cleared)
    End Sub
End Class
