' The main window's requests, driven through its controls against a local peer.
Public Class RequestTests

    Private Shared ReadOnly Sjis As Encoding = Encoding.GetEncoding("Shift_JIS")

    <Fact>
    Public Sub StartOpensTheMainWindowWithMethodsAndHeaders()
        ' Reload drops values earlier tests wrote to MySettings through UI.Open, so Main starts
        ' from the configured files and mode.
        UI.Run(Sub()
                   RESTRun.My.MySettings.Default.Reload()
                   Dim seen As RESTRun.frmMain = Nothing
                   Dim sw = Stopwatch.StartNew()
                   Dim tm As New Timer With {.Interval = 100}
                   ' frmMain_Load pumps messages and sets the computer name last: the tick waits for
                   ' it, 10 s at most, then closes the main window, which ends the program's run.
                   AddHandler tm.Tick, Sub()
                                           seen = Application.OpenForms.OfType(Of RESTRun.frmMain)().FirstOrDefault()
                                           ' Until load finishes the status label keeps its
                                           ' designer text, its own name, so the tick keeps
                                           ' waiting while that shows.
                                           If (seen Is Nothing OrElse seen.tsStatusComputer.Text = "tsStatusComputer") AndAlso sw.ElapsedMilliseconds < 10000 Then Return
                                           tm.Stop()
                                           If seen Is Nothing Then Application.ExitThread() Else seen.Close()
                                       End Sub
                   tm.Start()
                   ' Main runs the message loop on this thread and returns once the tick closes
                   ' the main window or calls ExitThread.
                   RESTRun.My.MyApplication.Main({})
                   Assert.True(seen.IsDisposed)
                   ' An empty entry comes first, then the methods file's entries; the empty entry
                   ' stays even when the file fails to load.
                   Assert.Equal({"", "GET", "POST"}, seen.cmbMethod.Items.Cast(Of String)())
                   Assert.Contains("Accept: text/xml", seen.lstHeaders.Items.Cast(Of String)())
                   Assert.Equal(Environment.MachineName, seen.tsStatusComputer.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub AMissingOrBrokenFileIsNamedAndTheWindowStillOpens()
        IO.File.WriteAllText("broken.xml", "<Http><Header>")
        UI.Run(Sub()
                   Dim f As RESTRun.frmMain = Nothing
                   ' With no done condition Dialogs returns after Show; the failure messages are
                   ' modal inside Load, and the timer, ticking in their loops, closes them in
                   ' order, methods file first.
                   Dim texts = UI.Dialogs(Sub() f = UI.Open("ASYNC", "missing.xml", "broken.xml"))
                   Assert.Equal(2, texts.Count)
                   Assert.Contains("環境ファイル（missing.xml）のロードに失敗しました！", texts(0))
                   Assert.Contains("環境ファイル（broken.xml）のロードに失敗しました！", texts(1))
                   ' The window still shows, and with no methods loaded only the empty entry is
                   ' offered.
                   Assert.True(f.Visible)
                   Assert.Equal({""}, f.cmbMethod.Items.Cast(Of String)())
               End Sub)
    End Sub

    ' ASYNC greys the screen out while the request runs; SYNC answers within the click.
    <Theory>
    <InlineData("ASYNC", "text/html; charset=EUC-JP", "euc-jp")>
    <InlineData("SYNC", "text/html", "Shift_JIS")>
    Public Sub GetShowsTheResponseDecodedByItsCharset(mode As String, contentType As String, charset As String)
        ' The peer encodes the greeting with the row's charset; the SYNC row's content type names
        ' none, so it passes only if the program falls back to Shift_JIS.
        Using peer As New Peer(Sub(ctx) Peer.Reply(ctx, 200, contentType, Encoding.GetEncoding(charset).GetBytes("こんにちは")))
            UI.Run(Sub()
                       Dim f = UI.Open(mode)
                       f.txtUrl.Text = peer.Url
                       f.cmbMethod.SelectedItem = "GET"
                       Dim greyed As Boolean
                       ' Grey-out is read when the click returns: in ASYNC the request is still
                       ' pending, in SYNC it has finished and the screen is back. Start enabled
                       ' again marks the end in both modes.
                       Dim texts = UI.Dialogs(Sub()
                                                  f.btnStart.PerformClick()
                                                  greyed = Not f.grpConfiguration.Enabled
                                              End Sub, Function() f.btnStart.Enabled)
                       Assert.Empty(texts)
                       Assert.Equal(mode = "ASYNC", greyed)
                       Assert.Equal("こんにちは", f.txtResponse.Text)
                       Assert.Contains("Finished! (Elapsed Time is ", f.tsStatusMessage.Text)
                       Assert.True(f.grpConfiguration.Enabled)
                   End Sub)
            ' The peer queues each request before answering, so it is recorded before any response
            ' reaches the program.
            Assert.Equal("GET", peer.Received.Single().Method)
        End Using
    End Sub

    <Theory>
    <InlineData("ASYNC")>
    <InlineData("SYNC")>
    Public Sub PickedAndTypedHeadersAreSent(mode As String)
        Using peer As New Peer(Sub(ctx) Peer.Reply(ctx, 200, "text/plain", {}))
            UI.Run(Sub()
                       Dim f = UI.Open(mode)
                       f.txtUrl.Text = peer.Url
                       f.cmbMethod.SelectedItem = "GET"
                       f.lstHeaders.SelectedItem = "Accept: text/xml"
                       ' The expected 'a:b' below shows that only the first colon separates name
                       ' from value; the extra space after 'X-Token:' does not reach the value
                       ' either.
                       f.txtHeaders.Text = "X-Token:  abc" & vbCrLf & "X-Other: a:b"
                       Assert.Empty(UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() f.btnStart.Enabled))
                   End Sub)
            Dim headers = peer.Received.Single().Headers
            Assert.Equal("text/xml", headers("Accept"))
            Assert.Equal("abc", headers("X-Token"))
            Assert.Equal("a:b", headers("X-Other"))
        End Using
    End Sub

    <Theory>
    <InlineData("ASYNC")>
    <InlineData("SYNC")>
    Public Sub PostSendsTheGridAsShiftJisFormData(mode As String)
        Using peer As New Peer(Sub(ctx) Peer.Reply(ctx, 200, "text/plain; charset=utf-8", Encoding.UTF8.GetBytes("受信")))
            UI.Run(Sub()
                       Dim f = UI.Open(mode)
                       ' Spaces around the URL: the request still arrives, so they are trimmed.
                       f.txtUrl.Text = "  " & peer.Url & "  "
                       ' Choosing GET hides the data grid and POST shows it, following the
                       ' selected method.
                       f.cmbMethod.SelectedItem = "GET"
                       Assert.False(f.dgvData.Visible)
                       f.cmbMethod.SelectedItem = "POST"
                       Assert.True(f.dgvData.Visible)
                       f.lstHeaders.SelectedItem = "Content-Type: application/x-www-form-urlencoded"
                       f.dgvData.Rows.Add("a", "x y")
                       f.dgvData.Rows.Add("名", "日本")
                       Assert.Empty(UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() f.btnStart.Enabled))
                       Assert.Equal("受信", f.txtResponse.Text)
                   End Sub)
            Dim request = peer.Received.Single()
            Assert.Equal("POST", request.Method)
            Assert.Equal("application/x-www-form-urlencoded", request.Headers("Content-Type"))
            ' Pairs are sent as name=value joined by '&', the Shift_JIS bytes of each part
            ' percent-encoded and spaces as '+', so 'a' and 'x y' give a=x+y; lower-casing ignores
            ' the escapes' hex case.
            Assert.Equal("a=x+y&%96%bc=%93%fa%96%7b", request.Body.ToLowerInvariant())
        End Using
    End Sub

    <Theory>
    <InlineData("GET")>
    <InlineData("POST")>
    Public Sub StopCancelsAPendingAsyncRequest(method As String)
        Dim peer As Peer = Nothing
        peer = New Peer(Sub(ctx)
                            ' Holds the reply until disposing the peer sets Released, or 10 s
                            ' pass, so the request is still pending when Stop is clicked.
                            peer.Released.WaitOne(10000)
                            Peer.Reply(ctx, 200, "text/plain", {})
                        End Sub)
        Using peer
            UI.Run(Sub()
                       Dim f = UI.Open("ASYNC")
                       f.txtUrl.Text = peer.Url
                       f.cmbMethod.SelectedItem = method
                       ' Waits until the peer has the request, so Stop cancels one already sent,
                       ' not one yet to go.
                       Assert.Empty(UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() peer.Received.Count = 1))
                       Assert.False(f.btnStart.Enabled)
                       Dim texts = UI.Dialogs(Sub() f.btnStop.PerformClick(), Function() f.btnStart.Enabled)
                       ' Cancelling shows one message box, a status ending in ' Cancelled!', and
                       ' re-enables the screen.
                       Assert.Contains("リクエストが中止されました！", texts.Single())
                       Assert.EndsWith(" Cancelled!", f.tsStatusMessage.Text)
                       Assert.True(f.grpConfiguration.Enabled)
                   End Sub)
        End Using
    End Sub

    <Fact>
    Public Sub InputChecksShowAMessageAndSendNothing()
        Using peer As New Peer(Sub(ctx) Peer.Reply(ctx, 200, "text/plain", {}))
            UI.Run(Sub()
                       Dim f = UI.Open("SYNC")
                       ' Checks run in order URL, method, header format; each later step fixes the
                       ' earlier input so the next message shows, and no request is sent.
                       Assert.Contains("URLを指定してください！", UI.Dialogs(Sub() f.btnStart.PerformClick()).Single())
                       f.txtUrl.Text = peer.Url
                       Assert.Contains("メソッドを指定してください！", UI.Dialogs(Sub() f.btnStart.PerformClick()).Single())
                       f.cmbMethod.SelectedItem = "GET"
                       ' One line without a colon fails the check though the first is well formed.
                       f.txtHeaders.Text = "X-Token: abc" & vbCrLf & "no colon"
                       Assert.Contains("Headerの書式が正しくありません！", UI.Dialogs(Sub() f.btnStart.PerformClick()).Single())
                   End Sub)
            Assert.Empty(peer.Received)
        End Using
    End Sub

    <Theory>
    <InlineData("SYNC", "エラーが発生しました！", "サーバーにアクセスできません！")>
    <InlineData("ASYNC", "WebExceptionエラーが発生しました！", "WebExceptionエラーが発生しました！")>
    Public Sub ServerErrorsShowTheirMessage(mode As String, statusMessage As String, unreachableMessage As String)
        Using peer As New Peer(Sub(ctx) Peer.Reply(ctx, 404, "text/plain", {}))
            UI.Run(Sub()
                       Dim f = UI.Open(mode)
                       f.cmbMethod.SelectedItem = "GET"
                       f.txtUrl.Text = peer.Url & "nothing"
                       Dim texts = UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() f.btnStart.Enabled)
                       Assert.Contains(statusMessage, texts.Single())
                       ' The modes report HTTP errors differently: SYNC shows the URL and status
                       ' description, 'Not Found' here, ASYNC the status code 404.
                       Assert.Contains(If(mode = "SYNC", peer.Url & "nothing" & vbCrLf & "Not Found", "404"), texts.Single())
                       ' FreePort releases the port it finds, so nothing listens there and the
                       ' connection fails.
                       f.txtUrl.Text = "http://127.0.0.1:" & Peer.FreePort() & "/"
                       texts = UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() f.btnStart.Enabled)
                       Assert.Contains(unreachableMessage, texts.Single())
                       If mode = "ASYNC" Then Assert.Contains(" Not Completed! (Elapsed Time is ", f.tsStatusMessage.Text)
                       ' A method that the request paths do not send, as a methods file may list: a message,
                       ' and the screen comes back.
                       f.cmbMethod.SelectedIndex = f.cmbMethod.Items.Add("PUT")
                       f.txtUrl.Text = peer.Url
                       Assert.Single(UI.Dialogs(Sub() f.btnStart.PerformClick(), Function() f.btnStart.Enabled))
                       Assert.True(f.grpConfiguration.Enabled)
                   End Sub)
        End Using
    End Sub

End Class
