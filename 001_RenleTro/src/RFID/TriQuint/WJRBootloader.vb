' Drives a serial link to a bootloader: ConnectSerial opens the port with the given settings, and
' SendASCII and SendReset write to it. Every received chunk is appended to a hold buffer.
Imports System.IO.Ports

Imports RenleTro.Communications
Imports RenleTro.RFID.TagSys
Imports RenleTro.Utility

Namespace RFID.TriQuint
  Public Class WJRBootloader
    Private mRdrCom As ByteStreamIO
    Private mRxDataHoldBuffer As Byte() = New Byte() {}


#Region "Public Methods"

    Public Sub SendASCII(ASCIIText As String)
      mRdrCom.Send(ASCIIText)
    End Sub

    Public Sub SendReset()
      mRdrCom.Send(New Byte() {0, 16, 0})
    End Sub

    Public Sub ConnectSerial(ComPort As String, Optional BaudRate As Integer = 115200, Optional Parity As Parity = Parity.None, Optional DataBits As Integer = 8,
                             Optional StopBits As StopBits = StopBits.One, Optional HandShaking As Handshake = Handshake.XOnXOff)
      ' Any open link is closed first, so it stops feeding the hold buffer before the new
      ' connection replaces it.
      Disconnect()

      Dim sconn As New Communications.SerialConnection()
      mRdrCom = sconn

      ' The receive handler is attached before Connect, so data arriving as soon as the port opens
      ' is already captured.
      AddHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx

      sconn.Connect(ComPort, BaudRate, Parity, DataBits, StopBits, HandShaking)
    End Sub

    Public Sub Disconnect()
      ' Nothing happens unless a connection exists and is open, so this can be called before any
      ' connect.
      If (mRdrCom IsNot Nothing) AndAlso (mRdrCom.IsConnected) Then
        RemoveHandler mRdrCom.DataRx, AddressOf mRdrCom_DataRx

        mRdrCom.Disconnect()
      End If
    End Sub

#End Region

#Region "DataRx Handlers"

    Private Sub mRdrCom_DataRx(RdrCom As ByteStreamIO, Data() As System.Byte, Count As System.Int32)
      Dim bytes() As Byte

      ' Only the first Count bytes of Data are added, after the bytes already held.
      bytes = ArrayEx.Concat(mRxDataHoldBuffer, mRxDataHoldBuffer.Length, Data, Count)

      mRxDataHoldBuffer = bytes
    End Sub

#End Region

  End Class
End Namespace
