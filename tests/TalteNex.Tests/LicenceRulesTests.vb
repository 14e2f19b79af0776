' The rules the licence check rests on: the key checksum and the length-keeping shift of Misc.
Public Class LicenceRulesTests

    <Fact>
    Public Sub CheckSumCountsEachDigitAndRefusesOtherLengths()
        Dim m As New TalteNex.Misc()
        ' digits above 5 count one less, the others one more
        Assert.Equal(47, m.CheckSum("0123456789"))
        Assert.Equal(80, m.CheckSum("9999999999"))
        Assert.Equal(0, m.CheckSum("12345"))
        Assert.Equal(0, m.CheckSum("12345678901"))
        Assert.ThrowsAny(Of FormatException)(Function() m.CheckSum("12345abcde"))
    End Sub

    <Fact>
    Public Sub EncodeAndDecryptKeepTheLengthAndRoundTrip()
        Dim m As New TalteNex.Misc()
        Dim enc As String = m.Encode("ABCD12/31/2026 ")
        Assert.Equal(15, enc.Length)
        Assert.NotEqual("ABCD12/31/2026 ", enc)
        Assert.Equal("ABCD12/31/2026 ", m.Decrypt(enc))
    End Sub

    <Fact>
    Public Sub DecryptKeyRefusesAKeyThatIsNotBase64()
        Dim m As New TalteNex.Misc()
        Assert.Throws(Of FormatException)(Function() m.DecryptKey("not base64 !"))
    End Sub

End Class
