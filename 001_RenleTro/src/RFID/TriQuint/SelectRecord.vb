' Represents one 39-byte select record, built either from separate field values, with the pointer
' and mask forced to fixed sizes, or decoded from a raw reader byte array at fixed offsets. The
' properties only expose the stored fields, and Pointer and Mask hand back the internal arrays
' themselves.
Imports RenleTro.Utility.ArrayEx

Namespace RFID.TriQuint
<CLSCompliant(False)> Public Class SelectRecord
	Private _Target As Byte
	Private _Action As Byte
	Private _MemBank As Byte
	Private _Pointer() As Byte = New Byte(1) {}
	Private _Length As Byte
	Private _Mask() As Byte = New Byte(MaskByteLength - 1) {}
	Private _Truncate As Byte

	''' <summary>
	''' The record size adds up as follows: the target, action, membank and length bytes (4), plus a
	''' 2-byte pointer, a 32-byte mask and a truncate byte, giving 39.
	''' </summary>
	Public Const [ByteLength] As Integer = 39
	Public Const [MaskByteLength] As Integer = 32

	Public ReadOnly Property Target() As Byte
		Get
			Return Me._Target
		End Get
	End Property

	Public ReadOnly Property [Action]() As Byte
		Get
			Return Me._Action
		End Get
	End Property

	Public ReadOnly Property MemBank() As Byte
		Get
			Return Me._MemBank
		End Get
	End Property

	Public ReadOnly Property Pointer() As Byte()
		Get
			Return Me._Pointer
		End Get
	End Property

	Public ReadOnly Property [Length]() As Byte
		Get
			Return Me._Length
		End Get
	End Property

	Public ReadOnly Property Mask() As Byte()
		Get
			Return Me._Mask
		End Get
	End Property

	Public ReadOnly Property Truncate() As Byte
		Get
			Return Me._Truncate
		End Get
	End Property

	Public Sub New(ByVal Target As Byte, ByVal [Action] As Byte, ByVal MemBank As MemoryBank, ByVal Pointer() As Byte, ByVal [Length] As Byte, ByVal Mask() As Byte, ByVal Truncate As Byte)
		Me._Target = Target
		Me._Action = [Action]
		Me._MemBank = CByte(MemBank)
        ' Resizes the pointer to exactly 2 bytes, and below the mask to 32, so shorter input is
        ' zero-padded and longer input is cut off.
        ReDim Preserve Pointer(1)
        Me._Pointer = Pointer
		Me._Length = [Length]
        ReDim Preserve Mask([MaskByteLength] - 1)
        Me._Mask = Mask
        Me._Truncate = Truncate
	End Sub

    ''' <summary>
    ''' converts the byte array of SelectRecord data coming on from the TriQuint reader into an object, see TriQuint API.
    ''' </summary>
    ''' <param name="data">the byte array of data coming on from the reader</param>
    ''' <remarks>none</remarks>
    Public Sub New(ByVal data As Byte())
        ' Any other length, or Nothing, leaves every byte field at zero and the pointer and mask
        ' arrays zero-filled.
        If Not (data Is Nothing) AndAlso data.Length = [ByteLength] Then
            Me._Target = data(0)
            Me._Action = data(1)
            Me._MemBank = data(2)
            Me._Pointer(0) = data(3)
            Me._Pointer(1) = data(4)
            Me._Length = data(5)
            Array.Copy(data, 6, Me._Mask, 0, [MaskByteLength])
            Me._Truncate = data(38)
        End If
    End Sub

End Class
End Namespace
