' Builds XML request strings for a remote request endpoint and reads values back out of its XML
' replies. Element builders write one fragment each (Get, GetSet, Execute or Echo) through a
' writer with no XML declaration. Request builders then pass those fragments to BuildDMSRequest,
' which wraps them in a namespaced Request root that carries this instance's option flags and a
' Session element filled by the Connection. Connection must be set before any request is built,
' because BuildDMSRequest calls its WriteTo unconditionally. The shared Extract functions parse a
' reply with external resolution disabled and look for the named element under a Reply whose type
' attribute is Execute.
Imports System.Xml
Imports System.Text

Namespace ADP

Public Class XMLRequestHelper
    ''' <summary>
    ''' Prefix and URI bound on the Request root only; child elements such as Session are written
    ''' without a prefix or namespace.
    ''' </summary>
    Public Const EOAPI_XML_NAMESPACE As String = "eoapi"
    Public Const EOAPI_XML_NAMESPACE_URI As String = "http://www.adp.com/eoapi"
    Public Const EOAPI_XML_VERSION As String = "1.0"
    Public Const EOAPI_CONNECTION_PORT_DEFAULT As Integer = 10223
    Public Const EOAPI_MIN_TRACE_LEVEL As Integer = 0
    Public Const EOAPI_MAX_TRACE_LEVEL As Integer = 9

    ''' <summary>
    ''' These defaults match the constructor's optional parameters. BuildDMSRequest writes an
    ''' attribute only when a flag differs from its default, so a trace level of 1 adds nothing to
    ''' the request.
    ''' </summary>
    Private mShowUnknownElementErrors As Boolean = True
    Private mPreserveControlSequences As Boolean = False
    Private mSuppressEmptyTags As Boolean = False
    Private mEliminateNamespace As Boolean = False
    Private mTraceLevel As Integer = 1
    Private mPassThroughBadRecords As Boolean = False
    ''' <summary>
    ''' Supplies the Session content of every request; it stays Nothing until the property is set.
    ''' </summary>
    Private mConnection As Connection

    Private mIncludeTimeDate As Boolean = False

    ''' <summary>
    ''' Stores TraceLevel exactly as given; only the property setter enforces the 0 to 9 range.
    ''' </summary>
    Public Sub New(Optional ByVal ShowUnknownElementErrors As Boolean = True, Optional ByVal PreserveControlSequences As Boolean = False, Optional ByVal SuppressEmptyTags As Boolean = False, Optional ByVal EliminateNamespace As Boolean = False, Optional ByVal TraceLevel As Integer = 1, Optional ByVal PassThroughBadRecords As Boolean = False)
        mShowUnknownElementErrors = ShowUnknownElementErrors
        mPreserveControlSequences = PreserveControlSequences
        mSuppressEmptyTags = SuppressEmptyTags
        mEliminateNamespace = EliminateNamespace
        mTraceLevel = TraceLevel
        mPassThroughBadRecords = PassThroughBadRecords
    End Sub

    Public Property ShowUnknownElementErrors() As Boolean
        Get
            Return mShowUnknownElementErrors
        End Get
        Set(ByVal value As Boolean)
            mShowUnknownElementErrors = value
        End Set
    End Property

    Public Property PreserveControlSequences() As Boolean
        Get
            Return mPreserveControlSequences
        End Get
        Set(ByVal value As Boolean)
            mPreserveControlSequences = value
        End Set
    End Property

    Public Property SuppressEmptyTags() As Boolean
        Get
            Return mSuppressEmptyTags
        End Get
        Set(ByVal value As Boolean)
            mSuppressEmptyTags = value
        End Set
    End Property

    Public Property EliminateNamespace() As Boolean
        Get
            Return mEliminateNamespace
        End Get
        Set(ByVal value As Boolean)
            mEliminateNamespace = value
        End Set
    End Property

    Public Property TraceLevel() As Integer
        Get
            Return mTraceLevel
        End Get
        Set(ByVal value As Integer)
            ' Accepts 0 through 9 inclusive. For example, 10 throws ArgumentOutOfRangeException
            ' and leaves the current level unchanged.
            If value < 0 Or 9 < value Then
                Dim msg As String = String.Format("Trace Lavel must be between {0} and {1}",
                                                  EOAPI_MIN_TRACE_LEVEL,
                                                  EOAPI_MAX_TRACE_LEVEL)
                Throw New ArgumentOutOfRangeException("TraceLevel", value, msg)
            End If
            mTraceLevel = value
        End Set
    End Property

    Public Property PassThroughBadRecords() As Boolean
        Get
            Return mPassThroughBadRecords
        End Get
        Set(ByVal value As Boolean)
            mPassThroughBadRecords = value
        End Set
    End Property

    Public Property Connection() As Connection
        Get
            Return mConnection
        End Get
        Set(ByVal value As Connection)
            mConnection = value
        End Set
    End Property

    Public Property IncludeTimeDate() As Boolean
        Get
            Return mIncludeTimeDate
        End Get
        Set(ByVal value As Boolean)
            mIncludeTimeDate = value
        End Set
    End Property

    '--- EIP Http Server Message Building ------------------------------------------------------------------
    Public Function BuildGetElement(ByVal [Object] As String, ByVal Group As String, ByVal ItemId As String) As String
        Dim xmlText As New StringBuilder
        Dim xw As XmlWriter = NewXmlWriter(xmlText)
        xw.WriteStartElement("Get")
        xw.WriteElementString("Object", [Object])
        xw.WriteElementString("Group", Group)
        xw.WriteElementString("ItemId", ItemId)
        xw.WriteEndElement()
        ' Close flushes pending output into the StringBuilder, so ToString is read only after it
        ' to get the whole fragment.
        xw.Close()

        Return xmlText.ToString
    End Function

    Public Function BuildGetSetElement(ByVal [Object] As String, ByVal Group As String, Optional ByVal Selection As String = Nothing) As String
        Dim xmlText As New StringBuilder
        Dim xw As XmlWriter = NewXmlWriter(xmlText)
        xw.WriteStartElement("GetSet")
        xw.WriteElementString("Object", [Object])
        xw.WriteElementString("Group", Group)
        ' A Nothing or empty Selection is left out, so no empty Selection element is sent.
        If Not String.IsNullOrEmpty(Selection) Then
            xw.WriteElementString("Selection", Selection)
        End If
        xw.WriteEndElement()
        xw.Close()

        Return xmlText.ToString
    End Function

    Public Function BuildExecuteElement(ByVal EIPName As String, ByVal Data As IDictionary(Of String, String)) As String
        Dim xmlText As New StringBuilder
        Dim xw As XmlWriter = NewXmlWriter(xmlText)
        xw.WriteStartElement("Execute")
        ' EIPName becomes the element name and each dictionary entry becomes an attribute, in the
        ' dictionary's enumeration order. For example, VINExplosion with GroupName G and VIN V
        ' gives <Execute><VINExplosion GroupName="G" VIN="V" /></Execute>. A key that is not a
        ' valid XML name makes the writer throw.
        xw.WriteStartElement(EIPName)
        For Each AttrName As String In Data.Keys
            xw.WriteAttributeString(AttrName, Data.Item(AttrName))
        Next
        xw.WriteEndElement()
        xw.WriteEndElement()
        xw.Close()

        Return xmlText.ToString
    End Function

    Public Function BuildEchoElement(ByVal Text As String) As String
        ' Passing Nothing for the attributes gives an Echo element with no attributes.
        Return BuildEchoElement(Nothing, Text)
    End Function

    Public Function BuildEchoElement(ByVal Attributes As IDictionary(Of String, String), ByVal Text As String) As String
        Dim xmlText As New StringBuilder
        Dim xw As XmlWriter = NewXmlWriter(xmlText)
        xw.WriteStartElement("Echo")
        If Attributes IsNot Nothing Then
            For Each AttrName As String In Attributes.Keys
                xw.WriteAttributeString(AttrName, Attributes.Item(AttrName))
            Next
        End If
        ' WriteString escapes markup characters in Text. A Nothing Text leaves the element empty,
        ' as <Echo />.
        If Text IsNot Nothing Then xw.WriteString(Text)
        xw.WriteEndElement()
        xw.Close()

        Return xmlText.ToString
    End Function
    '------------------------------------------------------------------------------------------------------------------------
    Public Function BuildGetRequest(ByVal [Object] As String, ByVal Group As String, ByVal ItemId As String) As String
        ' Each wrapper builds one fragment and places it alone in a Session. IncludeTimeDate takes
        ' its default of False here, so no TimeDate markers are added.
        Dim SubElement As String = BuildGetElement([Object], Group, ItemId)
        Return BuildDMSRequest(SubElement)
    End Function

    Public Function BuildGetSetRequest(ByVal [Object] As String, ByVal Group As String, ByVal Selection As String) As String
        Dim SubElement As String = BuildGetSetElement([Object], Group, Selection)
        Return BuildDMSRequest(SubElement)
    End Function

    Public Function BuildExecuteRequest(ByVal EIPName As String, ByVal Data As IDictionary(Of String, String)) As String
        Dim SubElement As String = BuildExecuteElement(EIPName, Data)
        Return BuildDMSRequest(SubElement)
    End Function

    Public Function BuildEchoRequest(ByVal Text As String) As String
        Dim SubElement As String = BuildEchoElement(Text)
        Return BuildDMSRequest(SubElement)
    End Function

    Public Function BuildEchoRequest(ByVal Attributes As IDictionary(Of String, String), ByVal Text As String) As String
        Dim SubElement As String = BuildEchoElement(Attributes, Text)
        Return BuildDMSRequest(SubElement)
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    Public Function BuildDiagnosticsRequest() As String
        ' Produces three GetSet fragments for the ADMIN group, none with a Selection, and sends
        ' them in this order inside a single Session.
        Dim Objects() As String = {"Object", "Group", "Procs"}
        Dim SubElements(Objects.Length - 1) As String
        Dim i As Integer
        For i = 0 To Objects.Length - 1
            SubElements(i) = BuildGetSetElement(Objects(i), "ADMIN")
        Next

        Return BuildDMSRequest(SubElements)
    End Function

    Public Function BuildDispatchUpdateRequest(ByVal Action As String, ByVal GroupName As String, ByVal RONumber As String) As String
        ' Dictionary.Add throws on a duplicate key; the keys here are fixed and distinct, so no
        ' collision can occur.
        Dim Data As New Dictionary(Of String, String)
        Data.Add("Action", Action)
        Data.Add("GroupName", GroupName)
        Data.Add("RONumber", RONumber)
        Return BuildExecuteRequest("DispatchUpdate", Data)
    End Function

    Public Function BuildVehIdfromVINRequest(ByVal GroupName As String,
                                             ByVal VIN As String) As String
        Dim Data As New Dictionary(Of String, String)
        Data.Add("GroupName", GroupName)
        Data.Add("VIN", VIN)
        Return BuildExecuteRequest("VEHIDfromVIN", Data)
    End Function

    Public Function BuildValidateVINRequest(ByVal GroupName As String,
                                            ByVal VIN As String,
                                            ByVal Model As String,
                                            ByVal Year As String) As String
        Dim Data As New Dictionary(Of String, String)
        Data.Add("GroupName", GroupName)
        Data.Add("VIN", VIN)
        Data.Add("Model", Model)
        Data.Add("Year", Year)
        Return BuildExecuteRequest("ValidateVIN", Data)
    End Function

    Public Function BuildVINExplosionRequest(ByVal GroupName As String,
                                             ByVal VIN As String) As String
        Dim Data As New Dictionary(Of String, String)
        Data.Add("GroupName", GroupName)
        Data.Add("VIN", VIN)
        Return BuildExecuteRequest("VINExplosion", Data)
    End Function

    Public Function BuildVehicleUpdateRequest(ByVal Action As String,
                                            ByVal ActionControl As String,
                                             ByVal GroupName As String,
                                             ByVal AddData As IDictionary(Of String, String)) As String
        ' The fixed keys go in first, and AddData entries with a key already present are skipped,
        ' so callers cannot override Action, ActionControl or GroupName. Keys are compared
        ' case-sensitively, so an entry named "action" would become a second attribute. A Nothing
        ' AddData makes the loop throw.
        Dim Data As New Dictionary(Of String, String)
        Data.Add("Action", Action)
        Data.Add("ActionControl", ActionControl)
        Data.Add("GroupName", GroupName)

        'Iterate through the default fields and add the values to the data dictionary
        For Each DefaultVehField As KeyValuePair(Of String, String) In AddData
            If Not Data.ContainsKey(DefaultVehField.Key) Then
                Data.Add(DefaultVehField.Key, DefaultVehField.Value)
            End If
        Next

        Return BuildExecuteRequest("VehicleUpdate", Data)
    End Function

    Public Function BuildVehicleUpdateRequest(ByVal Action As String,
                                          ByVal ActionControl As String,
                                           ByVal GroupName As String,
                                           ByVal StockNo As String,
                                           ByVal VehId As String) As String

        Dim Data As New Dictionary(Of String, String)
        ' An empty stock number or vehicle id is left out rather than sent as an empty attribute.
        ' Note the attribute name VehID.
        If Not String.IsNullOrEmpty(StockNo) Then Data.Add("StockNo", StockNo)
        If Not String.IsNullOrEmpty(VehId) Then Data.Add("VehID", VehId)

        Return BuildVehicleUpdateRequest(Action, ActionControl, GroupName, Data)
    End Function

    Public Function BuildVehicleUpdateAddRequest(ByVal ActionControl As String,
                                          ByVal GroupName As String,
                                          ByVal Data As IDictionary(Of String, String)) As String
        Return BuildVehicleUpdateRequest("Add", ActionControl, GroupName, Data)
    End Function


    ''' <summary>
    ''' Turns a read reply into an update request. It finds the EIP element, sets its Action
    ''' attribute to Update, overwrites AttrName with AttrValue, and re-sends every attribute as an
    ''' Execute request. The element must already carry both attributes, because GetNamedItem
    ''' returns Nothing otherwise and setting Value then throws. If the element is not found, the
    ''' result is Nothing.
    ''' </summary>
    Public Function BuildUpdateRequestFromRead(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String, ByVal AttrValue As String) As String
        Dim UpdateRequest As String = Nothing
        Dim UpdateElement As XmlNode
        Dim xmlDoc As New XmlDocument
        ' With no resolver, DTDs and external entities named in the reply are not fetched while it
        ' loads.
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(RespText)

        ' EIPName is joined into the XPath as it stands, so it must be a plain element name. Only
        ' the first match is used.
        UpdateElement = xmlDoc.SelectSingleNode("//Reply[@type='Execute']/" & EIPName)
        If UpdateElement IsNot Nothing Then
            UpdateElement.Attributes.GetNamedItem("Action").Value = "Update"
            UpdateElement.Attributes.GetNamedItem(AttrName).Value = AttrValue
            UpdateRequest = BuildUpdateRequestFromRead(UpdateElement)
        End If

        Return UpdateRequest
    End Function

    '--- XML Message Building Functions --------------------------------------------------------------------

    Private Shared Function NewXmlWriter(ByVal XmlText As StringBuilder) As XmlWriter
        ' The declaration is omitted because fragments are inserted raw into the Request body,
        ' where a second declaration would make the document invalid.
        Dim Settings As New XmlWriterSettings()
        Settings.OmitXmlDeclaration = True
        Settings.Encoding = Encoding.UTF8

        Return XmlWriter.Create(XmlText, Settings)
    End Function

    Private Function BuildUpdateRequestFromRead(ByVal ReadReplyUpdateElement As XmlNode) As String
        Dim xmlText As New StringBuilder
        Dim xw As XmlWriter = NewXmlWriter(xmlText)
        xw.WriteStartElement("Execute")
        ' Only the element name and its attributes are copied; child elements and text of the
        ' reply element are dropped.
        xw.WriteStartElement(ReadReplyUpdateElement.Name)
        For Each xAttribute As XmlAttribute In ReadReplyUpdateElement.Attributes
            xw.WriteAttributeString(xAttribute.Name, xAttribute.Value)
        Next
        xw.WriteEndElement()
        xw.WriteEndElement()
        xw.Close()

        Return BuildDMSRequest(xmlText.ToString)
    End Function


    ''' <summary>
    ''' Single-fragment form of the request wrapper.
    ''' </summary>
    Public Function BuildDMSRequest(ByVal SubElement As String, Optional ByVal IncludeTimeDate As Boolean = False) As String
        Return BuildDMSRequest(New String() {SubElement}, IncludeTimeDate)
    End Function

    Public Function BuildDMSRequest(ByVal SubElements() As String, Optional ByVal IncludeTimeDate As Boolean = False) As String
        Dim xmlText As New StringBuilder
        Dim settings As New XmlWriterSettings()
        ' OmitXmlDeclaration is not set here, so the request starts with an XML declaration. With
        ' a StringBuilder target that declaration names UTF-16, whatever Encoding is set to.
        settings.Encoding = Encoding.UTF8

        Dim xw As XmlWriter = XmlWriter.Create(xmlText, settings)
        ' Version is always written. For example, a default-constructed helper writes only
        ' Version, while TraceLevel 3 also adds TraceLevel="3".
        xw.WriteStartElement(EOAPI_XML_NAMESPACE, "Request", EOAPI_XML_NAMESPACE_URI)
        xw.WriteAttributeString("Version", Nothing, EOAPI_XML_VERSION)
        If Not mShowUnknownElementErrors Then xw.WriteAttributeString("ShowUnknownElementErrors", Nothing, "No")
        If mPreserveControlSequences Then xw.WriteAttributeString("PreserveControlSequences", Nothing, "Yes")
        If mSuppressEmptyTags Then xw.WriteAttributeString("SuppressEmptyTags", Nothing, "Yes")
        If mEliminateNamespace Then xw.WriteAttributeString("EliminateNamespace", Nothing, "Yes")
        If mTraceLevel <> 1 Then xw.WriteAttributeString("TraceLevel", Nothing, mTraceLevel.ToString)
        If mPassThroughBadRecords Then xw.WriteAttributeString("PassThroughBadRecords", Nothing, "Yes")

        xw.WriteStartElement("Session")
        ' The connection writes its own content into Session. A Nothing Connection throws here.
        mConnection.WriteTo(xw)

        ' When requested, TimeDate markers go both before and after the fragments, so they bracket
        ' the work.
        If IncludeTimeDate Then xw.WriteRaw("<TimeDate/>")
        For Each SubElement As String In SubElements
            ' WriteRaw inserts each fragment unchecked and unescaped, so each fragment must
            ' already be well-formed XML.
            xw.WriteRaw(SubElement)
        Next
        If IncludeTimeDate Then xw.WriteRaw("<TimeDate/>")

        ' Closes Session, then Request.
        xw.WriteEndElement()
        xw.WriteEndElement()

        xw.Close()

        Return xmlText.ToString
    End Function

    '------------------------------------------------------------------------------------------------------------------------
    Public Shared Function ExtractErrorCodeFromEIPReply(ByVal RespText As String, ByVal EIPName As String) As Integer
        ' Gives -1 when there is no ErrorCode element or its text does not convert. For example,
        ' "7" gives 7 and "abc" gives -1.
        Dim ErrorCode As Integer = -1   'Default value if no ErrorCode element is found

        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        ' Malformed reply text makes LoadXml throw XmlException, which is not caught here.
        xmlDoc.LoadXml(RespText)

        Dim ErrorCodeNode As XmlNode = xmlDoc.SelectSingleNode("//Reply[@type='Execute']/" & EIPName & "/ErrorCode")
        If ErrorCodeNode IsNot Nothing Then
            Try
                ErrorCode = CType(ErrorCodeNode.InnerText, Integer)
            Catch ex As Exception
            End Try
        End If

        Return ErrorCode
    End Function

    Public Shared Function ExtractErrorMessageFromEIPReply(ByVal RespText As String, ByVal EIPName As String) As String
        Dim ErrorMessage As String = "ADP: No Error Message"  'Default message if no ErrorMessage element is found

        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(RespText)

        Dim ErrorMessageNode As XmlNode = xmlDoc.SelectSingleNode("//Reply[@type='Execute']/" & EIPName & "/ErrorMessage")
        If ErrorMessageNode IsNot Nothing Then
            Try
                ErrorMessage = ErrorMessageNode.InnerText
            Catch ex As Exception
            End Try
        End If

        Return ErrorMessage
    End Function

    ''' <summary>
    ''' Returns the AttrName attribute of the element, keyed by name. A missing element or attribute
    ''' gives an empty dictionary, never Nothing.
    ''' </summary>
    Public Shared Function ExtractAttributeValuesFromEIPReply(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String) As IDictionary(Of String, String)
        ' At most one entry can result, since an XML element cannot repeat an attribute name, so
        ' Add never collides.
        Dim AttrValues As New Dictionary(Of String, String)

        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(RespText)

        Dim EIPNode As XmlNode = xmlDoc.SelectSingleNode("//Reply[@type='Execute']/" & EIPName)
        If EIPNode IsNot Nothing Then
            Dim Attr As XmlNode
            For Each Attr In EIPNode.Attributes
                If Attr.Name = AttrName Then AttrValues.Add(Attr.Name, Attr.Value)
            Next
        End If

        Return AttrValues
    End Function

    ''' <summary>
    ''' Unlike the dictionary form, this returns Nothing when the element or the attribute is
    ''' absent.
    ''' </summary>
    Public Shared Function ExtractAttributeValueFromEIPReply(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String) As String
        Dim AttrValue As String = Nothing

        Dim xmlDoc As New XmlDocument
        xmlDoc.XmlResolver = Nothing
        xmlDoc.LoadXml(RespText)

        Dim EIPNode As XmlNode = xmlDoc.SelectSingleNode("//Reply[@type='Execute']/" & EIPName)
        If EIPNode IsNot Nothing Then
            Dim StatusAttr As XmlNode = EIPNode.Attributes.GetNamedItem(AttrName)
            If StatusAttr IsNot Nothing Then
                AttrValue = StatusAttr.Value
            End If
        End If

        Return AttrValue
    End Function

End Class

End Namespace
