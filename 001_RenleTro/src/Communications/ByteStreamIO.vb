' Base class for byte-stream links. Subclasses push received bytes through OnDataRx, which raises
' DataRx and, when LineDelimiter is set, splits the bytes into lines raised through LineRx.
' PartialLine carries an unterminated tail from one call to the next, so receive calls on one
' connection must arrive in order and must not overlap. Subclasses supply the sized Send,
' Disconnect and IsConnected; the text and array Send overloads pass their bytes to the sized one.
Imports System.Text
Imports RenleTro.Logger

Namespace Communications

Public MustInherit Class ByteStreamIO

    Public Delegate Sub ConnectionStatusChangedDelegate(ByVal Sender As ByteStreamIO, ByVal IsConnected As Boolean)
    Public Delegate Sub DataRxDelegate(ByVal Sender As ByteStreamIO, ByVal Data() As Byte, ByVal Count As Integer)
    Public Delegate Sub LineRxDelegate(ByVal Sender As ByteStreamIO, ByVal Line As String)

    Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
    Public Event DataRx As DataRxDelegate
    Public Event LineRx As LineRxDelegate

    ''' <summary>
    ''' Nothing turns line splitting off; DataRx still fires either way.
    ''' </summary>
    Protected mLineDelimiter As String = Nothing
    Protected PartialLine As String = ""

    Public Sub New()
    End Sub

    Public Property LineDelimiter() As String
        Get
            Return mLineDelimiter
        End Get
        Set(ByVal value As String)
            mLineDelimiter = value
        End Set
    End Property

    Public Overridable Overloads Function Send(ByVal Text As String) As Boolean
        ' Outgoing text is encoded as UTF-8, but received bytes are decoded as ASCII in
        ' ProcessLines, so received bytes above 127 become '?'.
        Dim Buffer() As Byte = System.Text.Encoding.UTF8.GetBytes(Text)
        Return Send(Buffer, Buffer.Length)
    End Function

    Public Overridable Overloads Function Send(ByVal Buffer() As Byte) As Boolean
        Return Send(Buffer, Buffer.Length)
    End Function

    Public MustOverride Overloads Function Send(ByVal Buffer() As Byte, ByVal Size As Integer) As Boolean

    Public MustOverride Overloads Sub Disconnect()

    Public MustOverride ReadOnly Property IsConnected() As Boolean

    Protected Overridable Sub OnConnectionStatusChanged(ByVal IsConnected As Boolean)
        RaiseEvent ConnectionStatusChanged(Me, IsConnected)
    End Sub

    Protected Overridable Sub OnDataRx(ByVal Data() As Byte, ByVal Count As Integer)
        RaiseEvent DataRx(Me, Data, Count)
        ' Lines are split only after the raw DataRx handlers have run.
        If mLineDelimiter IsNot Nothing Then
            ProcessLines(Data, Count, mLineDelimiter)
        End If
    End Sub

    Protected Overridable Sub OnLineRx(ByVal Line As String)
        RaiseEvent LineRx(Me, Line)
    End Sub

    Private Sub ProcessLines(ByVal Data() As Byte, ByVal Count As Integer, ByVal Delimiter As String)
        Dim LineBuffer As String
        Try
            ' Example with delimiter CR LF: PartialLine "AB" and data "C" CR LF "DE" give "ABC" CR
            ' LF "DE". The split yields "ABC" and "DE"; "ABC" is raised and "DE" is kept. A
            ' delimiter split across two reads is still found, because the buffers are joined
            ' first.
            LineBuffer = PartialLine & System.Text.Encoding.ASCII.GetString(Data, 0, Count)
            If LineBuffer IsNot Nothing AndAlso LineBuffer.Length > 0 Then
                Dim Separator() As String = {Delimiter}
                Dim Lines() As String = LineBuffer.Split(Separator, System.StringSplitOptions.None)
                If Lines.Length > 0 Then
                    ' The last piece never ends in a delimiter, so it is kept for the next call.
                    ' Data ending exactly on a delimiter leaves an empty tail.
                    PartialLine = Lines(Lines.Length - 1)
                    Array.Resize(Lines, Lines.Length - 1)
                    For Each Line As String In Lines
                        ' Each line's handler call is isolated, so one failing handler does not
                        ' stop the remaining lines.
                        Try
                            OnLineRx(Line)
                        Catch lineEx As Exception
                            AppLogger.LogMsg(LogLevel.Error, "Exception in ByteStreamIO LineRx handler: {0}", lineEx.Message)
                        End Try
                    Next
                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Exception in ByteStreamIO line processing: {0}", ex.Message)
        End Try
    End Sub
End Class


End Namespace
