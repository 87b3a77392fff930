Imports System.IO
Imports System.Net

Public Module mdlCommon
    ''' <summary>
    ''' Login credentials and unit code; gMaDonVi is sent both in the login body and after the token
    ''' in every GetApi Authorization header.
    ''' </summary>
    Public Const gTaiKhoan As String = "<username>"
    Public Const gMatKhau As String = "<password>"
    Public Const gMaDonVi As String = "VP"
    ''' <summary>
    ''' Cached login token shared by all calls. Empty means not logged in; GetToken sets it and
    ''' GetApi reads it.
    ''' </summary>
    Public gToken As String = ""
    ''' <summary>
    ''' Posts the credentials to the login endpoint, stores the returned token in gToken and returns
    ''' it. Any failure is swallowed and yields "", leaving gToken as it was.
    ''' </summary>
    Public Function GetToken() As String
        Try
            Dim url As String = "http://invoice.example/api/Account/Login"
            Dim req As WebRequest = WebRequest.Create(New Uri(url))

            ' Post a login request    
            Dim postData As String = "{""username"":""" + gTaiKhoan + """,""password"":""" + gMatKhau + """,""ma_dvcs"":""" + gMaDonVi + """}"


            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
            req.Method = "POST"
            req.ContentType = "application/json;charset=UTF-8"
            ' ContentLength counts UTF-8 bytes, not characters: a value containing Đ adds two
            ' bytes for that one character.
            req.ContentLength = byteArray.Length
            Dim dataStream As Stream = req.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Flush()
            dataStream.Close()
            Dim response As WebResponse = req.GetResponse
            Dim s As Stream = response.GetResponseStream
            Dim sr As New StreamReader(s)
            Dim jsonResponse As String = sr.ReadToEnd()
            sr.Close()
            s.Close()
            Dim token As API.Token
            token = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.Token)(jsonResponse)
            ' A null result, which Json.NET returns for an empty body, leaves the token empty
            ' rather than throwing.
            If (IsNothing(token)) Then
                gToken = ""
            Else
                gToken = token.h
            End If
            Return gToken
        Catch
        End Try
        Return ""
    End Function
    Public Function GetApi(ByVal Url As String, ByVal Json As String) As String
        Try
            ' Logs in lazily, only when no token is cached. The return value is ignored, so a
            ' failed login still sends the request, with an empty token.
            If (gToken = "") Then
                GetToken()
            End If
            Dim req As WebRequest = WebRequest.Create(New Uri(Url))
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(Json)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.ContentLength = byteArray.Length
            ' The header value is "Bear ", then the token, a semicolon and the unit code; for
            ' token abc it reads Bear abc;<unit code>.
            req.Headers.Add("Authorization: Bear " + gToken + ";" + gMaDonVi)
            Dim dataStream As Stream = req.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Flush()
            dataStream.Close()
            ' GetResponse throws a WebException for error statuses, which the handler below
            ' inspects.
            Dim response As WebResponse = req.GetResponse
            Dim s As Stream = response.GetResponseStream
            Dim sr As New StreamReader(s)
            Dim jsonResponse As String = sr.ReadToEnd()
            sr.Close()
            s.Close()
            Return jsonResponse
        Catch ex As Exception
            ' A rejected (expired) token is dropped, so the next call logs in again
            If TryCast(TryCast(ex, WebException)?.Response, HttpWebResponse)?.StatusCode = HttpStatusCode.Unauthorized Then gToken = ""
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Serializes the input with Json.NET, posts it through GetApi to the Save endpoint and parses
    ''' the reply; exceptions propagate to the caller.
    ''' </summary>
    Public Function TaoHoaDon(obj As API.InputTaoHoaDonDienTu) As API.OutputHoaDonDienTu
        Try
            Dim rs As API.OutputHoaDonDienTu
            Dim url As String = "http://invoice.example/api/InvoiceAPI/Save"
            Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            Dim resp As String = GetApi(url, Json)
            rs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.OutputHoaDonDienTu)(resp)
            Return rs
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as TaoHoaDon, but posts to the SaveSign endpoint.
    ''' </summary>
    Public Function TaoHoaDonSign(obj As API.InputTaoHoaDonDienTu) As API.OutputHoaDonDienTu
        Try
            Dim rs As API.OutputHoaDonDienTu
            Dim url As String = "http://invoice.example/api/InvoiceAPI/SaveSign"
            Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            Dim resp As String = GetApi(url, Json)
            rs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.OutputHoaDonDienTu)(resp)
            Return rs
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Opens the preview URL through the shell, normally in the default browser, and returns at
    ''' once. The id is wrapped in braces, so id 12 gives ...Preview?id={12}.
    ''' </summary>
    Public Sub InHoaDon(ByVal inv_InvoiceAuth_id As String)
        Try
            Dim url As String = "http://invoice.example/api/Invoice/Preview?id={" + inv_InvoiceAuth_id + "}"
            System.Diagnostics.Process.Start(url)
        Catch ex As Exception
            Throw (ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same flow as TaoHoaDon, with an InputTaoHoaDonThayThe payload posted to ThayThe.
    ''' </summary>
    Public Function TaoHoaDonThayThe(obj As API.InputTaoHoaDonThayThe) As API.OutputHoaDonDienTu
        Try
            Dim rs As API.OutputHoaDonDienTu
            Dim url As String = "http://invoice.example/api/InvoiceAPI/ThayThe"
            Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            Dim resp As String = GetApi(url, Json)
            rs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.OutputHoaDonDienTu)(resp)
            Return rs
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    ''' <summary>
    ''' Identical to TaoHoaDon, posting the same kind of input to the same Save endpoint.
    ''' </summary>
    Public Function SuaHoaDon(obj As API.InputTaoHoaDonDienTu) As API.OutputHoaDonDienTu
        Try
            Dim rs As API.OutputHoaDonDienTu
            Dim url As String = "http://invoice.example/api/InvoiceAPI/Save"
            Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(obj)
            Dim resp As String = GetApi(url, Json)
            rs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.OutputHoaDonDienTu)(resp)
            Return rs
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function
    Public Function XoaHoaDon(inv_InvoiceAuth_id As String, ByVal sovb As String, ByVal ngayvb As String, ghi_chu As String) As API.OutXoaHoaDon
        Try
            Dim rs As API.OutXoaHoaDon
            Dim url As String = "http://invoice.example/api/Invoice/xoaboHD"
            ' The anonymous type takes its JSON keys from the variable names inv_InvoiceAuth_id,
            ' sovb, ngayvb and ghi_chu, and all four are sent as strings.
            Dim Json As String = Newtonsoft.Json.JsonConvert.SerializeObject(New With {inv_InvoiceAuth_id, sovb, ngayvb, ghi_chu})
            Dim resp As String = GetApi(url, Json)
            rs = Newtonsoft.Json.JsonConvert.DeserializeObject(Of API.OutXoaHoaDon)(resp)
            Return rs
        Catch ex As Exception
            Throw (ex)
        End Try
    End Function

End Module
