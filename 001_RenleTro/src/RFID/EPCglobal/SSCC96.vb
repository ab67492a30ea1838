Imports RenleTro.Utility

Namespace RFID.EPCglobal

''' <summary>
''' Encodes and decodes a 96-bit SSCC tag. It has no serial number field, and bits 37..24 must be
''' zero.
''' </summary>
<CLSCompliant(False)> _
Public Class SSCC96

    Inherits EPCAbstract
    Implements IEquatable(Of SSCC96)

    ''' <summary>
    ''' MinValue and MaxValue mirror the constants below. AllOthers shares the value 0 with
    ''' MinValue.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = 0
        SingleLogisticsVariableTradeItem = 2

        MinValue = MIN_FILTER_VALUE
        MaxValue = MAX_FILTER_VALUE
    End Enum

    Public Const MIN_FILTER_VALUE As Byte = 0
    Public Const MAX_FILTER_VALUE As Byte = 7

    Public Const MIN_PARTITION_VALUE As Byte = 0
    Public Const MAX_PARTITION_VALUE As Byte = 6

    Friend Const HEADER_BYTE As Byte = &H31
    Friend Const BIT_LENGTH As Integer = 96

    Friend Const URI_PURE_ID_GS1ID As String = "sscc"
    Friend Const URI_EPC_TAG_ENC_NAME As String = "sscc-96"

    Friend Const TOTAL_DATA_BITS As Integer = 58
    Friend Const TOTAL_DATA_DIGITS As Integer = 13
    ''' <summary>
    ''' The serial reference field ends at bit 24, not at bit 38.
    ''' </summary>
    Friend Const TOTAL_SERIAL_NUMBER_BITS As Integer = 24

    ''' <summary>
    ''' Both tables are indexed by partition value and must stay paired entry for entry.
    ''' </summary>
    Friend Shared ReadOnly mCompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Friend Shared ReadOnly mCompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

    Friend mFilterValue As Byte = 0
    Friend mPartitionValue As Byte = 0
    Friend mCompanyPrefix As ULong = 0
    Friend mSerialReference As UInteger = 0

    ''' <summary>
    ''' Copies through the setters, so every limit is checked again. The partition must be set
    ''' before CompanyPrefix and SerialReference.
    ''' </summary>
    Public Sub New(ByVal ToCopy As SSCC96)
        Me.FilterValue = ToCopy.FilterValue
        Me.PartitionValue = ToCopy.PartitionValue
        Me.CompanyPrefix = ToCopy.CompanyPrefix
        Me.SerialReference = ToCopy.SerialReference
    End Sub

    ''' <summary>
    ''' Keep PartitionValue first. The prefix and serial reference limits depend on it.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal SerialReference As UInteger)
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.SerialReference = SerialReference
    End Sub

    ''' <summary>
    ''' The input must be exactly HexStringLen (24) characters. A wrong length throws
    ''' ArithmeticException.
    ''' </summary>
    Public Sub New(ByVal HexString As String)
        If (HexString.Length <> Me.HexStringLen) Then Throw New ArithmeticException("Invalid HexString Length")
        Me.SetFromBitSet(New BitSet(HexString))
    End Sub

    ''' <summary>
    ''' Array.Reverse works in place, so the caller's array is left reversed after this constructor
    ''' runs.
    ''' </summary>
    Public Sub New(ByVal ByteArray() As Byte)
        If (ByteArray.Length <> Me.NumBytes) Then Throw New ArgumentException("Invalid ByteArray Length")
        Array.Reverse(ByteArray)
        Me.SetFromBitSet(New BitSet(ByteArray))
    End Sub

#Region "Properties"

    Public Overrides ReadOnly Property Header() As Byte
        Get
            Return HEADER_BYTE
        End Get
    End Property

    Public Overrides ReadOnly Property BitLength() As Integer
        Get
            Return Me.BIT_LENGTH
        End Get
    End Property

    Public Overrides ReadOnly Property UriPureIdGS1Id() As String
        Get
            Return URI_PURE_ID_GS1ID
        End Get
    End Property
    Public Overrides ReadOnly Property UriEpcTagEncName() As String
        Get
            Return URI_EPC_TAG_ENC_NAME
        End Get
    End Property

    ''' <summary>
    ''' Layout: header in bits 95..88, filter in 87..85, partition in 84..82, then prefix and serial
    ''' reference, with bits 37..24 written as zero.
    ''' </summary>
    Public Overrides ReadOnly Property BitSet() As BitSet
        Get
            Dim Bits As New BitSet(BIT_LENGTH)
            Bits.SetBits(HEADER_BYTE, 95, 88)
            Bits.SetBits(Me.mFilterValue, 87, 85)
            Bits.SetBits(Me.mPartitionValue, 84, 82)
            Dim CopmpanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            Bits.SetBits(Me.mCompanyPrefix, 81, 82 - CopmpanyPrefixNumBits)
            Bits.SetBits(Me.mSerialReference, 81 - CopmpanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS)
            ' This runs after the serial reference, so bits 37..24 always end up zero.
            ' SetFromBitSet requires that.
            Bits.SetBits(0, 37, 24)
            Return Bits
        End Get
    End Property

    Public Property FilterValue() As Byte
        Get
            Return Me.mFilterValue
        End Get
        Set(ByVal Value As Byte)
            If (Value > Me.MAX_FILTER_VALUE) Then Throw New ArgumentOutOfRangeException("FilterValue", Value, "FilterValue must be between 0 and " & Me.MAX_FILTER_VALUE.ToString())
            Me.mFilterValue = Value
        End Set
    End Property

    Public Property PartitionValue() As Byte
        Get
            Return Me.mPartitionValue
        End Get
        Set(ByVal Value As Byte)
            If (Value > Me.MAX_PARTITION_VALUE) Then Throw New ArgumentOutOfRangeException("PartitionValue", Value, "PartitionValue must be between 0 and " & Me.MAX_PARTITION_VALUE.ToString())
            ' The partition is rejected if the values already stored would not fit the new field
            ' widths.
            If (Me.mCompanyPrefix > Me.LookupMaxCompanyPrefixValue(Value)) Then Throw New ArgumentException("Current CompanyPrefix is too Large for new ParitionValue", "PartitionValue")
            If (Me.mSerialReference > Me.LookupMaxSerialReferenceValue(Value)) Then Throw New ArgumentException("Current SerialReference is too Large for new ParitionValue", "PartitionValue")
            Me.mPartitionValue = Value
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            Return Me.mCompanyPrefix
        End Get
        Set(ByVal Value As ULong)
            ' The limit follows the current partition.
            If (Value > Me.MaxCompanyPrefixValue) Then Throw New ArgumentOutOfRangeException("CompanyPrefix", Value, "CompanyPrefix must be between 0 and " & Me.MaxCompanyPrefixValue.ToString())
            Me.mCompanyPrefix = Value
        End Set
    End Property

    Public Property SerialReference() As UInteger
        Get
            Return Me.mSerialReference
        End Get
        Set(ByVal Value As UInteger)
            If Value > Me.MaxSerialReferenceValue Then Throw New ArgumentOutOfRangeException("SerialReference", Value, "SerialReference must be between 0 and " & Me.MaxSerialReferenceValue.ToString())
            Me.mSerialReference = Value
        End Set
    End Property

    Public ReadOnly Property MaxCompanyPrefixValue() As ULong
        Get
            Return Convert.ToUInt64((1UL << Me.CompanyPrefixNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixNumBits() As Integer
        Get
            Return Me.mCompanyPrefixNumBitsTable(Me.mPartitionValue)
        End Get
    End Property

    Public ReadOnly Property CompanyPrefixLength() As Integer
        Get
            Return Me.mCompanyPrefixLengthTable(Me.mPartitionValue)
        End Get
    End Property

    Public ReadOnly Property MaxSerialReferenceValue() As ULong
        Get
            Return Convert.ToUInt64((1UL << Me.SerialReferenceNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property SerialReferenceNumBits() As Integer
        Get
            Return Me.TOTAL_DATA_BITS - Me.mCompanyPrefixNumBitsTable(Me.mPartitionValue)
        End Get
    End Property

    Public ReadOnly Property SerialReferenceLength() As Integer
        Get
            Return Me.TOTAL_DATA_DIGITS - Me.mCompanyPrefixLengthTable(Me.mPartitionValue)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Both fields are zero-padded to their digit counts. There is no serial part.
    ''' </summary>
    Public Overrides Function GetGS1IdString() As String
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim IRLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        Return Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mSerialReference.ToString("D" & IRLen.ToString())
    End Function

    ''' <summary>
    ''' Puts the filter in front of the GS1 ID text. ParseURITagEncoding reads this format back.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim IRLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        Return Me.mFilterValue.ToString() & "." _
                & Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mSerialReference.ToString("D" & IRLen.ToString())
    End Function

    Public Overrides Function Clone() As Object
        Return New SSCC96(Me.mFilterValue, Me.mPartitionValue, Me.mCompanyPrefix, Me.mSerialReference)
    End Function

    ''' <summary>
    ''' Orders by filter, then partition, prefix and serial reference. Nothing and objects of any
    ''' other type both return 1.
    ''' </summary>
    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        If (obj Is Nothing) Then Return 1
        Dim Other As SSCC96 = TryCast(obj, SSCC96)
        If (Other Is Nothing) Then Return 1

        Dim cmp As Integer = 0
        cmp = Me.mFilterValue.CompareTo(Other.mFilterValue)
        If (cmp = 0) Then
            cmp = Me.mPartitionValue.CompareTo(Other.mPartitionValue)
            If (cmp = 0) Then
                cmp = Me.mCompanyPrefix.CompareTo(Other.mCompanyPrefix)
                If (cmp = 0) Then
                    cmp = Me.mSerialReference.CompareTo(Other.mSerialReference)
                End If
            End If
        End If
        Return cmp
    End Function

    ''' <summary>
    ''' An EPC of another type casts to Nothing and so compares unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As EPCAbstract) As Boolean
        Return Me.Equals(TryCast(other, SSCC96))
    End Function

    Public Overloads Function Equals(ByVal other As SSCC96) As Boolean Implements System.IEquatable(Of SSCC96).Equals
        If other Is Nothing OrElse _
          Me.mFilterValue <> other.mFilterValue OrElse _
          Me.mPartitionValue <> other.mPartitionValue OrElse _
          Me.mCompanyPrefix <> other.mCompanyPrefix OrElse _
          Me.mSerialReference <> other.mSerialReference Then Return False
        Return True
    End Function

    Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SSCC96
        ' Expects exactly three parts, "filter.prefix.serialref". Text that is not numeric or is
        ' out of range makes the CType conversions throw.
        Dim SplitString() As String = TagEncoding.Split(".")
        If (SplitString.Length <> 3) Then Throw New ArgumentException("Invalid SSCC-96 URI Tag Encoding", "TagEncoding")
        Dim FilterValueValue As Byte = CType(SplitString(0), Byte)
        ' The partition comes from the prefix's digit count, so leading zeros count toward it.
        Dim PartitionValue As Byte = SSCC96.LookupPartitionValue(SplitString(1).Length)
        Dim CompanyPrefix As ULong = CType(SplitString(1), ULong)
        Dim SerialReference As UInteger = CType(SplitString(2), UInteger)
        Return New SSCC96(FilterValueValue, PartitionValue, CompanyPrefix, SerialReference)
    End Function

    Public Shared Function ParseHexString(ByVal HexString As String) As SSCC96
        ' 24 hex digits hold the 96 bits.
        If (HexString.Length <> 24) Then Throw New ArithmeticException("Invalid HexString Length")
        Dim BitSet As New BitSet(HexString)
        Return New SSCC96(BitSet.GetBytes())
    End Function

    ''' <summary>
    ''' The header is checked first, and a partition field of 7 is rejected by the setter. The zero
    ''' check on bits 37..24 runs last, after the fields are set.
    ''' </summary>
    Friend Sub SetFromBitSet(ByVal BitSet As BitSet)
        If BitSet.GetBits(95, 88) <> SSCC96.HEADER_BYTE Then Throw New ArgumentException("Invalid SSCC-96 Header Byte")
        Me.FilterValue = CType(BitSet.GetBits(87, 85), Byte)
        Me.PartitionValue = CType(BitSet.GetBits(84, 82), Byte)
        Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
        Me.CompanyPrefix = BitSet.GetBits(81, 82 - CompanyPrefixNumBits)
        Me.SerialReference = CType(BitSet.GetBits(81 - CompanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS), UInteger)
        If BitSet.GetBits(37, 24) <> 0 Then Throw New ArgumentException("Invalid SSCC-96 Zero Digits")
    End Sub

    ''' <summary>
    ''' A prefix shorter than 7 digits gives a value above 6, which the PartitionValue setter
    ''' rejects.
    ''' </summary>
    Friend Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        Return TOTAL_DATA_DIGITS - CompanyPrefixLength
    End Function

    Friend Shared Function LookupMaxCompanyPrefixValue(ByVal PartitionValue As Byte) As ULong
        ' Values above 6 are clamped to 6, so the table index stays in range.
        If PartitionValue > SSCC96.MAX_PARTITION_VALUE Then PartitionValue = SSCC96.MAX_PARTITION_VALUE
        Dim NumBits As Integer = mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function

    Friend Shared Function LookupMaxSerialReferenceValue(ByVal PartitionValue As Byte) As ULong
        ' Values above 6 fall back to index 0 here, not to 6.
        If PartitionValue > SSCC96.MAX_PARTITION_VALUE Then PartitionValue = 0
        Dim NumBits As Integer = TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function


End Class
End Namespace
