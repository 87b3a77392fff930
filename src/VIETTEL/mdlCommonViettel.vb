Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports Newtonsoft.Json
Imports System.IO
Imports RestSharp

Namespace VIETTEL
Public Module mdlCommonViettel
    Public Const UserPassViettel As String = "<username>:<password>"
    Public Const APILinkViettel As String = "https://demo-sinvoice.viettel.vn:8443"
    Public Const CodeTaxViettel As String = "<tax-code>"
    ''' <summary>
    ''' Built once when the module is first used; if LoadDataErro fails, this holds Nothing and
    ''' every CheckRequest lookup ends in its Catch.
    ''' </summary>
    Public dtError As DataTable = LoadDataErro()
    ''' <summary>
    ''' Maps each code to a Vietnamese description, cause and remedy. HTTP status numbers and
    ''' Viettel text codes such as TEMPLATE_NOT_FOUND share the ERROR_CODE column as strings, so a
    ''' lookup must pass "404", not 404. Columns added without a type default to String.
    ''' </summary>
    Public Function LoadDataErro() As DataTable
        Try
            Dim dt As New DataTable
            dt.Columns.Add("ERROR_CODE")
            dt.Columns.Add("DESCRIPTION_VI")
            dt.Columns.Add("NGUYEN_NHAN")
            dt.Columns.Add("CACH_XU_LY")
            dt.Rows.Add("200", "Request Thành công", "", "")
            dt.Rows.Add("201", "Request Thành công", "", "")
            dt.Rows.Add("429", "Quá nhiều requests", "", "")
            dt.Rows.Add("401", "Không được cấp quyền", "", "")
            dt.Rows.Add("404", "Không tìm thấy", "Sai địa chỉ IP, port, URL", "Kiểm tra lại URL")
            dt.Rows.Add("403", "Không có quyền truy cập", "Sai địa chỉ IP, port, URL", "Kiểm tra lại URL")
            dt.Rows.Add("400", "Dữ liệu đầu vào sai", "Dữ liệu đầu vào chưa đúng chuẩn của Viettel", "")
            dt.Rows.Add("413", "Dữ liệu quá lớn", "", "")
            dt.Rows.Add("415", "Content type sai so với Method", "Gửi sai content-type/accept", "Kiểm tra lại giữa content-type với method")
            dt.Rows.Add("422", "Dữ liệu không thể xử lý", "", "")
            dt.Rows.Add("503", "Dịch vụ gián đoạn", "", "")
            dt.Rows.Add("500", "Có lỗi xảy ra với server", "Sai User/pass/Chưa cấu hình IP cho user", "Kiểm tra lại user/pass")
            dt.Rows.Add("DONOT_HAVE_PERMISSION", "Bạn không có quyền", "", "")
            dt.Rows.Add("TEMPLATE_NOT_FOUND", "Không tìm thấy mẫu hóa đơn", "", "")
            dt.Rows.Add("OUT_OF_INVOICE_NO", "Hết số hóa đơn", "", "")
            dt.Rows.Add("INVOICE_ISSUED_DATE_OVER_CURRENT_TIME", "Ngày lập hóa đơn không được vượt quá ngày hiện tại", "", "")
            dt.Rows.Add("INVOICE_ISSUED_DATE_INVALID", "Ngày lập hóa đơn không hợp lệ", "", "")
            dt.Rows.Add("PAYMENT_TYPE_NAME_NULL", "Loại thanh toán không được để trống", "", "")
            dt.Rows.Add("SUM_OF_TOTAL_LINE_AMOUNT_WITHOUT_TAX_NULL", "Tổng tiền trước thuế không được bỏ trống", "", "")
            dt.Rows.Add("TOTAL_AMOUNT_WITH_TAX_IN_WORDS_NULL", "Tổng tiền sau thuế bằng chữ không được để trống", "", "")
            dt.Rows.Add("TOTAL_AMOUNT_WITHOUT_TAX_NULL", "Tổng tiền trước thuế không được để trống", "", "")
            dt.Rows.Add("TOTAL_TAX_AMOUNT_NULL", "Tổng tiền thuế không được để trống", "", "")
            dt.Rows.Add("TOTAL_AMOUNT_WITH_TAX_NULL", "Tổng tiền sau thuế không được để trống", "", "")
            dt.Rows.Add("ORIGINAL_INVOICE_ID_NULL", "Định danh hóa đơn gốc không được bỏ trống", "", "")
            dt.Rows.Add("00084", "Hóa đơn gốc không tồn tại", "", "")
            dt.Rows.Add("00099", "Ngày phát hành của hóa đơn gốc null", "", "")
            dt.Rows.Add("ADDITIONAL_REFERENCE_DATE_INVALID", "Ngày thỏa thuận không hợp lệ", "", "")
            dt.Rows.Add("ADDITIONAL_REFERENCE_DESC_NULL", "Tên văn bản thỏa thuận không được để trống", "", "")
            dt.Rows.Add("NO_RECORD_FOUND", "Hóa đơn không tồn tại trên hệ thống", "", "")
            Return dt
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns the DESCRIPTION_VI of the first row whose code matches exactly, or "" for an unknown
    ''' code. If Select throws, the Catch falls through and the caller gets Nothing.
    ''' </summary>
    Public Function CheckRequest(ByVal ERROR_CODE As String) As String
        Try
            ' Quotes are doubled because the code is spliced into a DataTable filter literal: O'K
            ' becomes ERROR_CODE = 'O''K', which matches the stored text O'K.
            Dim dr() As DataRow = dtError.Select("ERROR_CODE = '" & Replace(ERROR_CODE, "'", "''") & "'")
            If (dr.Length > 0) Then
                Return dr(0)("DESCRIPTION_VI").ToString
            Else
                Return ""
            End If
        Catch
        End Try
    End Function
    ''' <summary>
    ''' Sends one synchronous request and returns the whole response body as text. GetResponse
    ''' throws a WebException for error statuses, so those never reach the return value.
    ''' </summary>
    Public Function webRequestViettel(pzUrl As String, pzData As String, pzAuthorization As String, pzMethod As String, pzContentType As String) As String
        Dim objRequest As HttpWebRequest = DirectCast(HttpWebRequest.Create(pzUrl), HttpWebRequest)

        objRequest.ContentType = pzContentType
        objRequest.Method = pzMethod
        ' The Basic scheme expects pzAuthorization already Base64-encoded, which Base64Encode
        ' produces from a user:password string.
        objRequest.Headers.Add("Authorization", "Basic " & pzAuthorization)
        ' A WebProxy with no address makes the request connect directly instead of going through
        ' the system proxy.
        objRequest.Proxy = New WebProxy()

        ' The body is written only when there is data, so a GET with an empty pzData never opens a
        ' request stream, which would throw for that method.
        If Not String.IsNullOrEmpty(pzData) Then
            Using writer As New StreamWriter(objRequest.GetRequestStream())
                writer.Write(pzData)
                writer.Flush()
                writer.Close()
            End Using
        End If
        ' Installs the certificate callback process-wide before the response is read; see
        ' InitiateSSLTrust.
        InitiateSSLTrust()
        Dim objResponse As HttpWebResponse = DirectCast(objRequest.GetResponse(), HttpWebResponse)
        Dim objResponseData As String = String.Empty
        Using reader As New StreamReader(objResponse.GetResponseStream())
            objResponseData = reader.ReadToEnd()
        End Using
        Return objResponseData
    End Function

    ''' <summary>
    ''' Makes the same kind of call through RestSharp, always as a POST, with pzData's public
    ''' properties added as request parameters by AddObject. Execute reports failures on the
    ''' response object rather than throwing, so an error comes back as its content.
    ''' </summary>
    Public Function webRequestViettel_ver2(pzUrl As String, pzData As Object, pzAuthorization As String, pzMethod As String, pzContentType As String) As String
        Dim client = New RestClient(pzUrl)
        Dim request = New RestRequest(Method.POST)
        request.AddHeader("cache-control", "no-cache")
        request.AddHeader("content-type", pzContentType)
        request.AddHeader("Authorization", "Basic " & pzAuthorization)
        request.AddObject(pzData)

        Dim response As IRestResponse = client.Execute(request)

        Return response.Content
    End Function

    Public Sub InitiateSSLTrust()
        Try
            ' The callback accepts a server certificate only when validation found no policy
            ' errors. ServicePointManager is global, so this applies to every HTTPS request in the
            ' process.
            ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(sender, certificate, chain, errors) errors = SslPolicyErrors.None)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Converts to UTF-8 bytes, then to Base64: "ab" is bytes 61 62, which encode to "YWI=".
    ''' </summary>
    Public Function Base64Encode(plainText As String) As String
        Dim plainTextBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(plainText)
        Return Convert.ToBase64String(plainTextBytes)
    End Function

    ''' <summary>
    ''' Reverses Base64Encode; Convert.FromBase64String throws a FormatException on text that is not
    ''' valid Base64.
    ''' </summary>
    Public Function Base64Decode(base64EncodedData As String) As String
        Dim base64EncodedBytes As Byte() = Convert.FromBase64String(base64EncodedData)
        Return System.Text.Encoding.UTF8.GetString(base64EncodedBytes)
    End Function
    ''' <summary>
    ''' The seller details below are public mutable fields, so any code can change them and every
    ''' later reader sees the new value.
    ''' </summary>
    Public sellerAddressLine As String = "1 Đường Mẫu - Quận Mẫu - TP. Mẫu"
    Public sellerBankAccount As String = "000000000000"
    Public sellerBankName As String = "NH TMCP Công thương Việt Nam CN "
    Public sellerEmail As String = "sinvoice@viettel.vn"
    Public sellerLegalName As String = "ĐƠN VỊ BÁN HÀNG MẪU"
    Public sellerPhoneNumber As String = "0123456789"
    Public invoiceType As String = "02GTTT"
    Public templateCode As String = "02GTTT0/001"
    Public invoiceSeries As String = "UE/21E"
    Public sellerFaxNumber As String = ""
    Public sellerWebsite As String = "http://seller.example/"

End Module
''' <summary>
''' Carries a file result with its error code and description; Json.NET reads a Byte() property such
''' as fileToBytes from a Base64 string. It differs from PDFFileResponse only by paymentStatus.
''' </summary>
Public Class ZipFileResponse
    Public Property errorCode As String
    Public Property description As String
    Public Property fileName As String
    Public Property fileToBytes As Byte()
    Public Property paymentStatus As Boolean
End Class
Public Class PDFFileResponse
    Public Property errorCode As String
    Public Property description As String
    Public Property fileName As String
    Public Property fileToBytes As Byte()
End Class
End Namespace
