Namespace API
''' <summary>
''' Reply to a cancel, where ok is false for an unknown invoice id.
''' </summary>
Public Class OutXoaHoaDon
    Public Property ok As Boolean
    Public Property message As String
End Class
End Namespace
