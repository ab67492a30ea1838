#Region " Imports "

Imports RenleTro.Utility

#End Region

Namespace RFID.Impinj
<CLSCompliant(False)> _
Public Class RFSurveyNtf
    Inherits Mach1Ntf

#Region " Enums "

    Public Enum SurveyResultCode As Byte
        SurveyInProgress = &H0
        SurveyCompletedSuccessfully = &H1
        SurveyAbortedOnError = &H2
    End Enum

#End Region

#Region " My Stuff "

    Public SurveyResult As RFSurveyNtf.SurveyResultCode
    Public LowFrequency As UInt16
    Public HighFrequency As UInt16
    Public MeasuredBandwidth As Byte
    Public Antenna As Byte
    Public LowTime As UInt32
    Public HighTime As UInt32
    ''' <summary>
    ''' Starts as an empty array, so RSSIData stays empty rather than Nothing when parameter 1 is
    ''' absent.
    ''' </summary>
    Public RSSIData() As SByte = New SByte() {}

    ''' <summary>Attempts to parse some data into a RFSurveyNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>No exceptions.</remarks>
    Friend Shared Function TryParse(ByVal Data() As Byte) As RFSurveyNtf

        Try
            Return RFSurveyNtf.Parse(Data)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>Attempts to parse some data into a RFSurveyNtf notification.</summary>
    ''' <param name="Data">The data to parse.</param>
    ''' <returns>The notification, or Nothing on error.</returns>
    ''' <remarks>Throws an exception on error.</remarks>
    Friend Shared Function Parse(ByVal Data() As Byte) As RFSurveyNtf
        Dim Ntf As New RFSurveyNtf
        Dim rdr As New Mach1ParamReader(Data)

        ' Seven mandatory fields are read in sequence and must keep the payload's field order.
        Ntf.SurveyResult = CType(rdr.ReadManFixUInt8(), RFSurveyNtf.SurveyResultCode)
        Ntf.LowFrequency = rdr.ReadManFixUInt16()
        Ntf.HighFrequency = rdr.ReadManFixUInt16()
        Ntf.MeasuredBandwidth = rdr.ReadManFixUInt8()
        Ntf.Antenna = rdr.ReadManFixUInt8()
        Ntf.LowTime = rdr.ReadManFixUInt32()
        Ntf.HighTime = rdr.ReadManFixUInt32()

        ' Only parameter 1, the RSSI list, is accepted; any other ID makes Parse return Nothing.
        While Not rdr.EndOfData
            Dim ParamId As Byte = rdr.PeekOptParamId()

            Select Case ParamId
                Case &H1
                    Ntf.RSSIData = rdr.ReadOptVarInt8()

                Case Else
                    Return Nothing
            End Select

        End While

        Return Ntf
    End Function

    ''' <summary>Creates a string representation of the notification.</summary>
    ''' <returns>A string containing information about the notification.</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        ' The antenna is printed as two hex digits, and the RSSI values go inside the parentheses.
        Return String.Format("RF Survey Ntf: {0}, {1}, {2}, {3}, {4:X2}h, {5}, {6}, ({7})", _
                             SurveyResult, LowFrequency, HighFrequency, MeasuredBandwidth, Me.Antenna, LowTime, HighTime, RSSIData.AsString(Nothing, ", "))
    End Function

#End Region

End Class
End Namespace
