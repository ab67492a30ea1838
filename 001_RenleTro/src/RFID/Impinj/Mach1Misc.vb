Namespace RFID.Impinj
''' <summary>
''' Miscellaneous global functions for the Mach1 API.
''' </summary>
''' <remarks></remarks>
<HideModuleName(), CLSCompliant(False)> _
Public Module Mach1Misc

#Region " Constants "

    ''' <summary>Number of antennas supported by the Mach1</summary>
    Public Const NumAntennas As Integer = 4

    ''' <summary>The minimum value of the TxPower byte.</summary>
    ''' <remarks>See the Mach1 manual for more information.  This value corresponds to 0.0dBm.</remarks>
    Public Const MinTxPowerByte As Byte = &H44
    ''' <summary>The maximum value of the TxPower byte.</summary>
    ''' <remarks>See the Mach1 manual for more information.  This value corresponds to 32.5dBm.</remarks>
    Public Const MaxTxPowerByte As Byte = &HC6
    ''' <summary>The minimum TxPower in dBm.</summary>
    ''' <remarks>Equivalent to MinTxPowerByte.</remarks>
    Public Const MinTxPower_dBm As Double = 0
    ''' <summary>The maximum TxPower in dBm.</summary>
    ''' <remarks>Equivalent to MaxTxPowerByte.</remarks>
    Public Const MaxTxPower_dBm As Double = 32.5
    ''' <summary>The factor to convert TxPower_dBm to TxPowerByte.</summary>
    ''' <remarks>This value is currently fixed in the code, but is not necessarily forever.  Formula: value = MinTxPowerByte + Round(TxPower_dBm * TxPowerdBmToByteFactor)</remarks>
    Private Const TxPowerdBmToByteFactor As Double = 4

    ''' <summary>The minimum allowed Frequency (MHz)</summary>
    ''' <remarks>See Mach1 Programmers Guide for more detail.</remarks>
    Public Const MinFrequency_MHz As Double = 860.0
    ''' <summary>
    ''' Upper frequency bound in MHz; with MinFrequency_MHz it spans 100 MHz.
    ''' </summary>
    Public Const MaxFrequency_MHz As Double = 960.0

    Public Const FreqValueBase_MHz As Double = 860.0
    Public Const FreqValueScale_MHz As Double = 0.005


#End Region

