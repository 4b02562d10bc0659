' Stand-in for the chat server, which can't be had here: a client connection with its operator, and a user account of the data file.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>One client connection and, once logged in, its operator.</summary>
Friend Class clsSession
    Public ReadOnly Client As TcpClient
    Private ReadOnly Writer As StreamWriter
    Public Property LoggedIn As Boolean
    ''' <summary>The operator's connection number, unique while the server runs.</summary>
    Public Property Connection As Integer
    Public Property Account As clsAccount
    Public Property DisplayName As String = ""
    Public Property Department As String = ""
    Public Property Status As Integer
    Public Property StatusDescription As String = ""
    ''' <summary>The operator's settings from Login and OperatorSetting: Greeting, TransferMessage, Language, ListenMode, CacheDays, ClientVersion, FocusOnChats.</summary>
    Public ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>An OpenID login waiting for the browser's sign-in: its token, account and Login payload.</summary>
    Public Property OpenIdToken As String = ""
    Public Property OpenIdAccount As clsAccount
    Public Property OpenIdLogin As String = ""

    Public Sub New(ByVal C As TcpClient)
        Client = C
        Writer = New StreamWriter(C.GetStream, New UTF8Encoding(False)) With {.NewLine = vbLf, .AutoFlush = True}
    End Sub

    ''' <summary>Writes one line; a broken connection is noticed by the session's reader.</summary>
    Public Sub Send(ByVal Line As String)
        SyncLock Writer
            Try
                Writer.WriteLine(Line)
            Catch
            End Try
        End SyncLock
    End Sub

    Public Sub Close()
        Try
            Client.Close()
        Catch
        End Try
    End Sub
End Class

''' <summary>A user account of the data file. Its Rights and Options stay raw payload: they go to the client as they are.</summary>
Friend Class clsAccount
    Public Property UserName As String = ""
    Public Property Password As String = ""
    Public Property FullName As String = ""
    Public Property Email As String = ""
    Public Property Department As String = ""
    Public Property GroupName As String = ""
    ''' <summary>Comma-separated skill IDs.</summary>
    Public Property SkillIDs As String = ""
    Public Property RequirePasswordChange As Boolean
    ''' <summary>The user signs in on an OpenID page in the browser instead of with a password.</summary>
    Public Property OpenId As Boolean
    Public Property RightsXml As String = ""
    Public Property OptionsXml As String = ""

    Public Function HasRight(ByVal Name As String) As Boolean
        Return WhosOnClientCore.clsServer.ValueOf(Of Boolean)(RightsXml, Name)
    End Function

    Public Function HasSkill(ByVal ID As String) As Boolean
        Return SkillIDs.Split(","c).Any(Function(S) S.Trim = ID)
    End Function
End Class
