Imports System.IO
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO.IsolatedStorage

''' <summary>
''' Wraps one isolated storage store scoped to the current user and assembly. Every member catches
''' its own exceptions and returns a fallback value (0, False, an empty string or Nothing) instead
''' of throwing, so callers must rely on return values to detect failure.
''' </summary>
Public Class clsIsolatedStorage
    ''' <summary>
    ''' Opened once in the constructor and shared by every member below; being ReadOnly, it cannot
    ''' be replaced after construction.
    ''' </summary>
    Private ReadOnly ISOStore As IsolatedStorageFile

    Public Sub New()
        ' User Or Assembly isolates the store by both user identity and calling assembly identity.
        ' The two Nothing arguments leave the domain and assembly evidence types unset, so the
        ' runtime uses the current ones.
        ISOStore = IsolatedStorageFile.GetStore(IsolatedStorageScope.Assembly Or IsolatedStorageScope.User, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Bytes currently used by the store. Any failure also returns 0, so a caller cannot tell an
    ''' empty store from one whose size could not be read.
    ''' </summary>
    Public ReadOnly Property Size As Long
        Get
            Try
                Return ISOStore.UsedSize
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maximum size of the store; as with Size, 0 is returned on any failure.
    ''' </summary>
    Public ReadOnly Property Quota As Long
        Get
            Try
                Return ISOStore.Quota
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Because this is the Default property, callers can write instance(name) to test whether a
    ''' file exists. An invalid name or an unusable store raises an exception, which is reported as
    ''' False rather than thrown.
    ''' </summary>
    Default Public ReadOnly Property FileExists(FileName As String) As Boolean
        Get
            Try
                If ISOStore.FileExists(FileName) Then
                    Return True
                Else
                    Return False
                End If
            Catch
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the whole file as one string. A missing file, an empty file and a read failure all
    ''' return "", so callers cannot tell these cases apart from the result alone. StreamReader
    ''' detects the encoding from a byte order mark and otherwise reads UTF-8.
    ''' </summary>
    Public Function ReadText(FileName As String) As String
        Try
            Dim Contents As String = ""
            If ISOStore.FileExists(FileName) Then
                Using isoStream As New IsolatedStorageFileStream(FileName, FileMode.Open, ISOStore)
                    Using reader As New StreamReader(isoStream)
                        Contents = reader.ReadToEnd()
                        reader.Close()
                    End Using
                End Using
            End If
            ' Contents is still "" here when the file did not exist.
            Return Contents
        Catch
            ' Failures are passed to SystemError with a label before the empty-string fallback is
            ' returned.
            SystemError("ReadText", "")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns True both when the file was deleted and when it did not exist. False means only that
    ''' FileExists or DeleteFile threw an exception.
    ''' </summary>
    Public Function DeleteFile(Filename As String) As Boolean
        Try
            If ISOStore.FileExists(Filename) Then
                ISOStore.DeleteFile(Filename)
                Return True
            End If
            Return True
        Catch
            ' On an exception the failure goes to SystemError and False is returned, so the file
            ' may still exist.
            SystemError("ReadText", "")
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Replaces the file with Content. The existing file is deleted first because
    ''' FileMode.CreateNew throws if the file is already there; without the delete, every rewrite
    ''' would fail and return False. StreamWriter writes UTF-8 without a byte order mark, which
    ''' ReadText reads back unchanged.
    ''' </summary>
    Public Function WriteText(FileName As String, Content As String) As Boolean
        Try
            If ISOStore.FileExists(FileName) Then ISOStore.DeleteFile(FileName)
            Using isoStream As New IsolatedStorageFileStream(FileName, FileMode.CreateNew, ISOStore)
                Using writer As New StreamWriter(isoStream)
                    writer.Write(Content)
                    writer.Close()
                    ' Returning from inside the Using blocks still disposes both the writer and
                    ' the stream, so the data is flushed before the caller sees True.
                    Return True
                End Using
            End Using
        Catch
            SystemError("WriteText", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Decodes the base64 text and passes the bytes to SaveBinary, so the file holds raw image
    ''' bytes, not text. The old file is deleted before the length check. An empty string therefore
    ''' leaves no file and returns False. Text that is not valid base64 makes FromBase64String
    ''' throw; that is caught and returns False, with the old file already gone.
    ''' </summary>
    Public Function WriteBase64Image(FileName As String, Base64String As String) As Boolean
        Try
            If ISOStore.FileExists(FileName) Then ISOStore.DeleteFile(FileName)
            If Base64String.Length > 0 Then
                Dim Bytes() As Byte = Convert.FromBase64String(Base64String)
                Return SaveBinary(FileName, Bytes)
            Else
                Return False
            End If
        Catch
            SystemError("WriteBase64Image", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes Data as the complete file content. BinaryWriter.Write(Byte()) writes the raw bytes
    ''' with no length prefix, so ReadBinary can read them back by using the stream length. If Data
    ''' is Nothing, the stream has already created an empty file before Write throws, and the method
    ''' returns False.
    ''' </summary>
    Public Function SaveBinary(FileName As String, Data() As Byte) As Boolean
        Try
            If ISOStore.FileExists(FileName) Then ISOStore.DeleteFile(FileName)
            Using isoStream As New IsolatedStorageFileStream(FileName, FileMode.Create, ISOStore)
                Using writer As New BinaryWriter(isoStream)
                    writer.Write(Data)
                    ' Disposal at the end of the Using blocks flushes the writer and closes the
                    ' stream before True reaches the caller.
                    Return True
                End Using
            End Using
        Catch
            SystemError("SaveBinary", "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the whole file as a byte array, or Nothing when the file is missing or any step
    ''' fails. Callers must check for Nothing before using the result.
    ''' </summary>
    Public Function ReadBinary(FileName As String) As Byte()
        Try
            If ISOStore.FileExists(FileName) = False Then Return Nothing
            Using isoStream As New IsolatedStorageFileStream(FileName, FileMode.Open, ISOStore)
                Using reader As New BinaryReader(isoStream)
                    ' Length is a Long. CInt throws OverflowException for files larger than
                    ' Int32.MaxValue bytes, and that exception is caught, so such files also
                    ' return Nothing.
                    Return reader.ReadBytes(CInt(isoStream.Length))
                End Using
            End Using
        Catch
            SystemError("ReadBinary", "")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Whole hours since the file was last written, truncated toward zero. For example, a write 5
    ''' hours 50 minutes ago gives TotalHours of about 5.83, which becomes 5. A missing file returns
    ''' 1000, which acts as a large age for a caller comparing against a threshold. An exception
    ''' returns 0, which looks like a fresh file.
    ''' </summary>
    Public ReadOnly Property GetFileLastWriteHours(FileName As String) As Integer
        Get
            Try
                ' Goes through the Default property, so a failing existence check becomes False
                ' there and this method returns 1000 instead of 0.
                If Me.FileExists(FileName) Then
                    ' Now is a local DateTime converted with the local offset. Subtracting two
                    ' DateTimeOffset values compares UTC instants, so differing offsets do not
                    ' skew the result.
                    Dim FirstDate As DateTimeOffset = Now
                    Dim LastDate As DateTimeOffset = ISOStore.GetLastWriteTime(FileName)
                    Dim Ticks As TimeSpan = FirstDate - LastDate
                    Return CInt(Math.Truncate(Ticks.TotalHours))
                Else
                    Return 1000
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

End Class


''' <summary>
''' Holds the client's English caption strings as public fields that are usable as soon as the
''' object is built. Load later replaces each one with the value returned by TextString.
''' </summary>
Public Class clsDefaultTextStrings
    'Field Caption Strings
    Public ApplicationName As String = "WhosOn"
    Public ApplicationTitle As String = "WhosOn 2018"
    Public OnLine As String = "Online"
    Public Busy As String = "Busy"
    Public BeRightBack As String = "Be Right Back"
    Public Away As String = "Away"
    Public OffLine As String = "Offline"
    Public Favorites As String = "Favorites"
    Public Search As String = "Search"
    Public NoActiveChats As String = "No Active Chats"
    Public NoClosedChats As String = "No Closed Chats"
    Public NoMissedChats As String = "No Missed Chats"
    Public ActiveChats As String = "Active Chats"
    Public ActiveChat As String = "Active Chat"
    Public ClosedChats As String = "My Closed Chats"
    Public MissedChats As String = "Missed Chats"
    Public PendingMissedChats As String = "Pending Missing Chats"
    Public ChatsWaiting As String = "Chats Waiting"
    Public View As String = "View"
    Public SelectS As String = "Select"
    Public Waited As String = "Waited"
    Public Waiting As String = "Waiting"
    Public Monitor As String = "Monitor"
    Public Queued As String = "Queued"
    Public Chatting As String = "Chatting"
    Public Chatted As String = "Chatted"
    Public Invited As String = "Invited"
    Public AlreadyMonitored As String = "Already Monitored"
    Public MyChats As String = "My Chats"
    Public ClosingChats As String = "Closing Chats"
    Public Take As String = "Take"
    Public ConnectedOperators As String = "Connected Operators"
    Public Chats As String = "Chats"
    Public Chat As String = "Chat"
    Public All As String = "All"
    Public Skill As String = "Skill"
    Public Whispers As String = "Whispers"
    Public UploadedFile As String = "Uploaded file"
    Public CannedResponesAvailable As String = "Canned Responses Available"
    Public WaitingForResponse As String = "Waiting For Response"
    Public ResponseStarted As String = "Response Started"
    Public RespondToMessage As String = "Respond To Message"
    Public CallbackWaiting As String = "Call Back Waiting"
    Public CallbackNow As String = "Call Back Now"
    Public IsResponding As String = "Is Responding"
    Public WaitingChats As String = "Waiting Chats"
    Public CallBacks As String = "Call Backs"
    Public Today As String = "Today"
    Public Yesterday As String = "Yesterday"
    Public Close As String = "Close"
    Public WrapUpComplete As String = "Wrap Up Complete"
    Public WrapUpWaiting As String = "Waiting For Wrap Up"
    Public WrapUpDone As String = "Completed"
    Public IsTyping As String = "is typing"
    Public Translating As String = "Translating"
    Public NotTranslating As String = "Not Translating"
    Public ToS As String = "To"
    Public SendFile As String = "Send File"
    Public Ask As String = "Ask"
    Public TransferTo As String = "Transfer To"
    Public CannedResponse As String = "Canned Response"
    Public None As String = "None"
    Public OK As String = "OK"
    Public Yes As String = "Yes"
    Public OfS As String = "Of"
    Public You As String = "You"
    Public NotConnected As String = "Not Connected"
    Public PrevChatCloseAndSend As String = "Close And Send Response Via Email"
    Public PrevChatCloseAndMark As String = "Close and Mark As Responded"
    Public PrevChatMark As String = "Mark As Read"
    Public MonitoredSites As String = "Monitored Sites"
    Public Paused As String = "Paused"
    Public CurrentVisitors As String = "Current Visitors"
    Public Selected As String = "Selected"
    Public Users As String = "Users"
    Public NewS As String = "New"
    Public Save As String = "Save"
    Public Open As String = "Open"
    Public UploadedBy As String = "Uploaded By"
    Public WorkPeriods As String = "Work Periods"
    Public TakenChats As String = "Taken Chats"
    Public NotRead As String = "Not Read"
    ''' <summary>
    ''' Load does not reassign this field, so it keeps this default unless other code sets it.
    ''' </summary>
    Public NotResponsed As String = "Not Responded"
    Public VisitDetailFor As String = "Visit Detail For"
    Public Visitor As String = "Visitor"
    Public OnS As String = "On"
    Public DraveRixNews As String = "DraveRix News"
    ''' <summary>
    ''' The keyboard shortcut is part of the default caption text itself.
    ''' </summary>
    Public CloseChat As String = "Close Chat (Ctrl-Q)"
    Public SoftCloseChat As String = "Wait For Response (Ctrl-W)"
    Public StopMonitoring As String = "Stop Monitoring (Ctrl-Q)"
    Public FileExpired As String = "File no longer exists or has expired"
    Public AveFor As String = "Avg For"
    Public PrevToDate As String = "Prev To Date"
    Public Prospects As String = "Prospects"
    Public Customers As String = "Customers"
    Public NewVisitors As String = "New Visitors"
    Public ReturningVisitors As String = "Returning Visitors"
    Public TotalVisitors As String = "Total Visitors"
    Public ChatRequests As String = "Chat Requests"
    Public PageViews As String = "Page Views"
    Public AnsweredOnTime As String = "Answered On Time"
    Public AveWaitTime As String = "Avg Wait Time"
    Public LeftAMessage As String = "Left A Message"
    Public CannedResponses As String = "Canned Responses"
    Public CannedResponsesMy As String = "My Canned Responses"
    Public At As String = "At"
    Public SentimentScore As String = "Sentiment Score"
    Public Files As String = "Files"
    Public SentimentAndRating As String = "Sentiment & Rating"
    Public Invisible As String = "Invisible"
    Public Loading As String = "Loading"
    Public Spider As String = "Spider"
    Public Viewing As String = "Viewing"
    Public SortBy As String = "Change Sort Order"
    Public DomainName As String = "Domain Name"
    Public Name As String = "Name"
    Public TransferToAll As String = "Send To All"
    Public RequestField As String = "Request Field"
    Public GetAssistance As String = "Get Assistance"
    Public NoTags As String = "No Tags"

    ''' <summary>
    ''' Each assignment passes a key and the field's current value as the second argument. If Load
    ''' runs again, the values from the previous run are therefore passed back in place of the
    ''' original English defaults. Keys mix lbl, txt and mnu prefixes and must be kept exactly as
    ''' written.
    ''' </summary>
    Public Sub Load()
        Try
            ApplicationName = TextString("lblApplicationName", ApplicationName, "", "", "")
            ApplicationTitle = TextString("lblApplicationTitle", ApplicationTitle, "", "", "")
            OnLine = TextString("lblStatusOnline", OnLine, "", "", "")
            Busy = TextString("lblStatusBusy", Busy, "", "", "")
            BeRightBack = TextString("lblStatusBRB", BeRightBack, "", "", "")
            Away = TextString("lblStatusAway", Away, "", "", "")
            OffLine = TextString("lblStatusOffline", OffLine, "", "", "")
            Favorites = TextString("lblStatusFavorites", Favorites, "", "", "")
            Search = TextString("lblSearch", Search, "", "", "")
            NoActiveChats = TextString("txtNoActiveChats", NoActiveChats, "", "", "")
            NoClosedChats = TextString("txtNoClosedChats", NoClosedChats, "", "", "")
            NoMissedChats = TextString("txtNoMissedChats", NoMissedChats, "", "", "")
            ActiveChats = TextString("txtActiveChats", ActiveChats, "", "", "")
            ActiveChat = TextString("txtActiveChat", ActiveChat, "", "", "")
            ClosedChats = TextString("txtClosedChats", ClosedChats, "", "", "")
            Chatted = TextString("lblChatted", Chatted, "", "", "")
            Invited = TextString("lblInvited", Invited, "", "", "")
            ' PendingMissedChats is read from the key txtMissedChats. MissedChats is read
            ' separately from lblTabMissedChats further down, so the two captions can differ.
            PendingMissedChats = TextString("txtMissedChats", PendingMissedChats, "", "", "")
            View = TextString("txtView", View, "", "", "")
            Take = TextString("txtTake", Take, "", "", "")
            SelectS = TextString("txtSelect", SelectS, "", "", "")
            Monitor = TextString("txtMonitor", Monitor, "", "", "")
            Waiting = TextString("txtWaiting", Waiting, "", "", "")
            Waited = TextString("lblWaited", Waited, "", "", "")
            Queued = TextString("txtQueued", Queued, "", "", "")
            Chatting = TextString("txtChatting", Chatting, "", "", "")
            AlreadyMonitored = TextString("txtAlreadyMonitored", AlreadyMonitored, "", "", "")
            ClosingChats = TextString("txtClosingChats", ClosingChats, "", "", "")
            MyChats = TextString("txtMyChats", MyChats, "", "", "")
            ConnectedOperators = TextString("txtConnectedOperators", ConnectedOperators, "", "", "")
            Chat = TextString("txtChat", Chat, "", "", "")
            Chats = TextString("lblTabChats", Chats, "", "", "")
            All = TextString("txtAll", All, "", "", "")
            Skill = TextString("lblSkill", Skill, "", "", "")
            Whispers = TextString("txtWhispers", Whispers, "", "", "")
            UploadedFile = TextString("txtUploadedFile", UploadedFile, "", "", "")
            CannedResponesAvailable = TextString("txtCannedResponsesAvailable", CannedResponesAvailable, "", "", "")
            WaitingForResponse = TextString("txtWaitingForResponse", WaitingForResponse, "", "", "")
            WaitingChats = TextString("txtWaitingChats", WaitingChats, "", "", "")
            ResponseStarted = TextString("txtResponseStarted", ResponseStarted, "", "", "")
            RespondToMessage = TextString("txtRespondToMessage", RespondToMessage, "", "", "")
            IsResponding = TextString("txtIsResponding", IsResponding, "", "", "")
            Today = TextString("txtToday", Today, "", "", "")
            Yesterday = TextString("txtYesterday", Yesterday, "", "", "")
            Close = TextString("lblClose", Close, "", "", "")
            WrapUpComplete = TextString("txtWrapUpComplete", WrapUpComplete, "", "", "")
            WrapUpDone = TextString("txtWrapUpDone", WrapUpDone, "", "", "")
            WrapUpWaiting = TextString("txtWrapUpWaiting", WrapUpWaiting, "", "", "")
            IsTyping = TextString("txtIsTyping", IsTyping, "", "", "")
            ToS = TextString("lblTo", ToS, "", "", "")
            Translating = TextString("txtTranslating", Translating, "", "", "")
            NotTranslating = TextString("txtNotTranslating", NotTranslating, "", "", "")
            Ask = TextString("txtAsk", Ask, "", "", "")
            TransferTo = TextString("lblTransferTo", TransferTo, "", "", "")
            CannedResponse = TextString("txtCannedResponse", CannedResponse, "", "", "")
            None = TextString("txtNone", None, "", "", "")
            OK = TextString("txtOK", OK, "", "", "")
            NotConnected = TextString("lblNotConnected", NotConnected, "", "", "")
            PrevChatCloseAndSend = TextString("txtPrevChatCloseAndSend", PrevChatCloseAndSend, "", "", "")
            PrevChatCloseAndMark = TextString("txtPrevChatCloseAndMark", PrevChatCloseAndMark, "", "", "")
            PrevChatMark = TextString("txtPrevChatMark", PrevChatMark, "", "", "")
            MonitoredSites = TextString("lblMonitoredSites", MonitoredSites, "", "", "")
            Paused = TextString("txtPaused", Paused, "", "", "")
            CurrentVisitors = TextString("txtCurrentVisitors", CurrentVisitors, "", "", "")
            Selected = TextString("txtSelected", Selected, "", "", "")
            Users = TextString("mnuUsers", Users, "", "", "")
            WorkPeriods = TextString("mnuWorkPeriods", WorkPeriods, "", "", "")
            MissedChats = TextString("lblTabMissedChats", MissedChats, "", "", "")
            NewS = TextString("lblNew", NewS, "", "", "")
            Save = TextString("lblSave", Save, "", "", "")
            TakenChats = TextString("txtTakenChats", TakenChats, "", "", "")
            NotRead = TextString("txtNotRead", NotRead, "", "", "")
            VisitDetailFor = TextString("lblChatVisitDetailFor", VisitDetailFor, "", "", "")
            Visitor = TextString("txtVisitor", Visitor, "", "", "")
            ' Unlike the other calls, this one passes " " as the third argument, and the result is
            ' trimmed, so no leading or trailing spaces remain in the caption.
            ChatsWaiting = TextString("txtChatsWaiting", ChatsWaiting, " ", "", "").Trim
            OnS = TextString("txtOn", OnS, "", "", "")
            Open = TextString("txtOpen", Open, "", "", "")
            UploadedBy = TextString("txtUploadedBy", UploadedBy, "", "", "")
            DraveRixNews = TextString("lblNews", DraveRixNews, "", "", "")
            SoftCloseChat = TextString("lblTipChatSoftClose", SoftCloseChat, "", "", "")
            CloseChat = TextString("lblTipChatClose", CloseChat, "", "", "")
            StopMonitoring = TextString("lblTipStopMonitor", StopMonitoring, "", "", "")
            FileExpired = TextString("txtExpired", FileExpired, "", "", "")
            AveFor = TextString("txtAveFor", AveFor, "", "", "")
            PrevToDate = TextString("txtPrevToDate", PrevToDate, "", "", "")
            Prospects = TextString("txtProspects", Prospects, "", "", "")
            Customers = TextString("txtCustomers", Customers, "", "", "")
            NewVisitors = TextString("txtNewVisitors", NewVisitors, "", "", "")
            TotalVisitors = TextString("txtTotalVisitors", TotalVisitors, "", "", "")
            ChatRequests = TextString("txtChatRequests", ChatRequests, "", "", "")
            PageViews = TextString("txtPageViews", PageViews, "", "", "")
            AnsweredOnTime = TextString("txtAnsweredOnTime", AnsweredOnTime, "", "", "")
            SentimentAndRating = TextString("txtSentimentRating", SentimentAndRating, "", "", "")
            AveWaitTime = TextString("txtAveWaitTime", AveWaitTime, "", "", "")
            LeftAMessage = TextString("txtLeftMessage", LeftAMessage, "", "", "")
            CannedResponses = TextString("lblCannedResponses", CannedResponses, "", "", "")
            CannedResponsesMy = TextString("lblCannedResponsesMy", CannedResponsesMy, "", "", "")
            At = TextString("txtAt", At, "", "", "")
            SentimentScore = TextString("lblTipChatSentiment", SentimentScore, "", "", "")
            Files = TextString("lblTabFiles", Files, "", "", "")
            Invisible = TextString("txtInvisible", Invisible, "", "", "")
            ReturningVisitors = TextString("txtReturningVisitors", ReturningVisitors, "", "", "")
            Loading = TextString("lblLoading", Loading, "", "", "")
            Spider = TextString("lblSpider", Spider, "", "", "")
            Viewing = TextString("lblViewing", Viewing, "", "", "")
            SortBy = TextString("lblSortBy", SortBy, "", "", "")
            DomainName = TextString("lblDomainName", DomainName, "", "", "")
            Name = TextString("lblName", Name, "", "", "")
            CallbackWaiting = TextString("txtCallBackWaiting", CallbackWaiting, "", "", "")
            CallbackNow = TextString("txtCallBackNow", CallbackNow, "", "", "")
            CallBacks = TextString("txtCallBacks", CallBacks, "", "", "")
            TransferToAll = TextString("lblTransferToAll", TransferToAll, "", "", "")
            GetAssistance = TextString("lblTipGetAssistance", GetAssistance, "", "", "")
            ' The returned text has any shortcut suffix removed. For example, "Send File (Ctrl-U)"
            ' becomes "Send File" after Replace and Trim. The next line does the same with
            ' "(Ctrl-M)".
            SendFile = TextString("lblTipChatSendFile", SendFile, "", "", "").Replace("(Ctrl-U)", "").Trim
            RequestField = TextString("lblTipChatDynamic", RequestField, "", "", "").Replace("(Ctrl-M)", "").Trim
            ' These four calls pass literal English text rather than the field, so each run of
            ' Load supplies the same defaults whatever the fields held before.
            Yes = TextString("txtYes", "Yes", "", "", "")
            OfS = TextString("txtOf", "Of", "", "", "")
            You = TextString("txtYou", "You", "", "", "")
            NoTags = TextString("lblNoTags", "No Tags", "", "", "")
        Catch
            ' An exception part-way through leaves the fields already assigned with their new
            ' values and the rest with their previous ones.
            SystemError("clsDefaultTextStrings.Load", "")
        End Try
    End Sub
End Class

''' <summary>
''' Measures how long the interactive session has gone without keyboard or mouse input. It compares
''' the tick of the last input event, read through the Win32 GetLastInputInfo call, with
''' Environment.TickCount. Both values count milliseconds on the same system clock.
''' </summary>
Public Class clsIdleTime
    ''' <summary>
    ''' Sequential layout makes the marshaller pass the fields in their declared order, matching the
    ''' native structure.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential)>
    Structure LASTINPUTINFO
        ''' <summary>
        ''' Must hold the structure size, 8 bytes for two Int32 fields, before the call is made; the
        ''' function checks this value.
        ''' </summary>
        Public cbSize As Integer
        ''' <summary>
        ''' Tick count in milliseconds at the last input event, filled in by the native call. The
        ''' native unsigned value is held here in a signed Int32.
        ''' </summary>
        Public dwTime As Integer
    End Structure

    ''' <summary>
    ''' ByRef lets the native function fill in the caller's structure; the Boolean result reports
    ''' whether it succeeded.
    ''' </summary>
    Private Declare Function GetLastInputInfo Lib "User32.dll" (ByRef lastInput As LASTINPUTINFO) As Boolean

    Public ReadOnly Property IdleSeconds As Integer
        Get
            Try
                Dim LII As New LASTINPUTINFO
                ' Marshal.SizeOf measures the marshalled layout, which is 8 here, and stores it in
                ' cbSize as the call requires.
                LII.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(LII)
                If GetLastInputInfo(LII) Then
                    ' Both values are Int32 millisecond ticks. VB checks integer overflow by
                    ' default, so a difference that overflows throws, and the Catch turns that
                    ' into 0.
                    Dim Ticks As System.Int32 = System.Environment.TickCount - LII.dwTime
                    ' CInt rounds to the nearest integer, and exact halves go to the even number.
                    ' For example, 2500 ms gives 2.5, which becomes 2, while 3500 ms gives 3.5,
                    ' which becomes 4.
                    Return CInt(Ticks / 1000.0)
                Else
                    ' A failed GetLastInputInfo call is reported as no idle time rather than as an
                    ' error.
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Uses the same calculation as IdleSeconds, but in minutes and with the same rounding. For
    ''' example, 90000 ms gives 1.5, which rounds to 2, while 150000 ms gives 2.5, which also rounds
    ''' to 2.
    ''' </summary>
    Public ReadOnly Property IdleMinutes As Integer
        Get
            Try
                Dim LII As New LASTINPUTINFO
                LII.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(LII)
                If GetLastInputInfo(LII) Then
                    Dim Ticks As System.Int32 = System.Environment.TickCount - LII.dwTime
                    Return CInt(Ticks / 1000.0 / 60.0)
                Else
                    Return 0
                End If
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Estimates when input last happened by subtracting IdleSeconds from the current time. Because
    ''' IdleSeconds is rounded, the result is accurate only to about a second.
    ''' </summary>
    Public ReadOnly Property LastActiveTime As DateTime
        Get
            Try
                Dim Seconds As Integer = IdleSeconds
                ' Zero covers both no measurable idle time and a failed reading; in either case
                ' the current time is returned.
                If Seconds > 0 Then
                    ' Multiplying by -1 turns the idle span into a negative offset, so the result
                    ' is that many seconds in the past.
                    Return Now.AddSeconds(Seconds * -1)
                Else
                    Return Now
                End If
            Catch
                Return Now
            End Try
        End Get
    End Property

End Class