#Region " Utility Functions "

    ''' <summary>Convert a UInt32 network data packet to a version number string.</summary>
    ''' <param name="UI32">The UInt32 data.</param>
    ''' <param name="ShortVer">If True, format shows [Major].[Minor].[Tertiary]; Otherwise [Major].[Minor].[Tertiary].[Beta]</param>
    ''' <returns>A string containing the formatted version number.</returns>
    ''' <remarks></remarks>
    Public Function UInt32ToVersionStr(ByVal UI32 As UInt32, Optional ByVal ShortVer As Boolean = False) As String
        Dim Beta As Byte
        Dim Tertiary As Byte
        Dim Minor As Byte
        Dim Major As Byte
        Dim Version As String

        Beta = CType(UI32 And &HFF, Byte)
        ' Each shift drops the byte just taken so the next one lands in the low eight bits.
        UI32 >>= 8
        Tertiary = CType(UI32 And &HFF, Byte)
        UI32 >>= 8
        Minor = CType(UI32 And &HFF, Byte)
        UI32 >>= 8
        Major = CType(UI32 And &HFF, Byte)

        Version = CStr(Major) + "." + CStr(Minor) + "." + CStr(Tertiary)

        If Not ShortVer Then
            Version = Version + "." + CStr(Beta)
        End If

        Return Version

    End Function

    ''' <summary>Tests a Tx Power value to see if it is in the allowed range.</summary>
    ''' <param name="TxPower_dBm">The Tx Power in dBm to test for validity.</param>
    ''' <returns>True if the value is valid, False otherwise.</returns>
    ''' <remarks></remarks>
    <Obsolete("Use the overloaded method to specify the Regulator Region")> _
    Public Function IsValidTxPower(ByVal TxPower_dBm As Double) As Boolean

        ' Checks only the module's own 0 to 32.5 dBm limits, both ends inclusive, whatever region
        ' the reader is set to.
        Return (MinTxPower_dBm <= TxPower_dBm) And (TxPower_dBm <= MaxTxPower_dBm)

    End Function

    ''' <summary>Tests a Tx Power value to see if it is in the allowed range.</summary>
    ''' <param name="TxPower_dBm">The Tx Power in dBm to test for validity.</param>
    ''' <param name="Region">The reader's regulatory region.</param>
    ''' <returns>True if the value is valid, False otherwise.</returns>
    ''' <remarks></remarks>
    Public Function IsValidTxPower(ByVal TxPower_dBm As Double, ByVal Region As RegulatoryRegion) As Boolean
        Dim MaxPower As Double
        Dim MinPower As Double

        MinPower = 0.0
        MaxPower = 0.0

        ' A region not listed here falls to Case Else with 0.0 to 0.0, so only exactly 0.0 dBm
        ' passes for it.
        Select Case Region
            Case Impinj.RegulatoryRegion.FCCPart_15_247
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Impinj.RegulatoryRegion.ETSI_EN_300_220
                MinPower = 0.0
                MaxPower = 0.0
            Case Impinj.RegulatoryRegion.ETSI_EN_302_208_LBT
                MinPower = 15.0
                MaxPower = 30.0
            Case Impinj.RegulatoryRegion.HongKong_920_925
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Impinj.RegulatoryRegion.Taiwan_922_928
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Impinj.RegulatoryRegion.Japan_952_954
                MinPower = 15.0
                MaxPower = 30.0
            Case Impinj.RegulatoryRegion.Japan_952_955
                MinPower = 7.0
                MaxPower = 10.0
            Case Impinj.RegulatoryRegion.ETSI_EN_302_208
                MinPower = 15.0
                MaxPower = 30.0
            Case Impinj.RegulatoryRegion.Korea_910_914
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Impinj.RegulatoryRegion.Malaysia_919_923
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Impinj.RegulatoryRegion.China_920_925
                MinPower = 15.0
                MaxPower = Mach1Misc.MaxTxPower_dBm
            Case Else
                MinPower = 0.0
                MaxPower = 0.0
        End Select

        ' These clamps keep any region limit inside the module's 0 to 32.5 dBm range if the table
        ' above is changed.
        If MinPower < 0.0 Then
            MinPower = 0.0
        End If

        If MaxPower > Mach1Misc.MaxTxPower_dBm Then
            MaxPower = Mach1Misc.MaxTxPower_dBm
        End If

        ' Both limits are inclusive; for ETSI_EN_302_208 this accepts 15.0 through 30.0.
        Return (MinPower <= TxPower_dBm) And (TxPower_dBm <= MaxPower)

    End Function

    ''' <summary>Convert a TxPower byte to a TxPower in dBm.</summary>
    ''' <param name="TxPowerByte">The TxPower byte</param>
    ''' <returns>The dBm value</returns>
    ''' <remarks></remarks>
    Public Function TxPowerByteTodBm(ByVal TxPowerByte As Byte) As Double

        ' Bytes below &H44 or above &HC6 are rejected before the subtraction, so the difference is
        ' never negative.
        If (TxPowerByte < MinTxPowerByte) Or _
                (MaxTxPowerByte < TxPowerByte) Then
            Throw New ArgumentOutOfRangeException("TxPowerByte", CType(TxPowerByte, Object), String.Format( _
                "TxPowerByte must be between {0} and {1}", MinTxPowerByte, MaxTxPowerByte) _
            )
        End If

        ' Each byte step is 0.25 dBm. Example: &H94 (148) gives (148 - 68) / 4 = 20.0 dBm, and
        ' &HC6 gives 32.5.
        TxPowerByteTodBm = (CType(TxPowerByte - MinTxPowerByte, Double) / TxPowerdBmToByteFactor)

    End Function

    ''' <summary>Convert a TxPower in dBm to a TxPower byte.</summary>
    ''' <param name="TxPower_dBm">The dBm value.</param>
    ''' <returns>The TxPower byte.</returns>
    ''' <remarks></remarks>
    Public Function TxPowerdBmToByte(ByVal TxPower_dBm As Double) As Byte

        ' The range check comes first so the rounded step count is at most 130 and the sum stays
        ' within a Byte (68 + 130 = 198).
        If (TxPower_dBm < MinTxPower_dBm) Or _
                (MaxTxPower_dBm < TxPower_dBm) Then
            Throw New ArgumentOutOfRangeException("TxPower_dBm", CType(TxPower_dBm, Object), String.Format( _
                "TxPower_dBm must be between {0} and {1}", Mach1Misc.MinTxPower_dBm, Mach1Misc.MaxTxPower_dBm) _
            )
        End If

        ' Math.Round rounds halves to even: 10.125 dBm gives 40.5 steps, rounds to 40 and returns
        ' 108 (&H6C). Example: 20 dBm gives 68 + 80 = 148 (&H94).
        Return CType(CType(MinTxPowerByte + CType(Math.Round(TxPower_dBm * TxPowerdBmToByteFactor), Byte), Byte), Byte)

    End Function

    ''' <summary>Converts a Frequency to a FrequencyValue.</summary>
    ''' <param name="Freq_MHz">The Frequency in Mhz.</param>
    ''' <returns>The FrequencyValue.</returns>
    ''' <remarks></remarks>
    Public Function FrequencyToFrequencyValue(ByVal Freq_MHz As Double) As UInt16
        Throw New Exception("NEVER TESTED")
    End Function

    ''' <summary>Converts a FrequencyValue to a Frequency.</summary>
    ''' <param name="FreqVal">The FrequencyValue.</param>
    ''' <returns>The Frequency in Mhz.</returns>
    ''' <remarks></remarks>
    Public Function FrequencyValueToFrequency(ByVal FreqVal As UInt16) As Double
        Throw New Exception("NEVER TESTED")
    End Function

#End Region

#Region " Building Packet Messages "

    ''' <summary>Creates a frame header from a category and message ID.</summary>
    ''' <param name="Category">The category of the message.</param>
    ''' <param name="MID">The message ID.</param>
    ''' <returns>The frame header.</returns>
    ''' <remarks></remarks>
    Public Function BuildFrameHeader(ByVal Category As CommandSetCodes, ByVal MID As Byte) As UInt16

        ' Category fills the high byte and MID the low byte, so category 1 with MID &H05 gives
        ' &H0105. Category bits above the low eight are shifted out of the 16-bit result.
        Return CType(CType(Category, UInt16) << 8, UInt16) Or CType(MID, UInt16)

    End Function

#End Region

End Module
End Namespace
