' Stand-in for the name web service (GetName.asmx) that WebM.NIMS_RFID_services_pubService calls, a
' SOAP 1.1 service which can't be had here. It listens on http://127.0.0.1:PORT/ (any path) and
' answers the GetName(SSN) operation, document/literal wrapped, with the person that its directory
' holds for that SSN (a response without a result when there is none). The directory is given as
' entries "SSN,FirstName,LastName" or files of such lines.
' As a program: mono NameService.exe PORT ENTRY-OR-FILE ...
Imports System.IO
Imports System.Net
Imports System.Threading

Public Class NameService
    Implements IDisposable

    Private Shared ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    Private ReadOnly Listener As New HttpListener()
    Private ReadOnly People As New Dictionary(Of String, String())

    Public Shared Sub Main(ByVal Args() As String)
        Using Service As New NameService(CInt(Args(0)), Args.Skip(1).ToArray())
            Console.WriteLine("Name service on http://127.0.0.1:{0}/ with {1} people; Enter stops it", Args(0), Service.People.Count)
            Console.ReadLine()
        End Using
    End Sub

    Public Sub New(ByVal Port As Integer, ByVal ParamArray Directory() As String)
        For Each Entry As String In Directory.SelectMany(Function(d) If(File.Exists(d), File.ReadAllLines(d), {d}))
            Dim Fields() As String = Entry.Split(","c)
            If Fields.Length = 3 Then People(Fields(0).Trim()) = {Fields(1).Trim(), Fields(2).Trim()}
        Next
        Listener.Prefixes.Add("http://127.0.0.1:" & Port & "/")
        Listener.Start()
        Dim Server As New Thread(AddressOf Serve) With {.IsBackground = True}
        Server.Start()
    End Sub

    Private Sub Serve()
        Do
            Dim Context As HttpListenerContext
            Try
                Context = Listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim Reply As XElement
            Try
                ' The body's element names the operation and carries its parameters, in the
                ' service's namespace.
                Dim Request As XElement = XDocument.Load(Context.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
                Dim Ns As XNamespace = Request.Name.Namespace
                If Request.Name.LocalName <> "GetName" Then Throw New InvalidOperationException("Unknown operation " & Request.Name.LocalName)
                Dim Person() As String = Nothing
                People.TryGetValue(CStr(Request.Element(Ns + "SSN")), Person)
                Reply = New XElement(Ns + "GetNameResponse",
                                     If(Person Is Nothing, Nothing, New XElement(Ns + "GetNameResult", New XElement(Ns + "FirstName", Person(0)), New XElement(Ns + "LastName", Person(1)))))
            Catch ex As Exception
                Context.Response.StatusCode = 500
                Reply = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message))
            End Try
            Dim Body() As Byte = Text.Encoding.UTF8.GetBytes(New XDocument(New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", Reply))).ToString())
            Context.Response.ContentType = "text/xml; charset=utf-8"
            Context.Response.OutputStream.Write(Body, 0, Body.Length)
            Context.Response.Close()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Close()
    End Sub
End Class
