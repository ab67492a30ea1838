' Encodes and decodes a 96-bit SSCC tag value held as filter, partition, company prefix and serial
' reference. The partition indexes parallel tables that give the company prefix bit width and
' digit count. The serial reference gets TOTAL_DATA_BITS minus that width, so limits and bit
' positions all follow the partition. Input from the constructors, the URI or hex parsers, or
' SetFromBitSet flows through validating setters in partition-first order. BitSet packs the fields
' into 96 bits, and the string methods give dotted text or a GS1.SSCC value.
Imports RenleTro.Utility
Imports RenleTro.GS1

Namespace RFID.EPCglobal

    <CLSCompliant(False)> Partial Public Class SSCC96

        Inherits EPCAbstract

        ''' <summary>
        ''' The filter field is three bits wide, so 7 is the top value; MinValue and MaxValue are
        ''' bounds that share numbers with real members.
        ''' </summary>
        Public Enum FilterValues As Byte
            AllOthers = 0
            Undefined = 1
            LogisticalShippingUnit = 2
            MinValue = 0
            MaxValue = 7
        End Enum

        Public Const MIN_FILTER_VALUE As Byte = CByte(FilterValues.MinValue)
        Public Const MAX_FILTER_VALUE As Byte = CByte(FilterValues.MaxValue)
        Public Const MIN_SERIAL_NUMBER As ULong = 0
        Public Const MAX_SERIAL_NUMBER As ULong = CULng((2 ^ 38) - 1)

        ''' <summary>
        ''' Company prefix digits plus serial reference digits, so a 7-digit prefix leaves 10 digits
        ''' for the serial reference.
        ''' </summary>
        Friend Const TOTAL_DATA_DIGITS As Integer = 17
        Friend Const MAX_SERIAL_NUMBER_BITS As Integer = 38

        ''' <summary>
        ''' Indexed by partition: partition 0 gives a 40-bit, 12-digit prefix and partition 6 gives
        ''' a 20-bit, 6-digit one.
        ''' </summary>
        Friend Shared mCompanyPrefixNumBitsTable As Integer() = New Integer() {40, 37, 34, 30, 27, 24, 20}
        Friend Shared mCompanyPrefixLengthTable As Integer() = New Integer() {12, 11, 10, 9, 8, 7, 6}

        ''' <summary>
        ''' Starts at 0, so the PartitionValue setter's size check passes before any serial
        ''' reference is set.
        ''' </summary>
        Friend mSerialReference As ULong = 0

        ''' <summary>
        ''' Partition is set before the prefix and serial reference because those setters read their
        ''' limits from it.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal SerialReference As ULong)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.SerialReference = SerialReference
        End Sub

        ''' <summary>
        ''' The partition comes from the SSCC's prefix length before that length is range-checked.
        ''' Lengths above 12 already throw in the Byte conversion inside LookupPartitionValue.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal SSCCValue As GS1.SSCC)
            Me.FilterValue = FilterValue
            Dim CompanyPrefixLength As Integer = SSCCValue.CompanyPrefixLength
            Me.PartitionValue = LookupPartitionValue(CompanyPrefixLength)
            If CompanyPrefixLength < 6 OrElse 12 < CompanyPrefixLength Then
                Throw New ArgumentOutOfRangeException("Company Prefix Length is Invalid", CompanyPrefixLength, "CompanyPrefixLength")
            End If

            ' The SSCCValue setter then validates the prefix and serial reference against that
            ' partition.
            Me.SSCCValue = SSCCValue
        End Sub

        Public Sub New(ByVal HexString As String)
            If HexString.Length <> Me.HexStringLen Then
                Throw New ArithmeticException("Invalid HexString Length")
            End If

            ' SetFromBitSet unpacks the decoded bits and rejects a wrong header.
            Me.SetFromBitSet(New BitSet(HexString))
        End Sub

        Public Sub New(ByVal ByteArray As Byte())
            If ByteArray.Length <> Me.NumBytes Then
                Throw New ArgumentException("Invalid ByteArray Length")
            End If

            ' Reverses a copy, so the passed array is left as it was.
            Me.SetFromBitSet(New BitSet(ArrayEx.GetInReverse(ByteArray)))
        End Sub

        Public Overrides ReadOnly Property Header() As Byte
            Get
                Return HEADER_BYTE
            End Get
        End Property

        Public Overrides ReadOnly Property BitLength() As Integer
            Get
                Return BIT_LENGTH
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
        ''' The header goes in 95..88, the filter in 87..85 and the partition in 84..82. The prefix
        ''' runs from bit 81 down for CompanyPrefixNumBits bits, and the serial reference sits below
        ''' it down to bit 24; bits 23..0 are not written here. For partition 5 the prefix fills
        ''' 81..58 and the serial reference fills 57..24.
        ''' </summary>
        Public Overrides ReadOnly Property BitSet() As Utility.BitSet
            Get
                Dim EPCBitSet As New BitSet(BIT_LENGTH)
                Dim TotalCompanyPrefixAndSerialReferenceBits As Integer

                EPCBitSet.SetBits(HEADER_BYTE, 95, 88)
                EPCBitSet.SetBits(mFilterValue, 87, 85)
                EPCBitSet.SetBits(mPartitionValue, 84, 82)
                TotalCompanyPrefixAndSerialReferenceBits = Me.CompanyPrefixNumBits

                EPCBitSet.SetBits(mCompanyPrefix, (82 - 1), (82 - TotalCompanyPrefixAndSerialReferenceBits))
                EPCBitSet.SetBits(mSerialReference, ((82 - TotalCompanyPrefixAndSerialReferenceBits) - 1), 24)

                Return EPCBitSet
            End Get
        End Property

        Public Property FilterValue() As Byte
            Get
                Return mFilterValue
            End Get
            Set(ByVal Value As Byte)
                If Value > MAX_FILTER_VALUE Then
                    Throw New ArgumentOutOfRangeException("FilterValue", Value, "FilterValue must be between 0 and " & MAX_FILTER_VALUE.ToString)
                End If
                mFilterValue = Value
            End Set
        End Property

        Public Property PartitionValue() As Byte
            Get
                Return mPartitionValue
            End Get
            Set(ByVal Value As Byte)
                ' Rechecks the stored prefix and serial reference against the widths of the new
                ' partition before accepting it; on a new object both are 0.
                If Value > MAX_PARTITION_VALUE Then
                    Throw New ArgumentOutOfRangeException("PartitionValue", Value, "PartitionValue must be between 0 and " & MAX_PARTITION_VALUE.ToString)
                End If
                If mCompanyPrefix > LookupMaxCompanyPrefixValue(Value) Then
                    Throw New ArgumentException("Current CompanyPrefix is too Large for new ParitionValue", "PartitionValue")
                End If
                If mSerialReference > LookupMaxSerialReferenceValue(Value) Then
                    Throw New ArgumentException("Current SerialReference is too Large for new ParitionValue", "PartitionValue")
                End If

                mPartitionValue = Value
            End Set
        End Property

        Public Property CompanyPrefix() As ULong
            Get
                Return mCompanyPrefix
            End Get
            Set(ByVal Value As ULong)
                ' Partition 5, for example, allows values up to 2^24 - 1 = 16777215.
                If Value > MaxCompanyPrefixValue Then
                    Throw New ArgumentOutOfRangeException("CompanyPrefix", Value, "CompanyPrefix must be between 0 and " & MaxCompanyPrefixValue.ToString)
                End If
                mCompanyPrefix = Value
            End Set
        End Property

        Public Property SerialReference() As ULong
            Get
                Return mSerialReference
            End Get
            Set(ByVal Value As ULong)
                ' The limit is 2^SerialReferenceNumBits - 1, recomputed from the current
                ' partition.
                If Value > MaxSerialReferenceValue Then
                    Throw New ArgumentOutOfRangeException("SerialReference", Value, "SerialReference must be between 0 and " & MaxSerialReferenceValue.ToString)
                End If

                mSerialReference = Value
            End Set
        End Property

        ''' <summary>
        ''' Pads the serial reference to its digit count and moves its first digit, the extension
        ''' digit, ahead of the padded prefix. Prefix 0614141 with serial reference 1234567890 gives
        ''' 1, then 0614141, then 234567890: 17 digits.
        ''' </summary>
        Public Property SSCCValue() As SSCC
            Get
                Dim CompanyPrefixLength As Integer = Me.CompanyPrefixLength
                Dim SerialReferenceLength As Integer = TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
                Dim CompanyPrefixStr As String = mCompanyPrefix.ToString("D" & CompanyPrefixLength.ToString)
                Dim SerialReferenceStr As String = mSerialReference.ToString("D" & SerialReferenceLength.ToString)
                Dim NewSerialReferenceStr As String = SerialReferenceStr.Substring(0, 1) & CompanyPrefixStr & SerialReferenceStr.Substring(1)

                Return New SSCC(NewSerialReferenceStr, CompanyPrefixLength, False)
            End Get
            Set(ByVal Value As SSCC)
                Me.CompanyPrefix = Value.CompanyPrefix
                ' Concatenates the extension digit and serial number as text, which the ULong
                ' property converts. The extension thus becomes the leading digit that the getter
                ' moves back out.
                Me.SerialReference = Value.ExtensionDigit & Value.SerialNumber
            End Set
        End Property

        Public ReadOnly Property MaxCompanyPrefixValue() As ULong
            Get
                ' Computes (1 << width) - 1 on a ULong, so 40 bits gives 1099511627775.
                Return CType((CType(1, ULong) << Me.CompanyPrefixNumBits) - 1, ULong)
            End Get
        End Property

        Public ReadOnly Property CompanyPrefixNumBits() As Integer
            Get
                Return mCompanyPrefixNumBitsTable(mPartitionValue)
            End Get
        End Property

        Public ReadOnly Property CompanyPrefixLength() As Integer
            Get
                Return mCompanyPrefixLengthTable(mPartitionValue)
            End Get
        End Property

        Public ReadOnly Property MaxSerialReferenceValue() As ULong
            Get
                Return CType((CType(1, ULong) << Me.SerialReferenceNumBits) - 1, ULong)
            End Get
        End Property

        Public ReadOnly Property SerialReferenceNumBits() As Integer
            Get
                Return TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(mPartitionValue)
            End Get
        End Property

        Public ReadOnly Property SerialReferenceLength() As Integer
            Get
                Return TOTAL_DATA_DIGITS - mCompanyPrefixLengthTable(mPartitionValue)
            End Get
        End Property

        Public Overrides Function GetGS1IdString() As String
            ' Pads the prefix with zeros to its digit count and pads the serial reference to the
            ' remaining 17 - length digits, joined by a dot.
            Return Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString) & "." & _
                   Me.SerialReference.ToString("D" & (TOTAL_DATA_DIGITS - Me.CompanyPrefixLength).ToString)
        End Function

        Public Overrides Function GetEncodingString() As String
            ' Puts the filter value in front of the GS1 id string, giving the three fields that
            ' ParseURITagEncoding expects.
            Return CStr(Me.FilterValue) & "." & _
                   Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString) & "." & _
                   Me.SerialReference.ToString("D" & (TOTAL_DATA_DIGITS - Me.CompanyPrefixLength).ToString)
        End Function

        Public Overrides Function Clone() As Object
            ' Rebuilds through the validating constructor, with the partition applied before the
            ' prefix and serial reference.
            Return New SSCC96(Me.FilterValue, _
                               Me.PartitionValue, _
                               Me.CompanyPrefix, _
                               Me.SerialReference)
        End Function

        ''' <summary>
        ''' Orders by filter, partition, company prefix, then serial reference, comparing each only
        ''' when the earlier fields tie. A non-SSCC96 or Nothing argument throws.
        ''' </summary>
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer
            Dim epc As SSCC96 = TryCast(obj, SSCC96)
            If epc Is Nothing Then
                Throw New ArgumentException("object is not an EPC SSCC-96")
            Else
                Dim Result As Integer
                Result = 0

                Result = mFilterValue.CompareTo(epc.mFilterValue)
                If Result = 0 Then
                    Result = mPartitionValue.CompareTo(epc.mPartitionValue)
                    If Result = 0 Then
                        Result = mCompanyPrefix.CompareTo(epc.mCompanyPrefix)
                        If Result = 0 Then
                            Result = mSerialReference.CompareTo(epc.mSerialReference)
                        End If
                    End If
                End If
                Return Result
            End If
        End Function

        ''' <summary>
        ''' Returns False for Nothing or another EPC type, and True only when all four fields match.
        ''' </summary>
        Public Overrides Function Equals(ByVal epc As EPCAbstract) As Boolean
            Dim sscc As SSCC96 = TryCast(epc, SSCC96)
            If sscc Is Nothing OrElse _
               Me.mFilterValue <> sscc.mFilterValue OrElse _
               Me.mPartitionValue <> sscc.mPartitionValue OrElse _
               Me.mCompanyPrefix <> sscc.mCompanyPrefix OrElse _
               Me.mSerialReference <> sscc.mSerialReference Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Expects filter.companyprefix.serialreference. The partition is 12 minus the prefix
        ''' field's digit count including leading zeros, so 0.0614141.1234567890 gives 5.
        ''' </summary>
        Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SSCC96
            Dim TagEncodingFields As String() = TagEncoding.Split(CType(".", Char))
            If TagEncodingFields.Length <> 3 Then
                Throw New ArgumentException("Invalid SSCC-96 URI Tag Encoding", "TagEncoding")
            End If

            Dim FilterValue As Byte = CType(TagEncodingFields(0), Byte)
            Dim PartitionValue As Byte = LookupPartitionValue(TagEncodingFields(1).Length)
            Dim CompanyPrefix As ULong = CType(TagEncodingFields(1), ULong)
            Dim SerialReference As ULong = CType(TagEncodingFields(2), ULong)

            Return New SSCC96(FilterValue, PartitionValue, CompanyPrefix, SerialReference)
        End Function

        Public Shared Function ParseHexString(ByVal HexString As String) As SSCC96
            ' 24 hex characters encode the 96 bits.
            If HexString.Length <> 24 Then
                Throw New ArithmeticException("Invalid HexString Length")
            End If

            Return New SSCC96(HexString)
        End Function

        ''' <summary>
        ''' Reads fields from the positions that BitSet writes. The partition must be stored before
        ''' the prefix and serial reference, since their widths and limits come from it. The setters
        ''' validate each value, so an out-of-range field throws.
        ''' </summary>
        Friend Sub SetFromBitSet(ByVal BitSet As BitSet)
            Dim val As UInteger
            Dim TotalCompanyPrefixAndItemSerialReferenceBits As Integer

            val = CUInt(BitSet.GetBits(95, 88))
            If val <> HEADER_BYTE Then Throw New ArgumentException("Invalid SSCC-96 Header Byte")
            Me.FilterValue = CByte(BitSet.GetBits(87, 85))
            Me.PartitionValue = CByte(BitSet.GetBits(84, 82))
            TotalCompanyPrefixAndItemSerialReferenceBits = Me.CompanyPrefixNumBits
            Me.CompanyPrefix = BitSet.GetBits(82 - 1, 82 - TotalCompanyPrefixAndItemSerialReferenceBits)
            Me.SerialReference = BitSet.GetBits((82 - TotalCompanyPrefixAndItemSerialReferenceBits) - 1, 24)
        End Sub

        Friend Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' Prefix length 12 gives 0 and length 6 gives 6. Lengths above 12 go negative and
            ' throw OverflowException in the Byte conversion.
            Return CType(12 - CompanyPrefixLength, Byte)
        End Function

        Friend Shared Function LookupMaxCompanyPrefixValue(ByVal PartitionValue As Byte) As ULong
            ' A partition above MAX_PARTITION_VALUE is clamped to it before the table lookup.
            If PartitionValue > MAX_PARTITION_VALUE Then
                PartitionValue = MAX_PARTITION_VALUE
            End If

            Dim Bits As Integer = mCompanyPrefixNumBitsTable(PartitionValue)
            Dim Val As ULong = CType(CType(1, ULong) << Bits, ULong) - 1
            Return Val
        End Function

        Friend Shared Function LookupMaxSerialReferenceValue(ByVal PartitionValue As Byte) As ULong
            ' Here an out-of-range partition falls back to 0, the widest-prefix entry, which
            ' leaves the fewest serial reference bits.
            If PartitionValue > MAX_PARTITION_VALUE Then
                PartitionValue = 0
            End If

            Dim Bits As Integer = TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(PartitionValue)
            Dim Val As ULong = CType(CType(1, ULong) << Bits, ULong) - 1
            Return Val
        End Function

    End Class

End Namespace
