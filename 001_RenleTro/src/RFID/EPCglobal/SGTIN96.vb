' Holds a 96-bit SGTIN tag (header 0x30) as filter, partition, company prefix, item reference and
' serial number, and copies and compares these field by field.
Imports RenleTro.Utility

Namespace RFID.EPCglobal

Partial Public Class SGTIN96

    Inherits EPCAbstract
    Implements IEquatable(Of SGTIN96)

    Public Const MIN_PARTITION_VALUE As Byte = 0
    Public Const MAX_PARTITION_VALUE As Byte = 6

    Public Const MIN_SERIAL_NUMBER As ULong = 0

    Friend Const HEADER_BYTE As Byte = &H30
    Friend Const BIT_LENGTH As Integer = 96

    Friend Const URI_PURE_ID_GS1ID As String = "sgtin"
    Friend Const URI_EPC_TAG_ENC_NAME As String = "sgtin-96"

    Friend Const TOTAL_DATA_DIGITS As Integer = 13
    Friend Const TOTAL_SERIAL_NUMBER_BITS As Integer = 38

    Friend mFilterValue As Byte = 0
    Friend mPartitionValue As Byte = 0
    Friend mCompanyPrefix As ULong = 0
    Friend mSerialNumber As ULong = 0

    ''' <summary>
    ''' Copies through the properties rather than the fields, in the order filter, partition,
    ''' prefix, item reference, serial number.
    ''' </summary>
    Public Sub New(ByVal ToCopy As SGTIN96)
        Me.FilterValue = ToCopy.FilterValue
        Me.PartitionValue = ToCopy.PartitionValue
        Me.CompanyPrefix = ToCopy.CompanyPrefix
        Me.ItemReference = ToCopy.ItemReference
        Me.SerialNumber = ToCopy.SerialNumber
    End Sub

    Public Overloads Function Equals(ByVal other As SGTIN96) As Boolean Implements System.IEquatable(Of SGTIN96).Equals
        ' A null argument or any differing field gives False; all five fields must match.
        If other Is Nothing OrElse _
          Me.mFilterValue <> other.mFilterValue OrElse _
          Me.mPartitionValue <> other.mPartitionValue OrElse _
          Me.mCompanyPrefix <> other.mCompanyPrefix OrElse _
          Me.mItemReference <> other.mItemReference OrElse _
          Me.mSerialNumber <> other.mSerialNumber Then Return False
        Return True
    End Function

End Class
End Namespace
