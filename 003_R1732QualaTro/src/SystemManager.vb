Imports RenleTro.RFID.TagSys.L400
Imports S002Control = RenleTro.RFID.TagSys.S002.S002Control

''' <summary>
''' Starts the reader that the settings name (ReaderType): an L400 over Ethernet at L400IPAddress, or
''' an S002 on the serial port S002ComPort, auto scanning. Each tag it reports is raised as TagRead.
''' </summary>
Public Class SystemManager

    Public Enum ReaderType
        L400 = 0
        S002 = 1
    End Enum

    Public Reader_Type As ReaderType
    Public L400Antennas As Integer

    Public Delegate Sub TagReadDelegate(ByVal TID As ULong)
    Public Event TagRead As TagReadDelegate


    Private Sub ProcessTagRead(ByVal TID As ULong)
        ' With no handlers attached this does nothing; handlers run synchronously on the
        ' thread that calls it.
        RaiseEvent TagRead(TID)
    End Sub

    Public DBMgr As DBManager

    Private WithEvents L400Reader As L400Control
    Private WithEvents S002Reader As S002Control

    Public Sub New()
        Reader_Type = [Enum].Parse(GetType(ReaderType), My.Settings.ReaderType, True)
        L400Antennas = My.Settings.L400Antennas
        If Reader_Type = ReaderType.L400 Then
            ' Channels 1 to L400Antennas emit and receive, at Antenna1Power (mW).
            Dim Channels As UInteger = (1UI << L400Antennas) - 1UI
            L400Reader = New L400Control(My.Settings.L400IPAddress, New RFConfiguration(TagType.ISO15693, Channels, Channels, My.Settings.Antenna1Power))
            L400Reader.UseUSB = My.Settings.L400UseUSB
            L400Reader.Start()
            L400Reader.AutoScanning = True
        Else
            S002Reader = New S002Control(My.Settings.S002ComPort)
            S002Reader.Start()
            S002Reader.AutoScanning = True
        End If
    End Sub

    ''' <summary>Ends the reader's thread, which turns the field off and disconnects; no tag is raised after.</summary>
    Public Sub [Stop]()
        If L400Reader IsNot Nothing Then L400Reader.Shutdown()
        If S002Reader IsNot Nothing Then S002Reader.Shutdown()
        L400Reader = Nothing
        S002Reader = Nothing
    End Sub

    Private Sub L400Reader_RFIDTagsRead(ByVal sender As L400Control, ByVal TagList As List(Of TagEvent)) Handles L400Reader.RFIDTagsRead
        For Each Tag As TagEvent In TagList
            ' The UID in hexadecimal, high byte first: the same number that an S002 reports.
            ProcessTagRead(ULong.Parse(Tag.DecodeTagId(), Globalization.NumberStyles.HexNumber))
        Next
    End Sub

    Private Sub S002Reader_RFIDTagsRead(ByVal sender As S002Control, ByVal TagList As List(Of ULong)) Handles S002Reader.RFIDTagsRead
        For Each TID As ULong In TagList
            ProcessTagRead(TID)
        Next
    End Sub

End Class
