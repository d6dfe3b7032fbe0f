' Stand-in for the sync service that CloudSyncCli posts to, which can't be had here. It listens on
' 127.0.0.1 and keeps, per e-mail, a generation, a revision counter and the encrypted records by uid as
' it receives them; it never sees plain text. "register" always refuses: the activation code is a
' licence check, so this stand-in issues no session. Sessions stand for devices registered earlier and
' are given by AddSession (a test's own call) or by --session at the start.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.Json.Nodes

Public NotInheritable Class SyncServer
    Implements IDisposable

    Private NotInheritable Class StoredRecord
        Public Property Version As Long
        Public Property Revision As Long
        Public Property Deleted As Boolean
        Public Property Nonce As String = ""
        Public Property Tag As String = ""
        Public Property Ciphertext As String = ""
        Public Property Hmac As String = ""
    End Class

    Private NotInheritable Class Account
        Public Property Generation As Long = 1
        Public Property Revision As Long
        Public Property Records As New Dictionary(Of String, StoredRecord)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private ReadOnly listener As New HttpListener()
    Private ReadOnly accounts As New Dictionary(Of String, Account)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly sessions As New Dictionary(Of String, String)(StringComparer.Ordinal)

    Public Sub New(port As Integer)
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Task.Run(AddressOf ServeAsync)
    End Sub

    ''' <summary>
    ''' Gives a session token to a device of that e-mail, as a registration on the real service would.
    ''' </summary>
    Public Sub AddSession(email As String, token As String)
        SyncLock accounts
            sessions(token) = email.Trim().ToLowerInvariant()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    Private Async Function ServeAsync() As Task
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await listener.GetContextAsync()
            Catch
                Return
            End Try
            Dim status As Integer = 200
            Dim reply As JsonObject
            Try
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    Dim body = JsonNode.Parse(Await reader.ReadToEndAsync()).AsObject()
                    SyncLock accounts
                        reply = Answer(body, status)
                    End SyncLock
                End Using
            Catch
                status = 400
                reply = Refuse("Requisição inválida.")
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(reply.ToJsonString())
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            Await context.Response.OutputStream.WriteAsync(bytes)
            context.Response.Close()
        End While
    End Function

    Private Function Answer(body As JsonObject, ByRef status As Integer) As JsonObject
        Dim action = Text(body, "action")
        Dim email = Text(body, "email").Trim().ToLowerInvariant()
        If action = "register" Then
            status = 403
            Return Refuse("Código de ativação não aceito.")
        End If
        Dim owner As String = Nothing
        If Not sessions.TryGetValue(Text(body, "token"), owner) OrElse owner <> email Then
            status = 401
            Return Refuse("Sessão inválida.")
        End If
        Dim account As Account = Nothing
        If Not accounts.TryGetValue(email, account) Then
            account = New Account()
            accounts(email) = account
        End If
        Select Case action
            Case "pull"
                Return Pull(account, body)
            Case "push"
                Return Push(account, body)
            Case "clear"
                account.Records.Clear()
                account.Generation += 1
                account.Revision = 0
                Return New JsonObject From {{"ok", True}, {"generation", account.Generation}}
            Case Else
                status = 400
                Return Refuse("Ação desconhecida.")
        End Select
    End Function

    ''' <summary>
    ''' The records changed after the client's revision, or all of them when its generation is not the
    ''' current one; then a client that had synced before (generation not 0) must reset.
    ''' </summary>
    Private Shared Function Pull(account As Account, body As JsonObject) As JsonObject
        Dim generation = Number(body, "generation")
        Dim current = generation = account.Generation
        Dim records As New JsonArray()
        For Each entry In account.Records
            If current AndAlso entry.Value.Revision <= Number(body, "revision") Then Continue For
            records.Add(New JsonObject From {
                {"uid", entry.Key},
                {"version", entry.Value.Version},
                {"deleted", entry.Value.Deleted},
                {"nonce", entry.Value.Nonce},
                {"tag", entry.Value.Tag},
                {"ciphertext", entry.Value.Ciphertext},
                {"hmac", entry.Value.Hmac}
            })
        Next
        Return New JsonObject From {
            {"ok", True},
            {"generation", account.Generation},
            {"revision", account.Revision},
            {"reset", Not current AndAlso generation <> 0},
            {"records", records}
        }
    End Function

    ''' <summary>
    ''' A change is accepted when its base version is the stored one; the others come back as conflicts
    ''' with the stored version.
    ''' </summary>
    Private Shared Function Push(account As Account, body As JsonObject) As JsonObject
        If Number(body, "generation") <> account.Generation Then
            Return New JsonObject From {
                {"ok", True},
                {"generation_mismatch", True},
                {"generation", account.Generation},
                {"revision", account.Revision}
            }
        End If
        Dim accepted As New JsonArray()
        Dim conflicts As New JsonArray()
        For Each node In body("changes").AsArray()
            Dim change = node.AsObject()
            Dim uid = Text(change, "uid")
            Dim stored As StoredRecord = Nothing
            Dim version = If(account.Records.TryGetValue(uid, stored), stored.Version, 0)
            If Number(change, "base_version") <> version Then
                conflicts.Add(New JsonObject From {{"uid", uid}, {"version", version}})
                Continue For
            End If
            account.Revision += 1
            account.Records(uid) = New StoredRecord With {
                .Version = version + 1,
                .Revision = account.Revision,
                .Deleted = change("deleted").GetValue(Of Boolean)(),
                .Nonce = Text(change, "nonce"),
                .Tag = Text(change, "tag"),
                .Ciphertext = Text(change, "ciphertext"),
                .Hmac = Text(change, "hmac")
            }
            accepted.Add(New JsonObject From {{"uid", uid}, {"version", version + 1}})
        Next
        Return New JsonObject From {
            {"ok", True},
            {"accepted", accepted},
            {"conflicts", conflicts},
            {"revision", account.Revision}
        }
    End Function

    Private Shared Function Refuse(message As String) As JsonObject
        Return New JsonObject From {{"ok", False}, {"error", message}}
    End Function

    Private Shared Function Text(item As JsonObject, name As String) As String
        Return If(item(name)?.GetValue(Of String)(), "")
    End Function

    Private Shared Function Number(item As JsonObject, name As String) As Long
        Return If(item(name)?.GetValue(Of Long)(), 0)
    End Function

End Class

Module Program

    ''' <summary>
    ''' SyncServer --port 8787 [--session e-mail token]...: serves until the process is ended.
    ''' </summary>
    Sub Main(args As String())
        Dim port = 8787
        Dim sessions As New List(Of String())
        For index = 0 To args.Length - 1
            If args(index) = "--port" Then port = Integer.Parse(args(index + 1))
            If args(index) = "--session" Then sessions.Add({args(index + 1), args(index + 2)})
        Next
        Dim server As New SyncServer(port)
        For Each session In sessions
            server.AddSession(session(0), session(1))
        Next
        Console.WriteLine("Sync service stand-in on http://127.0.0.1:" & port & "/")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
