' Holds a 96-bit SSCC tag (header 0x31) as filter, partition, company prefix and serial reference,
' and copies and compares these field by field.
Imports RenleTro.Utility

Namespace RFID.EPCglobal

''' <summary>
''' Encodes and decodes a 96-bit SSCC tag. It has no serial number field: the serial reference
''' ends at bit 24, and bits 23..0 are zero.
''' </summary>
Partial Public Class SSCC96

    Inherits EPCAbstract
    Implements IEquatable(Of SSCC96)

    Public Const MIN_PARTITION_VALUE As Byte = 0
    Public Const MAX_PARTITION_VALUE As Byte = 6

    Friend Const HEADER_BYTE As Byte = &H31
    Friend Const BIT_LENGTH As Integer = 96

    Friend Const URI_PURE_ID_GS1ID As String = "sscc"
    Friend Const URI_EPC_TAG_ENC_NAME As String = "sscc-96"

    Friend Const TOTAL_DATA_BITS As Integer = 58
    Friend Const TOTAL_SERIAL_NUMBER_BITS As Integer = 24

    Friend mFilterValue As Byte = 0
    Friend mPartitionValue As Byte = 0
    Friend mCompanyPrefix As ULong = 0

    ''' <summary>
    ''' Assigns through the properties, setting the partition before the prefix and serial
    ''' reference.
    ''' </summary>
    Public Sub New(ByVal ToCopy As SSCC96)
        Me.FilterValue = ToCopy.FilterValue
        Me.PartitionValue = ToCopy.PartitionValue
        Me.CompanyPrefix = ToCopy.CompanyPrefix
        Me.SerialReference = ToCopy.SerialReference
    End Sub

    Public Overloads Function Equals(ByVal other As SSCC96) As Boolean Implements System.IEquatable(Of SSCC96).Equals
        ' A null argument or any differing field gives False; the four fields compared are the
        ' whole value.
        If other Is Nothing OrElse _
          Me.mFilterValue <> other.mFilterValue OrElse _
          Me.mPartitionValue <> other.mPartitionValue OrElse _
          Me.mCompanyPrefix <> other.mCompanyPrefix OrElse _
          Me.mSerialReference <> other.mSerialReference Then Return False
        Return True
    End Function

End Class
End Namespace
