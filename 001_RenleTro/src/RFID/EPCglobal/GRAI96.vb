' Encodes and decodes a 96-bit GRAI tag: an 8-bit header, 3-bit filter, 3-bit partition, a company
' prefix and asset type sharing 44 bits, and a 38-bit serial number. The partition indexes two
' parallel tables that say how many of those 44 bits, and of 12 decimal digits, the company prefix
' takes; the asset type gets the rest. Every constructor and parser goes through the validating
' property setters, setting the partition before the fields whose limits depend on it. BitSet
' packs the fields for output and SetFromBitSet unpacks them from the same bit positions.
Imports RenleTro.Utility

Namespace RFID.EPCglobal

<CLSCompliant(False)> _
Public Class GRAI96

    Inherits EPCAbstract
    Implements IEquatable(Of GRAI96)

    Public Enum FilterValues As Byte
        AllOthers = 0
        MinValue = MIN_FILTER_VALUE '0
        MaxValue = MAX_FILTER_VALUE '7
    End Enum

    Public Const MIN_FILTER_VALUE As Byte = 0
    Public Const MAX_FILTER_VALUE As Byte = 7

    Public Const MIN_PARTITION_VALUE As Byte = 0
    Public Const MAX_PARTITION_VALUE As Byte = 6

    Public Const MIN_SERIAL_NUMBER As ULong = 0
    ''' <summary>
    ''' 2^38 - 1, the largest value the 38 serial bits (37..0) can hold.
    ''' </summary>
    Public Const MAX_SERIAL_NUMBER As ULong = 274877906943

    Friend Const HEADER_BYTE As Byte = &H33
    Friend Const BIT_LENGTH As Integer = 96

    Friend Const URI_PURE_ID_GS1ID As String = "grai"
    Friend Const URI_EPC_TAG_ENC_NAME As String = "grai-96"

    Friend Const TOTAL_DATA_BITS As Integer = 44
    Friend Const TOTAL_DATA_DIGITS As Integer = 12
    Friend Const TOTAL_SERIAL_NUMBER_BITS As Integer = 38

    ''' <summary>
    ''' Indexed by partition 0..6, these give the company prefix's bits and decimal digits. The
    ''' asset type gets 44 minus the bits and 12 minus the digits: partition 5 gives a 24-bit,
    ''' 7-digit prefix and a 20-bit, 5-digit asset type.
    ''' </summary>
    Friend Shared ReadOnly mCompanyPrefixNumBitsTable() As Integer = {40, 37, 34, 30, 27, 24, 20}
    Friend Shared ReadOnly mCompanyPrefixLengthTable() As Integer = {12, 11, 10, 9, 8, 7, 6}

    ''' <summary>
    ''' Fields start at zero, which fits every partition, so the first PartitionValue assignment in
    ''' a constructor passes its checks.
    ''' </summary>
    Friend mFilterValue As Byte = 0
    Friend mPartitionValue As Byte = 0
    Friend mCompanyPrefix As ULong = 0
    Friend mAssetType As UInteger = 0
    Friend mSerialNumber As ULong = 0

    ''' <summary>
    ''' Copies through the setters, so values are checked again. PartitionValue must come before
    ''' CompanyPrefix and AssetType because their limits are read from the partition already stored.
    ''' </summary>
    Public Sub New(ByVal ToCopy As GRAI96)
        Me.FilterValue = ToCopy.FilterValue
        Me.PartitionValue = ToCopy.PartitionValue
        Me.CompanyPrefix = ToCopy.CompanyPrefix
        Me.AssetType = ToCopy.AssetType
        Me.SerialNumber = ToCopy.SerialNumber
    End Sub

    ''' <summary>
    ''' Uses the same order rule as the copy constructor; an out-of-range argument throws from its
    ''' setter.
    ''' </summary>
    Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal AssetType As UInteger, ByVal SerialNumber As ULong)
        Me.FilterValue = FilterValue
        Me.PartitionValue = PartitionValue
        Me.CompanyPrefix = CompanyPrefix
        Me.AssetType = AssetType
        Me.SerialNumber = SerialNumber
    End Sub

    Public Sub New(ByVal HexString As String)
        ' HexStringLen is 24 for this type; a wrong length throws ArithmeticException.
        If (HexString.Length <> Me.HexStringLen) Then Throw New ArithmeticException("Invalid HexString Length")
        Me.SetFromBitSet(New BitSet(HexString))
    End Sub

    ''' <summary>
    ''' A copy is reversed, so the passed array is left as it was.
    ''' </summary>
    Public Sub New(ByVal ByteArray() As Byte)
        ' NumBytes is 12, so only 12-byte arrays are accepted.
        If (ByteArray.Length <> Me.NumBytes) Then Throw New ArgumentException("Invalid ByteArray Length")
        Me.SetFromBitSet(New BitSet(ArrayEx.GetInReverse(ByteArray)))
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

    Public Overrides ReadOnly Property BitSet() As BitSet
        Get
            ' Example with partition 5 (24 prefix bits): header 95..88, filter 87..85, partition
            ' 84..82, prefix 81..58, asset type 57..38, serial 37..0. The asset type's low index
            ' is TOTAL_SERIAL_NUMBER_BITS (38), so it ends just above the serial field.
            Dim Bits As New BitSet(BIT_LENGTH)
            Bits.SetBits(HEADER_BYTE, 95, 88)
            Bits.SetBits(Me.mFilterValue, 87, 85)
            Bits.SetBits(Me.mPartitionValue, 84, 82)
            Dim CopmpanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
            Bits.SetBits(Me.mCompanyPrefix, 81, 82 - CopmpanyPrefixNumBits)
            Bits.SetBits(Me.mAssetType, 81 - CopmpanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS)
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
            ' The new partition must still hold the stored prefix and asset type. Raising the
            ' partition narrows the prefix; lowering it narrows the asset type, so a stored asset
            ' type of 20 blocks partition 0, which leaves 4 bits (max 15).
            If (Me.mCompanyPrefix > Me.LookupMaxCompanyPrefixValue(Value)) Then Throw New ArgumentException("Current CompanyPrefix is too Large for new ParitionValue", "PartitionValue")
            If (Me.mAssetType > Me.LookupMaxAssetTypeValue(Value)) Then Throw New ArgumentException("Current AssetType is too Large for new ParitionValue", "PartitionValue")
            Me.mPartitionValue = Value
        End Set
    End Property

    Public Property CompanyPrefix() As ULong
        Get
            Return Me.mCompanyPrefix
        End Get
        Set(ByVal Value As ULong)
            ' The limit follows the current partition; partition 5 allows up to 16,777,215 (2^24 -
            ' 1).
            If (Value > Me.MaxCompanyPrefixValue) Then Throw New ArgumentOutOfRangeException("CompanyPrefix", Value, "CompanyPrefix must be between 0 and " & Me.MaxCompanyPrefixValue.ToString())
            Me.mCompanyPrefix = Value
        End Set
    End Property

    Public Property AssetType() As UInteger
        Get
            Return Me.mAssetType
        End Get
        Set(ByVal Value As UInteger)
            ' Partition 5 leaves 20 bits, so values up to 1,048,575 are accepted.
            If Value > Me.MaxAssetTypeValue Then Throw New ArgumentOutOfRangeException("AssetType", Value, "AssetType must be between 0 and " & Me.MaxAssetTypeValue.ToString())
            Me.mAssetType = Value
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
            ' (1 << n) - 1 is the all-ones value of n bits; n is at most 40 here.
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

    Public ReadOnly Property MaxAssetTypeValue() As ULong
        Get
            Return Convert.ToUInt64((1UL << Me.AssetTypeNumBits) - 1)
        End Get
    End Property

    Public ReadOnly Property AssetTypeNumBits() As Integer
        Get
            ' The two widths always sum to TOTAL_DATA_BITS (44), so prefix and asset type together
            ' fill bits 81..38.
            Return Me.TOTAL_DATA_BITS - Me.mCompanyPrefixNumBitsTable(Me.mPartitionValue)
        End Get
    End Property

    Public ReadOnly Property AssetTypeLength() As Integer
        Get
            Return Me.TOTAL_DATA_DIGITS - Me.mCompanyPrefixLengthTable(Me.mPartitionValue)
        End Get
    End Property

#End Region

    Public Overrides Function GetGS1IdString() As String
        ' Prefix and asset type are zero-padded to their digit counts, keeping the prefix at the
        ' length ParseURITagEncoding turns back into the partition; the serial number is not
        ' padded. Example: partition 5, prefix 614141, asset type 12345 and serial 400 give
        ' 0614141.12345.400.
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim ATLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        Return Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mAssetType.ToString("D" & ATLen.ToString()) _
                & "." & Me.mSerialNumber.ToString
    End Function

    Public Overrides Function GetEncodingString() As String
        Dim CPLen As Integer = Me.CompanyPrefixLength
        Dim ATLen As Integer = Me.TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
        ' Gives the same text as GetGS1IdString with the filter in front, for example
        ' 3.0614141.12345.400.
        Return Me.mFilterValue.ToString() & "." _
                & Me.mCompanyPrefix.ToString("D" & CPLen.ToString()) _
                & "." & Me.mAssetType.ToString("D" & ATLen.ToString()) _
                & "." & Me.mSerialNumber.ToString
    End Function

    Public Overrides Function Clone() As Object
        ' Builds the copy through the validating constructor rather than copying fields directly.
        Return New GRAI96(Me.mFilterValue, Me.mPartitionValue, Me.mCompanyPrefix, Me.mAssetType, Me.mSerialNumber)
    End Function

    Public Overrides Function CompareTo(ByVal obj As Object) As Integer
        ' A null or non-GRAI96 argument sorts this instance after it. Otherwise fields are
        ' compared in the order filter, partition, prefix, asset type, serial, and the first
        ' difference decides.
        If (obj Is Nothing) Then Return 1
        Dim Other As GRAI96 = TryCast(obj, GRAI96)
        If (Other Is Nothing) Then Return 1

        Dim cmp As Integer = 0
        cmp = Me.mFilterValue.CompareTo(Other.mFilterValue)
        If (cmp = 0) Then
            cmp = Me.mPartitionValue.CompareTo(Other.mPartitionValue)
            If (cmp = 0) Then
                cmp = Me.mCompanyPrefix.CompareTo(Other.mCompanyPrefix)
                If (cmp = 0) Then
                    cmp = Me.mAssetType.CompareTo(Other.mAssetType)
                    If (cmp = 0) Then
                        cmp = Me.mSerialNumber.CompareTo(Other.mSerialNumber)
                    End If
                End If
            End If
        End If
        Return cmp
    End Function

    Public Overrides Function Equals(ByVal other As EPCAbstract) As Boolean
        ' TryCast turns any other EPC type into Nothing, which the typed overload reports as
        ' unequal.
        Return Me.Equals(TryCast(other, GRAI96))
    End Function

    Public Overloads Function Equals(ByVal other As GRAI96) As Boolean Implements System.IEquatable(Of GRAI96).Equals
        If other Is Nothing OrElse _
          Me.mFilterValue <> other.mFilterValue OrElse _
          Me.mPartitionValue <> other.mPartitionValue OrElse _
          Me.mCompanyPrefix <> other.mCompanyPrefix OrElse _
          Me.mAssetType <> other.mAssetType OrElse _
          Me.mSerialNumber <> other.mSerialNumber Then Return False
        Return True
    End Function

    Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As GRAI96
        ' Expects filter.prefix.assettype.serial. The partition comes from the digit count of the
        ' prefix text, leading zeros included, so 0614141 (7 digits) gives partition 5 while
        ' 614141 gives 6.
        Dim SplitString() As String = TagEncoding.Split(".")
        If (SplitString.Length <> 4) Then Throw New ArgumentException("Invalid GRAI-96 URI Tag Encoding", "TagEncoding")
        Dim FilterValueValue As Byte = CType(SplitString(0), Byte)
        Dim PartitionValue As Byte = GRAI96.LookupPartitionValue(SplitString(1).Length)
        Dim CompanyPrefix As ULong = CType(SplitString(1), ULong)
        Dim AssetType As UInteger = CType(SplitString(2), UInteger)
        Dim SerialNumber As ULong = CType(SplitString(3), ULong)
        Return New GRAI96(FilterValueValue, PartitionValue, CompanyPrefix, AssetType, SerialNumber)
    End Function

    Public Shared Function ParseHexString(ByVal HexString As String) As GRAI96
        ' Checks the same 24-character length the constructor checks.
        If (HexString.Length <> 24) Then Throw New ArithmeticException("Invalid HexString Length")
        Return New GRAI96(HexString)
    End Function

    Friend Sub SetFromBitSet(ByVal BitSet As BitSet)
        ' The header is checked first, so a different tag type is rejected before any field is
        ' read.
        If BitSet.GetBits(95, 88) <> GRAI96.HEADER_BYTE Then Throw New ArgumentException("Invalid GRAI-96 Header Byte")
        Me.FilterValue = CType(BitSet.GetBits(87, 85), Byte)
        ' The partition is set before the prefix because CompanyPrefixNumBits, and so the prefix
        ' and asset type positions, come from it. A partition of 7, which the three bits can hold,
        ' throws in the setter.
        Me.PartitionValue = CType(BitSet.GetBits(84, 82), Byte)
        Dim CompanyPrefixNumBits As Integer = Me.CompanyPrefixNumBits
        Me.CompanyPrefix = BitSet.GetBits(81, 82 - CompanyPrefixNumBits)
        Me.AssetType = CType(BitSet.GetBits(81 - CompanyPrefixNumBits, Me.TOTAL_SERIAL_NUMBER_BITS), UInteger)
        Me.SerialNumber = BitSet.GetBits(37, 0)
    End Sub

    Friend Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
        ' Reverses the digit table: 12 minus the prefix digit count, so 7 digits give 5. Fewer
        ' than 6 digits give a value above 6, which the PartitionValue setter rejects.
        Return TOTAL_DATA_DIGITS - CompanyPrefixLength
    End Function

    Friend Shared Function LookupMaxCompanyPrefixValue(ByVal PartitionValue As Byte) As ULong
        ' Partitions above 6 are clamped to 6, the narrowest prefix (20 bits).
        If PartitionValue > GRAI96.MAX_PARTITION_VALUE Then PartitionValue = GRAI96.MAX_PARTITION_VALUE
        Dim NumBits As Integer = mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function

    Friend Shared Function LookupMaxAssetTypeValue(ByVal PartitionValue As Byte) As ULong
        ' Partitions above 6 fall back to 0, the narrowest asset type (4 bits, max 15).
        If PartitionValue > GRAI96.MAX_PARTITION_VALUE Then PartitionValue = 0
        Dim NumBits As Integer = TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(PartitionValue)
        Return Convert.ToUInt64((1UL << NumBits) - 1)
    End Function


End Class
End Namespace
