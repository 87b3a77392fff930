<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The jobs against the stand-in server, started in-process; the fixed invoice.example URLs reach it as a proxy.
Public Class ServiceTests
    Shared ReadOnly FileUrl As String

    Shared Sub New()
        ' Binding to port 0 makes the system choose a free port, and the probe is stopped so that
        ' InvoiceServer can listen on it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        InvoiceServer.Start(port)
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & port)
        FileUrl = "http://127.0.0.1:" & port & "/viettel/invoice-file"
    End Sub

    ''' <summary>
    ''' The two lines are worth 3 × 1500 + 2 × 250 = 5000.
    ''' </summary>
    Shared Function NewInvoice(buyer As String, Optional id As String = "") As InputTaoHoaDonDienTu
        Return New InputTaoHoaDonDienTu With {.inv_InvoiceAuth_id = id, .ten_nguoi_mua = buyer, .chi_tiet = New List(Of ChiTietHoaDon) From {
            New ChiTietHoaDon With {.ten_hang = "Giấy A4", .so_luong = 3, .don_gia = 1500},
            New ChiTietHoaDon With {.ten_hang = "Bút bi", .so_luong = 2, .don_gia = 250}}}
    End Function

    Shared Function Preview(id As String) As String
        Using client As New WebClient With {.Encoding = Text.Encoding.UTF8}
            Return client.DownloadString("http://invoice.example/api/Invoice/Preview?id={" & id & "}")
        End Using
    End Function

    Shared Function FetchFile(invoiceNo As String, Optional userPass As String = UserPassViettel) As PDFFileResponse
        Dim reply = webRequestViettel(FileUrl, "{""invoiceNo"":""" & invoiceNo & """}", Base64Encode(userPass), "POST", "application/json")
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of PDFFileResponse)(reply)
    End Function

    <Fact>
    Public Sub GetTokenKeepsTheIssuedToken()
        ' All tests share gToken and the server's store, and the assembly attribute runs them one
        ' at a time. A blank token forces a fresh login.
        gToken = ""
        Dim token = GetToken()
        Assert.NotEqual("", token)
        Assert.Equal(token, gToken)
    End Sub

    <Fact>
    Public Sub GetApiLogsInFirstWhileTokenIsBlank()
        gToken = ""
        Dim reply = GetApi("http://invoice.example/api/InvoiceAPI/Save", Newtonsoft.Json.JsonConvert.SerializeObject(NewInvoice("Công ty A")))
        ' JObject.ToString indents and puts a space after each colon, which gives the spacing in
        ' the expected text.
        Assert.Contains("""ok"": true", reply)
        Assert.NotEqual("", gToken)
    End Sub

    <Fact>
    Public Sub TaoHoaDonCreatesADraft()
        Dim created = TaoHoaDon(NewInvoice("Công ty A"))
        Assert.True(created.ok)
        Dim page = Preview(created.inv_InvoiceAuth_id)
        Assert.Contains("Invoice " & created.so_hd, page)
        Assert.Contains("Công ty A", page)
        ' Preview adds 4500 for the paper and 500 for the pens.
        Assert.Contains("Total: 5000", page)
        Assert.Contains("State: draft", page)
    End Sub

    <Fact>
    Public Sub TaoHoaDonSignCreatesASignedInvoice()
        Dim created = TaoHoaDonSign(NewInvoice("Công ty A"))
        Assert.Contains("State: signed", Preview(created.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub SuaHoaDonChangesADraftButNotASignedInvoice()
        Dim draft = TaoHoaDon(NewInvoice("Công ty A"))
        Assert.True(SuaHoaDon(NewInvoice("Công ty B", draft.inv_InvoiceAuth_id)).ok)
        Assert.Contains("Công ty B", Preview(draft.inv_InvoiceAuth_id))
        Dim signed = TaoHoaDonSign(NewInvoice("Công ty A"))
        ' A signed invoice is no longer a draft, so the edit is refused and the buyer stays Công
        ' ty A.
        Assert.False(SuaHoaDon(NewInvoice("Công ty B", signed.inv_InvoiceAuth_id)).ok)
        Assert.Contains("Công ty A", Preview(signed.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub TaoHoaDonThayTheReplacesASignedInvoice()
        Dim old = TaoHoaDonSign(NewInvoice("Công ty A"))
        Dim replacement As New InputTaoHoaDonThayThe With {.inv_InvoiceAuth_id = old.inv_InvoiceAuth_id, .ten_nguoi_mua = "Công ty B",
            .chi_tiet = NewInvoice("").chi_tiet, .sovb = "02/BB", .ngayvb = "15/12/2026", .ghi_chu = "Sai ten"}
        Dim made = TaoHoaDonThayThe(replacement)
        Assert.True(made.ok)
        ' The old invoice's state now reads "replaced by" plus the new number and "(02/BB
        ' 15/12/2026: Sai ten)".
        Assert.Contains("replaced by " & made.so_hd, Preview(old.inv_InvoiceAuth_id))
        Assert.Contains("State: signed", Preview(made.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub XoaHoaDonCancelsWithTheDocument()
        Dim created = TaoHoaDon(NewInvoice("Công ty A"))
        Assert.True(XoaHoaDon(created.inv_InvoiceAuth_id, "01/BB", "15/12/2026", "Huy").ok)
        Assert.Contains("cancelled (01/BB 15/12/2026: Huy)", Preview(created.inv_InvoiceAuth_id))
        Assert.False(XoaHoaDon("no-such-id", "01/BB", "15/12/2026", "Huy").ok)
        Dim other = TaoHoaDon(NewInvoice("Công ty A"))
        ' The backslash and the double quotes must reach the server intact. The page shows the
        ' quotes as &quot; because Preview escapes the state.
        Assert.True(XoaHoaDon(other.inv_InvoiceAuth_id, "01\BB", "15/12/2026", "Huy ""gấp""").ok)
        Assert.Contains("cancelled (01\BB 15/12/2026: Huy &quot;gấp&quot;)", Preview(other.inv_InvoiceAuth_id))
    End Sub

    <Fact>
    Public Sub WebRequestViettelFetchesTheInvoiceFile()
        Dim created = TaoHoaDon(NewInvoice("Công ty A"))
        Dim file = FetchFile(created.so_hd)
        Assert.Equal(created.so_hd & ".html", file.fileName)
        Assert.Contains("Công ty A", Text.Encoding.UTF8.GetString(file.fileToBytes))
    End Sub

    <Fact>
    Public Sub WebRequestViettelVer2SendsTheObjectAsAForm()
        Dim created = TaoHoaDon(NewInvoice("Công ty A"))
        Dim reply = webRequestViettel_ver2(FileUrl, New With {.invoiceNo = created.so_hd}, Base64Encode(UserPassViettel), "POST", "application/json")
        Assert.Equal(created.so_hd & ".html", Newtonsoft.Json.JsonConvert.DeserializeObject(Of PDFFileResponse)(reply).fileName)
    End Sub

    <Fact>
    Public Sub ARejectedTokenMakesTaoHoaDonThrowAndTheNextCallLogsInAgain()
        gToken = "expired"
        Try
            Assert.Throws(Of WebException)(Function() TaoHoaDon(NewInvoice("Công ty A")))
            Assert.True(TaoHoaDon(NewInvoice("Công ty A")).ok)
        Finally
            gToken = ""
        End Try
    End Sub

    <Fact>
    Public Sub WebRequestViettelWithoutCredentialsThrows()
        Assert.Throws(Of WebException)(Function() FetchFile("0000001", ":"))
    End Sub

    <Fact>
    Public Sub AnUnknownInvoiceNumberIsNoRecordFound()
        ' Invoice numbers here count up from 0000001, so 9999999 matches none of them.
        Dim file = FetchFile("9999999")
        Assert.Equal("NO_RECORD_FOUND", file.errorCode)
        Assert.Equal("Hóa đơn không tồn tại trên hệ thống", CheckRequest(file.errorCode))
    End Sub
End Class
