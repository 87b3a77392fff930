Namespace API
''' <summary>
''' One invoice line; the tests expect Preview to total so_luong times don_gia.
''' </summary>
Public Class ChiTietHoaDon
    Public Property ten_hang As String
    Public Property so_luong As Decimal
    Public Property don_gia As Decimal
End Class
End Namespace
