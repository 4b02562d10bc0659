' The wrap-up form of a chat (clsChat.WrapUp): what the site asks the operator to record when a chat ends.
Public Class clsChatWrapUp
    Public Property Enabled As Boolean
    Public Property Required As Boolean
    ''' <summary>When the form shows: "session start", "session end", "window close", … (lower-cased by the client).</summary>
    Public Property Show As String = ""
    ''' <summary>"list", "buttons", "hyperlink" or "menu".</summary>
    Public Property Type As String = ""
    Public Property MenuName As String = ""
    Public Property Message As String = ""
    ''' <summary>"|"-separated values, "url|text" for hyperlink, or menu XML.</summary>
    Public Property Options As String = ""
    ''' <summary>The chosen value (written by the client).</summary>
    Public Property Value As String = ""
    ''' <summary>Set by the client once a value is chosen.</summary>
    Public Property Done As Boolean
    ''' <summary>Set by core when the value has gone to the server.</summary>
    Public Property Sent As Boolean
End Class
