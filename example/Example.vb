' Logs in, creates an invoice, cancels it and fetches its file through the Viettel call.
' Argument: the URL of the invoice-file request, such as http://127.0.0.1:8080/viettel/invoice-file
Module Example
    Sub Main(args As String())
        Console.WriteLine("logged in: " & (GetToken() <> ""))
        Dim invoice As New InputTaoHoaDonDienTu With {.inv_InvoiceAuth_id = "", .ten_nguoi_mua = "Công ty Mẫu", .chi_tiet = New List(Of ChiTietHoaDon) From {
            New ChiTietHoaDon With {.ten_hang = "Giấy A4", .so_luong = 2, .don_gia = 50000},
            New ChiTietHoaDon With {.ten_hang = "Bút bi", .so_luong = 10, .don_gia = 5000}}}
        Dim created = TaoHoaDon(invoice)
        Console.WriteLine("invoice " & created.so_hd & ", id " & created.inv_InvoiceAuth_id)
        Console.WriteLine("cancelled: " & XoaHoaDon(created.inv_InvoiceAuth_id, "01/BB", "15/12/2026", "Huy theo bien ban").ok)
        Dim reply = webRequestViettel(args(0), "{""invoiceNo"":""" & created.so_hd & """}", Base64Encode(UserPassViettel), "POST", "application/json")
        Dim file = Newtonsoft.Json.JsonConvert.DeserializeObject(Of PDFFileResponse)(reply)
        Console.WriteLine(If(file.errorCode <> "", CheckRequest(file.errorCode), "file: " & file.fileName))
    End Sub
End Module
