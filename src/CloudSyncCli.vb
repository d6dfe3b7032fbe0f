Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Threading
Imports System.Threading.Tasks

Partial Public NotInheritable Class CloudSyncCli

    ''' <summary>
    ''' First line of both the request file read by ReadRequest and the response file written by
    ''' Run; ReadRequest rejects a request whose first line differs from it by even one character.
    ''' </summary>
    Private Const ProtocolHeader As String = "IXNOTRO_SYNC_1"
    Private Const DefaultEndpoint As String = "https://sync.example/sync/fichas.php"
    ''' <summary>
    ''' Upper bound on changes per push request; RunSyncAsync slices its pending list into batches
    ''' of this size.
    ''' </summary>
    Private Const MaxRecordsPerRequest As Integer = 500
    ''' <summary>
    ''' Windows-1252 with replacement fallbacks, used by HexEncode and HexDecode so every text field
    ''' crosses the file protocol as hex of single-byte code page values.
    ''' </summary>
    Private Shared ReadOnly LegacyEncoding As Encoding = CreateLegacyEncoding()
    ''' <summary>
    ''' Single shared client reused for every request in the process, created once when the type is
    ''' first used.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = CreateHttpClient()

    ''' <summary>
    ''' Private so the class cannot be instantiated; every member is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when the first argument is the sync flag (any letter case) and at least two more
    ''' arguments follow, which Run takes as the request path and the response path.
    ''' </summary>
    Public Shared Function IsCloudCommand(args As ReadOnlyCollection(Of String)) As Boolean
        Return args IsNot Nothing AndAlso args.Count >= 3 AndAlso String.Equals(args(0), "--cloud-sync", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns -1 when the arguments are not a sync command, 0 when the action finished and the
    ''' response was written, and 1 on any failure. Request, state and token files are all resolved
    ''' from the request file's folder, and every outcome, success or error, is reported through the
    ''' response file rather than the console.
    ''' </summary>
    Public Shared Function Run(args As ReadOnlyCollection(Of String)) As Integer
        If Not IsCloudCommand(args) Then Return -1

        ' Both paths are made absolute so the folder used for the state and token files does not
        ' depend on the current directory.
        Dim requestPath As String = Path.GetFullPath(args(1))
        Dim responsePath As String = Path.GetFullPath(args(2))
        ' The response always starts with the protocol header; status, message and record lines
        ' are appended after it.
        Dim responseLines As New List(Of String) From {ProtocolHeader}

        Try
            Dim request As SyncRequest = ReadRequest(requestPath)
            ' The state and token files sit beside the request file, so each sync folder keeps its
            ' own cursor, record hashes and device token.
            Dim stateDir As String = Path.GetDirectoryName(requestPath)
            If String.IsNullOrWhiteSpace(stateDir) Then Throw New InvalidOperationException("Pasta de sincronização inválida.")
            Dim statePath As String = Path.Combine(stateDir, "nuvem-estado.json")
            Dim tokenPath As String = Path.Combine(stateDir, "nuvem-token.dat")
            Dim state As SyncState = LoadState(statePath)

            ' ReadRequest only admits SYNC or CLEAR, so the Else branch runs only for SYNC.
            If String.Equals(request.Action, "CLEAR", StringComparison.OrdinalIgnoreCase) Then
                RunClearAsync(request, state, statePath, tokenPath).GetAwaiter().GetResult()
                responseLines.Add("STATUS|OK")
                responseLines.Add("MESSAGE|" & HexEncode("Dados da nuvem removidos. As fichas locais foram preservadas."))
            Else
                Dim result As SyncRunResult = RunSyncAsync(request, state, statePath, tokenPath).GetAwaiter().GetResult()
                responseLines.Add("STATUS|OK")
                responseLines.Add("MESSAGE|" & HexEncode(result.Message))
                ' Each remote change applied during the pull becomes a response line: D carries
                ' only the hex phone, U carries all seven hex fields in SerializeRecordLine order.
                For Each item As LocalChange In result.LocalChanges
                    If item.Deleted Then
                        responseLines.Add("D|" & HexEncode(item.Record.Phone))
                    Else
                        responseLines.Add(SerializeRecordLine("U", item.Record))
                    End If
                Next
            End If

            WriteResponse(responsePath, responseLines)
            Return 0
        Catch ex As Exception
            responseLines.Add("STATUS|ERROR")
            responseLines.Add("MESSAGE|" & HexEncode(CleanError(ex.Message)))
            Try
                WriteResponse(responsePath, responseLines)
            Catch
            End Try
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Parsed content of the request file; Records is keyed by the stable record uid, so two lines
    ''' with the same normalized phone and email collapse into the last one read.
    ''' </summary>
    Private NotInheritable Class SyncRequest
        Public Property Action As String = ""
        Public Property Email As String = ""
        Public Property Machine As String = ""
        Public Property ActivationCode As String = ""
        ''' <summary>
        ''' Case-insensitive keys match the lowercase GUID strings from CreateStableUuid and the
        ''' case-insensitive dictionaries in SyncState.
        ''' </summary>
        Public Property Records As New Dictionary(Of String, LocalRecord)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' Its JSON serialization is both the encrypted payload and the input of the content HMAC, so
    ''' adding, removing or renaming a property changes every hash and makes every stored record
    ''' look modified.
    ''' </summary>
    Public NotInheritable Class LocalRecord
        Public Property Phone As String = ""
        Public Property Name As String = ""
        Public Property Email As String = ""
        Public Property ContactInfo As String = ""
        Public Property PaymentInfo As String = ""
        Public Property Notes As String = ""
        Public Property Observation As String = ""
    End Class

    ''' <summary>
    ''' Persisted sync cursor: Generation and Revision are sent on each pull, and Records holds the
    ''' last synced hash and server version per uid.
    ''' </summary>
    Private NotInheritable Class SyncState
        Public Property Generation As Long
        Public Property Revision As Long
        Public Property Records As New Dictionary(Of String, RecordState)(StringComparer.OrdinalIgnoreCase)
    End Class

    ''' <summary>
    ''' Hash is the base64 HMAC of the record as last synced, empty for deletions; Version is the
    ''' server version used as base_version on the next push.
    ''' </summary>
    Private NotInheritable Class RecordState
        Public Property Phone As String = ""
        Public Property Hash As String = ""
        Public Property Version As Long
        Public Property Deleted As Boolean
    End Class

    ''' <summary>
    ''' Two independent 32-byte keys from DeriveKeys: one for AES-GCM, one for the content HMAC.
    ''' </summary>
    Private NotInheritable Class CryptoKeys
        Public Property EncryptionKey As Byte()
        Public Property HashKey As Byte()
    End Class

    ''' <summary>
    ''' One outgoing upsert or deletion. PrepareConflictRetry overwrites BaseVersion in place with
    ''' the server's version before the resend.
    ''' </summary>
    Private NotInheritable Class PendingChange
        Public Property Uid As String = ""
        Public Property Record As LocalRecord
        Public Property ContentHash As String = ""
        ''' <summary>
        ''' Zero when the record has no stored state, which marks it as new to the server.
        ''' </summary>
        Public Property BaseVersion As Long
        Public Property Deleted As Boolean
    End Class

    ''' <summary>
    ''' Decrypted pull entry; ContentHash is the sender's HMAC re-encoded to base64, comparable with
    ''' ComputeContentHash output.
    ''' </summary>
    Private NotInheritable Class RemoteRecord
        Public Property Uid As String = ""
        Public Property Version As Long
        Public Property Deleted As Boolean
        Public Property ContentHash As String = ""
        Public Property Record As LocalRecord
    End Class

    ''' <summary>
    ''' A remote change that Run turns into a U or D response line.
    ''' </summary>
    Private NotInheritable Class LocalChange
        Public Property Record As LocalRecord
        Public Property Deleted As Boolean
    End Class

    ''' <summary>
    ''' Result of a sync run: the user-facing message plus the remote changes applied locally.
    ''' </summary>
    Private NotInheritable Class SyncRunResult
        Public Property Message As String = ""
        Public Property LocalChanges As New List(Of LocalChange)
    End Class

    ''' <summary>
    ''' Clears the server copy for this email, then rebaselines the local state: new generation from
    ''' the server, revision 0, and every current local record stored at version 0 with its hash, so
    ''' the next sync pushes nothing unchanged and local records are kept.
    ''' </summary>
    Private Shared Async Function RunClearAsync(request As SyncRequest,
                                                state As SyncState,
                                                statePath As String,
                                                tokenPath As String) As Task
        Dim cryptoKeys As CryptoKeys = DeriveKeys(request.Email)
        ' The device uid is derived from email and machine name, so the same machine gets the same
        ' uid on every run without storing it.
        Dim deviceUid As String = CreateStableUuid("device|" & request.Email & "|" & request.Machine)
        Dim token As String = Await EnsureTokenAsync(request, deviceUid, tokenPath)
        Dim body As New JsonObject From {
            {"action", "clear"},
            {"email", request.Email},
            {"device_uid", deviceUid},
            {"token", token}
        }

        ' A 401 from the first post triggers one re-registration and one resend; a second 401 at
        ' the resend is not caught here and ends the run.
        Dim response As JsonObject = Nothing
        Dim authRetry As Boolean = False
        Try
            response = Await PostJsonAsync(body)
        Catch ex As UnauthorizedAccessException
            authRetry = True
        End Try
        If authRetry Then
            DeleteToken(tokenPath)
            token = Await RegisterAsync(request, deviceUid, tokenPath)
            body("token") = token
            response = Await PostJsonAsync(body)
        End If
        If response Is Nothing Then Throw New InvalidOperationException("Resposta inválida ao limpar a nuvem.")

        ' ReadLong returns 0 when the field is missing, so a response without generation resets
        ' the stored generation to 0.
        state.Generation = ReadLong(response, "generation")
        state.Revision = 0
        state.Records = New Dictionary(Of String, RecordState)(StringComparer.OrdinalIgnoreCase)
        For Each entry As KeyValuePair(Of String, LocalRecord) In request.Records
            state.Records(entry.Key) = New RecordState With {
                .Phone = entry.Value.Phone,
                .Hash = ComputeContentHash(entry.Value, cryptoKeys),
                .Version = 0,
                .Deleted = False
            }
        Next
        SaveState(statePath, state)
    End Function

    ''' <summary>
    ''' Asks for changes after the stored generation and revision. A re-registered token is saved to
    ''' the token file but not returned, which is why RunSyncAsync reads the token file again after
    ''' this call.
    ''' </summary>
    Private Shared Async Function PullAsync(request As SyncRequest,
                                            deviceUid As String,
                                            token As String,
                                            state As SyncState,
                                            tokenPath As String) As Task(Of JsonObject)
        Dim attempt As Integer = 0
        ' The loop runs at most twice: the filter catches a 401 only when attempt is 0, so a 401
        ' on the second attempt, or any other exception, leaves the method directly.
        While True
            Dim authRetry As Boolean = False
            Try
                Dim body As New JsonObject From {
                    {"action", "pull"},
                    {"email", request.Email},
                    {"device_uid", deviceUid},
                    {"token", token},
                    {"generation", state.Generation},
                    {"revision", state.Revision}
                }
                Return Await PostJsonAsync(body)
            Catch ex As UnauthorizedAccessException When attempt = 0
                authRetry = True
            End Try
            ' RegisterAsync runs outside the Try, so its own UnauthorizedAccessException, such as
            ' a missing activation code, propagates to the caller.
            If authRetry Then
                DeleteToken(tokenPath)
                token = Await RegisterAsync(request, deviceUid, tokenPath)
            End If
            attempt += 1
            If attempt > 1 Then Throw New UnauthorizedAccessException("Não foi possível autenticar a sincronização.")
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Same single-retry pattern as PullAsync. The changes are encrypted inside the loop, so a
    ''' retry re-encrypts them with fresh nonces.
    ''' </summary>
    Private Shared Async Function PushAsync(request As SyncRequest,
                                            deviceUid As String,
                                            token As String,
                                            generation As Long,
                                            changes As List(Of PendingChange),
                                            keys As CryptoKeys,
                                            tokenPath As String) As Task(Of JsonObject)
        Dim attempt As Integer = 0
        While True
            Dim authRetry As Boolean = False
            Try
                ' Each change is encrypted separately with its uid as associated data, so the
                ' server can store and return records individually.
                Dim encryptedArray As New JsonArray
                For Each item As PendingChange In changes
                    encryptedArray.Add(EncryptChange(item, keys))
                Next
                Dim body As New JsonObject From {
                    {"action", "push"},
                    {"email", request.Email},
                    {"device_uid", deviceUid},
                    {"token", token},
                    {"generation", generation},
                    {"changes", encryptedArray}
                }
                Return Await PostJsonAsync(body)
            Catch ex As UnauthorizedAccessException When attempt = 0
                authRetry = True
            End Try
            If authRetry Then
                DeleteToken(tokenPath)
                token = Await RegisterAsync(request, deviceUid, tokenPath)
            End If
            attempt += 1
            If attempt > 1 Then Throw New UnauthorizedAccessException("Não foi possível autenticar a sincronização.")
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Stores the server-assigned version for every accepted uid that belongs to this batch;
    ''' unknown uids in the response are ignored, and a deletion is stored with an empty hash and
    ''' Deleted set.
    ''' </summary>
    Private Shared Sub ApplyAccepted(response As JsonObject,
                                     changes As List(Of PendingChange),
                                     state As SyncState)
        ' ToDictionary throws on duplicate uids; batches never contain duplicates because upserts
        ' come from updatedLocal keys and deletions only from uids absent from it.
        Dim pending As Dictionary(Of String, PendingChange) = changes.ToDictionary(Function(item) item.Uid, StringComparer.OrdinalIgnoreCase)
        Dim accepted As JsonArray = TryCast(response("accepted"), JsonArray)
        If accepted IsNot Nothing Then
            For Each result As JsonNode In accepted
                Dim item As JsonObject = TryCast(result, JsonObject)
                If item Is Nothing Then Continue For
                Dim uid As String = ReadString(item, "uid")
                Dim change As PendingChange = Nothing
                If pending.TryGetValue(uid, change) Then
                    state.Records(uid) = New RecordState With {
                        .Phone = change.Record.Phone,
                        .Hash = If(change.Deleted, "", change.ContentHash),
                        .Version = ReadLong(item, "version"),
                        .Deleted = change.Deleted
                    }
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns the batch changes the server reported as conflicts, with BaseVersion set to the
    ''' server's current version so the resend is based on it. The local content is resent
    ''' unchanged, so the local copy is what the resend submits.
    ''' </summary>
    Private Shared Function PrepareConflictRetry(response As JsonObject,
                                                 changes As List(Of PendingChange)) As List(Of PendingChange)
        Dim pending As Dictionary(Of String, PendingChange) = changes.ToDictionary(Function(item) item.Uid, StringComparer.OrdinalIgnoreCase)
        Dim retry As New List(Of PendingChange)
        Dim conflicts As JsonArray = TryCast(response("conflicts"), JsonArray)
        If conflicts Is Nothing Then Return retry
        For Each conflict As JsonNode In conflicts
            Dim item As JsonObject = TryCast(conflict, JsonObject)
            If item Is Nothing Then Continue For
            Dim uid As String = ReadString(item, "uid")
            Dim change As PendingChange = Nothing
            If pending.TryGetValue(uid, change) Then
                change.BaseVersion = ReadLong(item, "version")
                retry.Add(change)
            End If
        Next
        Return retry
    End Function

    ''' <summary>
    ''' AES-GCM with a random 12-byte nonce and 16-byte tag; ciphertext length equals plaintext
    ''' length. The HMAC of the plaintext goes alongside so other devices and the local state can
    ''' compare content without decrypting.
    ''' </summary>
    Private Shared Function EncryptChange(change As PendingChange, keys As CryptoKeys) As JsonObject
        Dim plaintext As Byte() = SerializePlaintext(change.Record)
        Dim nonce As Byte() = New Byte(11) {}
        RandomNumberGenerator.Fill(nonce)
        Dim cipher As Byte() = New Byte(plaintext.Length - 1) {}
        Dim tag As Byte() = New Byte(15) {}
        ' Using the uid as associated data binds each ciphertext to its record: decrypting it
        ' under another uid fails the tag check.
        Dim aad As Byte() = Encoding.ASCII.GetBytes(change.Uid)
        Using gcm As New AesGcm(keys.EncryptionKey, 16)
            gcm.Encrypt(nonce, plaintext, cipher, tag, aad)
        End Using
        Dim mac As Byte()
        ' The same key and serialization as ComputeContentHash, so the hmac sent here equals the
        ' hash stored in RecordState for the same content.
        Using hmac As New HMACSHA256(keys.HashKey)
            mac = hmac.ComputeHash(plaintext)
        End Using
        Return New JsonObject From {
            {"uid", change.Uid},
            {"base_version", change.BaseVersion},
            {"crypto_version", 1},
            {"nonce", Convert.ToBase64String(nonce)},
            {"tag", Convert.ToBase64String(tag)},
            {"ciphertext", Convert.ToBase64String(cipher)},
            {"hmac", Convert.ToBase64String(mac)},
            {"deleted", change.Deleted}
        }
    End Function

    ''' <summary>
    ''' Base64 fields are decoded first, so malformed base64 throws a FormatException. A wrong key,
    ''' a changed uid or altered ciphertext makes Decrypt throw on the tag check, and any of these
    ''' aborts the whole sync.
    ''' </summary>
    Private Shared Function DecryptRemote(item As JsonObject, keys As CryptoKeys) As RemoteRecord
        Dim uid As String = ReadString(item, "uid")
        Dim nonce As Byte() = Convert.FromBase64String(ReadString(item, "nonce"))
        Dim tag As Byte() = Convert.FromBase64String(ReadString(item, "tag"))
        Dim cipher As Byte() = Convert.FromBase64String(ReadString(item, "ciphertext"))
        ' Only 12-byte nonces and 16-byte tags are accepted, matching what EncryptChange produces.
        If nonce.Length <> 12 OrElse tag.Length <> 16 Then
            Throw New CryptographicException("Ficha criptografada inválida.")
        End If
        Dim plaintext As Byte() = New Byte(cipher.Length - 1) {}
        Using gcm As New AesGcm(keys.EncryptionKey, 16)
            gcm.Decrypt(nonce, cipher, tag, plaintext, Encoding.ASCII.GetBytes(uid))
        End Using
        ' A record without a phone is rejected because the phone is what identifies it in the
        ' response D and U lines.
        Dim record As LocalRecord = JsonSerializer.Deserialize(Of LocalRecord)(plaintext)
        If record Is Nothing OrElse String.IsNullOrWhiteSpace(record.Phone) Then
            Throw New CryptographicException("Não foi possível identificar a ficha recebida.")
        End If
        ' Decoding and re-encoding the hmac keeps ContentHash in plain base64 form and throws if
        ' the field is not valid base64.
        Return New RemoteRecord With {
            .Uid = uid,
            .Version = ReadLong(item, "version"),
            .Deleted = ReadBoolean(item, "deleted"),
            .ContentHash = Convert.ToBase64String(Convert.FromBase64String(ReadString(item, "hmac"))),
            .Record = record
        }
    End Function

    ''' <summary>
    ''' The result depends only on the key and the serialized bytes, so two devices with the same
    ''' email produce equal hashes for equal records.
    ''' </summary>
    Private Shared Function ComputeContentHash(record As LocalRecord, keys As CryptoKeys) As String
        Using hmac As New HMACSHA256(keys.HashKey)
            Return Convert.ToBase64String(hmac.ComputeHash(SerializePlaintext(record)))
        End Using
    End Function

    Private Shared Function SerializePlaintext(record As LocalRecord) As Byte()
        Return JsonSerializer.SerializeToUtf8Bytes(record)
    End Function

    ''' <summary>
    ''' PBKDF2-SHA256 over the trimmed, lowercased email with a fixed salt and 120000 iterations, so
    ''' every machine using the same email derives the same keys. The 64 bytes are split into bytes
    ''' 0–31 for encryption and 32–63 for the HMAC.
    ''' </summary>
    Private Shared Function DeriveKeys(email As String) As CryptoKeys
        Dim salt As Byte() = Encoding.UTF8.GetBytes("IxnoTro|Fichas|AES-GCM|2026|v1")
        Dim material As Byte() = Rfc2898DeriveBytes.Pbkdf2(
            Encoding.UTF8.GetBytes(email.Trim().ToLowerInvariant()),
            salt,
            120000,
            HashAlgorithmName.SHA256,
            64)
        Return New CryptoKeys With {
            .EncryptionKey = material.Take(32).ToArray(),
            .HashKey = material.Skip(32).Take(32).ToArray()
        }
    End Function

    ''' <summary>
    ''' Returns the server's error field when the body is a JSON object, and an empty string for
    ''' anything that is not.
    ''' </summary>
    Private Shared Function TryReadServerError(responseText As String) As String
        Try
            Dim node As JsonObject = TryCast(JsonNode.Parse(responseText), JsonObject)
            Return If(node Is Nothing, "", ReadString(node, "error"))
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The file is read as ASCII; every text field except ACTION must be hex. Lines with unknown
    ''' tags or without a separator are skipped, while an odd-length or non-hex field throws and
    ''' fails the run.
    ''' </summary>
    Private Shared Function ReadRequest(path As String) As SyncRequest
        If Not File.Exists(path) Then Throw New FileNotFoundException("Arquivo de sincronização não encontrado.", path)
        Dim lines As String() = File.ReadAllLines(path, Encoding.ASCII)
        If lines.Length < 4 OrElse Not String.Equals(lines(0), ProtocolHeader, StringComparison.Ordinal) Then
            Throw New InvalidDataException("Arquivo de sincronização inválido.")
        End If

        Dim result As New SyncRequest
        For index As Integer = 1 To lines.Length - 1
            Dim parts As String() = lines(index).Split("|"c, StringSplitOptions.None)
            If parts.Length < 2 Then Continue For
            Select Case parts(0).ToUpperInvariant()
                Case "ACTION"
                    result.Action = parts(1).Trim().ToUpperInvariant()
                Case "EMAIL"
                    result.Email = HexDecode(parts(1)).Trim().ToLowerInvariant()
                Case "MACHINE"
                    result.Machine = HexDecode(parts(1)).Trim()
                Case "CODE"
                    result.ActivationCode = HexDecode(parts(1))
                Case "R"
                    ' Record lines must have exactly eight parts, the tag and seven fields; any
                    ' other count is skipped without error.
                    If parts.Length = 8 Then
                        Dim record As New LocalRecord With {
                            .Phone = HexDecode(parts(1)),
                            .Name = HexDecode(parts(2)),
                            .Email = HexDecode(parts(3)),
                            .ContactInfo = HexDecode(parts(4)),
                            .PaymentInfo = HexDecode(parts(5)),
                            .Notes = HexDecode(parts(6)),
                            .Observation = HexDecode(parts(7))
                        }
                        ' Records whose phone does not normalize to 10–15 digits are dropped.
                        record.Phone = NormalizePhone(record.Phone)
                        If record.Phone <> "" Then
                            ' The uid uses the email parsed so far, so the EMAIL line must come
                            ' before any R line for uids to match those on other machines.
                            Dim uid As String = CreateStableUuid("record|" & result.Email & "|" & record.Phone)
                            result.Records(uid) = record
                        End If
                    End If
            End Select
        Next

        ' These checks run after the loop, so the order of the ACTION, EMAIL and MACHINE lines
        ' does not matter for validation.
        If result.Action <> "SYNC" AndAlso result.Action <> "CLEAR" Then Throw New InvalidDataException("Ação de sincronização inválida.")
        If Not result.Email.Contains("@"c) Then Throw New InvalidDataException("E-mail de ativação inválido.")
        If result.Machine = "" Then Throw New InvalidDataException("Máquina não identificada.")
        Return result
    End Function

    ''' <summary>
    ''' Keeps only digit characters and accepts 10 to 15 of them; "(11) 98765-4321" becomes
    ''' "11987654321" (11 digits, kept), while "12345" gives an empty string.
    ''' </summary>
    Private Shared Function NormalizePhone(value As String) As String
        Dim digits As New StringBuilder
        For Each ch As Char In If(value, "")
            If Char.IsDigit(ch) Then digits.Append(ch)
        Next
        Dim result As String = digits.ToString()
        Return If(result.Length < 10 OrElse result.Length > 15, "", result)
    End Function

    ''' <summary>
    ''' Deterministic GUID string: the first 16 bytes of SHA-256 over the trimmed, lowercased input,
    ''' with version and variant bits set, so the same input always gives the same uid.
    ''' </summary>
    Private Shared Function CreateStableUuid(value As String) As String
        Dim hash As Byte() = SHA256.HashData(Encoding.UTF8.GetBytes(value.Trim().ToLowerInvariant()))
        Dim bytes(15) As Byte
        Array.Copy(hash, bytes, bytes.Length)
        ' Byte 7 is the high byte of the third group in Guid's byte layout; keeping its low nibble
        ' and setting 5 makes that group start with 5, for example 0xC3 becomes 0x53.
        bytes(7) = CByte((bytes(7) And &HF) Or &H50)
        ' Sets the top two bits of byte 8 to 10, so the fourth group starts with 8, 9, a or b;
        ' 0xFF becomes 0xBF.
        bytes(8) = CByte((bytes(8) And &H3F) Or &H80)
        Return New Guid(bytes).ToString("D")
    End Function

    ''' <summary>
    ''' A missing, unreadable or corrupt state file yields a fresh state with generation 0 and
    ''' revision 0, which makes the next pull start from the beginning.
    ''' </summary>
    Private Shared Function LoadState(path As String) As SyncState
        Try
            If Not File.Exists(path) Then Return New SyncState
            Dim state As SyncState = JsonSerializer.Deserialize(Of SyncState)(File.ReadAllBytes(path))
            If state Is Nothing Then Return New SyncState
            If state.Records Is Nothing Then
                state.Records = New Dictionary(Of String, RecordState)(StringComparer.OrdinalIgnoreCase)
            Else
                ' Re-wrapping the dictionary makes uid lookups case-insensitive whatever comparer
                ' the deserializer used.
                state.Records = New Dictionary(Of String, RecordState)(state.Records, StringComparer.OrdinalIgnoreCase)
            End If
            Return state
        Catch
            Return New SyncState
        End Try
    End Function

    ''' <summary>
    ''' Writing to a temporary file and then replacing the target means an interrupted write leaves
    ''' the previous state file intact.
    ''' </summary>
    Private Shared Sub SaveState(path As String, state As SyncState)
        Dim tempPath As String = path & ".tmp"
        File.WriteAllBytes(tempPath, JsonSerializer.SerializeToUtf8Bytes(state))
        File.Move(tempPath, path, True)
    End Sub

    ''' <summary>
    ''' The token file holds base64 of DPAPI-protected bytes. Any failure to read or unprotect it
    ''' deletes the file and returns an empty string, which makes EnsureTokenAsync register again.
    ''' </summary>
    Private Shared Function GetSavedToken(path As String) As String
        Try
            If Not File.Exists(path) Then Return ""
            Dim encrypted As Byte() = Convert.FromBase64String(File.ReadAllText(path, Encoding.ASCII))
            Return Encoding.UTF8.GetString(Unprotect(encrypted))
        Catch
            DeleteToken(path)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The token is protected with DPAPI before being written, so only the same Windows user can
    ''' read it back.
    ''' </summary>
    Private Shared Sub SaveToken(path As String, token As String)
        Dim encrypted As Byte() = Protect(Encoding.UTF8.GetBytes(token))
        File.WriteAllText(path, Convert.ToBase64String(encrypted), Encoding.ASCII)
    End Sub

    ''' <summary>
    ''' Errors are swallowed because a leftover token is replaced on the next registration anyway.
    ''' </summary>
    Private Shared Sub DeleteToken(path As String)
        Try
            If File.Exists(path) Then File.Delete(path)
        Catch
        End Try
    End Sub

    Private Shared Function Protect(data As Byte()) As Byte()
        Return TransformDpapi(data, True)
    End Function

    Private Shared Function Unprotect(data As Byte()) As Byte()
        Return TransformDpapi(data, False)
    End Function

    ''' <summary>
    ''' Copies the input into unmanaged memory, calls DPAPI and copies the result out. No
    ''' machine-scope flag is passed, so the protection is tied to the current Windows user.
    ''' </summary>
    Private Shared Function TransformDpapi(data As Byte(), protect As Boolean) As Byte()
        ' At least one byte is allocated so an empty input still passes a valid pointer.
        Dim dataIn As New DATA_BLOB With {.cbData = data.Length, .pbData = Marshal.AllocHGlobal(Math.Max(data.Length, 1))}
        Dim dataOut As New DATA_BLOB
        Try
            Marshal.Copy(data, 0, dataIn.pbData, data.Length)
            ' Flag 1 is CRYPTPROTECT_UI_FORBIDDEN: the command never shows a prompt.
            Dim done As Boolean = If(protect,
                CryptProtectData(dataIn, Nothing, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, 1, dataOut),
                CryptUnprotectData(dataIn, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, 1, dataOut))
            ' The Win32 error code is wrapped in the exception; Run reports its message as the
            ' error.
            If Not done Then Throw New CryptographicException(Marshal.GetLastWin32Error())
            Dim result As Byte() = New Byte(dataOut.cbData - 1) {}
            Marshal.Copy(dataOut.pbData, result, 0, dataOut.cbData)
            Return result
        Finally
            Marshal.FreeHGlobal(dataIn.pbData)
            ' DPAPI allocates the output buffer, which has to be released with LocalFree, while
            ' the input buffer came from AllocHGlobal and is freed with FreeHGlobal.
            If dataOut.pbData <> IntPtr.Zero Then LocalFree(dataOut.pbData)
        End Try
    End Function

    ''' <summary>
    ''' UTF-8 without a byte order mark; every line written is ASCII (header, status and hex
    ''' fields).
    ''' </summary>
    Private Shared Sub WriteResponse(path As String, lines As IEnumerable(Of String))
        File.WriteAllLines(path, lines, New UTF8Encoding(False))
    End Sub

    ''' <summary>
    ''' Field order matches the R lines of the request file, so the caller can read U lines with the
    ''' same layout.
    ''' </summary>
    Private Shared Function SerializeRecordLine(prefix As String, record As LocalRecord) As String
        Return String.Join("|",
                           {prefix,
                            HexEncode(record.Phone),
                            HexEncode(record.Name),
                            HexEncode(record.Email),
                            HexEncode(record.ContactInfo),
                            HexEncode(record.PaymentInfo),
                            HexEncode(record.Notes),
                            HexEncode(record.Observation)})
    End Function

    ''' <summary>
    ''' Null becomes an empty string; characters outside code page 1252 are replaced by the fallback
    ''' before encoding. "é" encodes to "E9".
    ''' </summary>
    Private Shared Function HexEncode(value As String) As String
        Return Convert.ToHexString(LegacyEncoding.GetBytes(If(value, "")))
    End Function

    ''' <summary>
    ''' An empty field decodes to an empty string; an odd length throws here, and non-hex characters
    ''' make FromHexString throw.
    ''' </summary>
    Private Shared Function HexDecode(value As String) As String
        If value Is Nothing OrElse value.Length = 0 Then Return ""
        If value.Length Mod 2 <> 0 Then Throw New InvalidDataException("Campo hexadecimal inválido.")
        Return LegacyEncoding.GetString(Convert.FromHexString(value))
    End Function

    ''' <summary>
    ''' A missing key or a non-string value both give an empty string.
    ''' </summary>
    Private Shared Function ReadString(item As JsonObject, name As String) As String
        Try
            Return If(item(name)?.GetValue(Of String)(), "")
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Missing keys and non-numeric values both give 0; callers treat 0 as the initial generation,
    ''' revision or version.
    ''' </summary>
    Private Shared Function ReadLong(item As JsonObject, name As String) As Long
        Try
            Return item(name).GetValue(Of Long)()
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Missing or non-boolean values read as false, so an absent ok field counts as a failed
    ''' response in PostJsonAsync.
    ''' </summary>
    Private Shared Function ReadBoolean(item As JsonObject, name As String) As Boolean
        Try
            Return item(name).GetValue(Of Boolean)()
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The message must stay on one response line, so line breaks become spaces; it is cut to 300
    ''' characters and replaced by a generic text when empty.
    ''' </summary>
    Private Shared Function CleanError(value As String) As String
        Dim result As String = If(value, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If result.Length > 300 Then result = result.Substring(0, 300)
        If result = "" Then result = "Não foi possível sincronizar as fichas."
        Return result
    End Function

    ''' <summary>
    ''' DPAPI encryption entry point used by TransformDpapi; SetLastError lets the caller read the
    ''' failure code.
    ''' </summary>
    <DllImport("crypt32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CryptProtectData(ByRef dataIn As DATA_BLOB,
                                             description As String,
                                             optionalEntropy As IntPtr,
                                             reserved As IntPtr,
                                             promptStruct As IntPtr,
                                             flags As Integer,
                                             ByRef dataOut As DATA_BLOB) As Boolean
    End Function

    ''' <summary>
    ''' DPAPI decryption entry point; the description output is not requested, so it is passed as a
    ''' null pointer.
    ''' </summary>
    <DllImport("crypt32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Private Shared Function CryptUnprotectData(ByRef dataIn As DATA_BLOB,
                                               description As IntPtr,
                                               optionalEntropy As IntPtr,
                                               reserved As IntPtr,
                                               promptStruct As IntPtr,
                                               flags As Integer,
                                               ByRef dataOut As DATA_BLOB) As Boolean
    End Function

    ''' <summary>
    ''' Frees the output buffer allocated by the DPAPI calls.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Private Shared Function LocalFree(memory As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' Layout of the Win32 DATA_BLOB: byte count followed by a pointer to the bytes.
    ''' </summary>
    Private Structure DATA_BLOB
        Public cbData As Integer
        Public pbData As IntPtr
    End Structure

    ''' <summary>
    ''' On .NET Core, code page 1252 is only available after registering the code pages provider, so
    ''' this must run before the encoding is requested.
    ''' </summary>
    Private Shared Function CreateLegacyEncoding() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252, EncoderFallback.ReplacementFallback, DecoderFallback.ReplacementFallback)
    End Function

    ''' <summary>
    ''' A 12-second timeout applies to each request; a timeout surfaces as a cancellation exception
    ''' and fails the run.
    ''' </summary>
    Private Shared Function CreateHttpClient() As HttpClient
        Dim client As New HttpClient With {
            .Timeout = TimeSpan.FromSeconds(12)
        }
        client.DefaultRequestHeaders.UserAgent.ParseAdd("IxnoTro-Sync/1.0.8")
        Return client
    End Function

    ''' <summary>
    ''' Registers only when no readable token is stored.
    ''' </summary>
    Private Shared Async Function EnsureTokenAsync(request As SyncRequest,
                                                   deviceUid As String,
                                                   tokenPath As String) As Task(Of String)
        Dim token As String = GetSavedToken(tokenPath)
        If token <> "" Then Return token
        Return Await RegisterAsync(request, deviceUid, tokenPath)
    End Function

    ''' <summary>
    ''' Exchanges the activation code for a session token and saves it. Its failures are thrown as
    ''' UnauthorizedAccessException, which retry paths that call this outside their Try blocks do
    ''' not catch.
    ''' </summary>
    Private Shared Async Function RegisterAsync(request As SyncRequest,
                                                deviceUid As String,
                                                tokenPath As String) As Task(Of String)
        If String.IsNullOrWhiteSpace(request.ActivationCode) Then
            Throw New UnauthorizedAccessException("Código de ativação indisponível. Tente novamente em alguns segundos.")
        End If
        Dim body As New JsonObject From {
            {"action", "register"},
            {"email", request.Email},
            {"device_uid", deviceUid},
            {"machine_name", request.Machine},
            {"activation_code", request.ActivationCode}
        }
        ' PostJsonAsync already throws unless the body is a JSON object with ok set to true.
        Dim response As JsonObject = Await PostJsonAsync(body)
        Dim newToken As String = ReadString(response, "token")
        If newToken = "" Then Throw New UnauthorizedAccessException("O servidor não forneceu uma sessão válida.")
        SaveToken(tokenPath, newToken)
        Return newToken
    End Function

    ''' <summary>
    ''' Posts one JSON action and returns the parsed object. A 401 becomes
    ''' UnauthorizedAccessException, which drives the re-registration retries, and every other
    ''' failure becomes InvalidOperationException carrying the server's error text when there is
    ''' one.
    ''' </summary>
    Private Shared Async Function PostJsonAsync(body As JsonObject) As Task(Of JsonObject)
        ' An environment variable overrides the endpoint on every call; an empty or blank value
        ' falls back to the default.
        Dim endpoint As String = Environment.GetEnvironmentVariable("IXNOTRO_SYNC_URL")
        If String.IsNullOrWhiteSpace(endpoint) Then endpoint = DefaultEndpoint
        Using content As New StringContent(body.ToJsonString(), Encoding.UTF8, "application/json")
            Using response As HttpResponseMessage = Await Http.PostAsync(endpoint, content)
                Dim responseText As String = Await response.Content.ReadAsStringAsync()
                ' The body is read before this check so the error text is available for the
                ' non-success branch.
                If response.StatusCode = HttpStatusCode.Unauthorized Then
                    Throw New UnauthorizedAccessException("Sessão de sincronização expirada.")
                End If
                If Not response.IsSuccessStatusCode Then
                    Dim serverError As String = TryReadServerError(responseText)
                    If serverError = "" Then serverError = "Servidor de sincronização indisponível."
                    Throw New InvalidOperationException(serverError)
                End If

                ' A success status with a body that is not JSON makes JsonNode.Parse throw, which
                ' also ends the run.
                Dim node As JsonObject = TryCast(JsonNode.Parse(responseText), JsonObject)
                If node Is Nothing OrElse Not ReadBoolean(node, "ok") Then
                    Dim serverError As String = If(node Is Nothing, "", ReadString(node, "error"))
                    If serverError = "" Then serverError = "Resposta inválida do servidor de sincronização."
                    Throw New InvalidOperationException(serverError)
                End If
                Return node
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs in three phases: pull and merge remote changes, detect local upserts and deletions
    ''' against the stored state, then push them in batches. A reset or a generation mismatch
    ''' rebaselines the state and stops without pushing.
    ''' </summary>
    Private Shared Async Function RunSyncAsync(request As SyncRequest,
                                               state As SyncState,
                                               statePath As String,
                                               tokenPath As String) As Task(Of SyncRunResult)
        Dim cryptoKeys As CryptoKeys = DeriveKeys(request.Email)
        Dim deviceUid As String = CreateStableUuid("device|" & request.Email & "|" & request.Machine)
        Dim token As String = Await EnsureTokenAsync(request, deviceUid, tokenPath)

        ' The pull may have re-registered and saved a new token, so the token is read back from
        ' the file before pushing.
        Dim pull As JsonObject = Await PullAsync(request, deviceUid, token, state, tokenPath)
        token = GetSavedToken(tokenPath)
        Dim finalGeneration As Long = ReadLong(pull, "generation")
        Dim finalRevision As Long = ReadLong(pull, "revision")
        ' When reset is set, remote records overwrite local ones even if modified locally, and no
        ' push follows.
        Dim resetRequired As Boolean = ReadBoolean(pull, "reset")
        ' Working copy of the local records; remote changes applied below update it, and the push
        ' phase compares it with the state.
        Dim updatedLocal As New Dictionary(Of String, LocalRecord)(request.Records, StringComparer.OrdinalIgnoreCase)
        Dim localChanges As New List(Of LocalChange)
        If state.Records Is Nothing Then state.Records = New Dictionary(Of String, RecordState)(StringComparer.OrdinalIgnoreCase)

        Dim records As JsonArray = TryCast(pull("records"), JsonArray)
        If records IsNot Nothing Then
            For Each node As JsonNode In records
                Dim item As JsonObject = TryCast(node, JsonObject)
                If item Is Nothing Then Continue For
                Dim remote As RemoteRecord = DecryptRemote(item, cryptoKeys)
                Dim oldState As RecordState = Nothing
                state.Records.TryGetValue(remote.Uid, oldState)
                Dim currentLocal As LocalRecord = Nothing
                updatedLocal.TryGetValue(remote.Uid, currentLocal)
                ' With no stored state for a record that exists both locally and remotely, the
                ' remote hash becomes the baseline, so the record counts as modified only if the
                ' local content differs from the remote one.
                If oldState Is Nothing AndAlso currentLocal IsNot Nothing Then oldState = New RecordState With {.Phone = currentLocal.Phone, .Hash = remote.ContentHash}
                ' Modified means the current local content no longer matches the hash stored at
                ' the last sync.
                Dim localModified As Boolean = oldState IsNot Nothing AndAlso currentLocal IsNot Nothing AndAlso
                    Not String.Equals(ComputeContentHash(currentLocal, cryptoKeys), oldState.Hash, StringComparison.Ordinal)

                If remote.Deleted Then
                    ' A locally modified record survives a remote deletion: only its version moves
                    ' to the remote one, so the push phase resends it with that version as base.
                    If localModified AndAlso Not resetRequired Then
                        oldState.Version = remote.Version
                        state.Records(remote.Uid) = oldState
                    Else
                        ' A record missing locally still produces a D line, using the remote copy
                        ' for its phone.
                        If currentLocal Is Nothing Then currentLocal = remote.Record
                        updatedLocal.Remove(remote.Uid)
                        state.Records(remote.Uid) = New RecordState With {
                            .Phone = remote.Record.Phone,
                            .Hash = "",
                            .Version = remote.Version,
                            .Deleted = True
                        }
                        localChanges.Add(New LocalChange With {.Record = currentLocal, .Deleted = True})
                    End If
                Else
                    ' Local edits win over remote updates here as well; the stored hash stays old,
                    ' so the push phase sees a difference and pushes the local content.
                    If localModified AndAlso Not resetRequired Then
                        oldState.Version = remote.Version
                        state.Records(remote.Uid) = oldState
                    Else
                        ' Unmodified or reset records take the remote content, and the new hash
                        ' prevents pushing it straight back.
                        updatedLocal(remote.Uid) = remote.Record
                        state.Records(remote.Uid) = New RecordState With {
                            .Phone = remote.Record.Phone,
                            .Hash = remote.ContentHash,
                            .Version = remote.Version,
                            .Deleted = False
                        }
                        localChanges.Add(New LocalChange With {.Record = remote.Record, .Deleted = False})
                    End If
                End If
            Next
        End If

        ' The cursor advances before the push, so the pulled revision is kept even if no push
        ' happens.
        state.Generation = finalGeneration
        state.Revision = finalRevision

        ' Every local record is stored at version 0 with its current hash, so nothing is pushed
        ' now and later syncs start from the new generation.
        If resetRequired Then
            For Each entry As KeyValuePair(Of String, LocalRecord) In updatedLocal
                state.Records(entry.Key) = New RecordState With {
                    .Phone = entry.Value.Phone,
                    .Hash = ComputeContentHash(entry.Value, cryptoKeys),
                    .Version = 0,
                    .Deleted = False
                }
            Next
            SaveState(statePath, state)
            Return New SyncRunResult With {
                .Message = "Cópia local mantida após limpeza da nuvem.",
                .LocalChanges = localChanges
            }
        End If

        ' A record is pushed when it has no state, was marked deleted, or its hash differs; its
        ' base version is the stored version, or 0 when there is none.
        Dim pendingChanges As New List(Of PendingChange)
        For Each entry As KeyValuePair(Of String, LocalRecord) In updatedLocal
            Dim currentHash As String = ComputeContentHash(entry.Value, cryptoKeys)
            Dim oldState As RecordState = Nothing
            Dim changed As Boolean = Not state.Records.TryGetValue(entry.Key, oldState) OrElse oldState.Deleted OrElse
                Not String.Equals(currentHash, oldState.Hash, StringComparison.Ordinal)
            If changed Then
                pendingChanges.Add(New PendingChange With {
                    .Uid = entry.Key,
                    .Record = entry.Value,
                    .ContentHash = currentHash,
                    .BaseVersion = If(oldState Is Nothing, 0, oldState.Version),
                    .Deleted = False
                })
            End If
        Next

        ' A live state entry with no local record means it was removed locally, so a deletion
        ' carrying only the phone is pushed with the last known version.
        For Each entry As KeyValuePair(Of String, RecordState) In state.Records.ToArray()
            If Not entry.Value.Deleted AndAlso Not updatedLocal.ContainsKey(entry.Key) Then
                Dim changeRecord As LocalRecord = New LocalRecord With {
                    .Phone = entry.Value.Phone
                }
                pendingChanges.Add(New PendingChange With {
                    .Uid = entry.Key,
                    .Record = changeRecord,
                    .ContentHash = ComputeContentHash(changeRecord, cryptoKeys),
                    .BaseVersion = entry.Value.Version,
                    .Deleted = True
                })
            End If
        Next

        If pendingChanges.Count > 0 Then
            ' Batches of MaxRecordsPerRequest: 1234 changes are sent at offsets 0, 500 and 1000 as
            ' 500, 500 and 234 changes.
            For offset As Integer = 0 To pendingChanges.Count - 1 Step MaxRecordsPerRequest
                Dim batch As List(Of PendingChange) = pendingChanges.Skip(offset).Take(MaxRecordsPerRequest).ToList()
                Dim push As JsonObject = Await PushAsync(request, deviceUid, token, state.Generation, batch, cryptoKeys, tokenPath)
                ' A push may have re-registered, so the next request uses the token from the file.
                token = GetSavedToken(tokenPath)
                ' A generation mismatch means the server was cleared since the pull; the state is
                ' rebaselined and the remaining batches are not sent.
                If ReadBoolean(push, "generation_mismatch") Then
                    state.Generation = ReadLong(push, "generation")
                    state.Revision = ReadLong(push, "revision")
                    For Each entry As KeyValuePair(Of String, LocalRecord) In updatedLocal
                        state.Records(entry.Key) = New RecordState With {
                            .Phone = entry.Value.Phone,
                            .Hash = ComputeContentHash(entry.Value, cryptoKeys),
                            .Version = 0,
                            .Deleted = False
                        }
                    Next
                    SaveState(statePath, state)
                    Return New SyncRunResult With {
                        .Message = "A nuvem foi limpa em outra máquina; a cópia local foi preservada.",
                        .LocalChanges = localChanges
                    }
                End If

                ' Accepted changes are written to the state before the conflict resend, which only
                ' concerns the uids the server rejected.
                ApplyAccepted(push, batch, state)
                state.Revision = ReadLong(push, "revision")
                ' Conflicts are resent once with the server's versions; conflicts reported for the
                ' resend are not retried again in this run.
                Dim retry As List(Of PendingChange) = PrepareConflictRetry(push, batch)
                If retry.Count > 0 Then
                    Dim conflictResult As JsonObject = Await PushAsync(request, deviceUid, token, state.Generation, retry, cryptoKeys, tokenPath)
                    token = GetSavedToken(tokenPath)
                    ApplyAccepted(conflictResult, retry, state)
                    state.Revision = ReadLong(conflictResult, "revision")
                End If
            Next
        End If

        ' The state is saved once at the end, so a failure during the batches leaves the state
        ' file as it was before this run.
        SaveState(statePath, state)
        ' The synchronized message appears whenever something was pushed or pulled; otherwise the
        ' records were already current.
        Dim message As String = If(pendingChanges.Count > 0 OrElse localChanges.Count > 0,
            "Fichas sincronizadas com segurança.",
            "Fichas já estavam atualizadas.")
        Return New SyncRunResult With {
            .Message = message,
            .LocalChanges = localChanges
        }
    End Function

End Class
