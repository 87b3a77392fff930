Namespace API
''' <summary>
''' A blank inv_InvoiceAuth_id creates an invoice, and a known one edits it.
''' </summary>
Public Class InputTaoHoaDonDienTu
    Public Property inv_InvoiceAuth_id As String
    Public Property ten_nguoi_mua As String
    Public Property chi_tiet As List(Of ChiTietHoaDon)
End Class
End Namespace
