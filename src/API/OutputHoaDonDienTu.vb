Namespace API
''' <summary>
''' so_hd is the invoice number that the Viettel file request sends as invoiceNo.
''' </summary>
Public Class OutputHoaDonDienTu
    Public Property ok As Boolean
    Public Property message As String
    Public Property inv_InvoiceAuth_id As String
    Public Property so_hd As String
End Class
End Namespace
