Imports RenleTro.GS1
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.RFID.EPCglobal.Gen2

' Expected values are the worked examples of the EPC Tag Data Standard (company prefix 0614141).
Public Class EpcTests

    <Fact>
    Public Sub Epc96FromFieldsGivesEveryFormAndParsesBack()
        ' The arguments are filter 3, partition 5, company prefix, then item or serial references.
        ' Each object must produce the given hex string and URIs, and parse back to an equal
        ' object.
        CheckForms(New SGTIN96(3, 5, 614141, 812345, 6789), "sgtin", "0614141.812345.6789", "3074257BF7194E4000001A85")
        CheckForms(New SSCC96(3, 5, 614141, 1234567890), "sscc", "0614141.1234567890", "3174257BF4499602D2000000")
        CheckForms(New GRAI96(3, 5, 614141, 12345, 5678), "grai", "0614141.12345.5678", "3374257BF40C0E400000162E")
        ' The type-specific parsers must recover the last field from the same hex strings.
        Assert.Equal(812345UL, SGTIN96.ParseHexString("3074257BF7194E4000001A85").ItemReference)
        Assert.Equal(1234567890UL, SSCC96.ParseHexString("3174257BF4499602D2000000").SerialReference)
        Assert.Equal(5678UL, GRAI96.ParseHexString("3374257BF40C0E400000162E").SerialNumber)
    End Sub

    ''' <summary>
    ''' Compares one EPC with every form it can take, then parses each of four forms back and
    ''' requires equality with the original.
    ''' </summary>
    Private Shared Sub CheckForms(Epc As EPCAbstract, Scheme As String, Id As String, Hex As String)
        Assert.Equal(Hex, Epc.GetHexString)
        Assert.Equal(Hex, BitConverter.ToString(Epc.GetBytes).Replace("-", ""))
        ' The first 16-bit word is the first four hex digits, taken high byte first.
        Assert.Equal(Convert.ToUInt16(Hex.Substring(0, 4), 16), Epc.GetWords(0))
        Assert.Equal("urn:epc:id:" & Scheme & ":" & Id, Epc.GetPureIdURIString)
        ' The tag URI adds the 96-bit scheme name and puts the filter value, 3 in all three cases,
        ' in front of the identifier fields.
        Assert.Equal("urn:epc:tag:" & Scheme & "-96:3." & Id, Epc.GetEPCTagURIString)
        Assert.Equal("urn:epc:raw:96.x" & Hex, Epc.GetRawURIString)
        For Each Parsed As EPCAbstract In {EPCAbstract.ParseHexString(Hex), EPCAbstract.ParseByteArray(Epc.GetBytes),
                                           EPCAbstract.ParseURI(Epc.GetEPCTagURIString), EPCAbstract.ParseURI(Epc.GetRawURIString)}
            Assert.True(Epc.Equals(Parsed), Scheme)
        Next
        ' The bytes parsed are left as they were.
        Dim Bytes As Byte() = Epc.GetBytes
        ' The result is discarded; only the input array's contents are checked afterwards.
        EPCAbstract.ParseByteArray(Bytes)
        Assert.Equal(Hex, BitConverter.ToString(Bytes).Replace("-", ""))
    End Sub

    <Fact>
    Public Sub Epc96RefusesAWrongHeaderOrAMalformedUri()
        ' This hex string is the SSCC-96 value checked above, so the SGTIN-96 constructor must
        ' reject its header.
        Assert.Throws(Of ArgumentException)(Function() New SGTIN96("3174257BF4499602D2000000"))
        ' A tag URI missing its serial field is expected to be refused.
        Assert.Throws(Of ArgumentException)(Function() EPCAbstract.ParseURI("urn:epc:tag:sgtin-96:3.0614141.812345"))
        ' A pure identity URI is expected to be refused by ParseURI, even though it is the very
        ' form GetPureIdURIString produces.
        Assert.Throws(Of ArgumentException)(Function() EPCAbstract.ParseURI("urn:epc:id:sgtin:0614141.812345.6789"))
    End Sub

    <Fact>
    Public Sub Sgtin96AndSscc96FromGs1KeysAndBack()
        ' The GTIN's leading indicator digit 8 is joined to item reference 12345, which gives the
        ' 812345 used in the field-based SGTIN. So both constructions produce the same hex string.
        Dim Sgtin As New SGTIN96(3, New GTIN("80614141123458", 7), 6789)
        Assert.Equal("3074257BF7194E4000001A85", Sgtin.GetHexString)
        Assert.Equal("80614141123458", Sgtin.GTINValue.ToString)
        ' A 12-digit UPC given as a GTIN comes back unchanged from GetUPCString.
        Assert.Equal("036000291452", New SGTIN96(1, New GTIN("036000291452", 7), 1).GetUPCString)
        ' Extension digit 1 joined to serial 234567890 gives the serial reference 1234567890 of
        ' the field-based SSCC, so the hex strings match.
        Dim Sscc As New SSCC96(3, New SSCC("106141412345678908", 7))
        Assert.Equal("3174257BF4499602D2000000", Sscc.GetHexString)
        Assert.Equal("106141412345678908", Sscc.SSCCValue.ToString)
    End Sub

    <Fact>
    Public Sub Gen2PcWordTidFieldsAndLockMasks()
        ' PC word: EPC length in words in bits 15..11, toggle bit 8, AFI in the low byte.
        Assert.Equal(&H3000US, EncodeProtocolControl(NumBitsToNumWords(96)))
        ' 6 words shifted to bit 11 gives 3000h. Supplying an AFI also sets bit 8 (100h), and the
        ' AFI A2h fills the low byte, giving 31A2h.
        Dim Pc As UShort = EncodeProtocolControl(6, &HA2)
        Assert.Equal(&H31A2US, Pc)
        Assert.Equal(6, GetNumWordsFromProtocolControl(Pc))
        Assert.True(GetNSIToggleBitFromProtocolControl(Pc))
        Assert.Equal(&HA2, GetAFIFromProtocolControl(Pc))
        ' TID of an Alien Higgs-3: class E2h, mask designer 003h, model 412h.
        Assert.Equal(TIDAllocClassId, GetAllocClassIdFromTID(New UShort() {&HE200US, &H3412US}))
        ' The class identifier sits in the top byte of the 32-bit TID value.
        Assert.Equal(TIDAllocClassIdData, &HE2003412UI And TIDAllocClassIdMask)
        ' The 12 bits after the class byte give designer 003h, and the lowest 12 give model 412h.
        Assert.Equal(&H3US, GetTagMaskDesignerIdFromTID(&HE2003412UI))
        Assert.Equal(&H412US, GetTagModelNumberTID(&HE2003412UI))
        ' Lock payload: masks in bits 19..10 and actions in 9..0, for kill, access, EPC, TID, user.
        Dim Masks() As UInteger = {LockKillMaskPwdReadWrite, LockKillMaskPermaLock, LockAccessMaskPwdReadWrite, LockAccessMaskPermaLock,
            LockEPCMemoryMaskPwdWrite, LockEPCMemoryMaskPermaLock, LockTIDMemoryMaskPwdWrite, LockTIDMemoryMaskPermaLock,
            LockUserMemoryMaskPwdWrite, LockUserMemoryMaskPermaLock}
        Dim Actions() As UInteger = {LockKillActionPwdReadWrite, LockKillActionPermaLock, LockAccessActionPwdReadWrite, LockAccessActionPermaLock,
            LockEPCMemoryActionPwdWrite, LockEPCMemoryActionPermaLock, LockTIDMemoryActionPwdWrite, LockTIDMemoryActionPermaLock,
            LockUserMemoryActionPwdWrite, LockUserMemoryActionPermaLock}
        ' Mask number k must be bit 19-k and action number k bit 9-k, so each mask sits exactly
        ' ten bits above its action.
        For Bit As Integer = 0 To 9
            Assert.Equal(1UI << (19 - Bit), Masks(Bit))
            Assert.Equal(1UI << (9 - Bit), Actions(Bit))
        Next
    End Sub

End Class
