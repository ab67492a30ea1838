Imports System.Xml
Imports RenleTro.ADP

Public Class ADPTests

    ''' <summary>
    ''' Parses each built request, so any builder that emits malformed XML fails here before an
    ''' assertion runs.
    ''' </summary>
    Private Shared Function Load(ByVal xml As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc
    End Function

    <Fact>
    Public Sub BuildsEachRequestWithTheSessionLogon()
        ' Every request below has to carry this TraceLevel and these credentials, which shows the
        ' builders read both from the helper's own state.
        Dim helper As New XMLRequestHelper(TraceLevel:=3) With {.Connection = New Connection("svc", "pw")}
        ' Each of these eight builders is held to the same envelope: the root in the EOAPI
        ' namespace, TraceLevel "3", and a Logon element with the Connection's user name and
        ' password as Session's first child.
        For Each request As String In {helper.BuildGetRequest("O", "G", "I"), helper.BuildGetSetRequest("O", "G", "S"),
                helper.BuildEchoRequest("hi"), helper.BuildDispatchUpdateRequest("Open", "G", "RO1"),
                helper.BuildValidateVINRequest("G", "VIN1", "M", "2009"), helper.BuildVINExplosionRequest("G", "VIN1"),
                helper.BuildVehicleUpdateRequest("Add", "A", "G", "S1", "V1"), helper.BuildDiagnosticsRequest()}
            Dim doc As XmlDocument = Load(request)
            Assert.Equal(XMLRequestHelper.EOAPI_XML_NAMESPACE_URI, doc.DocumentElement.NamespaceURI)
            Assert.Equal("3", doc.DocumentElement.GetAttribute("TraceLevel"))
            ' The path names Session without a prefix, and in XPath that matches only an element
            ' in no namespace, even though the root element is namespaced.
            Dim logon As XmlElement = doc.SelectSingleNode("/*/Session/*[1]")
            Assert.Equal("Logon", logon.Name)
            Assert.Equal("svc", logon.GetAttribute("UserName"))
            Assert.Equal("pw", logon.GetAttribute("Password"))
        Next
        ' The VIN-to-vehicle request is checked separately, for the VIN attribute on its
        ' VEHIDfromVIN element.
        Dim vin As XmlDocument = Load(helper.BuildVehIdfromVINRequest("G", "VIN1"))
        Assert.Equal("VIN1", vin.SelectSingleNode("/*/Session/Execute/VEHIDfromVIN/@VIN").Value)
        ' A diagnostics request holds three GetSet elements under Session.
        Assert.Equal(3, Load(helper.BuildDiagnosticsRequest()).SelectNodes("/*/Session/GetSet").Count)
    End Sub

    <Fact>
    Public Sub ParsesExecuteReplies()
        Dim reply As String = "<Response><Reply type='Execute'><VehicleUpdate Action='Read' StockNo='S1' VehID='V1'>" &
            "<ErrorCode>7</ErrorCode><ErrorMessage>locked</ErrorMessage></VehicleUpdate></Reply></Response>"
        ' The ErrorCode element's text comes back as the integer 7.
        Assert.Equal(7, XMLRequestHelper.ExtractErrorCodeFromEIPReply(reply, "VehicleUpdate"))
        Assert.Equal("locked", XMLRequestHelper.ExtractErrorMessageFromEIPReply(reply, "VehicleUpdate"))
        Assert.Equal("S1", XMLRequestHelper.ExtractAttributeValueFromEIPReply(reply, "VehicleUpdate", "StockNo"))
        ' Asking for one attribute name gives a dictionary with exactly one entry, holding VehID's
        ' value.
        Dim values As IDictionary(Of String, String) = XMLRequestHelper.ExtractAttributeValuesFromEIPReply(reply, "VehicleUpdate", "VehID")
        Assert.Equal("V1", values.Single().Value)
        Dim helper As New XMLRequestHelper With {.Connection = New Connection("svc", "pw")}
        ' The read reply is turned into an update: Action becomes "Update", the named attribute
        ' StockNo gets the new value S2, and VehID is carried over unchanged.
        Dim update As XmlElement = Load(helper.BuildUpdateRequestFromRead(reply, "VehicleUpdate", "StockNo", "S2")).SelectSingleNode("/*/Session/Execute/VehicleUpdate")
        Assert.Equal({"Update", "S2", "V1"}, {update.GetAttribute("Action"), update.GetAttribute("StockNo"), update.GetAttribute("VehID")})
    End Sub

End Class
