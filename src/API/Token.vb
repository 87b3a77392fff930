Namespace API
Public Class Token
    Private mToken As String
    Public Property h() As String
        Get
            Return mToken
        End Get
        Set(value As String)
            mToken = value
        End Set
    End Property
    
#Region "Constructor"
    Public Sub New()
        ' A login reply lacking an "h" field keeps this empty value, which GetToken then copies
        ' into gToken.
        mToken = ""
    End Sub
#End Region
End Class
End Namespace
