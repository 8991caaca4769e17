' Test helpers: one UI thread for the tests' windows, a local HTTP peer on 127.0.0.1, and a pump that
' closes the message boxes and dialogs a step opens and keeps their text.
Imports System.Collections.Concurrent
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module UI

    ' One thread for every test's window, with the synchronization context that Application.Run
    ' would install, so that async completions come back to it.
    Private ReadOnly work As New BlockingCollection(Of Action)
    Private ReadOnly uiThread As Thread = StartUIThread()

    Private Function StartUIThread() As Thread
        Dim t As New Thread(Sub()
                                SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
                                For Each a In work.GetConsumingEnumerable()
                                    a()
                                Next
                            End Sub)
        t.IsBackground = True
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Return t
    End Function

    ' Runs the body on the UI thread and closes the forms that it leaves open.
    Sub Run(body As Action)
        Dim err As Exception = Nothing
        Using finished As New ManualResetEventSlim
            work.Add(Sub()
                         Try
                             body()
                         Catch ex As Exception
                             err = ex
                         Finally
                             For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                 f.Close()
                             Next
                             finished.Set()
                         End Try
                     End Sub)
            finished.Wait()
        End Using
        If err IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(err).Throw()
    End Sub

    ' Sets the mode and the files as RESTRun.exe.config would, and shows the main window.
    Function Open(mode As String, Optional methods As String = "HttpMethods.xml", Optional headers As String = "HttpHeaders.xml") As RESTRun.frmMain
        RESTRun.My.MySettings.Default("HTTPMODE") = mode
        RESTRun.My.MySettings.Default("HTTPMETHODS") = methods
        RESTRun.My.MySettings.Default("HTTPHEADERS") = headers
        Dim f = RESTRun.My.MyProject.Forms.frmMain
        f.Show()
        Return f
    End Function

    ' Does the step, then pumps messages until done() holds (10 s at most). Every other form
    ' that opens meanwhile is closed by its accept button, and its texts are returned.
    Function Dialogs(stepAction As Action, Optional done As Func(Of Boolean) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Dim tm As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler tm.Tick, Sub()
                                For Each f In Application.OpenForms.Cast(Of Form)().Except(before).Where(Function(o) Not TypeOf o Is RESTRun.frmMain).ToList()
                                    Dim box = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                                    before.Add(f)
                                    texts.Add(String.Join(vbLf, {f.Text, If(box Is Nothing, "", CStr(box.GetValue(f)))}.Concat(f.Controls.Cast(Of Control)().Select(Function(c) c.Text))))
                                    If f.AcceptButton Is Nothing Then f.Close() Else f.AcceptButton.PerformClick()
                                Next
                            End Sub
        tm.Start()
        stepAction()
        Dim sw = Stopwatch.StartNew()
        Do While done IsNot Nothing AndAlso Not done() AndAlso sw.ElapsedMilliseconds < 10000
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
        tm.Stop()
        Return texts
    End Function

End Module

' An HTTP peer on 127.0.0.1 that keeps each request and answers through the test's handler.
Friend Class Peer
    Implements IDisposable

    Public Class Request
        Public Method As String
        Public Headers As Specialized.NameValueCollection
        Public Body As String
    End Class

    Private ReadOnly listener As New HttpListener
    Public ReadOnly Url As String
    Public ReadOnly Received As New ConcurrentQueue(Of Request)
    Public ReadOnly Released As New ManualResetEvent(False)

    Private ReadOnly answer As Action(Of HttpListenerContext)

    Sub New(answer As Action(Of HttpListenerContext))
        Me.answer = answer
        Url = "http://127.0.0.1:" & FreePort() & "/"
        listener.Prefixes.Add(Url)
        listener.Start()
        listener.BeginGetContext(AddressOf Accept, Nothing)
    End Sub

    Private Sub Accept(ar As IAsyncResult)
        Try
            Dim ctx = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf Accept, Nothing)
            Dim body = New IO.StreamReader(ctx.Request.InputStream, Encoding.ASCII).ReadToEnd()
            Received.Enqueue(New Request With {.Method = ctx.Request.HttpMethod, .Headers = ctx.Request.Headers, .Body = body})
            answer(ctx)
        Catch
        End Try
    End Sub

    Shared Function FreePort() As Integer
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Shared Sub Reply(ctx As HttpListenerContext, status As Integer, contentType As String, body As Byte())
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = contentType
        ctx.Response.OutputStream.Write(body, 0, body.Length)
        ctx.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Released.Set()
        listener.Close()
    End Sub

End Class
