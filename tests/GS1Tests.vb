Imports RenleTro.GS1

Public Class GS1Tests

    <Fact>
    Public Sub GtinAndSsccCheckDigits()
        Assert.Equal("1", New GTIN("4006381333931", 7).CheckDigit)
        Assert.Equal("1"c, GTIN.CalcCheckDigit("0400638133393"))
        Assert.Throws(Of ArgumentException)(Function() New GTIN("4006381333932", 7))
        Assert.Equal("7", New SSCC("106141411234567897", 7).CheckDigit)
        Assert.Throws(Of ArgumentException)(Function() New SSCC("106141411234567898", 7))
    End Sub

End Class
