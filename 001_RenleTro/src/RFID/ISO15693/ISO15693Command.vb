' Holds one ISO15693 request as its flag byte, command code and parameter bytes. The my-d Vicinity
' builders create an instance, set the command code, then attach the data bytes with SetData.
Imports RenleTro.Utility

Namespace RFID.ISO15693
  Public Class ISO15693Command

#Region "Members"

    Protected mRequestFlags As RequestFlags
    Protected mCommandId As Byte
    ''' <summary>
    ''' Starts as an empty array so DataLength and ToString work on a command built without data.
    ''' </summary>
    Protected mData As Byte() = New Byte(-1) {}

#End Region

#Region "Constructors"

    Public Sub New(Flags As RequestFlags)
      mRequestFlags = Flags
    End Sub

    Public Sub New(Flags As RequestFlags, CmdId As CommandId)
      mRequestFlags = Flags
      mCommandId = CByte(CmdId)
    End Sub

    Public Sub New(Flags As RequestFlags, CmdId As CommandId, Data As Byte())
      mRequestFlags = Flags
      mCommandId = CByte(CmdId)

      ' The constructor copies the caller's array, so later changes to that array do not alter the
      ' command. A Nothing argument leaves the data empty.
      If Data IsNot Nothing Then
        ReDim mData(Data.Length - 1)
        Array.Copy(Data, 0, mData, 0, Data.Length)
      End If
    End Sub

#End Region

#Region "Properties"

    Public Property Flags() As RequestFlags
      Get
        Return mRequestFlags
      End Get
      Set(value As RequestFlags)
        mRequestFlags = value
      End Set
    End Property

    Public Property CmdId() As Byte
      Get
        Return mCommandId
      End Get
      Set(value As Byte)
        mCommandId = value
      End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Unlike the constructor, this stores the given array itself without copying it.
    ''' </summary>
    Public Sub SetData(Data As Byte())
      mData = Data
    End Sub

    Public ReadOnly Property Data() As Byte()
      Get
        Return mData
      End Get
    End Property

    Public ReadOnly Property DataLength() As Integer
      Get
        Return mData.Length
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return String.Format("{0:X2}h {1:X2}h: {2}", CByte(Flags), CmdId, mData.AsString("X2", " "))
    End Function

#End Region

  End Class
End Namespace
