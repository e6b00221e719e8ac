''' <summary>
''' Checks that NationalId.IsValid needs ten digits with a matching check digit that are not all
''' alike, and that GetIssuePlace gives empty text for input under three digits.
''' </summary>
Public Class NationalIdTests

    <Fact>
    Public Sub IsValidChecksTheCheckDigitAndRejectsRepeatedDigits()
        Assert.True(NationalId.IsValid("0013542419"))
        Assert.False(NationalId.IsValid("0013542418"))
        Assert.False(NationalId.IsValid("1111111111"))
        Assert.False(NationalId.IsValid("00135424"))
        Assert.False(NationalId.IsValid("+013542419"))
    End Sub

    <Fact>
    Public Sub GetIssuePlaceReadsTheFirstThreeDigits()
        Assert.Equal("تهران مرکزی", NationalId.GetIssuePlace("0013542419"))
        Assert.Equal("", NationalId.GetIssuePlace("00"))
    End Sub

End Class
