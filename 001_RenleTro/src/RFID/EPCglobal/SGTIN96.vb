Imports RenleTro.Utility

Namespace RFID.EPCglobal

''' <summary>
''' Encodes and decodes a 96-bit SGTIN tag. It reads hex strings, byte arrays and tag URIs. Every
''' field is checked by its property setter.
''' </summary>
<CLSCompliant(False)> _
Public Class SGTIN96

    Inherits EPCAbstract
    Implements IEquatable(Of SGTIN96)

    ''' <summary>
    ''' MinValue and MaxValue mirror the constants below. AllOthers shares the value 0 with
    ''' MinValue.
    ''' </summary>
    Public Enum FilterValues As Byte
        AllOthers = 0
        PointOfSaleTradeItem = 1
        CaseTradeItem = 3

        MinValue = MIN_FILTER_VALUE
        MaxValue = MAX_FILTER_VALUE
    End Enum

    Public Const MIN_FILTER_VALUE As Byte = 0
    Public Const MAX_FILTER_VALUE As Byte = 7

    Public Const MIN_PARTITION_VALUE As Byte = 0
    Public Const MAX_PARTITION_VALUE As Byte = 6

    Public Const MIN_SERIAL_NUMBER As ULong = 0
    ''' <summary>
    ''' This is 2^38 - 1, the largest value that fits the 38 serial bits 37..0.
    ''' </summary>
    Public Const MAX_SERIAL_NUMBER As ULong = 274877906943

    Friend Const HEADER_BYTE As Byte = &H30
    Friend Const BIT_LENGTH As Integer = 96

    Friend Const URI_PURE_ID_GS1ID As String = "sgtin"
    Friend Const URI_EPC_TAG_ENC_NAME As String = "sgtin-96"

    Friend Const TOTAL_DATA_BITS As Integer = 58
    Friend Const TOTAL_DATA_DIGITS As Integer = 13
    Friend Const TOTAL_SERIAL_NUMBER_BITS As Integer = 38

    ''' <summary>
    ''' Both tables are indexed by partition value and must stay paired entry for entry.
    ''' </summary>
    Friend Shared ReadOnly mCompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Friend Shared ReadOnly mCompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

    Friend mFilterValue As Byte = 0
    Friend mPartitionValue As Byte = 0
    Friend mCompanyPrefix As ULong = 0
    Friend mItemReference As UInteger = 0
    Friend mSerialNumber As ULong = 0

    ''' <summary>
    ''' Copies through the setters, so every limit is checked again. The partition must be set
    ''' before CompanyPrefix and ItemReference, because their limits depend on it.
    ''' </summary>
    Public Sub New(ByVal ToCopy As SGTIN96)
        Me.FilterValue = ToCopy.FilterValue
        Me.PartitionValue = ToCopy.PartitionValue
        Me.CompanyPrefix = ToCopy.CompanyPrefix
        Me.ItemReference = ToCopy.ItemReference
        Me.SerialNumber = ToCopy.SerialNumber
    End Sub

    ''' <summary>
    ''' Keep PartitionValue first. The prefix and item reference limits are read from the partition
    ''' as it stands at that moment.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal ItemReference As UInteger, ByVal SerialNumber As ULong)
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.ItemReference = ItemReference
        Me.SerialNumber = SerialNumber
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
    ''' Layout: header in bits 95..88, filter in 87..85, partition in 84..82, then prefix, item
    ''' reference, and serial in 37..0.
    ''' </summary>
    Public Overrides ReadOnly Property BitSet() As BitSet
        Get
            Dim Bits As New BitSet(BIT_LENGTH)
            Bits.SetBits(HEADER_BYTE, 95, 88)
            Bits.SetBits(Me.mFilterValue, 87, 85)
            Bits.SetBits(Me.mPartitionValue, 84, 82)
            Dim CopmpanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            ' The prefix runs from bit 81 down to bit 82 - NumBits.
            Bits.SetBits(Me.mCompanyPrefix, 81, 82 - CopmpanyPrefixNumBits)
            Bits.SetBits(Me.mItemReference, 81 - CopmpanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS)
            Bits.SetBits(Me.mSerialNumber, 37, 0)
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
            If (Me.mItemReference > Me.LookupMaxItemReferenceValue(Value)) Then Throw New ArgumentException("Current ItemReference is too Large for new ParitionValue", "PartitionValue")
            Me.mPartitionValue = Value
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            Return Me.mCompanyPrefix
        End Get
        Set(ByVal Value As ULong)
            ' The limit follows the current partition. For example, 40 prefix bits allow up to
            ' 1099511627775.
            If (Value > Me.MaxCompanyPrefixValue) Then Throw New ArgumentOutOfRangeException("CompanyPrefix", Value, "CompanyPrefix must be between 0 and " & Me.MaxCompanyPrefixValue.ToString())
            Me.mCompanyPrefix = Value
        End Set
    End Property

    Public Property ItemReference() As UInteger
        Get
            Return Me.mItemReference
        End Get
        Set(ByVal Value As UInteger)
            If Value > Me.MaxItemReferenceValue Then Throw New ArgumentOutOfRangeException("ItemReference", Value, "ItemReference must be between 0 and " & Me.MaxItemReferenceValue.ToString())
            Me.mItemReference = Value
        End Set
    End Property

    Public Property SerialNumber() As ULong
        Get
            Return Me.mSerialNumber
        End Get
        Set(ByVal Value As ULong)
            If Value > Me.MAX_SERIAL_NUMBER Then Throw New ArgumentOutOfRangeException("SerialNumber", Value, "SerialNumber must be between 0 and " & Me.MAX_SERIAL_NUMBER.ToString())
            Me.mSerialNumber = Value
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

    Public ReadOnly Property MaxItemReferenceValue() As ULong
        Get
            Return Convert.ToUInt64((1UL << Me.ItemReferenceNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceNumBits() As Integer
        Get
            Return Me.TOTAL_DATA_BITS - Me.mCompanyPrefixNumBitsTable(Me.mPartitionValue)
        End Get
    End Property

    Public ReadOnly Property ItemReferenceLength() As Integer
        Get
            Return Me.TOTAL_DATA_DIGITS - Me.mCompanyPrefixLengthTable(Me.mPartitionValue)
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The prefix and item reference are zero-padded to their digit counts; the serial is not
    ''' padded.
    ''' </summary>
    Public Overrides Function GetGS1IdString() As String
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim IRLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        Return Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mItemReference.ToString("D" & IRLen.ToString()) _
                & "." & Me.mSerialNumber.ToString
    End Function

    ''' <summary>
    ''' Puts the filter in front of the GS1 ID text. ParseURITagEncoding reads this format back.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim IRLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        Return Me.mFilterValue.ToString() & "." _
                & Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mItemReference.ToString("D" & IRLen.ToString()) _
                & "." & Me.mSerialNumber.ToString
    End Function

    Public Overrides Function Clone() As Object
        Return New SGTIN96(Me.mFilterValue, Me.mPartitionValue, Me.mCompanyPrefix, Me.mItemReference, Me.mSerialNumber)
    End Function

    ''' <summary>
    ''' Orders by filter, then partition, prefix, item reference and serial. Nothing and objects of
    ''' any other type both return 1.
    ''' </summary>
    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        If (obj Is Nothing) Then Return 1
        Dim Other As SGTIN96 = TryCast(obj, SGTIN96)
        If (Other Is Nothing) Then Return 1

        Dim cmp As Integer = 0
        cmp = Me.mFilterValue.CompareTo(Other.mFilterValue)
        If (cmp = 0) Then
            cmp = Me.mPartitionValue.CompareTo(Other.mPartitionValue)
            If (cmp = 0) Then
                cmp = Me.mCompanyPrefix.CompareTo(Other.mCompanyPrefix)
                If (cmp = 0) Then
                    cmp = Me.mItemReference.CompareTo(Other.mItemReference)
                    If (cmp = 0) Then
                        cmp = Me.mSerialNumber.CompareTo(Other.mSerialNumber)
                    End If
                End If
            End If
        End If
        Return cmp
    End Function

    ''' <summary>
    ''' An EPC of another type casts to Nothing and so compares unequal.
    ''' </summary>
    Public Overrides Function Equals(ByVal other As EPCAbstract) As Boolean
        Return Me.Equals(TryCast(other, SGTIN96))
    End Function

    Public Overloads Function Equals(ByVal other As SGTIN96) As Boolean Implements System.IEquatable(Of SGTIN96).Equals
        If other Is Nothing OrElse _
          Me.mFilterValue <> other.mFilterValue OrElse _
          Me.mPartitionValue <> other.mPartitionValue OrElse _
          Me.mCompanyPrefix <> other.mCompanyPrefix OrElse _
          Me.mItemReference <> other.mItemReference OrElse _
          Me.mSerialNumber <> other.mSerialNumber Then Return False
        Return True
    End Function

    Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SGTIN96
        ' Expects "filter.prefix.item.serial". Text that is not numeric or is out of range makes
        ' the CType conversions throw.
        Dim SplitString() As String = TagEncoding.Split(".")
        If (SplitString.Length <> 4) Then Throw New ArgumentException("Invalid SGTIN-96 URI Tag Encoding", "TagEncoding")
        Dim FilterValueValue As Byte = CType(SplitString(0), Byte)
        ' The partition comes from the prefix's digit count, so leading zeros count toward it.
        Dim PartitionValue As Byte = SGTIN96.LookupPartitionValue(SplitString(1).Length)
        Dim CompanyPrefix As ULong = CType(SplitString(1), ULong)
        Dim ItemReference As UInteger = CType(SplitString(2), UInteger)
        Dim SerialNumber As ULong = CType(SplitString(3), ULong)
        Return New SGTIN96(FilterValueValue, PartitionValue, CompanyPrefix, ItemReference, SerialNumber)
    End Function

    Public Shared Function ParseHexString(ByVal HexString As String) As SGTIN96
        ' 24 hex digits hold the 96 bits.
        If (HexString.Length <> 24) Then Throw New ArithmeticException("Invalid HexString Length")
        Dim BitSet As New BitSet(HexString)
        Return New SGTIN96(BitSet.GetBytes())
    End Function

    ''' <summary>
    ''' The header is checked first. The partition is set before the fields whose widths depend on
    ''' it. A partition field of 7 is rejected by the setter.
    ''' </summary>
    Friend Sub SetFromBitSet(ByVal BitSet As BitSet)
        If BitSet.GetBits(95, 88) <> SGTIN96.HEADER_BYTE Then Throw New ArgumentException("Invalid SGTIN-96 Header Byte")
        Me.FilterValue = CType(BitSet.GetBits(87, 85), Byte)
        Me.PartitionValue = CType(BitSet.GetBits(84, 82), Byte)
        Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
        Me.CompanyPrefix = BitSet.GetBits(81, 82 - CompanyPrefixNumBits)
        Me.ItemReference = CType(BitSet.GetBits(81 - CompanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS), UInteger)
        Me.SerialNumber = BitSet.GetBits(37, 0)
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
        If PartitionValue > SGTIN96.MAX_PARTITION_VALUE Then PartitionValue = SGTIN96.MAX_PARTITION_VALUE
        Dim NumBits As Integer = mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function

    Friend Shared Function LookupMaxItemReferenceValue(ByVal PartitionValue As Byte) As ULong
        ' Values above 6 fall back to index 0 here, not to 6.
        If PartitionValue > SGTIN96.MAX_PARTITION_VALUE Then PartitionValue = 0
        Dim NumBits As Integer = TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function


End Class
End Namespace
