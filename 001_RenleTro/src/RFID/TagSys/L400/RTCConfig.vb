' Carries a real-time clock setting as six bytes, with the year counted from BASE_YEAR. It can be
' filled from a DateTime or from an L400 response. Parse copies the first six data bytes in the
' order year, month, day, hours, minutes, seconds, with no range checks, and TryParse returns
' Nothing if reading fails.
Namespace RFID.TagSys.L400

    Public Class RTCConfig

        Public Const BASE_YEAR As Integer = 2000

        Public Year As Byte             '0, 1, 2... corresponds to year 2000, 2001, 2002...
        Public Month As Byte            '1, 2, 3... 12
        Public Day As Byte              '1, 2, 3, 4... 31 (But must make sense, depending on month and year)
        Public Hours As Byte            '0..23
        Public Minutes As Byte          '0..59
        Public Seconds As Byte          '0..59

        ''' <summary>
        ''' Leaves every field at zero, which is not a valid month or day.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal Value As DateTime)
            ' Years before 2000 are clamped to 0, and year 2024 becomes 24. Under default overflow
            ' checking, a year past 2255 does not fit a Byte and CByte throws OverflowException.
            If Value.Year >= BASE_YEAR Then Year = CByte(Value.Year - BASE_YEAR) Else Year = 0
            Month = CByte(Value.Month)
            Day = CByte(Value.Day)
            Hours = CByte(Value.Hour)
            Minutes = CByte(Value.Minute)
            Seconds = CByte(Value.Second)
        End Sub

        Friend Shared Function TryParse(ByVal Rsp As L400Response) As RTCConfig
            Try
                Return Parse(Rsp)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Friend Shared Function Parse(ByVal Rsp As L400Response) As RTCConfig
            Dim Cfg As New RTCConfig
            Cfg.Year = Rsp.Data(0)      '0, 1, 2... corresponds to year 2000, 2001, 2002...
            Cfg.Month = Rsp.Data(1)      '1, 2, 3... 12
            Cfg.Day = Rsp.Data(2)       '1, 2, 3, 4... 31 (But must make sense, depending on month and year)
            Cfg.Hours = Rsp.Data(3)     '0..23
            Cfg.Minutes = Rsp.Data(4)   '0..59
            Cfg.Seconds = Rsp.Data(5)   '0..59
            Return Cfg
        End Function

    End Class

End Namespace
