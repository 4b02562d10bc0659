' Status of the server itself, for super admins (clsServer.ServerStatus).
Public Class clsServerStatus
    ''' <summary>
    ''' Holds the server's own status as plain values. Each string starts as "" and each number or
    ''' date at its default until filled, so a status that has not been received reads as empty
    ''' rather than Nothing. The monitored sites sit in Sites, and FirstSite reads from that list.
    ''' </summary>
    Public Property Application As String = ""
    Public Property Build As String = ""
    Public Property SerialNumber As String = ""
    Public Property IsEvaluation As Boolean
    ''' <summary>
    ''' Stays at Date.MinValue until a value is assigned, which can happen when IsEvaluation is
    ''' False.
    ''' </summary>
    Public Property EvaluationExpires As Date
    Public Property LicencedUsers As Integer
    Public Property RegisteredContact As String = ""
    Public Property HostNameChat As String = ""
    Public Property HostNameClients As String = ""
    Public Property StartedDate As Date
    Public Property UpTime As String = ""
    Public Property UsersConnected As Integer
    Public Property UsersPeakToday As Integer
    Public Property CurrentVisitors As Integer
    Public Property PeakVisitors As Integer
    Public Property ChatsToday As Integer
    Public Property PageViews As Integer
    Public Property PendingDNS As Integer
    Public Property BytesServed As Long
    Public Property DatabaseSize As String = ""
    Public Property FreeDiskSpace As String = ""
    Public Property DebugLogModeOn As Boolean
    Public Property GatewayServiceStatus As String = ""
    Public Property QueryServiceStatus As String = ""
    ''' <summary>
    ''' The list is created once with the object and cannot be replaced from outside, so callers can
    ''' only change its contents.
    ''' </summary>
    Public ReadOnly Property Sites As New List(Of clsServerStatusSite)

    ''' <summary>The first monitored site, Nothing when there is none.</summary>
    Public ReadOnly Property FirstSite As clsServerStatusSite
        Get
            ' "First" follows the order in which entries were added to Sites.
            Return Sites.FirstOrDefault
        End Get
    End Property
End Class
