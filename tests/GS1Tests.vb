Imports RenleTro.GS1

Public Class GS1Tests

    <Fact>
    Public Sub Gs1KeysParseWithAndWithoutCheckDigit()
        ' GTIN-8, GTIN-12 (UPC-A), GTIN-13 and GTIN-14, each kept as 14 digits.
        For Each Code As String In {"96385074", "036000291452", "4006381333931", "80614141123458"}
            ' GTIN pads shorter keys with leading zeros to 14 digits; with False the constructor
            ' appends the check digit itself, so both forms give the same text.
            Assert.Equal(Code.PadLeft(14, "0"c), New GTIN(Code, 7).ToString)
            Assert.Equal(Code.PadLeft(14, "0"c), New GTIN(Code.Remove(Code.Length - 1), 7, False).ToString)
        Next
        ' Worked check digit: weighting 0400638133393 by 3 and 1 from the right gives a sum of 89,
        ' and (10 - 89 mod 10) mod 10 = 1.
        Assert.Equal("1"c, GTIN.CalcCheckDigit("0400638133393"))
        Assert.Throws(Of ArgumentException)(Function() New GTIN("4006381333932", 7))
        ' SerialNumber comes out as the nine digits after the first eight, ahead of the appended
        ' check digit 8.
        Dim Sscc As New SSCC("10614141234567890", 7, False)
        Assert.Equal("106141412345678908", Sscc.Text)
        Assert.Equal("234567890", Sscc.SerialNumber)
        ' The body's computed check digit is 7, not the final 8, so the constructor throws.
        Assert.Throws(Of ArgumentException)(Function() New SSCC("106141411234567898", 7))
        Dim Grai As New GRAI("00614141123452", 7)
        Assert.Equal("12345", Grai.AssetType)
        Assert.True(Grai.Equals(New GRAI("0061414112345", 7, False)))
        Assert.Throws(Of ArgumentException)(Function() New GRAI("00614141123453", 7))
    End Sub

End Class
