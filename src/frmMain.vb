' Hosts WhatsApp Web in a borderless WebView2 window and polls every 700 ms for the phone number
' and display name of the open chat, then hands them to another window whose handle arrived on the
' command line. Each tick runs two page scripts, one reading the page's chat model and one
' scanning the header DOM, then merges their results. Gaps are filled from two in-memory caches or
' from the page's IndexedDB store through the DevTools protocol, and the result goes out as
' "phone|name" in a WM_COPYDATA message. Load validates the command line first, and ticks do
' nothing until a navigation succeeds.
Imports System.Runtime.InteropServices
Imports System.Text.Json
Public Class FrmMain

    ''' <summary>
    ''' Message id for WM_COPYDATA; the receiver gets a pointer to a COPYDATASTRUCT in lParam and
    ''' may only read it during the call.
    ''' </summary>
    Private Const WM_COPYDATA As Integer = &H4A

    ''' <summary>
    ''' Field order and types follow the Win32 COPYDATASTRUCT layout. dwData stays zero here, cbData
    ''' is a byte count and lpData points at the text.
    ''' </summary>
    Private Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Gates the timer on whether the last navigation succeeded. Clearing ultimoContato makes the
    ''' current contact be sent again after any reload.
    ''' </summary>
    Private Sub Core_NavigationCompleted(ByVal sender As Object, ByVal e As Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs)
        webviewPronto = e.IsSuccess
        ultimoContato = ""
    End Sub

    ''' <summary>
    ''' Shared result shape for the model, DOM and storage reads; every script emits lowercase
    ''' phone, name and isGroup keys.
    ''' </summary>
    Private NotInheritable Class ContactSnapshot
        Public Property Phone As String = ""
        Public Property Name As String = ""
        Public Property IsGroup As Boolean
    End Class

    Private WithEvents contatoTimer As New Timer()
    ''' <summary>
    ''' Case-insensitive matching lets the scripts' camelCase keys bind to the Pascal-cased
    ''' ContactSnapshot properties.
    ''' </summary>
    Private ReadOnly jsonOptions As New JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True}
    ''' <summary>
    ''' Display name (compared ignoring case) to normalized phone, filled only from storage lookups,
    ''' so a header that shows just a name skips IndexedDB the next time.
    ''' </summary>
    Private ReadOnly phoneByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Normalized phone to a usable name; ordinal comparison is enough because keys are digit
    ''' strings.
    ''' </summary>
    Private ReadOnly nameByPhone As New Dictionary(Of String, String)(StringComparer.Ordinal)
    ''' <summary>
    ''' Signature "phone|name" of the last contact sent; empty means the next valid contact is sent
    ''' whatever it is.
    ''' </summary>
    Private ultimoContato As String = ""
    Private webviewPronto As Boolean
    ''' <summary>
    ''' Reentrancy guard: the Async tick yields at its first Await while the timer keeps firing, so
    ''' without this flag page queries would pile up and interleave.
    ''' </summary>
    Private consultaEmAndamento As Boolean
    ''' <summary>
    ''' Set only by ValidarParametro; Load closes the form before anything can send if it stays
    ''' zero.
    ''' </summary>
    Private hWndDestino As IntPtr = IntPtr.Zero

    Private Sub wvWhats_Click(sender As Object, e As EventArgs) Handles wvWhats.Click

    End Sub

    ''' <summary>
    ''' lParam is passed ByRef so the structure is marshaled as a pointer, which is what WM_COPYDATA
    ''' requires; SendMessageW blocks until the receiver has handled it.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SendMessageW(ByVal hWnd As IntPtr, ByVal message As Integer, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function IsWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Closes at once on an invalid command line. Polling starts only after WebView2 initialises;
    ''' on failure the error is shown and the window stays open without polling.
    ''' </summary>
    Private Async Sub FrmMain_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Not ValidarParametro() Then
            Close()
            Return
        End If

        Text = "WA Helper Bridge"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        WindowState = FormWindowState.Normal
        Width = 900
        Height = 700
        Try
            ' Must finish before CoreWebView2 is touched; the settings and handler below depend on
            ' it existing.
            Await wvWhats.EnsureCoreWebView2Async()
            With wvWhats.CoreWebView2.Settings
                .AreDefaultContextMenusEnabled = True
                .AreDevToolsEnabled = False
                .IsZoomControlEnabled = True
                .IsStatusBarEnabled = False
            End With
            ' Registered before Navigate so the first completion already sets webviewPronto.
            AddHandler wvWhats.CoreWebView2.NavigationCompleted, AddressOf Core_NavigationCompleted
            wvWhats.CoreWebView2.Navigate("https://web.whatsapp.com")
            contatoTimer.Interval = 700
            contatoTimer.Start()
        Catch ex As Exception
            MessageBox.Show("Erro ao inicializar o WhatsApp Web: " & ex.Message, "ZappyDo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the contact, drops groups and unreadable phones, normalizes, blanks unusable names,
    ''' and sends only when the signature changed. Exceptions are swallowed so one bad tick does not
    ''' stop polling, and Finally always releases the guard.
    ''' </summary>
    Private Async Sub contatoTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles contatoTimer.Tick
        If consultaEmAndamento OrElse Not webviewPronto OrElse wvWhats?.CoreWebView2 Is Nothing Then
            Return
        End If

        consultaEmAndamento = True
        Try
            Dim contato = Await ReadActiveContactAsync()
            ' Clearing the signature here means switching from a group back to the same person
            ' sends that person again.
            If contato Is Nothing OrElse contato.IsGroup Then
                ultimoContato = ""
                Return
            End If

            contato.Phone = NormalizePhone(contato.Phone)
            contato.Name = If(contato.Name, String.Empty).Trim()
            If String.IsNullOrWhiteSpace(contato.Phone) Then
                ultimoContato = ""
                Return
            End If
            ' A name that is only the number or a contact-info heading goes out empty rather than
            ' as a name.
            If Not IsUsableContactName(contato.Name, contato.Phone) Then
                contato.Name = ""
            End If

            ' For phone 5511987654321 and name Ana the signature is "5511987654321|Ana"; the
            ' case-insensitive compare means a change only in letter case is not resent.
            Dim assinatura = contato.Phone & "|" & contato.Name
            If String.Equals(assinatura, ultimoContato, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            ultimoContato = assinatura
            EnviarContatoParaVB6(contato.Phone, contato.Name)
        Catch
        Finally
            consultaEmAndamento = False
        End Try
    End Sub

    ''' <summary>
    ''' DOM values come first: the model phone only fills an empty phone, and the model name
    ''' replaces the DOM name when usable for that phone, otherwise only fills an empty name. Either
    ''' source reporting a group wins. Missing data is then looked up by name or by phone.
    ''' </summary>
    Private Async Function ReadActiveContactAsync() As Task(Of ContactSnapshot)
        Dim modelContact = Await ReadActiveModelContactAsync()
        Dim domContact = Await ReadDomContactAsync()
        If (domContact IsNot Nothing AndAlso domContact.IsGroup) OrElse (modelContact IsNot Nothing AndAlso modelContact.IsGroup) Then
            Return New ContactSnapshot() With {.IsGroup = True}
        End If
        If domContact Is Nothing AndAlso modelContact Is Nothing Then
            Return Nothing
        End If

        Dim resultado = New ContactSnapshot()
        If domContact IsNot Nothing Then
            resultado.Phone = domContact.Phone
            resultado.Name = domContact.Name
        End If
        If modelContact IsNot Nothing Then
            If String.IsNullOrWhiteSpace(resultado.Phone) Then
                resultado.Phone = modelContact.Phone
            End If
            If IsUsableContactName(modelContact.Name, NormalizePhone(resultado.Phone)) Then
                resultado.Name = modelContact.Name
            ElseIf String.IsNullOrWhiteSpace(resultado.Name) Then
                resultado.Name = modelContact.Name
            End If
        End If

        resultado.Phone = NormalizePhone(resultado.Phone)
        resultado.Name = If(resultado.Name, String.Empty).Trim()
        ' With no phone, the name is the only key: first the name cache, then a storage search by
        ' name.
        If resultado.Phone = "" Then
            If resultado.Name = "" Then Return resultado

            Dim knownPhone As String = ""
            If phoneByName.TryGetValue(resultado.Name, knownPhone) Then
                resultado.Phone = knownPhone
                Return resultado
            End If

            ' An empty expected phone makes the storage script skip phone matching and search by
            ' name alone.
            Dim phoneMatch As ContactSnapshot = Await ReadContactFromStorageAsync(resultado.Name, "")
            If phoneMatch IsNot Nothing AndAlso phoneMatch.Phone <> "" Then
                phoneMatch.Phone = NormalizePhone(phoneMatch.Phone)
                If phoneMatch.Name = "" Then phoneMatch.Name = resultado.Name
                If phoneMatch.Phone <> "" Then
                    ' The name-to-phone entry is cached even when the storage name is unusable;
                    ' only the reverse entry requires a usable name.
                    phoneByName(resultado.Name) = phoneMatch.Phone
                    If IsUsableContactName(phoneMatch.Name, phoneMatch.Phone) Then
                        nameByPhone(phoneMatch.Phone) = phoneMatch.Name.Trim()
                    End If
                    ' The returned snapshot carries the storage name, which can differ from the
                    ' header text.
                    Return phoneMatch
                End If
            End If
            Return resultado
        End If

        ' A usable name is cached for this phone and returned without further lookups.
        If IsUsableContactName(resultado.Name, resultado.Phone) Then
            nameByPhone(resultado.Phone) = resultado.Name
            Return resultado
        End If

        Dim knownName As String = ""
        If nameByPhone.TryGetValue(resultado.Phone, knownName) Then
            resultado.Name = knownName
            Return resultado
        End If

        ' The current name is passed along; the script tries the phone first and falls back to an
        ' exact name match.
        Dim match As ContactSnapshot = Await ReadContactFromStorageAsync(resultado.Name, resultado.Phone)
        ' The storage name is kept only if usable for this phone; otherwise the phone goes back
        ' with its old name, which the tick then blanks.
        If match IsNot Nothing AndAlso IsUsableContactName(match.Name, resultado.Phone) Then
            resultado.Name = match.Name.Trim()
            nameByPhone(resultado.Phone) = resultado.Name
        End If
        Return resultado
    End Function

    Private Async Function ReadActiveModelContactAsync() As Task(Of ContactSnapshot)
        Const script As String =
"(function() {
  const empty = { phone: '', name: '', isGroup: false };
  try {
    if (typeof require !== 'function') return JSON.stringify(empty);

    const idText = (value) => {
      if (!value) return '';
      if (typeof value === 'string') return value;
      if (typeof value._serialized === 'string') return value._serialized;
      if (typeof value.serialized === 'string') return value.serialized;
      if (typeof value.user === 'string' && typeof value.server === 'string') {
        return value.user + '@' + value.server;
      }
      try { return String(value); } catch (_) { return ''; }
    };
    const phoneFrom = (value) => {
      const text = idText(value);
      const match = text.match(/(\d{10,15})(?=@(?:c\.us|s\.whatsapp\.net))/i);
      return match ? match[1] : '';
    };
    const firstName = (...values) => {
      for (const value of values) {
        const text = String(value || '').trim();
        if (text) return text;
      }
      return '';
    };

    let chats = null;
    let contacts = null;
    try {
      const collections = require('WAWebCollections');
      chats = collections.Chat || null;
      contacts = collections.Contact || null;
    } catch (_) {
      try { chats = require('WAWebChatCollection').ChatCollection; } catch (_) {}
      try { contacts = require('WAWebContactCollection').ContactCollection; } catch (_) {}
    }
    if (!chats || typeof chats.getActive !== 'function') return JSON.stringify(empty);

    const chat = chats.getActive();
    if (!chat) return JSON.stringify(empty);
    const chatId = idText(chat.id);
    const historyId = idText(chat.historyChatId);
    const isGroup = !!chat.isGroup || /@g\.us/i.test(chatId + ' ' + historyId);
    if (isGroup) return JSON.stringify({ phone: '', name: '', isGroup: true });

    let contact = chat.contact || null;
    if (!contact && contacts && typeof contacts.get === 'function') {
      contact = contacts.get(chat.id) || contacts.get(chat.historyChatId) ||
        contacts.get(chatId) || contacts.get(historyId) || null;
    }

    const phone =
      phoneFrom(contact && contact.phoneNumber) ||
      phoneFrom(contact && contact.id) ||
      phoneFrom(chat.phoneNumber) ||
      phoneFrom(chat.historyChatId) ||
      phoneFrom(chat.id) ||
      phoneFrom(chat.peerJid) ||
      phoneFrom(chat.contactId);
    const name = firstName(
      contact && contact.name,
      contact && contact.pushname,
      contact && contact.shortName,
      contact && contact.formattedName,
      contact && contact.verifiedName,
      chat.formattedTitle,
      chat.name
    );
    return JSON.stringify({ phone, name, isGroup: false });
  } catch (_) {
    return JSON.stringify(empty);
  }
})();"

        ' The script returns a string, so ExecuteScriptAsync yields it as a JSON string literal
        ' that needs decoding twice.
        Dim json = Await wvWhats.CoreWebView2.ExecuteScriptAsync(script)
        Dim serialized = JsonSerializer.Deserialize(Of String)(json)
        If String.IsNullOrWhiteSpace(serialized) Then Return Nothing
        Return JsonSerializer.Deserialize(Of ContactSnapshot)(serialized, jsonOptions)
    End Function

    ''' <summary>
    ''' Reads the visible chat header. The name is the first visible title span; when that heading
    ''' is a contact-info label, the phone is the first "+digits" line in the pane and the name is
    ''' the nearest of the four lines above it that is neither a phone nor a label.
    ''' </summary>
    Private Async Function ReadDomContactAsync() As Task(Of ContactSnapshot)
        ' Otherwise phones come from JID-like text in attributes of up to 320 elements and in
        ' React props of the first 80, breadth-first to depth 5, 2200 values at most; @g.us
        ' anywhere marks a group. One distinct phone is accepted; else the name is parsed, and 10
        ' or 11 digits without "+" get a 55 prefix.
        Const script As String =
"(function() {
  const main = document.querySelector('#main');
  if (!main) return JSON.stringify({ phone: '', name: '', isGroup: false });
  const header = main.querySelector('header');
  if (!header) return JSON.stringify({ phone: '', name: '', isGroup: false });

  const visible = (element) => {
    if (!element) return false;
    const rect = element.getBoundingClientRect();
    return rect.width > 0 && rect.height > 0;
  };
  const normalizePhone = (value) => {
    let digits = String(value || '').replace(/\D/g, '');
    if (digits.startsWith('00')) digits = digits.slice(2);
    return digits.length >= 10 && digits.length <= 15 ? digits : '';
  };
  const jidPhone = (value) => {
    const match = String(value || '').match(/(\d{10,15})(?=@(?:c\.us|s\.whatsapp\.net))/i);
    return match ? normalizePhone(match[1]) : '';
  };

  const titleCandidates = [
    header.querySelector('[data-testid=conversation-info-header-chat-title]'),
    ...header.querySelectorAll('span[title][dir=auto]'),
    ...header.querySelectorAll('span[dir=auto]')
  ].filter((item) => visible(item));
  let name = '';
  for (const item of titleCandidates) {
    const value = String(item.getAttribute('title') || item.textContent || '').trim();
    if (value) { name = value; break; }
  }
  const normalizedHeader = name.toLocaleLowerCase();
  const contactInfoMode = normalizedHeader === 'dados do contato' ||
    normalizedHeader === 'contact info' || normalizedHeader === 'informações do contato';
  let infoPhone = '';
  if (contactInfoMode) {
    const lines = String(main.innerText || '').split(/\r?\n/)
      .map((value) => value.trim()).filter(Boolean);
    const phoneIndex = lines.findIndex((value) => /\+\s*\d[\d\s().-]{8,}\d/.test(value));
    if (phoneIndex >= 0) {
      infoPhone = normalizePhone(lines[phoneIndex]);
      for (let index = phoneIndex - 1; index >= Math.max(0, phoneIndex - 4); index -= 1) {
        const candidate = lines[index];
        const normalized = candidate.toLocaleLowerCase();
        if (!candidate || candidate.length > 140 || normalizePhone(candidate) ||
            normalized === 'dados do contato' || normalized === 'contact info' ||
            normalized === 'informações do contato') continue;
        name = candidate;
        break;
      }
    }
  }

  const roots = [header, ...header.querySelectorAll('*'), main];
  const selectedRow = document.querySelector('#pane-side [aria-selected=true]');
  if (selectedRow) roots.push(selectedRow, ...selectedRow.querySelectorAll('*'));
  const phones = new Set();
  let isGroup = false;
  const inspectText = (value) => {
    if (typeof value !== 'string' || !value) return;
    if (/@g\.us/i.test(value)) isGroup = true;
    const phone = jidPhone(value);
    if (phone) phones.add(phone);
  };

  for (const element of roots.slice(0, 320)) {
    for (const attribute of element.attributes || []) inspectText(attribute.value);
  }

  const queue = [];
  for (const element of roots.slice(0, 80)) {
    for (const key of Object.keys(element)) {
      if (key.startsWith('__reactProps$') || key.startsWith('__reactFiber$')) {
        queue.push({ value: element[key], depth: 0 });
      }
    }
  }
  const visited = new Set();
  let inspected = 0;
  while (queue.length && inspected < 2200) {
    const current = queue.shift();
    const value = current.value;
    inspected += 1;
    if (typeof value === 'string') { inspectText(value); continue; }
    if (!value || typeof value !== 'object' || visited.has(value)) continue;
    visited.add(value);
    inspectText(value._serialized);
    inspectText(value.serialized);
    inspectText(value.phoneNumber);
    inspectText(value.historyChatId);
    inspectText(value.peerJid);
    inspectText(value.contactId);
    if (typeof value.user === 'string' && typeof value.server === 'string') {
      inspectText(value.user + '@' + value.server);
    }
    if (current.depth >= 5) continue;
    for (const key of ['id','wid','contact','chat','user','server','_serialized',
      'memoizedProps','pendingProps','props','data','item','model','selectedChat',
      'chatId','contactId','phoneNumber','historyChatId','peerJid','pn','lid']) {
      try {
        if (value[key] !== undefined) queue.push({ value: value[key], depth: current.depth + 1 });
      } catch (_) {}
    }
  }

  let phone = infoPhone;
  if (!isGroup && !phone && phones.size === 1) phone = [...phones][0];
  if (!isGroup && !phone) {
    phone = normalizePhone(name);
    if (!name.includes('+') && (phone.length === 10 || phone.length === 11)) {
      phone = '55' + phone;
    }
  }
  return JSON.stringify({ phone, name, isGroup });
})();"

        ' Same double decode as the model read: outer JSON string, then the snapshot object inside
        ' it.
        Dim json = Await wvWhats.CoreWebView2.ExecuteScriptAsync(script)
        Dim serialized = JsonSerializer.Deserialize(Of String)(json)
        If String.IsNullOrWhiteSpace(serialized) Then Return Nothing
        Return JsonSerializer.Deserialize(Of ContactSnapshot)(serialized, jsonOptions)
    End Function

    ''' <summary>
    ''' Looks up the contact store in the page's IndexedDB database, reading all contact and chat
    ''' records. A given phone returns the first contact, then chat, whose id phone equals it.
    ''' Failing that, the result is the single distinct phone among records with a name equal
    ''' (trimmed, lower-cased) to the expected name; zero or several give an empty phone and the
    ''' expected name.
    ''' </summary>
    Private Async Function ReadContactFromStorageAsync(ByVal expectedName As String, ByVal expectedPhone As String) As Task(Of ContactSnapshot)
        ' Serializing yields quoted, escaped JavaScript literals so quotes in a name cannot break
        ' the expression; Nothing becomes null, which the script treats as empty.
        Dim nameLiteral = JsonSerializer.Serialize(expectedName)
        Dim phoneLiteral = JsonSerializer.Serialize(expectedPhone)
        ' The text ends with "})(" so the serialized arguments below complete the call.
        Const functionBody As String =
"(async function(expectedName, expectedPhone) {
  const normalizeText = (value) => String(value || '').trim().toLocaleLowerCase();
  const idText = (value) => {
    if (!value) return '';
    if (typeof value === 'string') return value;
    if (typeof value._serialized === 'string') return value._serialized;
    if (typeof value.serialized === 'string') return value.serialized;
    if (typeof value.user === 'string' && typeof value.server === 'string') {
      return value.user + '@' + value.server;
    }
    try { return String(value); } catch (_) { return ''; }
  };
  const normalizePhoneId = (value) => {
    const text = idText(value);
    const match = text.match(/(\d{10,15})(?=@(?:c\.us|s\.whatsapp\.net))/i);
    return match ? match[1] : '';
  };
  const modelName = (value, fallback) => String(value && (
    value.name || value.pushname || value.shortName || value.formattedName ||
    value.verifiedName || value.formattedTitle
  ) || fallback || '').trim();
  const openDatabase = () => new Promise((resolve, reject) => {
    const request = indexedDB.open('model-storage');
    request.onerror = () => reject(request.error || new Error('model-storage'));
    request.onsuccess = () => resolve(request.result);
  });
  const readAll = (database, storeName) => new Promise((resolve, reject) => {
    if (!database.objectStoreNames.contains(storeName)) { resolve([]); return; }
    const transaction = database.transaction(storeName, 'readonly');
    const request = transaction.objectStore(storeName).getAll();
    request.onerror = () => reject(request.error || new Error(storeName));
    request.onsuccess = () => resolve(request.result || []);
  });

  const wanted = normalizeText(expectedName);
  const wantedPhone = String(expectedPhone || '').replace(/\D/g, '');
  if (!wanted && !wantedPhone) return JSON.stringify({ phone: '', name: '', isGroup: false });
  let database;
  try {
    database = await openDatabase();
    const [contacts, chats] = await Promise.all([
      readAll(database, 'contact'),
      readAll(database, 'chat')
    ]);
    const contactById = new Map();
    for (const contact of contacts) {
      for (const value of [contact.id, contact.wid, contact.lid, contact.phoneNumber]) {
        const id = idText(value);
        if (id) contactById.set(id, contact);
      }
    }

    if (wantedPhone) {
      for (const contact of contacts) {
        const phone = normalizePhoneId(contact.phoneNumber) ||
          normalizePhoneId(contact.id) || normalizePhoneId(contact.wid);
        if (phone !== wantedPhone) continue;
        const name = modelName(contact, '');
        return JSON.stringify({ phone, name, isGroup: false });
      }
      for (const chat of chats) {
        const id = idText(chat.id);
        const historyId = idText(chat.historyChatId);
        const contact = chat.contact || contactById.get(id) ||
          contactById.get(historyId) || null;
        const phone = normalizePhoneId(contact && contact.phoneNumber) ||
          normalizePhoneId(contact && contact.id) ||
          normalizePhoneId(chat.phoneNumber) || normalizePhoneId(historyId) ||
          normalizePhoneId(id) || normalizePhoneId(chat.peerJid);
        if (phone !== wantedPhone) continue;
        const name = modelName(contact, modelName(chat, ''));
        return JSON.stringify({ phone, name, isGroup: false });
      }
    }

    const matches = new Map();
    for (const contact of contacts) {
      const names = [contact.name, contact.pushname, contact.shortName,
        contact.formattedName, contact.verifiedName]
        .map(normalizeText).filter(Boolean);
      if (!names.includes(wanted)) continue;
      const phone = normalizePhoneId(contact.phoneNumber) ||
        normalizePhoneId(contact.id) || normalizePhoneId(contact.wid);
      if (phone) matches.set(phone, { contact, chat: null });
    }
    for (const chat of chats) {
      const id = idText(chat.id);
      const historyId = idText(chat.historyChatId);
      const contact = chat.contact || contactById.get(id) ||
        contactById.get(historyId) || null;
      const names = [modelName(contact, ''), modelName(chat, '')]
        .map(normalizeText).filter(Boolean);
      if (!names.includes(wanted)) continue;
      const phone = normalizePhoneId(contact && contact.phoneNumber) ||
        normalizePhoneId(contact && contact.id) || normalizePhoneId(chat.phoneNumber) ||
        normalizePhoneId(historyId) || normalizePhoneId(id) ||
        normalizePhoneId(chat.peerJid);
      if (phone) matches.set(phone, { contact, chat });
    }
    if (matches.size !== 1) {
      return JSON.stringify({ phone: '', name: expectedName, isGroup: false });
    }
    const entry = [...matches.entries()][0];
    const item = entry[1];
    const name = modelName(item.contact, modelName(item.chat, expectedName));
    return JSON.stringify({ phone: entry[0], name, isGroup: false });
  } finally {
    if (database) database.close();
  }
})("
        ' The expression becomes the function text plus arguments, as in `...})("Ana", "")`.
        ' awaitPromise waits for the async reads, and returnByValue returns the string itself.
        Dim payload = JsonSerializer.Serialize(New Dictionary(Of String, Object) From {
            {"expression", functionBody & nameLiteral & ", " & phoneLiteral & ")"},
            {"awaitPromise", True},
            {"returnByValue", True}
        })
        Dim json = Await wvWhats.CoreWebView2.CallDevToolsProtocolMethodAsync("Runtime.evaluate", payload)
        ' The reply carries the script's string under result.value; when either property is absent
        ' the lookup counts as no match.
        Using document = JsonDocument.Parse(json)
            Dim resultElement As JsonElement
            If Not document.RootElement.TryGetProperty("result", resultElement) Then Return Nothing
            Dim valueElement As JsonElement
            If Not resultElement.TryGetProperty("value", valueElement) Then Return Nothing

            Dim serialized = valueElement.GetString()
            If String.IsNullOrWhiteSpace(serialized) Then Return Nothing
            Return JsonSerializer.Deserialize(Of ContactSnapshot)(serialized, jsonOptions)
        End Using
    End Function

    ''' <summary>
    ''' Keeps only digits, drops a leading 00 and accepts 10 to 15 digits. "+55 (11) 98765-4321"
    ''' becomes "5511987654321", while a 9-digit result becomes "".
    ''' </summary>
    Private Shared Function NormalizePhone(ByVal value As String) As String
        Dim digitos As String = System.Text.RegularExpressions.Regex.Replace(If(value, String.Empty), "\D", "")
        If digitos.StartsWith("00", StringComparison.Ordinal) Then
            digitos = digitos.Substring(2)
        End If
        If digitos.Length < 10 OrElse digitos.Length > 15 Then Return ""
        Return digitos
    End Function

    ''' <summary>
    ''' True when the name is empty or the same number as the phone, or when the phone has the 55
    ''' prefix and the name is its 10- or 11-digit local part: "(11) 98765-4321" against
    ''' "5511987654321" is true. phone must not be Nothing.
    ''' </summary>
    Private Shared Function IsPhoneOnlyName(ByVal name As String, ByVal phone As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return True
        Dim normalizedName = NormalizePhone(name)
        If String.Equals(normalizedName, phone, StringComparison.Ordinal) Then Return True
        Return phone.StartsWith("55", StringComparison.Ordinal) AndAlso
            (normalizedName.Length = 10 OrElse normalizedName.Length = 11) AndAlso
            String.Equals("55" & normalizedName, phone, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Rejects empty and number-only names and the three contact-info headings the DOM script can
    ''' read as a title, comparing those headings trimmed and lower-cased.
    ''' </summary>
    Private Shared Function IsUsableContactName(ByVal name As String, ByVal phone As String) As Boolean
        If String.IsNullOrWhiteSpace(name) OrElse IsPhoneOnlyName(name, phone) Then Return False
        Dim normalizedHeader = name.Trim().ToLowerInvariant()
        Return normalizedHeader <> "dados do contato" AndAlso
            normalizedHeader <> "contact info" AndAlso
            normalizedHeader <> "informações do contato"
    End Function

    ''' <summary>
    ''' Percent-escapes the separator and line breaks so the receiver can split on the single "|";
    ''' "%" is escaped first so existing percent signs decode back unchanged. "A|B" becomes "A%7CB".
    ''' </summary>
    Private Shared Function EncodeField(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("%", "%25").Replace("|", "%7C").Replace(vbCr, "%0D").Replace(vbLf, "%0A")
    End Function

    ''' <summary>
    ''' Sends "phone|name" to the caller's window as UTF-16 text in a WM_COPYDATA message. The copy
    ''' is freed once SendMessageW returns, because the receiver reads it during the call.
    ''' </summary>
    Private Sub EnviarContatoParaVB6(ByVal phone As String, ByVal name As String)
        Dim texto = EncodeField(phone) & "|" & EncodeField(name)
        Dim dados As New COPYDATASTRUCT()
        ' UTF-16 uses two bytes per character; the count leaves out the terminating null that
        ' StringToHGlobalUni adds.
        dados.cbData = texto.Length * 2
        dados.lpData = Marshal.StringToHGlobalUni(texto)
        Try
            ' wParam carries this form's handle, identifying the sender as WM_COPYDATA expects;
            ' the return value is ignored.
            SendMessageW(hWndDestino, WM_COPYDATA, Handle, dados)
        Finally
            Marshal.FreeHGlobal(dados.lpData)
        End Try
    End Sub

    ''' <summary>
    ''' Stops polling so no new tick queries the page while the form closes.
    ''' </summary>
    Private Sub FrmMain_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        contatoTimer.Stop()
    End Sub

    ''' <summary>
    ''' Expects the executable path, a fixed token matched trimmed and ignoring case, and a decimal
    ''' window handle. The handle must be nonzero and name an existing window now; any exception
    ''' counts as invalid.
    ''' </summary>
    Private Function ValidarParametro() As Boolean
        Try
            Dim args = System.Environment.GetCommandLineArgs()
            If args Is Nothing OrElse args.Length < 3 Then Return False
            If Not String.Equals(args(1).Trim(), "quadetia", StringComparison.OrdinalIgnoreCase) Then Return False

            Dim valorHandle As Long
            ' Parsed as Long so a 64-bit handle fits, as in "132456" becoming IntPtr 132456;
            ' hexadecimal text fails TryParse.
            If Not Long.TryParse(args(2).Trim(), valorHandle) OrElse valorHandle = 0 Then Return False
            hWndDestino = New IntPtr(valorHandle)
            Return IsWindow(hWndDestino)
        Catch
            Return False
        End Try
    End Function

End Class
