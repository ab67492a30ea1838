Imports System.IO

''' <summary>
''' A serial line for a test: socat makes a pseudo-terminal for the code under test and joins it to
''' Peer (its own standard input and output by default, or an address such as TCP:127.0.0.1:port),
''' at a name of the temporary folder or at Link; the name is removed after.
''' </summary>
Public Class SocatPty
    Implements IDisposable

    Public ReadOnly PortName As String = Path.Combine(Path.GetTempPath(), "pty" & Guid.NewGuid().ToString("N").Substring(0, 8))
    Public ReadOnly Socat As Process

    Public Sub New(Optional ByVal Peer As String = "STDIO", Optional ByVal Link As String = Nothing)
        If Link IsNot Nothing Then PortName = Link
        Socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0} {1}", PortName, Peer)) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim Deadline As Date = Now.AddSeconds(5)
        Do Until File.Exists(PortName) OrElse Now > Deadline
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Socat.HasExited Then Socat.Kill()
        Socat.WaitForExit()
        File.Delete(PortName)
    End Sub
End Class
