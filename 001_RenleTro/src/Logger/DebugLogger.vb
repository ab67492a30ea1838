' Sends log messages to the debug output through System.Diagnostics.Debug, with the line text
' built by the base Logger's FormatMessage.
Option Strict On

Namespace Logger

<CLSCompliant(True)>
Public Class DebugLogger
    Inherits Logger

    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal LogLevel As LogLevel)
        MyBase.New(LogLevel)
    End Sub

    ''' <summary>
    ''' Returns True once the line is written and False if formatting or writing throws, so a bad
    ''' format string never reaches the caller.
    ''' </summary>
    Protected Friend Overrides Function LogMessage(
            ByVal Timestamp As DateTime,
            ByVal Level As LogLevel,
            ByVal Fmt As String, ByVal ParamArray Params() As Object) As Boolean
        Try
            System.Diagnostics.Debug.WriteLine(Me.FormatMessage(Timestamp, Level, Fmt, Params))
            Return True
        Catch ex As Exception
            '  Don't cause the calling code to bomb out, just because
            '  logging should somehow fail.
        End Try
        Return False
    End Function
End Class

End Namespace
