' Stand-in for the Microsoft.Web.WebView2.Core types that FrmMain uses (the real runtime is Windows
' only). CoreWebView2 runs Debian's chromium headless with a fresh profile and speaks the DevTools
' protocol to its page over a WebSocket. Every request to the navigated site is answered from the chat
' page stand-in (the ChatPage folder beside this library) through the Fetch domain, so no network is used.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Namespace Microsoft.Web.WebView2.Core

    ''' <summary>
    ''' Has no members, unlike the WebView2 class, which lets a browser executable folder, a user
    ''' data folder and a language be set before the core starts; this stub always starts chromium
    ''' with a new temporary profile.
    ''' </summary>
    Public Class CoreWebView2CreationProperties
    End Class

    ''' <summary>
    ''' These settings are only stored and nothing in this stub reads them, so changing them alters
    ''' nothing. In WebView2 they turn off context menus, DevTools, zoom and the status bar.
    ''' </summary>
    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsZoomControlEnabled As Boolean = True
        Public Property IsStatusBarEnabled As Boolean = True
    End Class

    ''' <summary>
    ''' Carries only IsSuccess, while the WebView2 class also gives WebErrorStatus and NavigationId.
    ''' </summary>
    Public Class CoreWebView2NavigationCompletedEventArgs
        Inherits EventArgs

        Public ReadOnly Property IsSuccess As Boolean

        Friend Sub New(ByVal isSuccess As Boolean)
            _IsSuccess = isSuccess
        End Sub
    End Class

    Public Class CoreWebView2

        Private ReadOnly browser As Process
        Private ReadOnly profileDir As String
        Private ReadOnly socket As New ClientWebSocket()
        Private ReadOnly uiContext As SynchronizationContext
        Private ReadOnly pending As New ConcurrentDictionary(Of Integer, TaskCompletionSource(Of JsonElement))()
        Private ReadOnly sendLock As New SemaphoreSlim(1, 1)
        Private nextId As Integer

        Public ReadOnly Property Settings As New CoreWebView2Settings()
        Public Event NavigationCompleted As EventHandler(Of CoreWebView2NavigationCompletedEventArgs)

        Private Sub New(ByVal browser As Process, ByVal profileDir As String, ByVal uiContext As SynchronizationContext)
            Me.browser = browser
            Me.profileDir = profileDir
            Me.uiContext = If(uiContext, New SynchronizationContext())
        End Sub

        Friend Shared Async Function StartAsync(ByVal uiContext As SynchronizationContext) As Task(Of CoreWebView2)
            Dim profileDir = Path.Combine(Path.GetTempPath(), "wahelper-chromium-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(profileDir)
            Dim arguments = "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run " &
                "--disable-background-networking --disable-component-update --disable-sync " &
                "--remote-debugging-port=0 --user-data-dir=""" & profileDir & """ about:blank"
            Dim browser = Process.Start(New ProcessStartInfo("chromium", arguments) With {.UseShellExecute = False})
            Dim core As New CoreWebView2(browser, profileDir, uiContext)
            Try
                Await core.ConnectAsync()
            Catch
                core.Close()
                Throw
            End Try
            Return core
        End Function

        Private Async Function ConnectAsync() As Task
            ' chromium writes the port it listens on into DevToolsActivePort once it is ready.
            Dim portFile = Path.Combine(profileDir, "DevToolsActivePort")
            Dim port As Integer
            Dim deadline = DateTime.UtcNow.AddSeconds(30)
            While Not File.Exists(portFile) OrElse Not Integer.TryParse(File.ReadAllLines(portFile).FirstOrDefault(), port)
                If browser.HasExited OrElse DateTime.UtcNow > deadline Then Throw New InvalidOperationException("chromium não iniciou.")
                Await Task.Delay(100)
            End While

            Dim targets As String
            Using client As New WebClient()
                targets = Await client.DownloadStringTaskAsync("http://127.0.0.1:" & port & "/json/list")
            End Using
            Dim pageUrl As String
            Using document = JsonDocument.Parse(targets)
                pageUrl = document.RootElement.EnumerateArray().
                    First(Function(target) target.GetProperty("type").GetString() = "page").
                    GetProperty("webSocketDebuggerUrl").GetString()
            End Using
            Await socket.ConnectAsync(New Uri(pageUrl), CancellationToken.None)
            Dim ignored = Task.Run(AddressOf ReceiveLoopAsync)
            Await SendAsync("Page.enable", "{}")
        End Function

        ''' <summary>
        ''' Returns at once without throwing. An address that is not a valid absolute URI only
        ''' raises NavigationCompleted with IsSuccess false, whereas WebView2 throws
        ''' ArgumentException from Navigate. Requests to that address's scheme, host and port are
        ''' answered from local files, never from the network.
        ''' </summary>
        Public Sub Navigate(ByVal uri As String)
            Dim ignored = NavigateAsync(uri)
        End Sub

        Private Async Function NavigateAsync(ByVal uri As String) As Task
            Try
                Dim pattern = New Uri(uri).GetLeftPart(UriPartial.Authority) & "/*"
                Await SendAsync("Fetch.enable", "{""patterns"":[{""urlPattern"":" & JsonSerializer.Serialize(pattern) & "}]}")
                Dim result = Await SendAsync("Page.navigate", "{""url"":" & JsonSerializer.Serialize(uri) & "}")
                Dim errorText As JsonElement
                ' A successful load ends with Page.loadEventFired, which raises the event.
                If result.TryGetProperty("errorText", errorText) Then RaiseNavigationCompleted(False)
            Catch
                RaiseNavigationCompleted(False)
            End Try
        End Function

        ''' <summary>
        ''' Returns the JSON of the script's value, and "null" for undefined or a script that throws.
        ''' </summary>
        Public Async Function ExecuteScriptAsync(ByVal javaScript As String) As Task(Of String)
            Dim parameters = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                {"expression", javaScript},
                {"returnByValue", True}
            })
            Dim result = Await SendAsync("Runtime.evaluate", parameters)
            Dim value As JsonElement
            If result.TryGetProperty("exceptionDetails", value) OrElse
                Not result.GetProperty("result").TryGetProperty("value", value) Then Return "null"
            Return value.GetRawText()
        End Function

        Public Async Function CallDevToolsProtocolMethodAsync(ByVal methodName As String, ByVal parametersAsJson As String) As Task(Of String)
            Return (Await SendAsync(methodName, parametersAsJson)).GetRawText()
        End Function

        Private Async Function SendAsync(ByVal method As String, ByVal parameters As String) As Task(Of JsonElement)
            Dim id = Interlocked.Increment(nextId)
            Dim reply As New TaskCompletionSource(Of JsonElement)(TaskCreationOptions.RunContinuationsAsynchronously)
            pending(id) = reply
            Dim message = "{""id"":" & id & ",""method"":" & JsonSerializer.Serialize(method) & ",""params"":" & parameters & "}"
            Await sendLock.WaitAsync()
            Try
                Await socket.SendAsync(New ArraySegment(Of Byte)(Encoding.UTF8.GetBytes(message)), WebSocketMessageType.Text, True, CancellationToken.None)
            Finally
                sendLock.Release()
            End Try
            Dim answer = Await reply.Task
            Dim failure As JsonElement
            If answer.TryGetProperty("error", failure) Then Throw New InvalidOperationException(failure.GetRawText())
            Return answer.GetProperty("result")
        End Function

        Private Async Function ReceiveLoopAsync() As Task
            Dim buffer(65535) As Byte
            Using message As New MemoryStream()
                Try
                    While socket.State = WebSocketState.Open
                        Dim part = Await socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None)
                        If part.MessageType = WebSocketMessageType.Close Then Exit While
                        message.Write(buffer, 0, part.Count)
                        If Not part.EndOfMessage Then Continue While
                        Using document = JsonDocument.Parse(message.ToArray())
                            Dispatch(document.RootElement.Clone())
                        End Using
                        message.SetLength(0)
                    End While
                Catch
                End Try
            End Using
            For Each waiting In pending.Values
                waiting.TrySetException(New InvalidOperationException("chromium encerrou."))
            Next
        End Function

        Private Sub Dispatch(ByVal message As JsonElement)
            Dim id As JsonElement
            Dim reply As TaskCompletionSource(Of JsonElement) = Nothing
            If message.TryGetProperty("id", id) Then
                If pending.TryRemove(id.GetInt32(), reply) Then reply.TrySetResult(message)
                Return
            End If
            Select Case message.GetProperty("method").GetString()
                Case "Page.loadEventFired"
                    RaiseNavigationCompleted(True)
                Case "Fetch.requestPaused"
                    Dim ignored = FulfillAsync(message.GetProperty("params"))
            End Select
        End Sub

        ''' <summary>
        ''' Answers a request to the site with the chat page file of the same name ("/" is index.html).
        ''' chats.json comes from the file that WAHELPER_CHATS names, when set.
        ''' </summary>
        Private Async Function FulfillAsync(ByVal request As JsonElement) As Task
            Dim name = Path.GetFileName(New Uri(request.GetProperty("request").GetProperty("url").GetString()).AbsolutePath)
            If name = "" Then name = "index.html"
            Dim pageDir = Path.Combine(Path.GetDirectoryName(GetType(CoreWebView2).Assembly.Location), "ChatPage")
            Dim file = Path.Combine(pageDir, name)
            Dim chats = Environment.GetEnvironmentVariable("WAHELPER_CHATS")
            If name = "chats.json" AndAlso Not String.IsNullOrEmpty(chats) Then file = chats
            Dim found = IO.File.Exists(file)
            Dim parameters = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
                {"requestId", request.GetProperty("requestId").GetString()},
                {"responseCode", If(found, 200, 404)},
                {"responseHeaders", {New Dictionary(Of String, String) From {
                    {"name", "Content-Type"},
                    {"value", If(name.EndsWith(".json"), "application/json", "text/html; charset=utf-8")}}}},
                {"body", Convert.ToBase64String(If(found, IO.File.ReadAllBytes(file), New Byte() {}))}
            })
            Try
                Await SendAsync("Fetch.fulfillRequest", parameters)
            Catch
            End Try
        End Function

        Private Sub RaiseNavigationCompleted(ByVal isSuccess As Boolean)
            uiContext.Post(Sub(state) RaiseEvent NavigationCompleted(Me, New CoreWebView2NavigationCompletedEventArgs(isSuccess)), Nothing)
        End Sub

        Friend Sub Close()
            Try
                If Not browser.HasExited Then browser.Kill()
                browser.WaitForExit(5000)
                Directory.Delete(profileDir, True)
            Catch
            End Try
        End Sub

    End Class

End Namespace
