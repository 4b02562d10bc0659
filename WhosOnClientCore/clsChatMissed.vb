' A chat no operator answered, kept for a later response or call back (clsServer.MissedChats).
Public Class clsChatMissed
    Public Property ChatUID As String = ""
    Public Property Site As clsSite
    Public Property Dated As Date
    Public Property VisitorName As String = ""
    Public Property EmailAddress As String = ""
    Public Property PhoneNumber As String = ""
    Public Property Department As String = ""
    ''' <summary>Names of the skills the chat asked for.</summary>
    Public Property Skills As String = ""
    Public Property CountryName As String = ""
    Public Property City As String = ""
    Public Property OrganisationName As String = ""
    Public Property MessageDigest As String = ""
    Public Property CRMURL As String = ""
    Public Property PreviousChat As clsPreviousChat
    ''' <summary>Lines the operator has written in response (added by the client).</summary>
    Public Property ResponseLines As List(Of clsChatLine)
    Public Property ResponseStarted As Boolean
    Public Property ResponseStartedBy As String = ""
    ''' <summary>The visitor asked to be called back.</summary>
    Public Property WantsCallback As Boolean
    ''' <summary>When the visitor wants the call back; a callback is ready from then on.</summary>
    Public Property CallbackTime As Date
    Public Property CallbackStarted As Boolean
    Public Property CallbackStartedAt As Date
    ''' <summary>Set by the client once it has shown the callback popup.</summary>
    Public Property NotificationSent As Boolean

    Public Sub New()
        ResponseLines = New List(Of clsChatLine)
        PreviousChat = New clsPreviousChat
    End Sub

    Public ReadOnly Property DepartmentAndSkills As String
        Get
            Return clsPreviousChat.JoinNonEmpty(Department, Skills)
        End Get
    End Property

    Public ReadOnly Property CountryAndCity As String
        Get
            Return clsPreviousChat.JoinNonEmpty(CountryName, City)
        End Get
    End Property

    ''' <summary>A callback the visitor asked for that nobody has started yet.</summary>
    Friend ReadOnly Property IsCallbackWaiting As Boolean
        Get
            Return WantsCallback And Not CallbackStarted
        End Get
    End Property

    ''' <summary>A waiting callback whose time has come.</summary>
    Friend ReadOnly Property IsCallbackReady As Boolean
        Get
            Return IsCallbackWaiting AndAlso CallbackTime <= Now
        End Get
    End Property
End Class
