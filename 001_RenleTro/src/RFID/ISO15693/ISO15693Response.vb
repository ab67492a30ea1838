' Represents a decoded ISO15693 reply whose first byte is the response flag byte. Depending on
' that byte's error flag, the rest is either a single error code or the payload. Parse builds an
' instance from raw bytes, and the TryParse overloads wrap it so malformed input returns Nothing
' instead of throwing. Callers such as the my-d Vicinity parsers check IsError before reading Data
' or ErrId.
Imports RenleTro.Utility

Namespace RFID.ISO15693
  Public Class ISO15693Response

#Region "Members"

    Protected mResponseFlags As ResponseFlags
    Protected mErrorId As Byte
    Protected mData As Byte() = New Byte(-1) {}
    Protected mIsVariableLength As Boolean

#End Region

#Region "Constructors"

    Public Sub New(Flags As ResponseFlags)
      mResponseFlags = Flags
    End Sub

    Public Sub New(Flags As ResponseFlags, ErrId As Byte)
      mResponseFlags = Flags
      mErrorId = ErrId

      mData = New Byte(-1) {}
    End Sub

    Public Sub New(Flags As ResponseFlags, data As Byte())
      mResponseFlags = Flags
      mData = data
    End Sub

#End Region

#Region "Properties"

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

    Public Property ErrId() As ErrorId
      Get
        Return CType(mErrorId, ErrorId)
      End Get
      Set(value As ErrorId)
        mErrorId = CByte(value)
      End Set
    End Property

    ''' <summary>
    ''' True when the Error bit is set in the flag byte; Parse fills ErrId from the frame only in
    ''' that case.
    ''' </summary>
    Public ReadOnly Property IsError() As Boolean
      Get
        Return ((mResponseFlags And ResponseFlags.Error) <> 0)
      End Get
    End Property

#End Region

    Public Overrides Function ToString() As String
      If (IsError = False) Then
        Return String.Format("{0:X2}h: {1}", CByte(mResponseFlags), mData.AsString("X2", " "))
      End If

      Return String.Format("{0:X2}h: {1:X2}h", CByte(mResponseFlags), CByte(ErrId))
    End Function

    Public Property IsVariableLength() As Boolean
      Get
        Return mIsVariableLength
      End Get
      Set(value As Boolean)
        mIsVariableLength = value
      End Set
    End Property

#Region "Try Parse"

    Public Shared Function TryParse(Bytes As Byte(), StartIndex As Integer, Length As Integer) As ISO15693Response
      Try
        ' Copies the slice first. A StartIndex or Length outside Bytes makes Array.Copy throw,
        ' which is caught and turned into Nothing.
        Dim ByteArray As Byte() = New Byte(Length - 1) {}
        Array.Copy(Bytes, StartIndex, ByteArray, 0, Length)

        Return Parse(ByteArray)
      Catch ex As Exception
      End Try

      Return Nothing
    End Function

    Public Shared Function TryParse(Bytes As Byte()) As ISO15693Response
      Try
        Return Parse(Bytes)
      Catch ex As Exception
      End Try

      Return Nothing
    End Function

    Public Shared Function Parse(Bytes As Byte()) As ISO15693Response

      If Bytes Is Nothing Then
        Return Nothing
      End If

      If Bytes.Length = 0 Then
        Return Nothing
      End If

      Dim Rsp As New ISO15693Response(CType(Bytes(0), ResponseFlags))

      ' On an error frame only the second byte is read, as the error code, and no data is kept. A
      ' one-byte error frame throws IndexOutOfRangeException here, which only TryParse catches.
      If (Rsp.IsError) Then
        Rsp.ErrId = CType(Bytes(1), ErrorId)
      Else
        ' All bytes after the flag byte become the data. For example, a three-byte non-error frame
        ' of flags, AAh, BBh gives data AAh BBh, and a lone flag byte gives an empty array.
        Dim DataBytes As Byte() = New Byte(Bytes.Length - 2) {}
        Array.Copy(Bytes, 1, DataBytes, 0, Bytes.Length - 1)
        Rsp.SetData(DataBytes)
      End If

      Return Rsp
    End Function

#End Region

  End Class

End Namespace
