' Defines the common base for 96-bit EPC tag types and the entry points that turn hex strings,
' byte arrays and URIs into concrete instances. Each subclass supplies its header, bit length,
' packed bits and identifier strings. From those, the base derives byte, word and hex sizes, hex,
' byte and word output, and the raw, pure-identity and tag URI forms. Parsing reads the header
' byte or the URI prefix and hands off to the SGTIN-96, SSCC-96 or GRAI-96 type. Each Try variant
' turns any exception into Nothing.
Imports System.Text.RegularExpressions
Imports RenleTro.Utility

Namespace RFID.EPCglobal

<CLSCompliant(False)> _
Public MustInherit Class EPCAbstract
    Implements ICloneable, IComparable, IEquatable(Of EPCAbstract)


#Region "EPCglobal EPC Scheme General Header Values"

    ''' <summary>
    ''' Values of the top eight bits of an encoded tag, which are also its first two hex digits; the
    ''' parsers below accept only the SGTIN-96, SSCC-96 and GRAI-96 values.
    ''' </summary>
    Public Const HEADER_BYTE_UNPROGRAMMED_TAG As Byte = &H0
    Public Const HEADER_BYTE_DOD_96 As Byte = &H2F
    Public Const HEADER_BYTE_SGTIN_96 As Byte = &H30
    Public Const HEADER_BYTE_SSCC_96 As Byte = &H31
    Public Const HEADER_BYTE_SGLN_96 As Byte = &H32
    Public Const HEADER_BYTE_GRAI_96 As Byte = &H33
    Public Const HEADER_BYTE_GIAI_96 As Byte = &H34
    Public Const HEADER_BYTE_GID_96 As Byte = &H35
    Public Const HEADER_BYTE_SGTIN_198 As Byte = &H36
    Public Const HEADER_BYTE_GRAI_170 As Byte = &H37
    Public Const HEADER_BYTE_GIAI_202 As Byte = &H38
    Public Const HEADER_BYTE_SGLN_195 As Byte = &H39

    Public Const HEADER_BYTE_EXTENDED_HEADER As Byte = &HFF

#End Region

    Friend Const URN_PREFIX As String = "urn:"
    Friend Const URN_NAMESPACE_ID As String = "epc"

    ''' <summary>
    ''' The three URI families; the pure-identity and tag prefixes get a scheme name and a colon
    ''' added by the prefix properties below, while the raw prefix is used as is.
    ''' </summary>
    Friend Const URI_PURE_ID_PREFIX As String = URN_PREFIX & URN_NAMESPACE_ID & ":id:"
    Friend Const URI_EPC_TAG_PREFIX As String = URN_PREFIX & URN_NAMESPACE_ID & ":tag:"
    Friend Const URI_RAW_PREFIX As String = URN_PREFIX & URN_NAMESPACE_ID & ":raw:"


#Region "Construction"

    Public MustOverride ReadOnly Property Header() As Byte

    Public MustOverride ReadOnly Property BitLength() As Integer

    Public MustOverride ReadOnly Property BitSet() As BitSet

    Public MustOverride ReadOnly Property UriPureIdGS1Id() As String
    Public MustOverride ReadOnly Property UriEpcTagEncName() As String

#End Region


#Region "Support Properties"

    ''' <summary>
    ''' These three sizes are ceiling divisions. For 96 bits they give 12 bytes, 6 words and 24 hex
    ''' digits; for 97 bits they would give 13, 7 and 25.
    ''' </summary>
    Public ReadOnly Property NumBytes() As Integer
        Get
            Return (BitLength + 7) \ 8
        End Get
    End Property

    Public ReadOnly Property NumWords() As Integer
        Get
            Return (BitLength + 15) \ 16
        End Get
    End Property

    Public ReadOnly Property HexStringLen() As Integer
        Get
            Return (BitLength + 3) \ 4
        End Get
    End Property

    Public ReadOnly Property UriPureIdPrefix() As String
        Get
            Return EPCAbstract.URI_PURE_ID_PREFIX & UriPureIdGS1Id & ":"
        End Get
    End Property
    Public ReadOnly Property UriEpcTagPrefix() As String
        Get
            Return EPCAbstract.URI_EPC_TAG_PREFIX & UriEpcTagEncName & ":"
        End Get
    End Property
    Public ReadOnly Property UriRawPrefix() As String
        Get
            Return EPCAbstract.URI_RAW_PREFIX
        End Get
    End Property

