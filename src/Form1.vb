Imports System.Net
Imports System.Net.Sockets

Public Class Form1

    Public Sub New()
        MyBase.New()

        'この呼び出しは Windows フォーム デザイナで必要です。
        InitializeComponent()

        'InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ''' <summary>
    ''' Decides whether a request is refused before any connection to the web server is made. It
    ''' returns an empty string to let the request through, or a message that GetSendData wraps in a
    ''' 403 page. As a side effect it stores the lowercased file extension on state.stateclient,
    ''' which AppProxyReturnData later reads to decide whether to rewrite the response.
    ''' </summary>
    Private Function AppProxyRequest(ByRef state As StateObject, ByVal URLParam As String, ByVal hostname As String) As String
        Dim lret As String = ""
        Dim filetype As String
        Dim pos As Integer

        Dim sendbuffer As String

        sendbuffer = state.sb.ToString
        'セットされているホストのHTMLファイル名を取得
        filetype = URLParam
        pos = InStr(filetype, "/")
        While pos > 0
            filetype = Mid(filetype, pos + 1)
            pos = InStr(filetype, "/")
        End While
        ' An empty name, from a URL ending in "/" or from no URL at all (as for CONNECT and
        ' unparsed requests), is treated as an HTML page, so the extension becomes "html".
        If filetype = "" Then
            filetype = "dummy.html"
        End If
        'ファイルタイプを抽出
        filetype = LCase(Mid(filetype, InStrRev(Split(filetype, "?")(0), ".") + 1))
        '"？"のパラメーターを取り除く
        pos = InStr(filetype, "?")
        ' The extension was taken from the last "." before any "?", so "page.HTML?a=1" became
        ' "html?a=1" and is cut here to "html". A name with no dot keeps its whole text, e.g.
        ' "index".
        If pos > 0 Then
            filetype = Mid(filetype, 1, pos - 1)
        End If
        '拡張子がexeの場合
        If filetype = "exe" Then
            ' The domain check below runs afterwards and replaces this message when it also
            ' matches.
            lret = "この拡張子のファイルはダウンロードすることはできません。"
        End If
        'クライアント情報にファイルタイプを格納
        state.stateclient.filetype = filetype
        'ドメイン名
        Dim domain As String
        domain = LCase(hostname)
        'ドメイン名をチェック（サブドメインも含む）
        If domain = "xxx.com" Or domain Like "*.xxx.com" Then
            lret = "このドメインのWebページは閲覧することはできません。"
        End If
        Return lret

    End Function

    ''' <summary>
    ''' Filters the complete web-server response, headers and body together, before it goes back to
    ''' the browser. It decodes and may rewrite only responses whose request had extension htm, html
    ''' or txt. Any other type is returned byte for byte.
    ''' </summary>
    Private Function AppProxyReturnData(ByRef state As StateObject, ByVal byteData() As Byte) As Byte()
        Dim lret() As Byte = byteData
        Dim body As String

        Dim pos As Integer
        Dim pos2 As Integer

        Dim encoder As System.Text.Encoding

        ' Shift_JIS is the decoding used unless a charset= declaration in the response names
        ' another one.
        encoder = System.Text.Encoding.GetEncoding("shift_jis")

        'Webページであれば、エンコードを取得
        If state.stateclient.filetype = "htm" Or state.stateclient.filetype = "html" Or _
        state.stateclient.filetype = "txt" Then
            body = encoder.GetString(byteData)

            ' LCase keeps the string length, so positions found in the lowercased copy are valid
            ' in body.
            pos = InStr(LCase(body), "charset=")
            If pos > 0 Then
                pos2 = InStr(pos, body, vbCrLf)
                Dim quotePos As Integer = InStr(pos, body, """")
                ' The value ends at the line end or at the first quote after "charset=", whichever
                ' comes first.
                If pos2 = 0 Or (quotePos > 0 And pos2 > quotePos) Then
                    pos2 = quotePos
                End If
                ' Example: with "charset=" at position 100 and a quote at 113, the value is the 5
                ' characters from 108, such as utf-8. When the end is not past pos+8, the value
                ' would be empty and is ignored.
                If pos2 > pos + 8 Then
                    Dim charset As String
                    charset = Mid(body, pos + 8, pos2 - pos - 8)

                    If LCase(charset) <> "shift_jis" Then
                        Try
                            ' GetEncoding throws ArgumentException for an unknown name. In that
                            ' case body keeps its Shift_JIS decoding, because body is only
                            ' reassigned after a successful lookup.
                            encoder = System.Text.Encoding.GetEncoding(charset)
                            body = encoder.GetString(byteData)
                        Catch exp As ArgumentException
                            encoder = System.Text.Encoding.GetEncoding("shift_jis")
                        End Try
                    End If
                End If
            End If

            '禁止文字列の確認１
            Dim ngword As String
            ngword = "禁止文字列1"
            pos = InStr(body, ngword)
            If pos = 0 Then
                '禁止文字列の確認２
                ngword = "禁止文字列2"
                ' The second word is searched only when the first is absent. pos ends non-zero
                ' when either word appears anywhere, headers included.
                pos = InStr(body, ngword)
            End If

            'Webページの中を次のように書き換える。
            '１）返してほしくない文字列を"ここに広告を挿入できます<br>"に置き換える。
            '２）<body>の後に広告を挿入したい場合は"ここに広告を挿入できます<br>"を挿入
            '出力時に広告主のメッセージも表示するものとする。

            '禁止文字列が含まれている場合
            If pos > 0 Then
                ' Replaces the whole response, status line included, with a 403 encoded in the
                ' system default encoding rather than the page's encoding.
                lret = System.Text.Encoding.Default.GetBytes("HTTP/1.1 403 Forbidden" & vbCrLf & vbCrLf & "不適切な文字列があるため、プロキシサーバーがページの表示をキャンセルしました")
            Else
                ' ここに置き換えたい文字列と新しい文字列
                Dim oldstring As String = "置き換えたい文字列"
                Dim newstring As String = "新しい文字列"

                body = replaceParam(body, oldstring, newstring)
                pos = InStr(LCase(body), "<body")
                If pos > 0 Then
                    ' The banner goes right after the ">" that closes the first tag starting with
                    ' "<body", matched case-insensitively.
                    pos = InStr(pos, body, ">")
                    body = Mid(body, 1, pos) & "ここに広告を挿入できます<br>" & Mid(body, pos + 1)
                End If
                'ヘッダーのContent-Lengthを書き換えた本文の長さに合わせる
                pos = InStr(LCase(body), vbCrLf & "content-length:")
                ' pos points at the CRLF before the header, so pos+16 ends right after the colon
                ' of "content-length:", which with its CRLF is 17 characters. pos2+4 is the first
                ' body character after the blank line.
                pos2 = InStr(body, vbCrLf & vbCrLf)
                ' Requiring pos < pos2 keeps a "content-length:" text inside the body from being
                ' rewritten. With no blank line, pos2 is 0 and nothing changes.
                If pos > 0 And pos < pos2 Then
                    ' Example: "Content-Length: 1234" becomes "Content-Length: " followed by the
                    ' byte count of the rewritten body in the chosen encoding. Everything from the
                    ' header's own CRLF onward is kept.
                    body = Mid(body, 1, pos + 16) & " " & encoder.GetByteCount(Mid(body, pos2 + 4)) & Mid(body, InStr(pos + 2, body, vbCrLf))
                End If

                ' Encoding with the same encoder that decoded the page and counted the body keeps
                ' the new Content-Length consistent with the bytes sent.
                lret = encoder.GetBytes(body)
            End If
        End If

        Return lret

    End Function

    ''' <summary>
    ''' Replaces every occurrence of sNotParam in sParam with sNewParam and returns the result.
    ''' </summary>
    Private Function replaceParam(ByVal sParam As String, ByVal sNotParam As String, _
        ByVal sNewParam As String) As String
        Dim pos As Integer
        pos = InStr(sParam, sNotParam)

        While pos > 0
            sParam = Mid(sParam, 1, pos - 1) & sNewParam & Mid(sParam, pos + sNotParam.Length)
            ' The search resumes at the start of the inserted text. Example: "aXbXc" with X
            ' replaced by Y first hits position 2, giving "aYbXc". The next search from 2 finds 4,
            ' giving "aYbYc".
            pos = InStr(pos, sParam, sNotParam)
        End While

        Return sParam
    End Function

#Region "スタートアップ"
    ''' <summary>
    ''' Lists the host's addresses in the combo box in the order Dns returns them. Accept later
    ''' resolves the host again and uses the selected index into that list, so the two orders must
    ''' match.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' 自分がもつすべてのIPアドレス（IPv4とIPv6）を表示する
        Dim ipHostEntry As System.Net.IPHostEntry
        Dim ipAddr As System.Net.IPAddress
        Dim nic_no As Integer

        ipHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

        For nic_no = 0 To UBound(ipHostEntry.AddressList)
            ipAddr = ipHostEntry.AddressList(nic_no)
            ComboIP.Items.Add(ipAddr.ToString())
        Next
        ' Selecting index 0 assumes at least one address was returned.
        ComboIP.SelectedIndex = 0

    End Sub
#End Region

#Region "スタートボタンが押されたとき"
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click

        ' Val reads the leading number of the text, so "8080abc" gives 8080 and non-numeric text
        ' gives 0.
        _PortNumber = Val(txtPort.Text)
        _NICNo = ComboIP.SelectedIndex
        _StartService()
        ' Disabling the button and the combo box keeps _StartService from running twice. A second
        ' run would bind the listener again and reset the client list.
        btnStart.Enabled = False
        ComboIP.Enabled = False
    End Sub
#End Region

#Region "クリアボタンが押されたとき"
    Private Sub btnClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClear.Click
        txtList.Text = ""
    End Sub
#End Region

#Region "--------------プロキシサーバー アプリケーション（処理の実装は皆さんにお任せします）--------------"

#Region "アプリケーションのコールバック関数"
    ''' <summary>
    ''' クライントの新しい接続が確立されたとき
    ''' </summary>
    ''' <param name="SocketHandler">クライアントのソケットハンドル</param>
    ''' <remarks></remarks>
    Private Sub AppCallbackAccept(ByVal SocketHandler As System.Net.Sockets.Socket)

    End Sub

    ''' <summary>
    ''' ソケットにパケットが到着し、読み込み位置が満たされたとき
    ''' </summary>
    ''' <param name="state">読み込み作業エリアを表すStateオブジェクト</param>
    ''' <param name="bytesRead">読み込んだ要素数</param>
    ''' <remarks>ここでは制限をかけるため値を出力</remarks>
    Private Sub AppCallbackReceive(ByRef state As StateObject, ByVal bytesRead As Integer)
        ' Called for each completed read. Decoded text accumulates in state.sb until a blank line
        ' shows that the request header is complete.
        Dim handle As Socket = state.workSocket

        '現在の文字列をストックする
        state.sb.Append(System.Text.Encoding.Default.GetString(state.buffer, 0, bytesRead))

        '一応ヘッダーを構成する文字列があるか?
        If InStr(state.sb.ToString, vbCrLf & vbCrLf) > 0 Then

            ' After the request is handled, no further receive is posted on this socket, so each
            ' connection carries one request.
            GetSendData(state)

            ' Clearing happens only after GetSendData, because GetSendData reads state.sb.
            state.sb.Remove(0, state.sb.Length)
        Else
            ' Httpが分かれていた場合、継続してパケットを小分けで取得していく
            handle.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)
        End If

    End Sub

    ''' <summary>
    ''' 同時にWebサーバーから要求されたhtmlを取得
    ''' </summary>
    ''' <param name="state">クライアント情報のインスタンス</param>
    ''' <remarks></remarks>
    Public Sub SendToWebbrowser(ByRef state As StateObject)
        ' Returns the full server response, collected in the stream behind
        ' state.stateclient.binWriter, to the browser after passing it through AppProxyReturnData.
        Dim handle As Socket = state.workSocket
        Dim binReader As IO.BinaryReader
        Dim byteData() As Byte

        binReader = New IO.BinaryReader(state.stateclient.binWriter.BaseStream)
        ' Rewinds the stream so that ReadBytes reads from the start, up to the stream's length.
        binReader.BaseStream.Position = 0
        byteData = binReader.ReadBytes(state.stateclient.binWriter.BaseStream.Length)
        ' Closing the reader also closes the shared base stream, so the writer cannot be used
        ' after this point.
        binReader.Close()
        state.stateclient.binWriter.Close()

        byteData = AppProxyReturnData(state, byteData)

        ' Completion of this send goes through CallbackSend, which closes the browser socket.
        _SendOne(handle, byteData)
    End Sub

    ''' <summary>
    ''' Webブラウザへ返すべきパケットを作成し送信する
    ''' </summary>
    ''' <param name="state">クライアント情報のインスタンス</param>
    ''' <remarks></remarks>
    Private Sub GetSendData(ByRef state As StateObject)
        'Webブラウザへ返すべきパケット
        Dim byteData() As Byte
        'Webブラウザが送信してきたパケット
        Dim callbuffer As String = state.sb.ToString
        ' method is the first word of the request, uppercased. With no space in the buffer it is
        ' "" and the request falls through to the 501 reply.
        Dim method As String

        Dim url As String = ""
        Dim hostname As String = ""

        Dim pos As Integer
        Dim port As Integer = 80

        Dim returnvalue As String

        '受信したパケットを出力
        _OutputData("---Webブラウザから受信した要求---" & vbCrLf & callbuffer)

        'コマンドの取り出し
        pos = InStr(callbuffer, " ")
        If pos > 0 Then
            method = UCase(Trim(Mid(callbuffer, 1, pos - 1)))
        Else
            method = ""
        End If

        'メソッドGET
        'メソッドPOST
        'クライアントからのWebサーバへのリクエスト
        Select Case method
            Case "GET", "POST"
                'ドメイン名の取り出し
                pos = InStr(LCase(callbuffer), "http://")
                Dim slashPos As Integer = 0
                Dim spacePos As Integer = 0
                If pos > 0 Then
                    slashPos = InStr(pos + 7, callbuffer, "/")
                    spacePos = InStr(pos, callbuffer, " ")
                End If
                ' Three cases clear method so that a 501 is sent: a relative request such as "GET
                ' /a.html HTTP/1.1", a URL with no path slash, or a slash found only past the
                ' URL's end.
                If pos = 0 Or slashPos = 0 Or spacePos = 0 Or slashPos > spacePos Then
                    method = ""
                Else
                    state.stateclient.send_buffer = _
                        Mid(callbuffer, 1, pos - 1) & _
                        Mid(callbuffer, slashPos)
                    ' URLの取り出し
                    url = Mid(callbuffer, pos, spacePos - pos)

                    'URLをさらに分割
                    pos = InStr(8, url, "/")

                    'ホスト名の取り出し
                    hostname = Mid(url, 8, pos - 8)
                End If
            ' pos still holds the first space, and the target runs to the next space. "CONNECT
            ' example.com:443 HTTP/1.1" gives hostname "example.com:443" and send_buffer "CONNECT
            ' HTTP/1.1..." with the target removed.
            Case "CONNECT"
                Dim spacePos As Integer = InStr(pos + 1, callbuffer, " ")
                If spacePos = 0 Then
                    method = ""
                Else
                    '文字列を"http"に変更
                    state.stateclient.send_buffer = _
                        Mid(callbuffer, 1, pos - 1) & _
                        Mid(callbuffer, spacePos)
                    '開始位置を求める
                    hostname = _
                        Trim(Mid(callbuffer, pos + 1, _
                            spacePos - pos - 1))
                End If

        End Select

        ' Splits off a ":port" suffix. Without one, port stays 80.
        pos = InStr(1, hostname, ":")
        If pos > 0 Then
            ' TryParse leaves 0 on failure, so 80 is restored and method is cleared. "host:abc"
            ' therefore ends in a 501 unless AppProxyRequest returns a refusal, which takes
            ' precedence.
            If Not Integer.TryParse(Mid(hostname, pos + 1), port) Then
                port = 80
                method = ""
            End If
            hostname = Mid(hostname, 1, pos - 1)
        End If

        '前回の送信バッファをクリアする
        state.stateclient.sb.Remove(0, state.stateclient.sb.Length)

        'アプリケーション関数処理
        returnvalue = AppProxyRequest(state, url, hostname)
        'アプリケーションから返ってきたコード
        If returnvalue = "" Then
            'アプリケーションから返ってきたコードなしの場合
            If UCase(method) = "GET" Or UCase(method) = "POST" Or UCase(method) = "CONNECT" Then
                'GET、POST要求の場合
                Debug.Write(state.stateclient.send_buffer)

                ' By this point AppProxyRequest has stored the file type, which AppProxyReturnData
                ' needs when the response arrives.
                Try
                    ' Webサーバーへはドメインから接続を行う。
                    RequestToWebserver(state, hostname, port)
                Catch exp As Exception
                    ' Any exception from the connection attempt becomes a 502 page carrying its
                    ' message. The method then returns without writing the log line below.
                    _OutputData(exp.Message & vbCrLf)

                    ' 失敗した時の処理
                    byteData = System.Text.Encoding.Default.GetBytes( _
                    "HTTP/1.0 502 Bad Gateway" & vbCrLf & _
                    "Connection: close" & vbCrLf & vbCrLf & _
                    "<html><body>" & exp.Message & "</body></html>")
                    _SendOne(state.workSocket, byteData)
                    Return
                End Try

                _OutputData("---Webブラウザへ応答（" & url & "より返送された内容)---" & vbCrLf)

            Else
                'GET、POST要求ではない場合
                byteData = System.Text.Encoding.Default.GetBytes( _
                "HTTP/1.1 501 Not Implemented" & vbCrLf & _
                "Connection: close" & vbCrLf & vbCrLf & _
                "<html><body>プロキシサーバーが対応していないコマンドです。</body></html>")
                ' Reached when method is empty: unsupported verbs and any request that failed
                ' parsing above.
                _SendOne(state.workSocket, byteData)

            End If
        Else
            'アプリケーションから返ってきたコードがある場合
            byteData = System.Text.Encoding.Default.GetBytes( _
            "HTTP/1.1 403 Forbidden" & vbCrLf & vbCrLf & _
            "<html><body>" & returnvalue & "</body></html>")
            ' The refusal message from AppProxyRequest is checked first, so a blocked host gets a
            ' 403 even when its request could not be parsed.
            _SendOne(state.workSocket, byteData)
        End If

    End Sub

    ''' <summary>
    ''' 送り先へ、パケット送信が終了した時
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <remarks></remarks>
    Private Sub AppCallbackSend(ByVal SocketHandler As System.Net.Sockets.Socket)
        ' Runs after every send completes, including error replies and timeout probes, so each
        ' send ends the browser connection. Shutdown throws on a socket that is no longer
        ' connected, hence the empty catch; Close still runs.
        Try
            SocketHandler.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        SocketHandler.Close()
    End Sub

    ''' <summary>
    ''' サーバーのコンソール画面への出力
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AppOutputData()
        ' Runs on the UI thread via _OutputData and reads the text that call just stored in
        ' DispDataBuf.
        txtList.Text = txtList.Text & DispDataBuf
        Debug.Write(vbCrLf & DispDataBuf)
    End Sub

    ''' <summary>
    ''' クライアントとの接続が切断されたとき
    ''' </summary>
    ''' <param name="SocketHandler">クライアントのソケットハンドル</param>
    ''' <remarks> ポイント：ブロック内部です。</remarks>
    Private Sub AppDisconnectionUser(ByVal SocketHandler As System.Net.Sockets.Socket)

    End Sub
#End Region

    '---------------------------------
    ' データを同期的に出力する（描画は非同期で行う）
    '---------------------------------
    ' [IN]  strDisp : 出力するデータ
    Private Sub _OutputData(ByVal strDisp As String)
        ' 出力データを一時保存
        DispDataBuf = strDisp
        ' 非同期処理により出力処理を呼び出し
        Me.Invoke(New AsyncServerDelegate(AddressOf AppOutputData))
    End Sub

#End Region

#Region "--------------ソースコードやライブラリが提供している関数--------------"

    ''' <summary>
    ''' Timer1 is enabled only when _TimeOutCheckType is not "NoCheck". With the field defaults it
    ''' stays off and idle clients are never timed out.
    ''' </summary>
    Private Sub _StartService()
        ' タイムアウトを確認するタイマーを設定
        Timer1.Interval = _TimeOutCheckInterval
        ' タイムアウトの確認をする設定の場合
        If Not _TimeOutCheckType = "NoCheck" Then
            Timer1.Enabled = True
        End If
        ' クライアントからの接続を待ち受ける
        Accept()
    End Sub

    ''' <summary>
    ''' Receiveコールバック関数
    ''' </summary>
    ''' <param name="ar">asyncData作業コントロール</param>
    ''' <remarks></remarks>
    Private Sub CallbackReceive(ByVal ar As IAsyncResult)
        ' 作業エリア取得
        Dim state As StateObject = CType(ar.AsyncState, StateObject)
        Dim handle As Socket = state.workSocket
        Dim bytesRead As Integer

        ' 読込み位置終端に達したかどうか
        Try
            ' A failed EndReceive is swallowed and leaves bytesRead at 0, so it is handled like a
            ' closed connection.
            bytesRead = handle.EndReceive(ar)
        Catch
        End Try
        ' Zero bytes means the peer closed its side of the connection.
        If bytesRead > 0 Then
            ' アプリケーション定義のコールバック関数
            AppCallbackReceive(state, bytesRead)
            ' タイムアウト認識
            If Not _TimeOutCheckType = "NoCheck" Then
                ' The client's last-activity time is refreshed only after the received data has
                ' been handled.
                TimeSet(handle)
            End If
        Else
            ' 切断または受信エラー
            _DisconnectionUser(handle)
        End If
    End Sub

    ''' <summary>
    ''' 指定されたクライアントへデータの送信を行う
    ''' </summary>
    ''' <param name="SocketHandler"></param>
    ''' <param name="byteData"></param>
    ''' <remarks></remarks>
    Private Sub _SendOne(ByVal SocketHandler As Socket, ByVal byteData() As Byte)
        Try
            ' The socket is passed as the async state so that CallbackSend can finish the send and
            ' then close that socket.
            SocketHandler.BeginSend(byteData, 0, byteData.Length, 0, AddressOf CallbackSend, SocketHandler)
        Catch exp As SocketException
            ' エラーコード 10054(Connection Reset) は無視
            Dim cnt As Integer
            Debug.Write(vbCrLf & "***" & exp.SocketErrorCode & ":" & exp.Message)
            ' A connection reset is only logged. Any other socket error removes the client and its
            ' timestamp slot from the lists, without closing the socket here.
            If exp.SocketErrorCode <> SocketError.ConnectionReset Then
                ' クライアントの接続リストから該当クライアントを取り除く
                For cnt = 0 To ClientAccesses.Count - 1
                    If ClientAccesses(cnt) Is SocketHandler Then
                        RemoveUser(cnt)
                        Exit For
                    End If
                Next cnt
            End If
        End Try
    End Sub

    '---------------------------------
    ' クライアントへデータの送信を行う
    ' データの送信を行うと、非同期的に対象クライアントのSendコールバック関数
    ' が発生する。
    '---------------------------------
    ' [IN]  SocketHandler   : 要求を発生したクライアントのソケットハンドル
    ' [IN]  byteData        ：送信するデータ
    ' ※クライアントのソケットハンドルを引数で渡すということは、単一クライア
    '   ントにデータの送信を行うということを示す。
    '   複数クライアントに対してデータの送信を行う場合は_SendAll関数を使用する。
    Private Sub _SendAll(ByVal SocketHandler As Socket, ByVal byteData() As Byte)
        ' 切断クライアントデータエリア
        Dim delID() As Integer = New Integer(0) {}
        ' 接続中の全クライアントに対してデータを送信
        Dim cnt As Integer
        ' delID starts with one dummy slot at index 0, so failed indices are stored from 1 up and
        ' UBound(delID) > 0 means at least one send failed.
        For cnt = 0 To ClientAccesses.Count - 1
            Try
                Dim thisSocket As Socket = CType(ClientAccesses(cnt), Socket)
                thisSocket.BeginSend(byteData, 0, byteData.Length, 0, AddressOf CallbackSend, thisSocket)
            Catch exp As Exception
                ' 送信エラー時
                ReDim Preserve delID(UBound(delID) + 1)
                delID(UBound(delID)) = cnt
            End Try
        Next cnt

        ' クライアントの接続リストから、送信エラーが発生したクライアントを取り除く
        If UBound(delID) > 0 Then
            ' Removing from the highest index down keeps the lower indices valid. Failures at 2
            ' and 5 give delID {0,2,5}, so 5 is removed before 2.
            For cnt = UBound(delID) To 1 Step -1
                RemoveUser(delID(cnt))
            Next cnt
        End If
    End Sub

    '---------------------------------
    ' クライアントとの接続が切断されたとき
    ' 切断クライアントに対するデータの送受信は全て打ち切られる。
    ' クライアント切断はクライアントのソケットが破棄するかもしくは、クライアント
    ' の異常終了によって行われるためサーバーが任意にクライアントを切断する手段
    ' は存在しない。接続を切断するについては_closeメソッドによって行われる。
    '---------------------------------
    ' [IN]  SocketHandler : クライアントのソケットハンドル
    Private Sub _DisconnectionUser(ByVal SocketHandler As Socket)
        ' クライアントの接続リストから該当クライアントを取り除く
        Dim cnt As Integer
        ' Removes the client from the list, runs the application hook, then shuts down and closes
        ' the socket. A socket not found in the list is still closed.
        For cnt = 0 To ClientAccesses.Count - 1
            If ClientAccesses(cnt) Is SocketHandler Then
                RemoveUser(cnt)
                Exit For
            End If
        Next cnt

        AppDisconnectionUser(SocketHandler)

        Try
            SocketHandler.Shutdown(SocketShutdown.Both)
        Catch
        End Try
        SocketHandler.Close()
    End Sub

#End Region

#Region "-------------- サーバー機能のベースコード --------------"

#Region "クライアント接続待機メソッド"

    '---------------------------------
    ' クライアントからの接続を待ち受ける
    '---------------------------------
    Private Sub Accept()
        Dim ipAddress As System.Net.IPAddress

        ' 自分がもつすべてのIPアドレス（IPv4とIPv6）を取得する
        Dim ipHostEntry As System.Net.IPHostEntry = _
                        System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

        ' Binds to the address at the combo index chosen at start, taken from a fresh lookup of
        ' the host's addresses.
        ipAddress = ipHostEntry.AddressList(_NICNo)
        ' 指定されたローカルポートを相手にする
        Dim localEP As New System.Net.IPEndPoint(ipAddress, _PortNumber)
        ' 接続クライアントリストを初期化
        ClientAccesses = New ArrayList
        ' ローカルポートをListen
        SocketListener = New Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        SocketListener.Bind(localEP)
        ' Up to 100 pending connections may queue before being accepted.
        SocketListener.Listen(100)
        ' クライアントの接続を非同期に受け付ける
        SocketListener.BeginAccept(New AsyncCallback(AddressOf CallbackAccept), SocketListener)
    End Sub

    ''' <summary>
    ''' Acceptコールバック関数
    ''' </summary>
    ''' <param name="ar">非同期処理で使用するサーバーソケットデータ</param>
    ''' <remarks></remarks>
    Private Sub CallbackAccept(ByVal ar As IAsyncResult)
        ' コールバック関数は発生するが、エラー（ソケットクローズ？）が発生し
        ' 継続しないので対処（Netのバグ？）
        Dim socketHandler As Socket = ar.AsyncState.EndAccept(ar)

        ' アクセス中のクライアントの作業領域を作成
        Dim state As StateObject = New StateObject

        ' クライアント追加
        ClientAccesses.Add(socketHandler)
        ' Time_ClientAccesses is kept one element longer than the list. The new client's timestamp
        ' goes at index Count-1, matching its position in ClientAccesses, so both stay
        ' index-aligned.
        ReDim Preserve Time_ClientAccesses(ClientAccesses.Count)

        Time_ClientAccesses(ClientAccesses.Count - 1) = Date.Now

        ' 登録アプリケーションより実質的な接続開始
        AppCallbackAccept(socketHandler)

        ' 続いてクライアントからの接続を待ち受ける
        SocketListener.BeginAccept(New AsyncCallback(AddressOf CallbackAccept), SocketListener)

        ' クライアントから送られてくるデータを、非同期にスタートさせる。
        ' 発生するコールバック関数はCallbackReceive
        state.buffer = New Byte(_buffer_size) {}
        state.workSocket = socketHandler
        Try
            ' Each read takes at most _buffer_size bytes, one fewer than the buffer allocated
            ' above holds. Each completion reaches CallbackReceive with this state.
            socketHandler.BeginReceive(state.buffer, 0, _buffer_size, SocketFlags.None, AddressOf CallbackReceive, state)
        Catch exp As SocketException
            ' A failed first receive is only logged, and the socket stays in ClientAccesses.
            Debug.Write(exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' クライアントリストから指定クライアントを削除する
    ''' </summary>
    ''' <param name="uIndex">クライアントリストのインデックス</param>
    ''' <remarks></remarks>
    Private Sub RemoveUser(ByVal uIndex As Integer)
        Dim cnt As Integer
        ' Shifts later timestamps down one slot so the array stays aligned with ClientAccesses
        ' after RemoveAt; the array itself is not shrunk. Example: with 3 clients, removing index
        ' 0 copies time 1 to 0 and time 2 to 1, leaving 2 clients.
        For cnt = uIndex To ClientAccesses.Count - 2
            Time_ClientAccesses(cnt) = Time_ClientAccesses(cnt + 1)
        Next cnt

        ClientAccesses.RemoveAt(uIndex)
    End Sub


    ''' <summary>
    ''' Sendコールバック要求
    ''' </summary>
    ''' <param name="ar">非同期処理で使用するaynDataオブジェクトデータ</param>
    ''' <remarks>.beginsend のコールバック関数。
    ''' ここではsendが終了したときに呼び出される。</remarks>
    Private Sub CallbackSend(ByVal ar As IAsyncResult)
        ' 送信の終了
        Try
            ' AsyncState is the socket passed by _SendOne or _SendAll. EndSend is called
            ' late-bound and its errors are ignored.
            ar.AsyncState.EndSend(ar)
        Catch
        End Try
        ' タイムアウト関連
        If Not _TimeOutCheckType = "NoCheck" Then
            ' The timestamp is refreshed even though AppCallbackSend closes the socket next.
            TimeSet(ar.AsyncState)
        End If
        AppCallbackSend(ar.AsyncState)
    End Sub

    Private Sub TimeSet(ByVal SocketHandler As Socket)
        Dim cnt As Integer
        ' Linear search by reference; a socket no longer in the list is ignored.
        For cnt = 0 To ClientAccesses.Count - 1
            If ClientAccesses(cnt) Is SocketHandler Then
                Time_ClientAccesses(cnt) = Now
                Exit For
            End If
        Next cnt
    End Sub
#End Region

#Region "タイムアウト処理"

    ''' <summary>
    ''' タイムアウト処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim cnt As Integer
        ' Walks the list backwards so that RemoveUser shifting later entries does not skip any
        ' client. Example: with _TimeOut 60000 ms and a check every 120000 ms, a client idle since
        ' t is stale after t+60 s but may only be handled at a tick up to about 180 s after t.
        For cnt = ClientAccesses.Count - 1 To 0 Step -1
            If Date.Now > Time_ClientAccesses(cnt).AddMilliseconds(_TimeOut) Then
                Try
                    Dim thisSocket As Socket = CType(ClientAccesses(cnt), Socket)
                    ' "Time" removes and closes the stale socket directly. Any other value except
                    ' "NoCheck" sends _CheckTimeOutData instead, and that send's completion closes
                    ' the socket through AppCallbackSend.
                    If _TimeOutCheckType = "Time" Then
                        RemoveUser(cnt)
                        thisSocket.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                        thisSocket.Close()
                    Else
                        Me._SendOne(thisSocket, _CheckTimeOutData)
                    End If

                Catch exp As Exception
                    ' Timer1 ticks on the UI thread, so the Invoke inside _OutputData runs the
                    ' output at once.
                    _OutputData(vbCrLf & exp.ToString)
                End Try

            End If
        Next
    End Sub

#End Region

#End Region

#Region "非同期デリゲート関数"

    '---------------------------------
    ' 非同期デリゲート関数
    ' プログラムの構造上アプリケーションの処理は全てスレッドによって動作してい
    ' る。スレッドでなくてはならない部分とそうでない部分存在する。Windowsのコン
    ' トロール等を操作する場合イベントの関連から同期的に行わなくてはならないた
    ' め非データ同期デリゲート関数を定義し、イベントを呼び出す。
    ' 引数をもつ場合、非同期関数のオーバーロード数に適応した関数を定義する。
    '---------------------------------
    ' 非同期サーバー用コールバック関数デリゲート
    Private Delegate Sub AsyncServerDelegate()

#End Region

#Region "変数"
    ' 自身のソケット
    Private SocketListener As Socket
    ' 接続クライアントのソケットハンドルリスト
    Private ClientAccesses As ArrayList
    '最後のアクセス時間
    Private Time_ClientAccesses(0) As Date
    ' 出力用データ
    Private DispDataBuf As String
    '_ポートナンバー
    Private _PortNumber As Integer
    '_タイムアウト時間
    Private _TimeOut As Integer = 60000
    '_タイムアウトチェック間隔
    Private _TimeOutCheckInterval As Integer = 120000
    '_タイムアウトチェックの種類
    Private _TimeOutCheckType As String = "NoCheck"
    ''' <summary>
    ''' Single-space payload sent to stale clients when the check type is neither "NoCheck" nor
    ''' "Time".
    ''' </summary>
    Private _CheckTimeOutData() As Byte = System.Text.Encoding.Default.GetBytes(" ")
    ''' <summary>
    ''' Index into the host's resolved address list, set from ComboIP when the server starts.
    ''' </summary>
    Private _NICNo As Integer = 0
    ''' <summary>
    ''' Number of bytes requested by each receive call.
    ''' </summary>
    Private _buffer_size As Integer = 1024


#End Region

End Class
