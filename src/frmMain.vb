' Implements a desktop HTTP request tester. The user enters a URL, picks a method and headers
' loaded from XML settings files, and for POST fills a name/value grid that becomes the request
' body; WebClient then sends the request. The Start handler validates the input, builds the
' Shift_JIS form-encoded body, starts the shared stopwatch and passes control to a synchronous or
' an asynchronous sender, chosen by the HTTPMODE setting. Both senders copy headers the same way.
' The asynchronous sender disables the screen and leaves the rest to the completion handlers,
' which stop the stopwatch, decode the body by the charset in Content-Type and restore the screen.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web
Imports System.Xml

Public Class frmMain
    Private blnProcess = False
    ''' <summary>
    ''' The URL, method, header and grid edit handlers set this to True, and ClearConfiguration sets
    ''' it back to False.
    ''' </summary>
    Private blnModified = False
    ''' <summary>
    ''' Holds the HTTPMODE setting. The Start handler sends synchronously for "SYNC" and
    ''' asynchronously for "ASYNC". For any other value it marks the status as started but sends
    ''' nothing.
    ''' </summary>
    Private strMode As String
    Private strExe As String
    Private strPath As String
    ''' <summary>
    ''' Shared timing. The Start handler resets and starts it, and the synchronous sender or an
    ''' asynchronous completion handler stops it to report the elapsed time.
    ''' </summary>
    Private swt As New Diagnostics.Stopwatch
    ''' <summary>
    ''' The client of the current asynchronous request, replaced by each new request. The Stop
    ''' command calls CancelAsync on it.
    ''' </summary>
    Private wc As WebClient

    ''' <summary>
    ''' Fills the method combo and the header list from the XML files named in settings before the
    ''' user can act. It then puts the screen in its idle state with Stop disabled.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        strExe = Path.GetFileNameWithoutExtension(Application.ExecutablePath)
        '設定ファイルから画面にセット
        LoadMethods(My.Settings.HTTPMETHODS)
        LoadHeaders(My.Settings.HTTPHEADERS)
        strMode = My.Settings.HTTPMODE
        tsStatusMessage.Text = ""
        tsStatusComputer.Text = My.Computer.Name
        btnStop.Enabled = False
        StopToolStripMenuItem.Enabled = False

    End Sub

    '設定をクリア
    Private Sub ClearConfiguration()
        ' Empties every input, including the header selection and the POST rows, and marks the
        ' configuration as unmodified.
        txtUrl.Text = ""
        cmbMethod.Text = ""
        lstHeaders.ClearSelected()
        txtHeaders.Text = ""
        dgvData.Rows.Clear()
        blnModified = False
    End Sub

    ''' <summary>
    ''' Idle state: menus and inputs are usable, Start is on and Stop is off. Every success and
    ''' error path of the senders and completion handlers ends here, so the user can send again.
    ''' </summary>
    Private Sub EnableScreen()
        FileToolStripMenuItem.Enabled = True
        HelpToolStripMenuItem.Enabled = True
        grpConfiguration.Enabled = True
        txtResponse.Enabled = True
        btnStart.Enabled = True
        btnStop.Enabled = False
        btnStart.Focus()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Busy state during an asynchronous request: menus, inputs and Start are turned off, and Stop
    ''' is the control left on.
    ''' </summary>
    Private Sub DisableScreen()
        FileToolStripMenuItem.Enabled = False
        HelpToolStripMenuItem.Enabled = False
        grpConfiguration.Enabled = False
        txtResponse.Enabled = False
        btnStart.Enabled = False
        btnStop.Enabled = True
    End Sub

    ''' <summary>
    ''' Rejects a URL that is empty after trimming. It shows a message, returns focus to the URL box
    ''' and returns False.
    ''' </summary>
    Private Function CheckUrl() As Boolean
        If Trim(txtUrl.Text) = "" Then
            MessageBox.Show("URLを指定してください！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            txtUrl.Focus()
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Produces an application/x-www-form-urlencoded body from the grid's first two columns, in row
    ''' order.
    ''' </summary>
    Private Function BuildPostData() As String
        ' Names and values are percent-encoded as Shift_JIS bytes. This matches the encoding the
        ' senders use to turn the body into bytes.
        Dim sjis = Encoding.GetEncoding("Shift_JIS")
        Dim encstr As String
        Dim strPostData As String = ""

        ' The loop stops at RowCount - 2, so the last grid row is never sent. Example: rows (a,1),
        ' (b,2) and a final row give RowCount 3 and i = 0..1, which builds "a=1&b=2&".
        For i As Integer = 0 To dgvData.RowCount() - 2
            encstr = HttpUtility.UrlEncode(CStr(dgvData.Item(0, i).Value), sjis)
            encstr += "=" & HttpUtility.UrlEncode(CStr(dgvData.Item(1, i).Value), sjis) & "&"
            strPostData = strPostData & encstr
        Next

        ' Drops the trailing "&", so the example becomes "a=1&b=2". When no rows are sent, the
        ' result stays an empty string.
        If strPostData <> "" Then
            strPostData = Strings.Left(strPostData, Len(strPostData) - 1)
        End If

        Return strPostData

    End Function

    '同期処理
    Private Sub HttpRequestSync(ByVal strUrl As String, ByVal strHttpMethod As String, ByVal strHttpPostData As String)
        ' A local client that shadows the wc field. It is released in the outer Finally whether
        ' the request succeeds or fails.
        Dim wc As WebClient
        Try

            Try
                Dim strName As String
                Dim strValue As String

                wc = New WebClient()
                Dim sjis As Encoding = Encoding.GetEncoding("Shift_JIS")
                wc.Encoding = sjis

                '選択されたHeaders
                If lstHeaders.SelectedItems.Count() - 1 >= 0 Then
                    For i As Integer = 0 To lstHeaders.SelectedItems.Count() - 1
                        ' Splits an item at its first colon. Example: "Accept: text/html" gives
                        ' InStr 7, so the name is "Accept"; Mid from position 8 gives "
                        ' text/html", which trims to "text/html".
                        strName = Strings.Left(lstHeaders.SelectedItems(i), InStr(lstHeaders.SelectedItems(i), ":") - 1)
                        strValue = Trim(Mid$(lstHeaders.SelectedItems(i), Len(strName) + 2))
                        wc.Headers.Add(strName, strValue)
                    Next
                End If

                '新規Headersの追加
                If Trim(txtHeaders.Text) <> "" Then
                    ' One header per line, split on CRLF, with blank lines skipped. The Start
                    ' handler has already required a colon in every line, so the name length
                    ' computed below is never negative.
                    Dim strHeaders() As String = Split(Trim(txtHeaders.Text), vbCrLf)
                    If IsArray(strHeaders) Then
                        For i As Integer = 0 To UBound(strHeaders)
                            If strHeaders(i) <> "" Then
                                strName = Strings.Left(strHeaders(i), InStr(strHeaders(i), ":") - 1)
                                strValue = Trim(Mid$(strHeaders(i), Len(strName) + 2))
                                wc.Headers.Add(strName, strValue)
                            End If
                        Next
                    End If
                End If

                Dim recv As Byte()

                ' Lets pending UI messages be processed before the UI thread blocks in the network
                ' call below.
                Application.DoEvents()
                Cursor.Current = Cursors.WaitCursor
                recv = Nothing

                ' UploadData without a method name sends the Shift_JIS body as a POST. Any method
                ' other than POST or GET leaves recv as Nothing, and the steps below then throw
                ' into the general Catch.
                If strHttpMethod = "POST" Then
                    recv = wc.UploadData(New Uri(strUrl), sjis.GetBytes(strHttpPostData))
                ElseIf strHttpMethod = "GET" Then
                    recv = wc.DownloadData(New Uri(strUrl))
                End If

                '文字コードを取得
                Dim sContentType As String = wc.ResponseHeaders("Content-Type")

                Dim sEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")
                ' Takes the text after "charset=". Example: "text/html; charset=UTF-8" gives
                ' "UTF-8", which selects utf-8. A missing header, a quoted value, a further
                ' parameter after the charset, or an unlisted charset all keep the Shift_JIS
                ' default.
                If InStr(sContentType, "charset=") > 0 Then
                    sContentType = Mid(sContentType, InStr(sContentType, "charset=") + Len("charset="))
                    If UCase(sContentType) = "SHIFT_JIS" Then
                        sEncoding = Encoding.GetEncoding("Shift_JIS")
                    ElseIf UCase(sContentType) = "UTF-8" Then
                        sEncoding = Encoding.GetEncoding("utf-8")
                    ElseIf UCase(sContentType) = "EUC-JP" Then
                        sEncoding = Encoding.GetEncoding("euc-jp")
                    ElseIf UCase(sContentType) = "ISO-2022-JP" Then
                        sEncoding = Encoding.GetEncoding("iso-2022-jp")
                    End If
                End If

                'ストリームを文字列に変換
                Dim strResponse As String = sEncoding.GetString(recv)
                'レスポンスデータを表示
                txtResponse.Text = strResponse
                Cursor.Current = Cursors.Default

                ' The elapsed time covers everything from the Start handler's swt.Start through
                ' the download and the display.
                EnableScreen()
                swt.Stop()
                Dim ts As TimeSpan = swt.Elapsed
                tsStatusMessage.Text = Now & " Finished! (Elapsed Time is " & ts.ToString() & ".)"

            Catch ex As WebException
                Me.Cursor = Cursors.Default

                ' A ProtocolError means the server answered with an error status, so ex.Response
                ' holds the HttpWebResponse whose URI and status text are shown. A 302 Found adds
                ' a second message.
                If ex.Status = WebExceptionStatus.ProtocolError Then
                    Dim eres = CType(ex.Response, HttpWebResponse)
                    MessageBox.Show("エラーが発生しました！" & vbCrLf & eres.ResponseUri.ToString() & vbCrLf & eres.StatusDescription, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    tsStatusMessage.Text = ""

                    If eres.StatusCode = HttpStatusCode.Found Then
                        MessageBox.Show("リダイレクト！" & vbCrLf & eres.ResponseUri.ToString() & vbCrLf & eres.StatusDescription, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    End If

                Else
                    ' Other statuses, such as a connection failure, come with no HTTP response, so
                    ' only the exception text is shown.
                    MessageBox.Show("サーバーにアクセスできません！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    tsStatusMessage.Text = ""
                End If

                EnableScreen()
            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                tsStatusMessage.Text = ""
                EnableScreen()
            End Try
        Finally
            wc = Nothing
        End Try
    End Sub

    '非同期処理
    Private Sub HttpRequestAsync(ByVal strUrl As String, ByVal strHttpMethod As String, ByVal strHttpPostData As String)
        ' Prepares a new client with the same header rules as the synchronous sender, starts the
        ' transfer and returns at once. The result, error or cancellation arrives later in the
        ' matching completion handler.
        Try
            Dim strName As String
            Dim strValue As String

            Try
                ' Stored in the field so the Stop command can cancel this request.
                wc = New WebClient()
                Dim sjis As Encoding = Encoding.GetEncoding("Shift_JIS")
                wc.Encoding = sjis

                '選択されたHeaders
                If lstHeaders.SelectedItems.Count() - 1 >= 0 Then
                    For i As Integer = 0 To lstHeaders.SelectedItems.Count() - 1
                        strName = Strings.Left(lstHeaders.SelectedItems(i), InStr(lstHeaders.SelectedItems(i), ":") - 1)
                        strValue = Trim(Mid$(lstHeaders.SelectedItems(i), Len(strName) + 2))
                        wc.Headers.Add(strName, strValue)
                    Next
                End If

                '新規Headersの追加
                If Trim(txtHeaders.Text) <> "" Then
                    Dim strHeaders() As String = Split(Trim(txtHeaders.Text), vbCrLf)
                    If IsArray(strHeaders) Then
                        For i As Integer = 0 To UBound(strHeaders)
                            If strHeaders(i) <> "" Then
                                strName = Strings.Left(strHeaders(i), InStr(strHeaders(i), ":") - 1)
                                strValue = Trim(Mid$(strHeaders(i), Len(strName) + 2))
                                wc.Headers.Add(strName, strValue)
                            End If
                        Next
                    End If
                End If
                Cursor = Cursors.WaitCursor

                '受信を開始
                DisableScreen()
                ' The method name is passed explicitly to UploadDataAsync, and the ticks value
                ' goes along as the user token.
                If strHttpMethod = "POST" Then
                    Dim userState As String = CStr(Now.Ticks)
                    ' Each request gets a new client, so adding the handler here attaches one
                    ' completion handler per client. The call is made on the UI thread, so
                    ' WebClient raises the completion event back on that thread and the handlers
                    ' can update controls directly.
                    AddHandler wc.UploadDataCompleted, AddressOf wc_UploadDataCompleted
                    wc.UploadDataAsync(New Uri(strUrl), strHttpMethod, sjis.GetBytes(strHttpPostData), userState)
                ElseIf strHttpMethod = "GET" Then
                    Dim userState As String = CStr(Now.Ticks)
                    AddHandler wc.DownloadDataCompleted, AddressOf wc_DownloadDataCompleted
                    wc.DownloadDataAsync(New Uri(strUrl), userState)
                Else
                    ' No other method starts a request or its completion event. The general Catch
                    ' shows the message and gives the screen back.
                    Throw New NotSupportedException()
                End If

            Catch ex As WebException
                ' Only failures raised while starting the request land here. Failures during the
                ' transfer arrive as e.Error in the completion handlers instead.
                Me.Cursor = Cursors.Default

                If ex.Status = WebExceptionStatus.ProtocolError Then
                    Dim eres = CType(ex.Response, HttpWebResponse)
                    MessageBox.Show("エラーが発生しました！" & vbCrLf & eres.ResponseUri.ToString() & vbCrLf & eres.StatusDescription, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                    If eres.StatusCode = HttpStatusCode.Found Then
                        MessageBox.Show("リダイレクト！" & vbCrLf & eres.ResponseUri.ToString() & vbCrLf & eres.StatusDescription, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    End If
                Else
                    MessageBox.Show("サーバーにアクセスできません！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    tsStatusMessage.Text = ""
                End If
                EnableScreen()
            Catch ex As Exception
                Me.Cursor = Cursors.Default
                MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                tsStatusMessage.Text = ""
                EnableScreen()
            End Try
        Finally
        End Try

    End Sub

    '非同期処理(POST)処理終了後に呼ばれる
    Private Sub wc_UploadDataCompleted(ByVal sender As Object, ByVal e As UploadDataCompletedEventArgs)

        ' Runs once per POST request, after it finishes, fails or is cancelled. The time is taken
        ' first so it covers the whole transfer.
        swt.Stop()
        Dim ts As TimeSpan = swt.Elapsed()

        Me.Cursor = Cursors.Default
        ' Cancelled is set after the Stop command calls CancelAsync. On that branch neither Error
        ' nor Result is read.
        If e.Cancelled Then
            tsStatusMessage.Text = Now & " Cancelled!"
            MessageBox.Show("リクエストが中止されました！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
        Else
            If Not e.Error Is Nothing Then
                tsStatusMessage.Text = Now & " Not Completed! (Elapsed Time is " & ts.ToString() & ".)"
                If TypeOf e.Error Is WebException Then
                    MessageBox.Show("WebExceptionエラーが発生しました！" + vbCrLf + e.Error.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Else
                    MessageBox.Show("エラーが発生しました！" + vbCrLf + e.Error.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

                End If
            Else
                tsStatusMessage.Text = Now & " Finished! (Elapsed Time is " & ts.ToString() & ".)"
                '文字コードを取得
                Dim sContentType As String = CStr(sender.ResponseHeaders.Item("Content-Type"))
                Dim sEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")

                If InStr(sContentType, "charset=") > 0 Then
                    sContentType = Mid(sContentType, InStr(sContentType, "charset=") + Len("charset="))
                    If UCase(sContentType) = "SHIFT_JIS" Then
                        sEncoding = Encoding.GetEncoding("Shift_JIS")
                    ElseIf UCase(sContentType) = "UTF-8" Then
                        sEncoding = Encoding.GetEncoding("utf-8")
                    ElseIf UCase(sContentType) = "EUC-JP" Then
                        sEncoding = Encoding.GetEncoding("euc-jp")
                    ElseIf UCase(sContentType) = "ISO-2022-JP" Then
                        sEncoding = Encoding.GetEncoding("iso-2022-jp")
                    End If
                End If
                'ストリームを文字列に変換
                Dim strResponse As String = sEncoding.GetString(e.Result)
                'レスポンスデータを表示
                txtResponse.Text = strResponse
            End If
        End If
        ' Every outcome, including cancellation and errors, returns the screen to idle.
        EnableScreen()
    End Sub

    '非同期処理(GET)処理終了後に呼ばれる
    Private Sub wc_DownloadDataCompleted(ByVal sender As Object, ByVal e As DownloadDataCompletedEventArgs)

        ' The same flow as the POST handler, for requests started with DownloadDataAsync.
        swt.Stop()
        Dim ts As TimeSpan = swt.Elapsed()

        Me.Cursor = Cursors.Default
        If e.Cancelled Then
            tsStatusMessage.Text = Now & " Cancelled!"
            MessageBox.Show("リクエストが中止されました！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
        Else
            If Not e.Error Is Nothing Then
                tsStatusMessage.Text = Now & " Not Completed! (Elapsed Time is " & ts.ToString() & ".)"
                If TypeOf e.Error Is WebException Then
                    MessageBox.Show("WebExceptionエラーが発生しました！" + vbCrLf + e.Error.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Else
                    MessageBox.Show("エラーが発生しました！" + vbCrLf + e.Error.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            Else
                tsStatusMessage.Text = Now & " Finished! (Elapsed Time is " & ts.ToString() & ".)"
                '文字コードを取得
                Dim sContentType As String = CStr(sender.ResponseHeaders.Item("Content-Type"))
                Dim sEncoding As Encoding = Encoding.GetEncoding("Shift_JIS")

                If InStr(sContentType, "charset=") > 0 Then
                    sContentType = Mid(sContentType, InStr(sContentType, "charset=") + Len("charset="))
                    If UCase(sContentType) = "SHIFT_JIS" Then
                        sEncoding = Encoding.GetEncoding("Shift_JIS")
                    ElseIf UCase(sContentType) = "UTF-8" Then
                        sEncoding = Encoding.GetEncoding("utf-8")
                    ElseIf UCase(sContentType) = "EUC-JP" Then
                        sEncoding = Encoding.GetEncoding("euc-jp")
                    ElseIf UCase(sContentType) = "ISO-2022-JP" Then
                        sEncoding = Encoding.GetEncoding("iso-2022-jp")
                    End If
                End If

                'ストリームを文字列に変換
                Dim strResponse As String = sEncoding.GetString(e.Result)
                'レスポンスデータを表示
                txtResponse.Text = strResponse
            End If
        End If
        EnableScreen()
    End Sub

    'Http Methods
    Private Sub LoadMethods(ByVal strFilename As String)

        ' Each child element named Method under the root element Http becomes a combo item, in
        ' document order. Other children are ignored.
        Dim XmlDoc As New XmlDocument()
        Dim nodelist As XmlNodeList
        Dim node As XmlNode
        Dim childnode As XmlNode

        ' The empty first item lets the combo show no method, and the Start handler refuses an
        ' empty method.
        cmbMethod.Items.Add("")
        Try
            XmlDoc.PreserveWhitespace = False
            ' With no resolver, external resources the file refers to, such as a DTD, are not
            ' fetched.
            XmlDoc.XmlResolver = Nothing
            XmlDoc.Load(strFilename)

            nodelist = XmlDoc.SelectNodes("/Http")
            If nodelist Is Nothing Then
                MessageBox.Show("環境ファイル（" & My.Settings.HTTPMETHODS & "）の内容が正しくありません！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            For Each node In nodelist
                For Each childnode In node
                    Select Case childnode.Name
                        Case "Method"
                            cmbMethod.Items.Add(childnode.InnerText)
                    End Select
                Next
            Next
            XmlDoc = Nothing
            My.Application.DoEvents()

        Catch ex As XmlException
            ' A missing or malformed file only shows a message and leaves the empty item in the
            ' combo, so the form still opens.
            MessageBox.Show("環境ファイル（" & My.Settings.HTTPMETHODS & "）のロードに失敗しました！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Catch ex As System.Exception
            MessageBox.Show("環境ファイル（" & My.Settings.HTTPMETHODS & "）のロードに失敗しました！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

        End Try
    End Sub

    'Http Headers
    Private Sub LoadHeaders(ByVal strFilename As String)

        ' Follows the same reading rules as LoadMethods, for Header elements. The senders later
        ' split each item's text at its first colon into name and value.
        Dim xmlDoc As New XmlDocument()
        Dim nodelist As XmlNodeList
        Dim node As XmlNode
        Dim childnode As XmlNode

        Try
            xmlDoc.PreserveWhitespace = False
            xmlDoc.XmlResolver = Nothing
            xmlDoc.Load(strFilename)

            nodelist = xmlDoc.SelectNodes("/Http")
            If nodelist Is Nothing Then
                MessageBox.Show("環境ファイル（" & My.Settings.HTTPHEADERS & "）の内容が正しくありません！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                Exit Sub
            End If

            For Each node In nodelist
                For Each childnode In node
                    Select Case childnode.Name
                        Case "Header"
                            lstHeaders.Items.Add(childnode.InnerText)
                    End Select
                Next
            Next
            xmlDoc = Nothing
            My.Application.DoEvents()

        Catch ex As XmlException
            MessageBox.Show("環境ファイル（" & My.Settings.HTTPHEADERS & "）のロードに失敗しました！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Catch ex As System.Exception
            MessageBox.Show("環境ファイル（" & My.Settings.HTTPHEADERS & "）のロードに失敗しました！" & vbCrLf & ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)

        End Try

    End Sub

    ''' <summary>
    ''' End stops the program at once, without the usual form closing events.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        End
    End Sub

    Private Sub HelpTopicsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HelpTopicsToolStripMenuItem.Click
        ' Opens the compiled help file that is named after the application title and sits in the
        ' executable's directory.
        Help.ShowHelp(New Control, My.Application.Info.DirectoryPath & "\" & My.Application.Info.Title & ".chm")
    End Sub

    Private Sub HelpVersionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpVersionToolStripMenuItem.Click
        frmAbout.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shows the normal arrow over Stop while the wait cursor is set, so the button looks
    ''' clickable.
    ''' </summary>
    Private Sub btnStop_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStop.MouseHover
        Cursor.Current = Cursors.Default
    End Sub

    Private Sub tspBrowser_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tspBrowser.Click
        frmBrowser.ShowDialog()
    End Sub

    ''' <summary>
    ''' Shared by the Start menu item and the Start button. It validates the URL, method and header
    ''' lines, builds the POST body, resets the stopwatch and dispatches by mode.
    ''' </summary>
    Private Sub StartToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartToolStripMenuItem.Click

        'リクエスト開始
        Dim strUrl As String = ""

        ' The URL is trimmed before use. A box of only spaces passes this check; the senders then
        ' throw when they build the Uri from the trimmed text, and their general Catch reports it.
        If txtUrl.Text = "" Then
            MessageBox.Show("URLを指定してください！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            txtUrl.Focus()
            Exit Sub
        Else
            strUrl = Trim(txtUrl.Text)
        End If

        Dim strMethod As String = ""
        If cmbMethod.Text = "" Then
            MessageBox.Show("メソッドを指定してください！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            cmbMethod.Focus()
            Exit Sub
        Else
            strMethod = cmbMethod.Text
        End If

        If Trim(txtHeaders.Text) <> "" Then
            Dim strHeaders() As String = Split(Trim(txtHeaders.Text), vbCrLf)
            If IsArray(strHeaders) Then
                For i As Integer = 0 To UBound(strHeaders)
                    '書式チェック
                    If InStr(strHeaders(i), ":") = 0 Then
                        MessageBox.Show("Headerの書式が正しくありません！", My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                        txtHeaders.Focus()
                        Exit Sub
                    End If
                Next
            End If
        End If

        blnProcess = True
        txtResponse.Text = ""

        Dim strPostData As String = ""
        ' The body is built only for POST, just as the grid is visible only for POST.
        If cmbMethod.Text = "POST" Then
            strPostData = BuildPostData()
        End If

        ' Reset comes before Start so the elapsed time covers only this request.
        swt.Reset()
        tsStatusMessage.Text = Now & " Started!"
        swt.Start()

        If strMode = "SYNC" Then
            '同期処理
            HttpRequestSync(strUrl, strMethod, strPostData)
        ElseIf strMode = "ASYNC" Then
            '非同期処理
            HttpRequestAsync(strUrl, strMethod, strPostData)
        End If

    End Sub

    ''' <summary>
    ''' Cancelling makes the pending asynchronous operation finish with Cancelled set. Its
    ''' completion handler then reports the cancellation and restores the screen.
    ''' </summary>
    Private Sub StopToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopToolStripMenuItem.Click
        '設定されたリクエストを強制終了
        blnProcess = False
        wc.CancelAsync()
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' The button and the menu item share one handler, so both paths validate the same way.
        StartToolStripMenuItem_Click(sender, e)
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        StopToolStripMenuItem_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Like the other edit handlers below, this only marks the configuration as changed.
    ''' </summary>
    Private Sub txtUrl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtUrl.TextChanged
        blnModified = True
    End Sub

    Private Sub cmbMethod_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbMethod.SelectedIndexChanged
        blnModified = True
        ' The POST data grid and its label are shown only for POST, the one method for which
        ' BuildPostData is called.
        If cmbMethod.SelectedItem = "POST" Then
            lblData.Visible = True
            dgvData.Visible = True
        Else
            lblData.Visible = False
            dgvData.Visible = False
        End If

    End Sub

    Private Sub lstHeaders_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstHeaders.SelectedIndexChanged
        blnModified = True
    End Sub

    Private Sub txtHeaders_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtHeaders.TextChanged
        blnModified = True
    End Sub

    Private Sub dgvData_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvData.CellValueChanged
        blnModified = True
    End Sub

End Class
