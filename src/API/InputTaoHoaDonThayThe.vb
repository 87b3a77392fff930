Namespace API
''' <summary>
''' Adds the replacement document; inv_InvoiceAuth_id names the signed invoice being replaced.
''' </summary>
Public Class InputTaoHoaDonThayThe
    Inherits InputTaoHoaDonDienTu
    Public Property sovb As String
    Public Property ngayvb As String
    Public Property ghi_chu As String
End Class
End Namespace
