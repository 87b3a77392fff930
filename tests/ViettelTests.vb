''' <summary>
''' Checks that CheckRequest gives text for codes in its table and empty for others, and that
''' Base64Encode round-trips Vietnamese text.
''' </summary>
Public Class ViettelTests
    <Fact>
    Public Sub CheckRequestDescribesCodesOfItsTable()
        Assert.Equal("Hết số hóa đơn", CheckRequest("OUT_OF_INVOICE_NO"))
        Assert.Equal("", CheckRequest("NOT_A_CODE"))
        Assert.Equal("", CheckRequest("O'BRIEN"))
    End Sub

    <Fact>
    Public Sub Base64EncodeDecodesBack()
        Assert.Equal("user:mật khẩu", Base64Decode(Base64Encode("user:mật khẩu")))
    End Sub
End Class