#End Region

#Region "Encoding Output"

#Region "Hex String / Byte Arrays"


    Public Function GetHexString() As String
        Return Me.BitSet.GetHexString
    End Function

#End Region

#Region "URI String Encoding Output"

    ''' <summary>
    ''' Example: a 96-bit tag yields urn:epc:raw:96.x followed by the 24 hex digits of its BitSet.
    ''' </summary>
    Public Function GetRawURIString() As String
        Return Me.UriRawPrefix & Me.BitLength.ToString() & ".x" & Me.GetHexString
    End Function

    Public Function GetPureIdURIString() As String
        Return Me.UriPureIdPrefix & Me.GetGS1IdString
    End Function

    Public Function GetEPCTagURIString() As String
        Return Me.UriEpcTagPrefix & Me.GetEncodingString
    End Function

#End Region


#Region "Generic Serialization Support"

    ''' <summary>
    ''' The array is reversed after it comes from the BitSet, and its first element is the one
    ''' ParseByteArray reads as the header.
    ''' </summary>
    Public Function GetBytes() As Byte()
        Dim bytes() As Byte = Me.BitSet.GetBytes
        Array.Reverse(bytes) 'Need to reverse for proper byte order from the GRAI96 ctor's perspective
        Return bytes
    End Function

    Public Function GetWords() As UInt16()
        Dim bytes() As Byte = Me.BitSet.GetBytes
        ' An odd byte count gets one trailing zero byte so every word has two bytes; 12 bytes give
        ' 6 words and 9 bytes give 5.
        If (bytes.Length Mod 2 = 1) Then
            ReDim Preserve bytes(bytes.Length)
            bytes(bytes.Length - 1) = 0
        End If
        Dim words(bytes.Length \ 2 - 1) As UInt16
        For i As Integer = 0 To words.Length - 1
            ' BitConverter pairs the bytes in platform byte order, so on little-endian hosts byte
            ' 2i becomes the low byte of word i.
            words(i) = BitConverter.ToUInt16(bytes, i * 2)
        Next
        ' Only the order of the words is reversed; the two bytes inside each word stay paired as
        ' above.
        Array.Reverse(words)
        Return words
    End Function

#End Region

#Region "Url String Output Functions"

    Public Shared Function AsRawURIString(ByVal ByteData As Byte()) As String
        ' Works on bare bytes with no EPC object, so the bit count is always a multiple of 8.
        ' Example: 12 bytes give urn:epc:raw:96.x followed by 24 uppercase hex digits.
        Return EPCAbstract.URI_RAW_PREFIX & (ByteData.Length * 8).ToString() & ".x" & ByteData.AsString("X2", "")
    End Function

#End Region

    Public MustOverride Function GetGS1IdString() As String

    Public MustOverride Function GetEncodingString() As String

#End Region


#Region "Parsers and Try Parsers"

#Region "Hex String Parsing"

    Public Shared Function ParseHexString(ByVal HexString As String) As EPCAbstract
        ' The first two hex digits are the header. Byte.Parse throws on non-hex text and Substring
        ' throws on strings shorter than two characters.
        Dim HeaderValue As Byte = Byte.Parse(HexString.Substring(0, 2), Globalization.NumberStyles.AllowHexSpecifier)
        ' Only three headers are handled; every other value, including the other header constants
        ' above, throws ArgumentException.
        Select Case HeaderValue
            Case EPCAbstract.HEADER_BYTE_SGTIN_96
                Return New SGTIN96(HexString)
            Case EPCAbstract.HEADER_BYTE_SSCC_96
                Return New SSCC96(HexString)
            Case EPCAbstract.HEADER_BYTE_GRAI_96
                Return New GRAI96(HexString)
            Case Else
                Throw New ArgumentException("Invalid URI", "URI")
        End Select
    End Function

    Public Shared Function TryParseHexString(ByVal HexString As String) As EPCAbstract
        ' Any exception, not only a format error, gives Nothing.
        Try
            Return EPCAbstract.ParseHexString(HexString)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

    Public Shared Function ParseByteArray(ByVal ByteArray As Byte()) As EPCAbstract
        ' Element 0 is the header; an empty array throws IndexOutOfRangeException before any case
        ' is tried.
        Select Case ByteArray(0)
            Case EPCAbstract.HEADER_BYTE_SGTIN_96
                Return New SGTIN96(ByteArray)
            Case EPCAbstract.HEADER_BYTE_SSCC_96
                Return New SSCC96(ByteArray)
            Case EPCAbstract.HEADER_BYTE_GRAI_96
                Return New GRAI96(ByteArray)
            Case Else
                Throw New ArgumentException("Invalid URI", "URI")
        End Select
    End Function

    Public Shared Function TryParseByteArray(ByVal ByteArray As Byte()) As EPCAbstract
        Try
            Return EPCAbstract.ParseByteArray(ByteArray)
        Catch
            Return Nothing
        End Try
    End Function

#Region "Url String Parsing"

    Public Shared Function ParseURI(ByVal URI As String) As EPCAbstract
        Dim ByteLen As Integer
        Dim HexString, RawData As String
        Dim RawDataSplit() As String

        ' Pure identity URIs are rejected before any other check.
        If URI.StartsWith(EPCAbstract.URI_PURE_ID_PREFIX) Then Throw New ArgumentException("Cannot Parse a Pure Identity URI", "URI")

        ' Each tag prefix ends with a colon, so one scheme name cannot match a longer one.
        ' Split(":")(4) is the fifth segment: urn:epc:tag:grai-96:3.0614141.12345.400 gives
        ' 3.0614141.12345.400.
        If URI.StartsWith(EPCAbstract.URI_EPC_TAG_PREFIX & GRAI96.URI_EPC_TAG_ENC_NAME & ":") Then Return GRAI96.ParseURITagEncoding(URI.Split(":")(4))
        If URI.StartsWith(EPCAbstract.URI_EPC_TAG_PREFIX & SGTIN96.URI_EPC_TAG_ENC_NAME & ":") Then Return SGTIN96.ParseURITagEncoding(URI.Split(":")(4))
        If URI.StartsWith(EPCAbstract.URI_EPC_TAG_PREFIX & SSCC96.URI_EPC_TAG_ENC_NAME & ":") Then Return SSCC96.ParseURITagEncoding(URI.Split(":")(4))
        ' The pattern is anchored at both ends. It takes a count from 0 to 9999 with no leading
        ' zeros, then 24 to 51 uppercase hex digits.
        If Regex.Match(URI, "\Aurn:epc:raw:(?:[0-9]|[1-9][0-9]{1,3})\.x[0-9A-F]{24,51}\Z").Success Then
            RawData = URI.Split(":")(3)
            RawDataSplit = RawData.Split(".")
            ByteLen = CType(RawDataSplit(0), Integer)
            ' Substring(1) drops the x that follows the dot.
            HexString = RawDataSplit(1).Substring(1)
            ' The count is in bits, so the hex length must equal its ceiling over 4: both 96 and
            ' 95 require exactly 24 digits.
            If HexString.Length <> (ByteLen + 4 - 1) \ 4 Then Throw New ArgumentException("Invalid URI Raw Hex Length", "URI")
            Return EPCAbstract.ParseHexString(HexString)
        End If

        'else
        Throw New ArgumentException("Invalid URI", "URI")

    End Function

    Public Shared Function TryParseURI(ByVal URI As String) As EPCAbstract
        Try
            Return EPCAbstract.ParseURI(URI)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

#End Region

    Public MustOverride Function Clone() As Object Implements ICloneable.Clone
    Public MustOverride Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Public MustOverride Overloads Function Equals(ByVal epc As EPCAbstract) As Boolean Implements IEquatable(Of EPCAbstract).Equals

    ''' <summary>
    ''' The tag URI is the text form, so output depends on each subclass's GetEncodingString.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.GetEPCTagURIString
    End Function

End Class
End Namespace
