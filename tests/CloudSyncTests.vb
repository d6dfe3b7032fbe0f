Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.Json.Nodes
Imports Xunit

''' <summary>
''' The cloud command through CloudSyncCli.Run, against the sync service stand-in in this process.
''' </summary>
Public Class CloudSyncTests
    Implements IDisposable

    Private Const Email As String = "ana@example.com"
    ''' <summary>
    ''' Windows-1252: request and response fields travel as hex of these bytes, so accented names
    ''' such as "José Conceição" must come back unchanged.
    ''' </summary>
    Private Shared ReadOnly Legacy As Encoding = CodePagesEncodingProvider.Instance.GetEncoding(1252)
    Private ReadOnly server As SyncServer
    Private ReadOnly root As String = Directory.CreateTempSubdirectory("wahelper-sync").FullName

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server = New SyncServer(port)
        Environment.SetEnvironmentVariable("IXNOTRO_SYNC_URL", "http://127.0.0.1:" & port & "/sync/fichas.php")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Dispose()
        ' Removes every machine folder, including the state and token files the command wrote.
        Directory.Delete(root, True)
    End Sub

    ''' <summary>
    ''' A machine of the calling program: its folder, its records by phone, and what it puts in the request.
    ''' </summary>
    Private NotInheritable Class Machine
        Public ReadOnly Folder As String
        ''' <summary>
        ''' Keyed by phone, and fields(0) is that same phone. The sorted order fixes the order of
        ''' the R| lines in each request.
        ''' </summary>
        Public ReadOnly Records As New SortedDictionary(Of String, String())
        Public Name As String
        Public Email As String = CloudSyncTests.Email
        ''' <summary>
        ''' Left empty, no CODE line is sent.
        ''' </summary>
        Public Code As String = ""

        Public Sub New(folder As String, name As String)
            Me.Folder = folder
            Me.Name = name
            Directory.CreateDirectory(folder)
        End Sub

        Public ReadOnly Property TokenPath As String
            Get
                Return Path.Combine(Folder, "nuvem-token.dat")
            End Get
        End Property

        Public Function Run(action As String) As String()
            ' The header line, then the action as plain text; the e-mail and the name go as hex of
            ' their 1252 bytes, e.g. "PC-A" becomes "50432D41".
            Dim request As New List(Of String) From {"IXNOTRO_SYNC_1", "ACTION|" & action, "EMAIL|" & Hex(Email), "MACHINE|" & Hex(Name)}
            If Code <> "" Then request.Add("CODE|" & Hex(Code))
            For Each fields In Records.Values
                ' Every field is hex-encoded, and an empty field gives an empty hex string, so a
                ' record with five blank fields ends in "|||||".
                request.Add("R|" & String.Join("|", fields.Select(AddressOf Hex)))
            Next
            File.WriteAllLines(Path.Combine(Folder, "request.txt"), request)
            Return Execute(Path.Combine(Folder, "request.txt"))
        End Function

        ''' <summary>
        ''' Runs the command, decodes the response and applies its U| and D| lines, as the caller does.
        ''' </summary>
        Public Function Execute(requestPath As String) As String()
            Dim responsePath = Path.Combine(Folder, "response.txt")
            ' Runs the command in this process, in the same form that Program passes on its
            ' arguments.
            Dim exitCode = CloudSyncCli.Run(New ReadOnlyCollection(Of String)({"--cloud-sync", requestPath, responsePath}))
            ' The exit code is put ahead of the lines so one assertion checks both.
            Dim lines As New List(Of String) From {"EXIT|" & exitCode}
            ' The response's first line is skipped and never compared.
            For Each line In File.ReadAllLines(responsePath).Skip(1)
                Dim parts = line.Split("|"c)
                ' STATUS values stay as written; the fields of every other kind (MESSAGE, U, D)
                ' are hex of 1252 bytes and are decoded.
                Dim fields = parts.Skip(1).Select(Function(part) If(parts(0) = "STATUS", part, Legacy.GetString(Convert.FromHexString(part)))).ToArray()
                ' U replaces the whole record under its phone and D removes it, so the next Run
                ' sends the set the caller would now hold.
                If parts(0) = "U" Then Records(fields(0)) = fields
                If parts(0) = "D" Then Records.Remove(fields(0))
                lines.Add(parts(0) & "|" & String.Join("|", fields))
            Next
            Return lines.ToArray()
        End Function

        Private Shared Function Hex(value As String) As String
            Return Convert.ToHexString(Legacy.GetBytes(value))
        End Function
    End Class

    ''' <summary>
    ''' A machine whose device was registered earlier: the stand-in knows its session, and its token
    ''' file holds it as the command stores it (the DPAPI stand-in keeps the bytes as they are).
    ''' </summary>
    Private Function NewMachine(name As String) As Machine
        Dim result As New Machine(Path.Combine(root, name), name)
        server.AddSession(Email, "token-" & name)
        File.WriteAllText(result.TokenPath, Convert.ToBase64String(Encoding.UTF8.GetBytes("token-" & name)))
        Return result
    End Function

    ''' <summary>
    ''' Machines A and B of the same e-mail, both synced with A's one record.
    ''' </summary>
    Private Function SyncedMachines() As Machine()
        Dim machines = {NewMachine("PC-A"), NewMachine("PC-B")}
        machines(0).Records("11912345678") = {"11912345678", "Ana", "", "", "", "", ""}
        ' A pushes its record first and B then pulls it, so both hold it at the cloud's current
        ' revision.
        machines(0).Run("SYNC")
        machines(1).Run("SYNC")
        Return machines
    End Function

    Private Shared Function Ok(message As String, ParamArray changes As String()) As String()
        ' Success: exit code 0, STATUS OK, the message, then the expected U and D lines in the
        ' given order.
        Return {"EXIT|0", "STATUS|OK", "MESSAGE|" & message}.Concat(changes).ToArray()
    End Function

    Private Shared Function Refused(message As String) As String()
        ' Failure: exit code 1, STATUS ERROR and the message, with no change lines.
        Return {"EXIT|1", "STATUS|ERROR", "MESSAGE|" & message}
    End Function

    <Fact>
    Public Sub Sync_CarriesRecordsEditsAndDeletionsToAnotherMachineOfTheSameEmail()
        Dim machineA = NewMachine("PC-A")
        Dim machineB = NewMachine("PC-B")
        machineA.Records("11912345678") = {"11912345678", "José Conceição", "jose@example.com", "(11) 91234-5678", "Pix", "Cliente desde 2020", "Prefere manhã"}
        machineA.Records("5521987654321") = {"5521987654321", "Bruno", "", "", "", "", ""}

        ' A's first sync only pushes, so it receives no change lines.
        Assert.Equal(Ok("Fichas sincronizadas com segurança."), machineA.Run("SYNC"))
        Assert.Equal(Ok("Fichas sincronizadas com segurança.",
                            "U|11912345678|José Conceição|jose@example.com|(11) 91234-5678|Pix|Cliente desde 2020|Prefere manhã",
                            "U|5521987654321|Bruno|||||"), machineB.Run("SYNC"))

        machineA.Records("11912345678")(1) = "José C. Souza"
        machineA.Records.Remove("5521987654321")
        machineA.Run("SYNC")
        Assert.Equal(Ok("Fichas sincronizadas com segurança.",
                        "U|11912345678|José C. Souza|jose@example.com|(11) 91234-5678|Pix|Cliente desde 2020|Prefere manhã",
                        "D|5521987654321"), machineB.Run("SYNC"))
        ' With nothing new on either side, both machines get the "already up to date" message.
        Assert.Equal(Ok("Fichas já estavam atualizadas."), machineB.Run("SYNC"))
        Assert.Equal(Ok("Fichas já estavam atualizadas."), machineA.Run("SYNC"))

        ' A machine's own record, never synced, is kept over the cloud's copy of the same phone.
        Dim machineC = NewMachine("PC-C")
        machineC.Records("11912345678") = {"11912345678", "José Souza", "", "", "", "", ""}
        ' C never held the deleted phone, yet it still receives the D line, and its own record
        ' goes up instead of the cloud's.
        Assert.Equal(Ok("Fichas sincronizadas com segurança.", "D|5521987654321"), machineC.Run("SYNC"))
        Assert.Equal(Ok("Fichas sincronizadas com segurança.", "U|11912345678|José Souza|||||"), machineB.Run("SYNC"))
    End Sub

    <Fact>
    Public Sub Clear_RemovesTheCloudDataAndAnotherMachineKeepsItsLocalCopy()
        Dim machines = SyncedMachines()
        Dim machineA = machines(0), machineB = machines(1)

        Assert.Equal(Ok("Dados da nuvem removidos. As fichas locais foram preservadas."), machineA.Run("CLEAR"))
        Assert.Equal(Ok("Cópia local mantida após limpeza da nuvem."), machineB.Run("SYNC"))
        Assert.Equal(Ok("Fichas já estavam atualizadas."), machineB.Run("SYNC"))
        Assert.Equal({"11912345678"}, machineB.Records.Keys)
    End Sub

    <Fact>
    Public Sub Sync_RetriesAConflictWithTheStoredVersion()
        Dim machines = SyncedMachines()
        Dim machineA = machines(0), machineB = machines(1)
        machineB.Records("11912345678")(1) = "Ana (B)"
        machineB.Run("SYNC")

        ' A's state file is brought to the cloud's revision, so its pull misses B's edit and its push
        ' meets B's version.
        Dim statePath = Path.Combine(machineA.Folder, "nuvem-estado.json")
        Dim state = JsonNode.Parse(File.ReadAllText(statePath))
        state("Revision") = JsonNode.Parse(File.ReadAllText(Path.Combine(machineB.Folder, "nuvem-estado.json")))("Revision").GetValue(Of Long)()
        File.WriteAllText(statePath, state.ToJsonString())
        machineA.Records("11912345678")(1) = "Ana (A)"

        Assert.Equal(Ok("Fichas sincronizadas com segurança."), machineA.Run("SYNC"))
        Assert.Equal(Ok("Fichas sincronizadas com segurança.", "U|11912345678|Ana (A)|||||"), machineB.Run("SYNC"))
    End Sub

    <Fact>
    Public Sub Sync_KeepsALocalEditOverADeletionFromAnotherMachine()
        Dim machines = SyncedMachines()
        Dim machineA = machines(0), machineB = machines(1)
        machineA.Records.Clear()
        machineA.Run("SYNC")
        machineB.Records("11912345678")(1) = "Ana Maria"

        Assert.Equal(Ok("Fichas sincronizadas com segurança."), machineB.Run("SYNC"))
        Assert.Equal(Ok("Fichas sincronizadas com segurança.", "U|11912345678|Ana Maria|||||"), machineA.Run("SYNC"))
    End Sub

    <Fact>
    Public Sub Sync_DropsARefusedSessionAndMeetsTheRefusedRegistration()
        Dim machine As New Machine(Path.Combine(root, "PC-C"), "PC-C")
        File.WriteAllText(machine.TokenPath, Convert.ToBase64String(Encoding.UTF8.GetBytes("expired")))
        machine.Code = "ABCD-1234"

        Assert.Equal(Refused("Código de ativação não aceito."), machine.Run("SYNC"))
        Assert.False(File.Exists(machine.TokenPath))
        machine.Code = ""
        ' Without a token or a code, the command ends with its own message before any
        ' registration.
        Assert.Equal(Refused("Código de ativação indisponível. Tente novamente em alguns segundos."), machine.Run("CLEAR"))
    End Sub

    <Fact>
    Public Sub Run_AnswersABadRequestWithItsError()
        Dim machine = NewMachine("PC-A")
        machine.Email = "ana.example.com"
        ' Each bad input (an e-mail without "@", an empty machine name, an unknown action, a
        ' missing request file) ends with exit code 1 and the command's own message.
        Assert.Equal(Refused("E-mail de ativação inválido."), machine.Run("SYNC"))
        machine.Email = Email
        machine.Name = ""
        Assert.Equal(Refused("Máquina não identificada."), machine.Run("SYNC"))
        machine.Name = "PC-A"
        Assert.Equal(Refused("Ação de sincronização inválida."), machine.Run("MERGE"))
        Assert.Equal(Refused("Arquivo de sincronização não encontrado."), machine.Execute(Path.Combine(root, "missing.txt")))
    End Sub

End Class
