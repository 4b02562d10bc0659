' My.Resources for the client: the tray icon and the two notification sounds, embedded from Resources\ (see the .vbproj).
' They are read as plain embedded files, so no .resx (and no serialized non-string resources) is needed.
Namespace My.Resources
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        ''' <summary>
        ''' A new stream on each call, so every SoundPlayer reads its own copy.
        ''' </summary>
        Private Function Embedded(ByVal Name As String) As Global.System.IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream(Name)
        End Function

        Friend ReadOnly Property AppIcon() As Global.System.Drawing.Icon
            Get
                Return New Global.System.Drawing.Icon(Embedded("AppIcon.ico"))
            End Get
        End Property

        Friend ReadOnly Property Windows_Notify_Messaging() As Global.System.IO.Stream
            Get
                Return Embedded("Windows_Notify_Messaging.wav")
            End Get
        End Property

        Friend ReadOnly Property chatreq() As Global.System.IO.Stream
            Get
                Return Embedded("chatreq.wav")
            End Get
        End Property
    End Module
End Namespace
