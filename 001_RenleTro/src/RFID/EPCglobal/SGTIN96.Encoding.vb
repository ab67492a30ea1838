' Encodes and decodes a 96-bit SGTIN tag value held as filter, partition, company prefix, item
' reference and serial number. The partition value indexes two parallel tables that fix how many
' bits and decimal digits the company prefix gets, and the item reference takes the rest of the
' data bits. Every bound check and bit position therefore depends on the partition being set
' first. Values arrive through the constructors, the URI or hex parsers, or SetFromBitSet, and
' each passes through a validating property setter. BitSet packs them back into the 96-bit layout,
' and the string methods render them as dotted text or as a GTIN.
Imports RenleTro.Utility
Imports RenleTro.GS1

Namespace RFID.EPCglobal

    <CLSCompliant(False)> Partial Public Class SGTIN96

        Inherits EPCAbstract

        ''' <summary>
        ''' The filter occupies three bits, so 7 is the largest value it can hold; MinValue and
        ''' MaxValue share their numbers with real members and serve only as bounds.
        ''' </summary>
        Public Enum FilterValues As Byte
            AllOthers = 0
            RetailConsumerTradeItem = 1
            StandardTradeItemGrouping = 2
            SingleShippingConsumerTraideItem = 3
            MinValue = 0
            MaxValue = 7
        End Enum

        Public Const MIN_FILTER_VALUE As Byte = CByte(FilterValues.MinValue)
        Public Const MAX_FILTER_VALUE As Byte = CByte(FilterValues.MaxValue)
        ''' <summary>
        ''' 2^38 - 1 = 274877906943, the largest value that fits the 38-bit serial field written to
        ''' bits 37..0.
        ''' </summary>
        Public Const MAX_SERIAL_NUMBER As ULong = CULng((2 ^ 38) - 1)

        ''' <summary>
        ''' Company prefix bits plus item reference bits add up to this. For example, partition 5
        ''' gives 24 + 20.
        ''' </summary>
        Friend Const TOTAL_DATA_BITS As Integer = 44

        ''' <summary>
        ''' Indexed by partition value, in parallel with the digit table below. Entry N gives the
        ''' company prefix bit width and its digit count, so partition 5 means 24 bits and 7 digits.
        ''' </summary>
        Friend Shared mCompanyPrefixNumBitsTable As Integer() = New Integer() {40, 37, 34, 30, 27, 24, 20}
        Friend Shared mCompanyPrefixLengthTable As Integer() = New Integer() {12, 11, 10, 9, 8, 7, 6}

        ''' <summary>
        ''' Starts at 0, so the PartitionValue setter's size check passes on a freshly built object.
        ''' </summary>
        Friend mItemReference As ULong = 0

        ''' <summary>
        ''' Partition is assigned before company prefix and item reference because their setters
        ''' take their limits from the current partition. Reversing the order could reject valid
        ''' values or accept oversized ones.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal PartitionValue As Byte, ByVal CompanyPrefix As ULong, ByVal ItemReference As ULong, ByVal SerialNumber As ULong)
            Me.FilterValue = FilterValue
            Me.PartitionValue = PartitionValue
            Me.CompanyPrefix = CompanyPrefix
            Me.ItemReference = ItemReference
            Me.SerialNumber = SerialNumber
        End Sub

        ''' <summary>
        ''' The partition is derived from the GTIN's company prefix length before that length is
        ''' range-checked, so 7 digits gives 12 - 7 = 5. A length above 12 already fails in the Byte
        ''' conversion inside LookupPartitionValue.
        ''' </summary>
        Public Sub New(ByVal FilterValue As Byte, ByVal GTINValue As GS1.GTIN, ByVal SerialNumber As ULong)
            Me.FilterValue = FilterValue
            Dim CompanyPrefixLength As Integer = GTINValue.CompanyPrefixLength
            Me.PartitionValue = LookupPartitionValue(CompanyPrefixLength)
            If CompanyPrefixLength < 6 OrElse 12 < CompanyPrefixLength Then
                Throw New ArgumentOutOfRangeException("Company Prefix Length is Invalid", CompanyPrefixLength, "CompanyPrefixLength")
            End If

            ' Goes through the GTINValue setter, which validates the prefix and item reference
            ' against the partition just set.
            Me.GTINValue = GTINValue
            Me.SerialNumber = SerialNumber
        End Sub

        Public Sub New(ByVal HexString As String)
            If HexString.Length <> Me.HexStringLen Then
                Throw New ArithmeticException("Invalid HexString Length")
            End If

            ' SetFromBitSet unpacks the decoded bits and also rejects a wrong header.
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
        ''' Builds a fresh bit set on each call. The header goes in 95..88, the filter in 87..85 and
        ''' the partition in 84..82. The company prefix runs from bit 81 down for
        ''' CompanyPrefixNumBits bits, the item reference sits below it, and the serial fills 37..0.
        ''' For partition 5 the prefix fills 81..58 and the item reference starts at 57.
        ''' </summary>
        Public Overrides ReadOnly Property BitSet() As Utility.BitSet
            Get
                Dim EPCBitSet As New BitSet(BIT_LENGTH)
                Dim TotalCompanyPrefixAndItemReferenceBits As Integer

                EPCBitSet.SetBits(HEADER_BYTE, 95, 88)
                EPCBitSet.SetBits(mFilterValue, 87, 85)
                EPCBitSet.SetBits(mPartitionValue, 84, 82)
                TotalCompanyPrefixAndItemReferenceBits = Me.CompanyPrefixNumBits

                EPCBitSet.SetBits(mCompanyPrefix, (82 - 1), (82 - TotalCompanyPrefixAndItemReferenceBits))
                EPCBitSet.SetBits(mItemReference, ((82 - TotalCompanyPrefixAndItemReferenceBits) - 1), TOTAL_SERIAL_NUMBER_BITS)
                EPCBitSet.SetBits(mSerialNumber, 37, 0)

                Return EPCBitSet
            End Get
        End Property

        Public Property FilterValue() As Byte
            Get
                Return mFilterValue
            End Get
            Set(ByVal Value As Byte)
                ' Only the upper bound needs checking, since a Byte cannot be negative.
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
                ' Changing the partition narrows or widens the prefix and item reference fields.
                ' The stored values are therefore checked against the new widths before the
                ' partition is accepted; on a new object both are 0 and pass.
                If Value > MAX_PARTITION_VALUE Then
                    Throw New ArgumentOutOfRangeException("PartitionValue", Value, "PartitionValue must be between 0 and " & MAX_PARTITION_VALUE.ToString)
                End If
                If mCompanyPrefix > LookupMaxCompanyPrefixValue(Value) Then
                    Throw New ArgumentException("Current CompanyPrefix is too Large for new ParitionValue", "PartitionValue")
                End If
                If mItemReference > LookupMaxItemReferenceValue(Value) Then
                    Throw New ArgumentException("Current ItemReference is too Large for new ParitionValue", "PartitionValue")
                End If

                mPartitionValue = Value
            End Set
        End Property

        Public Property CompanyPrefix() As ULong
            Get
                Return mCompanyPrefix
            End Get
            Set(ByVal Value As ULong)
                ' The bound comes from the current partition, for example 2^24 - 1 = 16777215 for
                ' partition 5.
                If Value > MaxCompanyPrefixValue Then
                    Throw New ArgumentOutOfRangeException("CompanyPrefix", Value, "CompanyPrefix must be between 0 and " & MaxCompanyPrefixValue.ToString)
                End If
                mCompanyPrefix = Value
            End Set
        End Property

        Public Property ItemReference() As ULong
            Get
                Return mItemReference
            End Get
            Set(ByVal Value As ULong)
                ' For partition 5 the item reference has 44 - 24 = 20 bits, so the limit is
                ' 1048575.
                If Value > MaxItemReferenceValue Then
                    Throw New ArgumentOutOfRangeException("ItemReference", Value, "ItemReference must be between 0 and " & MaxItemReferenceValue.ToString)
                End If

                mItemReference = Value
            End Set
        End Property

        Public Property SerialNumber() As ULong
            Get
                Return mSerialNumber
            End Get
            Set(ByVal Value As ULong)
                If Value > MAX_SERIAL_NUMBER Then
                    Throw New ArgumentOutOfRangeException("SerialNumber", Value, "SerialNumber must be between 0 and " & MAX_SERIAL_NUMBER.ToString)
                End If
                mSerialNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Rebuilds the GTIN digit string. The item reference is padded to its digit count and its
        ''' first digit, the indicator, is moved to the front. The padded company prefix follows,
        ''' then the remaining item reference digits.
        ''' </summary>
        Public Property GTINValue() As GTIN
            Get
                Dim CompanyPrefixLength As Integer = Me.CompanyPrefixLength
                Dim ItemReferenceLength As Integer = TOTAL_DATA_DIGITS - Me.CompanyPrefixLength
                Dim CompanyPrefixStr As String = mCompanyPrefix.ToString("D" & CompanyPrefixLength.ToString)
                Dim ItemReferenceStr As String = mItemReference.ToString("D" & ItemReferenceLength.ToString)
                Dim NewItemReferenceStr As String = ItemReferenceStr.Substring(0, 1) & CompanyPrefixStr & ItemReferenceStr.Substring(1)

                Return New GS1.GTIN(NewItemReferenceStr, CompanyPrefixLength, False)
            End Get
            Set(ByVal Value As GS1.GTIN)
                Me.CompanyPrefix = Value.CompanyPrefix
                ' Joins the indicator digit and item reference as text, which the ULong property
                ' converts back to a number. The indicator thus becomes the leading digit that the
                ' getter later moves back out.
                Me.ItemReference = Value.IndicatorDigit & Value.ItemReference
            End Set
        End Property

        Public ReadOnly Property MaxCompanyPrefixValue() As ULong
            Get
                ' Shifts a ULong 1 by the width and subtracts one, so 40 bits for partition 0
                ' gives 1099511627775.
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

        Public ReadOnly Property MaxItemReferenceValue() As ULong
            Get
                Return CType((CType(1, ULong) << Me.ItemReferenceNumBits) - 1, ULong)
            End Get
        End Property

        Public ReadOnly Property ItemReferenceNumBits() As Integer
            Get
                Return TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(mPartitionValue)
            End Get
        End Property

        Public ReadOnly Property ItemReferenceLength() As Integer
            Get
                Return TOTAL_DATA_DIGITS - mCompanyPrefixLengthTable(mPartitionValue)
            End Get
        End Property

        ''' <summary>
        ''' Pads the company prefix with leading zeros to its digit count and pads the item
        ''' reference to the remaining digits; the serial is not padded. For example, prefix 614141
        ''' at partition 5 prints as 0614141.
        ''' </summary>
        Public Overrides Function GetGS1IdString() As String
            Return Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString) & "." & _
                   Me.ItemReference.ToString("D" & (TOTAL_DATA_DIGITS - Me.CompanyPrefixLength).ToString) & "." & _
                   Me.SerialNumber.ToString
        End Function

        ''' <summary>
        ''' Prepends the filter value to the GS1 id string, giving the four fields that
        ''' ParseURITagEncoding splits back apart.
        ''' </summary>
        Public Overrides Function GetEncodingString() As String
            Return CStr(Me.FilterValue) & "." & _
                   Me.CompanyPrefix.ToString("D" & Me.CompanyPrefixLength.ToString) & "." & _
                   Me.ItemReference.ToString("D" & (TOTAL_DATA_DIGITS - Me.CompanyPrefixLength).ToString) & "." & _
                   Me.SerialNumber.ToString
        End Function

        Public Function GetEPCLegacyString() As String
            Return "gint=" & Me.GTINValue.ToString
        End Function

        Public Function GetUPCString() As String
            ' Takes 12 characters starting at index 2 of the GTIN's text, so that text must be at
            ' least 14 characters long.
            Return Me.GTINValue.ToString.Substring(2, 12)
        End Function

        ''' <summary>
        ''' Rebuilds through the field constructor, so the copy passes the same validation in the
        ''' same partition-first order.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Return New SGTIN96(Me.FilterValue, _
                               Me.PartitionValue, _
                               Me.CompanyPrefix, _
                               Me.ItemReference, _
                               Me.SerialNumber)
        End Function

        ''' <summary>
        ''' Orders by filter, then partition, company prefix, item reference and serial, comparing
        ''' each field only when all earlier fields tie. Anything that is not an SGTIN96, including
        ''' Nothing, throws.
        ''' </summary>
        Public Overrides Function CompareTo(ByVal obj As Object) As Integer
            Dim epc As SGTIN96 = TryCast(obj, SGTIN96)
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
                            Result = mItemReference.CompareTo(epc.mItemReference)
                            If Result = 0 Then
                                Result = mSerialNumber.CompareTo(epc.mSerialNumber)
                            End If
                        End If
                    End If
                End If
                Return Result
            End If
        End Function

        ''' <summary>
        ''' Returns False for Nothing or another EPC type, and True only when all five stored fields
        ''' match.
        ''' </summary>
        Public Overrides Function Equals(ByVal epc As EPCAbstract) As Boolean
            Dim sgtin As SGTIN96 = TryCast(epc, SGTIN96)
            If sgtin Is Nothing OrElse _
               Me.mFilterValue <> sgtin.mFilterValue OrElse _
               Me.mPartitionValue <> sgtin.mPartitionValue OrElse _
               Me.mCompanyPrefix <> sgtin.mCompanyPrefix OrElse _
               Me.mItemReference <> sgtin.mItemReference OrElse _
               Me.mSerialNumber <> sgtin.mSerialNumber Then
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Expects filter.companyprefix.itemreference.serial. The partition comes from the digit
        ''' count of the prefix field including leading zeros, so 3.0614141.812345.6789 gives 12 - 7
        ''' = 5. Non-numeric fields fail in the string conversions before any range check.
        ''' </summary>
        Public Shared Function ParseURITagEncoding(ByVal TagEncoding As String) As SGTIN96
            Dim TagEncodingFields As String() = TagEncoding.Split(CType(".", Char))
            If TagEncodingFields.Length <> 4 Then
                Throw New ArgumentException("Invalid SGTIN-96 URI Tag Encoding", "TagEncoding")
            End If

            Dim FilterValue As Byte = CType(TagEncodingFields(0), Byte)
            Dim PartitionValue As Byte = LookupPartitionValue(TagEncodingFields(1).Length)
            Dim CompanyPrefix As ULong = CType(TagEncodingFields(1), ULong)
            Dim ItemReference As ULong = CType(TagEncodingFields(2), ULong)
            Dim SerialNumber As ULong = CType(TagEncodingFields(3), ULong)

            Return New SGTIN96(FilterValue, PartitionValue, CompanyPrefix, ItemReference, SerialNumber)
        End Function

        Public Shared Function ParseHexString(ByVal HexString As String) As SGTIN96
            ' 24 hex characters carry the 96 bits.
            If HexString.Length <> 24 Then
                Throw New ArithmeticException("Invalid HexString Length")
            End If

            Return New SGTIN96(HexString)
        End Function

        Public Shared Function LookupPartitionValue(ByVal CompanyPrefixLength As Integer) As Byte
            ' Prefix length 12 maps to 0 and length 6 maps to 6, mirroring the tables. A length
            ' above 12 makes the result negative, and the Byte conversion throws
            ' OverflowException.
            Return CType(12 - CompanyPrefixLength, Byte)
        End Function

        Public Shared Function LookupMaxCompanyPrefixValue(ByVal PartitionValue As Byte) As ULong
            ' A partition above MAX_PARTITION_VALUE is clamped to it before the table lookup.
            If PartitionValue > MAX_PARTITION_VALUE Then
                PartitionValue = MAX_PARTITION_VALUE
            End If

            Dim Bits As Integer = mCompanyPrefixNumBitsTable(PartitionValue)
            Dim Val As ULong = CType(CType(1, ULong) << Bits, ULong) - 1
            Return Val
        End Function

        Public Shared Function LookupMaxItemReferenceValue(ByVal PartitionValue As Byte) As ULong
            ' Here an out-of-range partition is replaced with 0, which gives 44 - 40 = 4 bits and
            ' a limit of 15.
            If PartitionValue > MAX_PARTITION_VALUE Then
                PartitionValue = 0
            End If

            Dim Bits As Integer = TOTAL_DATA_BITS - mCompanyPrefixNumBitsTable(PartitionValue)
            Dim Val As ULong = CType(CType(1, ULong) << Bits, ULong) - 1
            Return Val
        End Function

        ''' <summary>
        ''' Reads each field from the same position that BitSet writes it to. The partition must be
        ''' stored before the prefix and item reference are read, because CompanyPrefixNumBits and
        ''' both setters' limits come from it. Every value passes through its validating setter, so
        ''' a malformed tag throws instead of producing an inconsistent object.
        ''' </summary>
        Friend Sub SetFromBitSet(ByVal BitSet As BitSet)
            Dim val As UInteger
            Dim TotalCompanyPrefixAndItemReferenceBits As Integer

            val = CUInt(BitSet.GetBits(95, 88))
            ' Rejects data whose top eight bits are not this scheme's header.
            If val <> HEADER_BYTE Then Throw New ArgumentException("Invalid SGTIN-96 Header Byte")

            Me.FilterValue = CByte(BitSet.GetBits(87, 85))
            Me.PartitionValue = CByte(BitSet.GetBits(84, 82))
            TotalCompanyPrefixAndItemReferenceBits = Me.CompanyPrefixNumBits
            Me.CompanyPrefix = BitSet.GetBits(82 - 1, 82 - TotalCompanyPrefixAndItemReferenceBits)
            Me.ItemReference = BitSet.GetBits((82 - TotalCompanyPrefixAndItemReferenceBits) - 1, TOTAL_SERIAL_NUMBER_BITS)
            Me.SerialNumber = BitSet.GetBits(37, 0)
        End Sub

    End Class

End Namespace
