' clsServer's transport: the TCP line link (wire notes at the top of clsServer.vb), requests and replies, pushes, proxies, and the payload helpers every concern uses.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Threading

' The chat-server stand-in reads and writes its payloads with the same helpers.
<Assembly: InternalsVisibleTo("ChatServer")>

Partial Public Class clsServer

    ''' <summary>The chat server's port when WhosOnServer names none (the client's WhosOnPort).</summary>
    Public Const DefaultPort As Integer = 8011
    Private Const ConnectTimeoutMs As Integer = 10000
    Friend Const RequestTimeoutMs As Integer = 15000

    ''' <summary>One open connection: its socket, writer and the requests waiting for a reply.</summary>
    Private Class clsLink
        Public Client As TcpClient
        Public Stream As Stream
        Public Writer As StreamWriter
        Public ReadOnly Pending As New Dictionary(Of Integer, clsPendingRequest)
        Public Closed As Boolean
        ''' <summary>Set when the server announced the end (SessionClosed), so the close that follows is no failure.</summary>
        Public ClosedByServer As Boolean
    End Class

    Private Class clsPendingRequest
        Public ReadOnly Done As New ManualResetEventSlim(False)
        ''' <summary>The reply payload; Nothing when the link closed first.</summary>
        Public Reply As String
    End Class

    Private Link As clsLink
    Private ReadOnly LinkLock As New Object
    Private LastRequestId As Integer

    ' Captured on the creating thread (the client's UI thread) by the field initialisers of New.
    Private ReadOnly UiContext As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly UiQueue As New Queue(Of Action)
    Private ReadOnly UiDrainLock As New Object

    ''' <summary>
    ''' Handlers of server pushes by message name. Each concern's partial file adds its own in its Register…Handlers.
    ''' A handler gets the payload, runs through RaiseOnUiThread (so in arrival order, on the creating thread when it has
    ''' a SynchronizationContext), updates the model and may RaiseEvent directly.
    ''' </summary>
    Friend ReadOnly PushHandlers As New Dictionary(Of String, Action(Of clsXML))(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Steps that clear a concern's per-session state; run at the start of every login.</summary>
    Friend ReadOnly SessionResets As New List(Of Action)

    ''' <summary>
    ''' Runs the action on the creating thread's SynchronizationContext (Post, never Send, so a caller never waits
    ''' for the UI), or at once when there is none. Actions run one at a time in the order given, even on a context
    ''' that runs posts on several threads.
    ''' </summary>
    Friend Sub RaiseOnUiThread(ByVal Action As Action)
        If UiContext Is Nothing Then
            RunSafely(Action)
            Return
        End If
        SyncLock UiQueue
            UiQueue.Enqueue(Action)
        End SyncLock
        UiContext.Post(AddressOf DrainUiQueue, Nothing)
    End Sub

    Private Sub DrainUiQueue(ByVal State As Object)
        SyncLock UiDrainLock
            Do
                Dim Action As Action
                SyncLock UiQueue
                    If UiQueue.Count = 0 Then Exit Do
                    Action = UiQueue.Dequeue
                End SyncLock
                RunSafely(Action)
            Loop
        End SyncLock
    End Sub

    ' A failing handler is reported, not thrown into the context or the network thread.
    Private Sub RunSafely(ByVal Action As Action)
        Try
            Action()
        Catch ex As Exception
            Trace.WriteLine("clsServer: " & ex.ToString)
            Try
                RaiseEvent RunTimeError(Me, "clsServer: " & ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>Sends a one-way message (request id 0); does nothing when there is no link.</summary>
    Friend Sub Send(ByVal Command As String, Optional ByVal X As clsXML = Nothing)
        Dim L As clsLink = Link
        If L IsNot Nothing Then WriteLine(L, Command, 0, X)
    End Sub

    ''' <summary>
    ''' Sends a request and blocks until its reply, which the network thread matches by request id (so any thread,
    ''' the UI thread included, may call it). The reply payload, or Nothing when there is no link, it closed or the
    ''' time ran out. A refused request answers &lt;Error&gt;text&lt;/Error&gt; (see ReplyError).
    ''' </summary>
    Friend Function Request(ByVal Command As String, ByVal X As clsXML, Optional ByVal TimeoutMs As Integer = RequestTimeoutMs) As clsXML
        Dim L As clsLink = Link
        If L Is Nothing Then Return Nothing
        Dim P As New clsPendingRequest
        Dim Id As Integer = Interlocked.Increment(LastRequestId)
        SyncLock L.Pending
            If L.Closed Then Return Nothing
            L.Pending(Id) = P
        End SyncLock
        If Not WriteLine(L, Command, Id, X) OrElse Not P.Done.Wait(TimeoutMs) OrElse P.Reply Is Nothing Then
            SyncLock L.Pending
                L.Pending.Remove(Id)
            End SyncLock
            Return Nothing
        End If
        Dim Reply As New clsXML
        Reply.XML = P.Reply
        Return Reply
    End Function

    ''' <summary>The error text of a reply; "" when it is no error, "No answer from the server." when there is none.</summary>
    Friend Shared Function ReplyError(ByVal Reply As clsXML) As String
        If Reply Is Nothing Then Return "No answer from the server."
        If Element(Reply.XML, "Error") Is Nothing Then Return ""
        Return ValueOf(Of String)(Reply.XML, "Error")
    End Function

    Private Function WriteLine(ByVal L As clsLink, ByVal Command As String, ByVal Id As Integer, ByVal X As clsXML) As Boolean
        ' A line break would end the message early; clsXML escapes those inside values, so only stray ones go.
        Dim Payload As String = If(X Is Nothing, "", X.GetXML.Replace(vbCr, "").Replace(vbLf, ""))
        Try
            SyncLock L.Writer
                L.Writer.WriteLine(Command & " " & Id.ToString & " " & Payload)
            End SyncLock
            If ClientCommandDebugLogEnabled Then Trace.WriteLine("clsServer > " & Command & " " & Id.ToString)
            Return True
        Catch ex As Exception
            ' The reader thread notices the broken link and reports it.
            Return False
        End Try
    End Function

    ''' <summary>Opens the link to "host" or "host:port", through the proxy when FirewallType says so; LastErrorText on failure.</summary>
    Private Function OpenLink(ByVal Server As String) As Boolean
        Dim Host As String = If(Server, "").Trim
        Dim Port As Integer = DefaultPort
        Dim Colon As Integer = Host.LastIndexOf(":"c)
        If Colon > 0 AndAlso Integer.TryParse(Host.Substring(Colon + 1), Port) Then
            Host = Host.Substring(0, Colon)
        Else
            Port = DefaultPort
        End If
        Dim L As New clsLink With {.Client = New TcpClient}
        Try
            Dim Direct As Boolean = FirewallType = ProxyType.ProxyNone
            If Not L.Client.ConnectAsync(If(Direct, Host, FirewallHost), If(Direct, Port, FirewallPort)).Wait(ConnectTimeoutMs) Then
                Throw New TimeoutException("No answer.")
            End If
            L.Client.NoDelay = True
            L.Stream = L.Client.GetStream
            If Not Direct Then
                L.Stream.ReadTimeout = ConnectTimeoutMs
                ProxyHandshake(L.Stream, Host, Port)
                L.Stream.ReadTimeout = Timeout.Infinite
            End If
            L.Writer = New StreamWriter(L.Stream, New UTF8Encoding(False)) With {.NewLine = vbLf, .AutoFlush = True}
        Catch ex As Exception
            _LastErrorText = "Could not reach " & Host & ":" & Port.ToString & ". " & If(ex.InnerException, ex).Message
            L.Client.Close()
            Return False
        End Try
        SyncLock LinkLock
            Link = L
        End SyncLock
        Dim Reader As New Thread(Sub() ReadLoop(L)) With {.IsBackground = True, .Name = "clsServer reader"}
        Reader.Start()
        Return True
    End Function

    Private Sub ReadLoop(ByVal L As clsLink)
        Dim Reason As String = "The server closed the connection."
        Try
            Dim Reader As New StreamReader(L.Stream, New UTF8Encoding(False))
            Do
                Dim Line As String = Reader.ReadLine
                If Line Is Nothing Then Exit Do
                Dispatch(L, Line)
            Loop
        Catch ex As Exception
            Reason = ex.Message
        End Try
        LinkEnded(L, Reason)
    End Sub

    ' On the network thread: a reply wakes its request; a push goes to its handler through RaiseOnUiThread.
    Private Sub Dispatch(ByVal L As clsLink, ByVal Line As String)
        If ClientCommandDebugLogEnabled Then Trace.WriteLine("clsServer < " & Line)
        Dim Parts() As String = Line.Split(New Char() {" "c}, 3)
        Dim Id As Integer
        If Parts.Length < 2 OrElse Not Integer.TryParse(Parts(1), Id) Then Return
        Dim Payload As String = If(Parts.Length > 2, Parts(2), "")
        If Id > 0 Then
            Dim P As clsPendingRequest = Nothing
            SyncLock L.Pending
                If L.Pending.TryGetValue(Id, P) Then L.Pending.Remove(Id)
            End SyncLock
            If P IsNot Nothing Then
                P.Reply = Payload
                P.Done.Set()
            End If
            Return
        End If
        If Parts(0) = "SessionClosed" Then L.ClosedByServer = True
        ' Pushes of a link already dropped belong to a session that is over.
        If L IsNot Link Then Return
        Dim Handler As Action(Of clsXML) = Nothing
        If Not PushHandlers.TryGetValue(Parts(0), Handler) Then Return
        Dim X As New clsXML
        X.XML = Payload
        RaiseOnUiThread(Sub() Handler(X))
    End Sub

    ' The link ended on its own (server close, network failure): Disconnected when a session was on.
    Private Sub LinkEnded(ByVal L As clsLink, ByVal Reason As String)
        Dim WasCurrent As Boolean
        SyncLock LinkLock
            WasCurrent = Link Is L
            If WasCurrent Then Link = Nothing
        End SyncLock
        CloseLink(L)
        If Not WasCurrent OrElse Not IsConnected Then Return
        _IsConnected = False
        _ConnectionFailed = Not L.ClosedByServer
        _ConnectionFailedReason = If(ConnectionFailed, Reason, "")
        RaiseOnUiThread(Sub() RaiseEvent Disconnected(Me, EventArgs.Empty))
    End Sub

    ''' <summary>Drops the current link without any event; True when a session was on.</summary>
    Private Function DropLink() As Boolean
        Dim L As clsLink
        SyncLock LinkLock
            L = Link
            Link = Nothing
        End SyncLock
        If L Is Nothing Then Return False
        ' Tell the server first; it takes a closed socket as a logout too.
        If IsConnected Then WriteLine(L, "Logout", 0, Nothing)
        CloseLink(L)
        Dim WasConnected As Boolean = IsConnected
        _IsConnected = False
        Return WasConnected
    End Function

    Private Shared Sub CloseLink(ByVal L As clsLink)
        SyncLock L.Pending
            L.Closed = True
            For Each P As clsPendingRequest In L.Pending.Values
                P.Done.Set()
            Next
            L.Pending.Clear()
        End SyncLock
        Try
            L.Client.Close()
        Catch
        End Try
    End Sub

    ''' <summary>Asks the proxy for a tunnel to Host:Port: HTTP CONNECT, SOCKS4, SOCKS4A (the proxy resolves the name) or SOCKS5.</summary>
    Private Sub ProxyHandshake(ByVal S As Stream, ByVal Host As String, ByVal Port As Integer)
        Dim User As String = If(FirewallUser, "")
        Dim Pass As String = If(FirewallPass, "")
        Dim PortBytes() As Byte = {CByte(Port >> 8), CByte(Port And 255)}
        Select Case FirewallType
            Case ProxyType.ProxyTunnel
                Dim Req As String = "CONNECT " & Host & ":" & Port.ToString & " HTTP/1.1" & vbCrLf & "Host: " & Host & ":" & Port.ToString & vbCrLf
                If User.Length > 0 Then Req &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(User & ":" & Pass)) & vbCrLf
                WriteBytes(S, Encoding.ASCII.GetBytes(Req & vbCrLf))
                ' Byte by byte up to the blank line, so that nothing of the chat stream is read here.
                Dim Answer As New StringBuilder
                Do Until Answer.ToString.EndsWith(vbCrLf & vbCrLf)
                    Answer.Append(ChrW(ReadBytes(S, 1)(0)))
                Loop
                Dim StatusLine As String = Answer.ToString.Split(New String() {vbCrLf}, StringSplitOptions.None)(0)
                If StatusLine.Split(" "c).ElementAtOrDefault(1) <> "200" Then Throw New IOException("The proxy refused the tunnel: " & StatusLine)
            Case ProxyType.ProxySOCKS4, ProxyType.ProxySOCKS4A
                Dim Req As New List(Of Byte) From {4, 1}
                Req.AddRange(PortBytes)
                If FirewallType = ProxyType.ProxySOCKS4 Then
                    Req.AddRange(Dns.GetHostAddresses(Host).First(Function(A) A.AddressFamily = AddressFamily.InterNetwork).GetAddressBytes)
                Else
                    Req.AddRange({0, 0, 0, 1})
                End If
                Req.AddRange(Encoding.ASCII.GetBytes(User))
                Req.Add(0)
                If FirewallType = ProxyType.ProxySOCKS4A Then
                    Req.AddRange(Encoding.ASCII.GetBytes(Host))
                    Req.Add(0)
                End If
                WriteBytes(S, Req.ToArray)
                If ReadBytes(S, 8)(1) <> &H5A Then Throw New IOException("The SOCKS4 proxy refused the connection.")
            Case ProxyType.ProxySOCKS5
                WriteBytes(S, If(User.Length > 0, New Byte() {5, 2, 0, 2}, New Byte() {5, 1, 0}))
                Dim Method As Byte = ReadBytes(S, 2)(1)
                If Method = 2 Then
                    Dim U() As Byte = Encoding.UTF8.GetBytes(User)
                    Dim P() As Byte = Encoding.UTF8.GetBytes(Pass)
                    WriteBytes(S, {CByte(1), CByte(U.Length)}.Concat(U).Concat({CByte(P.Length)}).Concat(P).ToArray)
                    If ReadBytes(S, 2)(1) <> 0 Then Throw New IOException("The SOCKS5 proxy refused the user name or password.")
                ElseIf Method <> 0 Then
                    Throw New IOException("The SOCKS5 proxy accepts none of the offered login methods.")
                End If
                Dim H() As Byte = Encoding.ASCII.GetBytes(Host)
                WriteBytes(S, {CByte(5), CByte(1), CByte(0), CByte(3), CByte(H.Length)}.Concat(H).Concat(PortBytes).ToArray)
                Dim Answer() As Byte = ReadBytes(S, 4)
                If Answer(1) <> 0 Then Throw New IOException("The SOCKS5 proxy refused the connection (code " & Answer(1).ToString & ").")
                ' Skip the bound address (IPv4, name or IPv6) and port.
                Select Case Answer(3)
                    Case 1 : ReadBytes(S, 6)
                    Case 3 : ReadBytes(S, ReadBytes(S, 1)(0) + 2)
                    Case Else : ReadBytes(S, 18)
                End Select
            Case Else
                Throw New IOException("Unknown proxy type " & FirewallType.ToString & ".")
        End Select
    End Sub

    Private Shared Sub WriteBytes(ByVal S As Stream, ByVal Data() As Byte)
        S.Write(Data, 0, Data.Length)
    End Sub

    Private Shared Function ReadBytes(ByVal S As Stream, ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Got As Integer = 0
        While Got < Count
            Dim N As Integer = S.Read(Data, Got, Count - Got)
            If N = 0 Then Throw New IOException("The proxy closed the connection.")
            Got += N
        End While
        Return Data
    End Function

    ''' <summary>A payload writer: compact (no line breaks), and writing "", 0 and False too so that they reach the other side.</summary>
    Friend Shared Function NewPayload() As clsXML
        Return New clsXML With {.EmitSmall = True, .EmitBlankTags = True}
    End Function

    ''' <summary>
    ''' The top-level elements of a payload in order: name and raw (still escaped) inner text. Like clsXML it knows
    ''' no attributes and no element nested in one of the same name; &lt;?…&gt; and &lt;!…&gt; are skipped.
    ''' </summary>
    Friend Shared Function Elements(ByVal Payload As String) As List(Of KeyValuePair(Of String, String))
        Dim List As New List(Of KeyValuePair(Of String, String))
        If Payload Is Nothing Then Return List
        Dim Pos As Integer = 0
        Do
            Dim Open As Integer = Payload.IndexOf("<"c, Pos)
            If Open < 0 Then Exit Do
            Dim Close As Integer = Payload.IndexOf(">"c, Open)
            If Close < 0 Then Exit Do
            Dim Name As String = Payload.Substring(Open + 1, Close - Open - 1)
            If Name.StartsWith("?") OrElse Name.StartsWith("!") Then
                Pos = Close + 1
                Continue Do
            End If
            Dim EndTag As Integer = Payload.IndexOf("</" & Name & ">", Close, StringComparison.OrdinalIgnoreCase)
            If Name.Length = 0 OrElse Name.StartsWith("/") OrElse EndTag < 0 Then Exit Do
            List.Add(New KeyValuePair(Of String, String)(Name, Payload.Substring(Close + 1, EndTag - Close - 1)))
            Pos = EndTag + Name.Length + 3
        Loop
        Return List
    End Function

    ''' <summary>The raw inner text of the first top-level element of this name (case-insensitive); Nothing when absent.</summary>
    Friend Shared Function Element(ByVal Payload As String, ByVal Name As String) As String
        For Each E As KeyValuePair(Of String, String) In Elements(Payload)
            If String.Equals(E.Key, Name, StringComparison.OrdinalIgnoreCase) Then Return E.Value
        Next
        Return Nothing
    End Function

    ''' <summary>The value of a top-level element as T (String, numbers, Boolean, Date, enums); T's empty value when absent.</summary>
    Friend Shared Function ValueOf(Of T)(ByVal Payload As String, ByVal Name As String) As T
        Return CType(Decode(If(Element(Payload, Name), ""), GetType(T)), T)
    End Function

    ''' <summary>Raw inner text decoded by clsXML as a value of type T ("" gives T's empty value).</summary>
    Friend Shared Function Decode(ByVal Inner As String, ByVal T As Type) As Object
        Dim Kind As Type = If(T.IsEnum, GetType(Integer), T)
        Dim V As Object = If(Kind Is GetType(String), "", Activator.CreateInstance(Kind))
        Dim X As New clsXML
        X.XML = "<v>" & Inner & "</v>"
        X.Extract(V, "v")
        If Kind Is GetType(String) Then Return If(CStr(V), "")
        ' clsXML gives Nothing when the text does not convert, e.g. "" for a number.
        V = If(V Is Nothing, Activator.CreateInstance(Kind), CTypeDynamic(V, Kind))
        If T.IsEnum Then Return [Enum].ToObject(T, V)
        Return V
    End Function

    Private Shared Function IsSimple(ByVal T As Type) As Boolean
        Return T.IsPrimitive OrElse T.IsEnum OrElse T Is GetType(String) OrElse T Is GetType(Date) OrElse T Is GetType(Decimal)
    End Function

    ''' <summary>
    ''' Sets Target's public properties named by the payload's top-level elements (case-insensitive): a simple value
    ''' is decoded, a List(Of T) is refilled from the element's children, another object is read into in place.
    ''' Properties the payload does not name keep their values, so client state on model objects survives updates.
    ''' </summary>
    Friend Shared Sub ReadInto(ByVal Target As Object, ByVal Payload As String)
        If Target Is Nothing Then Return
        For Each E As KeyValuePair(Of String, String) In Elements(Payload)
            Try
                Dim P As PropertyInfo = Target.GetType.GetProperty(E.Key, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If P Is Nothing OrElse P.GetIndexParameters.Length > 0 Then Continue For
                Dim T As Type = P.PropertyType
                If IsSimple(T) Then
                    If P.CanWrite Then P.SetValue(Target, Decode(E.Value, T))
                ElseIf T.IsGenericType AndAlso T.GetGenericTypeDefinition Is GetType(List(Of )) Then
                    Dim Items As IList = CType(P.GetValue(Target), IList)
                    If Items Is Nothing Then Continue For
                    Dim ItemType As Type = T.GetGenericArguments(0)
                    Items.Clear()
                    For Each Item As KeyValuePair(Of String, String) In Elements(E.Value)
                        If IsSimple(ItemType) Then
                            Items.Add(Decode(Item.Value, ItemType))
                        Else
                            Dim O As Object = Activator.CreateInstance(ItemType)
                            ReadInto(O, Item.Value)
                            Items.Add(O)
                        End If
                    Next
                Else
                    ReadInto(P.GetValue(Target), E.Value)
                End If
            Catch ex As Exception
                Globals.SystemError("clsServer.ReadInto", E.Key & ": " & ex.Message)
            End Try
        Next
    End Sub

End Class
