' Stand-in for the maker's RenleTro.Logger library: only the members the Core calls.
Namespace RenleTro.Logger

    ''' <summary>
    ''' Lower values are more severe.
    ''' </summary>
    Public Enum LogLevel
        SEVERE
        WARNING
        FINE
    End Enum

    Public Class AppLogger

        ''' <summary>
        ''' LogMsg writes only this level and the more severe ones; LogMsgUncond writes every level.
        ''' </summary>
        Private Const LOGGED_LEVEL As LogLevel = LogLevel.WARNING

        Public Shared Sub LogMsg(Level As LogLevel, Format As String, ParamArray Args() As Object)
            If Level <= LOGGED_LEVEL Then LogMsgUncond(Level, String.Format(Format, Args))
        End Sub

        Public Shared Sub LogMsgUncond(Level As LogLevel, Message As String)
            Console.Error.WriteLine("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", DateTime.Now, Level, Message)
        End Sub

    End Class

End Namespace
