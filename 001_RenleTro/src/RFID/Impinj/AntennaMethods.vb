' Converts between the Antenna enum and antenna numbers 0 (None) through 4.
Namespace RFID.Impinj
<HideModuleName()> _
Public Module AntennaMethods
    Public Function AntennaToAntennaId(ByVal Antenna As Antenna) As Integer
        Select Case Antenna
            Case RenleTro.RFID.Impinj.Antenna.None
                Return 0
            Case RenleTro.RFID.Impinj.Antenna.Antenna1
                Return 1
            Case RenleTro.RFID.Impinj.Antenna.Antenna2
                Return 2
            Case RenleTro.RFID.Impinj.Antenna.Antenna3
                Return 3
            Case RenleTro.RFID.Impinj.Antenna.Antenna4
                Return 4
        End Select

        ' Any Antenna value outside the five cases gives -1.
        Return -1
    End Function

    Public Function AntennaIdToAntenna(ByVal AntennaId As Integer) As Antenna
        Select Case AntennaId
            Case 0
                Return Antenna.None
            Case 1
                Return Antenna.Antenna1
            Case 2
                Return Antenna.Antenna2
            Case 3
                Return Antenna.Antenna3
            Case 4
                Return Antenna.Antenna4
        End Select

        ' Out-of-range ids such as -1 or 5 map to None, the same as 0, so this direction cannot
        ' tell them apart.
        Return Antenna.None
    End Function
End Module
End Namespace
