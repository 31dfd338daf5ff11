Imports Export_IFC
Imports Xunit

Public Class FuncoesTests
    <Fact>
    Public Sub StepTextOfNumbersAndStrings()
        ' convertStr accepts either a comma or a point as the decimal separator and always returns
        ' a point, adding ".0" to a whole number, so "3" becomes "3.0" and "2,5" becomes "2.5".
        Assert.Equal({"3.0", "2.5", "2.5"}, {Funcoes.convertStr("3"), Funcoes.convertStr("2,5"), Funcoes.convertStr("2.5")})
        ' FormatComPonto writes whole numbers with a bare trailing point and no thousands
        ' grouping, as 1234567 becomes "1234567.", which is the real-number form used in STEP
        ' text.
        Assert.Equal({"3.", "2.5", "-0.125", "1234567."}, {Funcoes.FormatComPonto(3), Funcoes.FormatComPonto(2.5), Funcoes.FormatComPonto(-0.125), Funcoes.FormatComPonto(1234567)})
        ' Plain ASCII letters and spaces pass through unchanged, while é, the apostrophe and the
        ' double quote each become \X\ followed by two hex digits.
        Assert.Equal("A\X\E9 \X\27b\X\22", Funcoes.ConvertHexToChars("Aé 'b"""))
        ' Past 255 a character takes four hex digits in an \X2\ group.
        Assert.Equal("5\X2\20AC\X0\ \X2\0101\X0\", Funcoes.ConvertHexToChars("5€ ā"))
        ' convertRGB divides by 255 and rounds to three decimals, so 80 / 255 = 0.3137 gives
        ' "0.314".
        Assert.Equal({"1.000", "0.314", "0.000"}, {Funcoes.convertRGB(255), Funcoes.convertRGB(80), Funcoes.convertRGB(0)})
    End Sub

    <Fact>
    Public Sub IfcGuid_Is22CharactersInPrintedByteOrder()
        ' The 128 bits fill 22 characters of 6 bits each, leaving only 2 bits for the first
        ' character, so an all-ones Guid starts with "3".
        Assert.Equal("0000000000000000000000", IfcGuidEncoder.ToIfcGuid(Guid.Empty))
        Assert.Equal("3$$$$$$$$$$$$$$$$$$$$$", IfcGuidEncoder.ToIfcGuid(New Guid("ffffffff-ffff-ffff-ffff-ffffffffffff")))
        ' A leading 01 byte lands in the first characters, so the bytes are read in printed order
        ' rather than the little-endian order of Guid.ToByteArray.
        Assert.Equal("0100000000000000000000", IfcGuidEncoder.ToIfcGuid(New Guid("01000000-0000-0000-0000-000000000000")))
        Assert.Equal("0000000000000000000001", IfcGuidEncoder.ToIfcGuid(New Guid("00000000-0000-0000-0000-000000000001")))
        ' A random id must meet the same rule: 22 characters, with a first character from 0 to 3.
        Assert.Matches("^[0-3][0-9A-Za-z_$]{21}$", Funcoes.rndString())
    End Sub
End Class
