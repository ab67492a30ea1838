Imports RenleTro.Logger

Namespace RENTAVIK
    <HideModuleName()> _
    Module Misc

        ''' <summary>
        ''' Builds the prefix "RENTAVIK: ", then "Session &lt;remote IP&gt;: " when either argument
        ''' is given ("???" if only the channel is known), then "Channel &lt;n&gt;: ". Filtering is
        ''' left to AppLogger.
        ''' </summary>
        Friend Sub LogMsg(ByVal Session As Session, ByVal Channel As Channel, ByVal Level As LogLevel, ByVal Fmt As String, ByVal ParamArray Params() As Object)
            Dim s As String = "RENTAVIK: "
            If (Session IsNot Nothing) OrElse (Channel IsNot Nothing) Then
                Dim SessStr As String
                If Session IsNot Nothing Then
                    SessStr = Session.RemoteIPAddress.ToString()
                Else
                    SessStr = "???"
                End If
                s &= String.Format("Session {0}: ", SessStr)
                If Channel IsNot Nothing Then
                    s &= String.Format("Channel {0}: ", Channel.Number)
                End If
            End If
            RenleTro.Logger.AppLogger.LogMsg(Level, s & Fmt, Params)
        End Sub

    End Module

End Namespace
