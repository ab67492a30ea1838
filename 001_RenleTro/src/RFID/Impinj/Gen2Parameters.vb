' Holds one set of Gen2 air-interface settings as public fields with defaults, and converts them
' to and from a Mach1 parameter block. BuildByteArray writes Session and AutoSet as untagged
' mandatory fields, then each setting as an optional field tagged 1 to 10. Parse reads the two
' mandatory fields in the same order, then dispatches on each optional tag until the data ends.
' Fields whose tag is absent from the data keep the defaults set here.
Namespace RFID.Impinj
<Serializable(), CLSCompliant(False)> _
Public Class Gen2Parameters
    Public Session As SessionCode = SessionCode.Session2
    Public AutoSet As AutoSetCode = AutoSetCode.SelfConfiguredByModem
    Public ModemModulation As ModemModulationCode = ModemModulationCode.PR_ASK
    Public Tari As TariCode = TariCode.US_12_5
    Public PIE As PIECode = PIECode.P_1_5_vs_1
    Public PW As PWCode = PWCode.Short
    Public TtoRLinkFreq As TtoRLinkFreqCode = TtoRLinkFreqCode.HZ_160K
    Public TtoRLinkMod As TtoRLinkModCode = TtoRLinkModCode.FM0
    Public HandleReporting As HandleReportingCode = HandleReportingCode.DontReportTagHandle
    Public DivideRatio As DivideRatioCode = DivideRatioCode.R_64_3
    Public ModeId As ModeIdCode = ModeIdCode.HybridMode
    Public InventorySearchMode As InventorySearchModeCode = InventorySearchModeCode.DualTargetInventory

    Friend Function BuildByteArray() As Byte()
        Dim Params As New Mach1ParamWriter()

        ' Mandatory fields carry no tag, so their order here must match the reads at the top of
        ' Parse.
        Params.WriteManFix(CByte(Session))
        Params.WriteManFix(CByte(AutoSet))
        Params.WriteOptFix(1, CByte(ModemModulation))
        Params.WriteOptFix(2, CByte(Tari))
        Params.WriteOptFix(3, CByte(PIE))
        Params.WriteOptFix(4, CByte(PW))
        Params.WriteOptFix(5, CByte(TtoRLinkFreq))
        Params.WriteOptFix(6, CByte(TtoRLinkMod))
        Params.WriteOptFix(7, CByte(HandleReporting))
        Params.WriteOptFix(8, CByte(DivideRatio))
        ' ModeId is the only 16-bit field; Parse reads tag 9 with ReadOptFixUInt16 to match.
        Params.WriteOptFix(9, CUShort(ModeId))
        Params.WriteOptFix(10, CByte(InventorySearchMode))

        Return Params.Data
    End Function
    Friend Shared Function TryParse(ByVal Data() As Byte) As Gen2Parameters
        ' Any exception from Parse or the reader becomes Nothing.
        Try
            Return Parse(Data)
        Catch ex As Exception
        End Try

        Return Nothing
    End Function
    Friend Shared Function Parse(ByVal Data() As Byte) As Gen2Parameters
        Dim Parms As New Gen2Parameters()
        Dim Params As New Mach1ParamReader(Data)

        Parms.Session = CType(Params.ReadManFixUInt8, SessionCode)
        Parms.AutoSet = CType(Params.ReadManFixUInt8, AutoSetCode)

        ' A tag that appears twice overwrites the earlier value.
        Do Until Params.EndOfData
            Select Case Params.PeekOptParamId
                Case 1
                    Parms.ModemModulation = CType(Params.ReadOptFixUInt8, ModemModulationCode)
                Case 2
                    Parms.Tari = CType(Params.ReadOptFixUInt8, TariCode)
                Case 3
                    Parms.PIE = CType(Params.ReadOptFixUInt8, PIECode)
                Case 4
                    Parms.PW = CType(Params.ReadOptFixUInt8, PWCode)
                Case 5
                    Parms.TtoRLinkFreq = CType(Params.ReadOptFixUInt8, TtoRLinkFreqCode)
                Case 6
                    Parms.TtoRLinkMod = CType(Params.ReadOptFixUInt8, TtoRLinkModCode)
                Case 7
                    Parms.HandleReporting = CType(Params.ReadOptFixUInt8, HandleReportingCode)
                Case 8
                    Parms.DivideRatio = CType(Params.ReadOptFixUInt8, DivideRatioCode)
                Case 9
                    Parms.ModeId = CType(Params.ReadOptFixUInt16, ModeIdCode)
                Case 10
                    Parms.InventorySearchMode = CType(Params.ReadOptFixUInt8, InventorySearchModeCode)
                ' An unknown tag rejects the whole block: Parse and TryParse both return Nothing,
                ' and no partly filled object is handed back.
                Case Else
                    Return Nothing
            End Select
        Loop

        Return Parms
    End Function
End Class
End Namespace
