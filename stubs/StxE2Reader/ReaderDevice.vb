Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Stand-in base for the TagSys reader stand-ins (shared by the StxE2 and L400 ones): a device on a
' loopback TCP port with a field of ISO 15693 tags that the tester gives it. Each connection's
' bytes go to Answer, which takes the whole request frames from the front and returns the reply.
' A serial reader is reached through a socat pty joined to the port.
Public MustInherit Class ReaderDevice
    Implements IDisposable

    Public ReadOnly Field As New List(Of Iso15693Tag)
    Private mListener As TcpListener
    Private ReadOnly mClients As New List(Of TcpClient)

    Public ReadOnly Property Port As Integer
        Get
            Return CType(mListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Listens on Address:Port at once (port 0 picks a free one, see Port).</summary>
    Protected Sub New(ByVal Address As String, ByVal Port As Integer)
        mListener = New TcpListener(IPAddress.Parse(Address), Port)
        mListener.Start()
        Call New Thread(AddressOf AcceptClients) With {.IsBackground = True}.Start()
    End Sub

    Public Sub [Stop]() Implements IDisposable.Dispose
        mListener.Stop()
        SyncLock mClients
            mClients.ForEach(Sub(c) c.Close())
        End SyncLock
    End Sub

    ''' <summary>Puts the tag with this hexadecimal UID in the field (once) and reports it.</summary>
    Public Overridable Function GiveTag(ByVal Id As String) As Iso15693Tag
        Dim UID As ULong = ULong.Parse(Id, Globalization.NumberStyles.HexNumber)
        SyncLock Field
            Dim Tag As Iso15693Tag = Field.Find(Function(t) t.UID = UID)
            If Tag Is Nothing Then
                Tag = New Iso15693Tag(UID)
                Field.Add(Tag)
            End If
            Return Tag
        End SyncLock
    End Function

    ''' <summary>The first reply that a tag in the field gives to a raw ISO 15693 request, or Nothing.</summary>
    Protected Function Execute(ByVal Request As Byte()) As Byte()
        For Each Tag As Iso15693Tag In Field
            Dim Reply As Byte() = Tag.Execute(Request)
            If Reply IsNot Nothing Then Return Reply
        Next
        Return Nothing
    End Function

    Protected MustOverride Function Answer(ByVal Held As List(Of Byte)) As Byte()

    Private Sub AcceptClients()
        Try
            Do
                Dim Client As TcpClient = mListener.AcceptTcpClient()
                SyncLock mClients
                    mClients.Add(Client)
                End SyncLock
                Call New Thread(Sub() Serve(Client)) With {.IsBackground = True}.Start()
            Loop
        Catch ex As SocketException
            ' Stopped.
        End Try
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Held As New List(Of Byte), Buffer(4095) As Byte
        Try
            Dim Stream As NetworkStream = Client.GetStream()
            Do
                Dim Count As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                If Count = 0 Then Exit Do
                Held.AddRange(Buffer.Take(Count))
                Dim Reply As Byte()
                SyncLock Field
                    Reply = Answer(Held)
                End SyncLock
                Stream.Write(Reply, 0, Reply.Length)
            Loop
        Catch ex As Exception
            ' The peer or Stop closed the connection.
        End Try
        Client.Close()
    End Sub
End Class

Public Module Runner
    ''' <summary>Argument Index of a stand-in's command line (address, port, tag ids...), or Default.</summary>
    Public Function Arg(ByVal Args As String(), ByVal Index As Integer, ByVal [Default] As String) As String
        Return If(Args.Length > Index, Args(Index), [Default])
    End Function

    ''' <summary>
    ''' Runs a started stand-in as a program: gives it the tag ids of the command line (after the
    ''' address and port), then one more for each line of standard input.
    ''' </summary>
    Public Sub Run(ByVal Device As ReaderDevice, ByVal Args As String())
        Console.WriteLine("{0} listening on port {1}", Device.GetType().Name, Device.Port)
        For Each Id As String In Args.Skip(2)
            Device.GiveTag(Id)
        Next
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing Then Thread.Sleep(Timeout.Infinite)
            If Line.Trim() <> "" Then Device.GiveTag(Line.Trim())
        Loop
    End Sub
End Module
