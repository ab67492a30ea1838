Imports System.Xml

Namespace ADP

''' <summary>
''' The login a request is sent under. XMLRequestHelper.BuildDMSRequest calls WriteTo as the first
''' content of each request's Session element, before the request fragments:
''' &lt;Logon UserName="..." Password="..."/&gt;.
''' </summary>
Public Class Connection
    Private ReadOnly mUserName As String
    Private ReadOnly mPassword As String

    Public Sub New(ByVal UserName As String, ByVal Password As String)
        mUserName = UserName
        mPassword = Password
    End Sub

    Public Sub WriteTo(ByVal xw As XmlWriter)
        xw.WriteStartElement("Logon")
        xw.WriteAttributeString("UserName", mUserName)
        xw.WriteAttributeString("Password", mPassword)
        xw.WriteEndElement()
    End Sub

End Class

End Namespace
