' Stand-in for the two invoice services that the library calls, the one at invoice.example and Viettel's,
' written from the library's callers: one in-memory store of invoices, served by an HttpListener.
' Start: mono InvoiceServer.exe <port>
Public Module InvoiceServer
    ReadOnly Tokens As New HashSet(Of String)
    ReadOnly Invoices As New Dictionary(Of String, JObject)

    Sub Main(args As String())
        Start(CInt(args(0))).Join()
    End Sub

    Public Function Start(port As Integer) As Threading.Thread
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://+:" & port & "/")
        listener.Start()
        Dim loopThread As New Threading.Thread(Sub()
                                                   Do
                                                       Dim context = listener.GetContext()
                                                       Try
                                                           Answer(context)
                                                       Catch ' a body that is not JSON
                                                           context.Response.StatusCode = 400
                                                           context.Response.Close()
                                                       End Try
                                                   Loop
                                               End Sub) With {.IsBackground = True}
        loopThread.Start()
        Return loopThread
    End Function

    Sub Answer(context As HttpListenerContext)
        Dim path = context.Request.Url.AbsolutePath, auth = context.Request.Headers("Authorization") & ""
        Dim body = New StreamReader(context.Request.InputStream).ReadToEnd()
        Dim bearer = If(auth.StartsWith("Bear "), auth.Substring(5), "").Split(";"c)
        Dim status = 200, contentType = "application/json", reply As String = Nothing
        If path = "/api/Account/Login" Then
            Dim login = JObject.Parse(body)
            If {"username", "password", "ma_dvcs"}.All(Function(name) login.Value(Of String)(name) <> "") Then
                Dim token = Guid.NewGuid().ToString()
                Tokens.Add(token)
                reply = New JObject From {{"h", token}}.ToString()
            End If
        ElseIf path = "/api/Invoice/Preview" Then
            reply = Preview(context.Request.QueryString("id").Trim("{"c, "}"c))
            contentType = "text/html; charset=utf-8"
            If reply Is Nothing Then status = 404
        ElseIf path = "/viettel/invoice-file" Then
            Dim pair = If(auth.StartsWith("Basic "), Text.Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))), "").Split(":"c)
            If pair.Length = 2 AndAlso pair.All(Function(part) part <> "") Then reply = InvoiceFile(body).ToString()
        ElseIf bearer.Length = 2 AndAlso Tokens.Contains(bearer(0)) AndAlso bearer(1) <> "" Then
            Dim posted = JObject.Parse(body)
            Select Case path
                Case "/api/InvoiceAPI/Save" : reply = Save(posted, "draft").ToString()
                Case "/api/InvoiceAPI/SaveSign" : reply = Save(posted, "signed").ToString()
                Case "/api/InvoiceAPI/ThayThe" : reply = Replace(posted).ToString()
                Case "/api/Invoice/xoaboHD" : reply = Cancel(posted).ToString()
                Case Else : status = 404
            End Select
        End If
        If reply Is Nothing AndAlso status = 200 Then status = 401
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply & "")
        context.Response.StatusCode = status
        context.Response.ContentType = contentType
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Function Result(ok As Boolean, message As String, Optional invoice As JObject = Nothing) As JObject
        Dim reply As New JObject From {{"ok", ok}, {"message", message}}
        If invoice IsNot Nothing Then
            reply("inv_InvoiceAuth_id") = invoice("inv_InvoiceAuth_id")
            reply("so_hd") = invoice("so_hd")
        End If
        Return reply
    End Function

    Function Document(posted As JObject) As String
        Return String.Format("{0} {1}: {2}", posted("sovb"), posted("ngayvb"), posted("ghi_chu"))
    End Function

    ' Save and SaveSign: a blank id creates the invoice, a known one changes it while it is a draft.
    Function Save(posted As JObject, state As String) As JObject
        Dim id = posted.Value(Of String)("inv_InvoiceAuth_id"), invoice As JObject = Nothing
        If posted.Value(Of String)("ten_nguoi_mua") = "" Then Return Result(False, "ten_nguoi_mua is empty")
        If Not posted("chi_tiet").HasValues Then Return Result(False, "chi_tiet has no lines")
        If id <> "" AndAlso Not Invoices.TryGetValue(id, invoice) Then Return Result(False, "no invoice " & id)
        If invoice IsNot Nothing AndAlso invoice.Value(Of String)("state") <> "draft" Then Return Result(False, "invoice " & id & " is no longer a draft")
        posted("inv_InvoiceAuth_id") = If(invoice Is Nothing, Guid.NewGuid().ToString(), id)
        posted("so_hd") = If(invoice Is Nothing, (Invoices.Count + 1).ToString("0000000"), invoice("so_hd"))
        posted("state") = state
        Invoices(posted.Value(Of String)("inv_InvoiceAuth_id")) = posted
        Return Result(True, "", posted)
    End Function

    Function Replace(posted As JObject) As JObject
        Dim old As JObject = Nothing
        If Not Invoices.TryGetValue(posted.Value(Of String)("inv_InvoiceAuth_id") & "", old) OrElse old.Value(Of String)("state") <> "signed" Then
            Return Result(False, "no signed invoice " & posted.Value(Of String)("inv_InvoiceAuth_id"))
        End If
        posted("inv_InvoiceAuth_id") = ""
        Dim made = Save(posted, "signed")
        If made.Value(Of Boolean)("ok") Then old("state") = "replaced by " & made.Value(Of String)("so_hd") & " (" & Document(posted) & ")"
        Return made
    End Function

    Function Cancel(posted As JObject) As JObject
        Dim invoice As JObject = Nothing
        If Not Invoices.TryGetValue(posted.Value(Of String)("inv_InvoiceAuth_id") & "", invoice) Then Return Result(False, "no invoice " & posted.Value(Of String)("inv_InvoiceAuth_id"))
        invoice("state") = "cancelled (" & Document(posted) & ")"
        Return Result(True, "")
    End Function

    Function Preview(id As String) As String
        Dim invoice As JObject = Nothing
        If Not Invoices.TryGetValue(id, invoice) Then Return Nothing
        Dim page As New Text.StringBuilder("<html><body><h1>Invoice " & invoice.Value(Of String)("so_hd") & "</h1>")
        page.Append("<p>Buyer: " & Security.SecurityElement.Escape(invoice.Value(Of String)("ten_nguoi_mua")) & "</p><table>")
        Dim total As Decimal = 0
        For Each line In invoice("chi_tiet")
            Dim amount = line.Value(Of Decimal)("so_luong") * line.Value(Of Decimal)("don_gia")
            total += amount
            page.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td><td>{3}</td></tr>", Security.SecurityElement.Escape(line.Value(Of String)("ten_hang")), line("so_luong"), line("don_gia"), amount)
        Next
        page.Append("</table><p>Total: " & total & "</p><p>State: " & Security.SecurityElement.Escape(invoice.Value(Of String)("state")) & "</p></body></html>")
        Return page.ToString()
    End Function

    ' Viettel's file request: invoiceNo from a JSON or a form body.
    Function InvoiceFile(body As String) As JObject
        Dim invoiceNo = If(body.StartsWith("{"), JObject.Parse(body).Value(Of String)("invoiceNo"), Web.HttpUtility.ParseQueryString(body)("invoiceNo"))
        Dim invoice = Invoices.Values.FirstOrDefault(Function(held) held.Value(Of String)("so_hd") = invoiceNo)
        If invoice Is Nothing Then Return New JObject From {{"errorCode", "NO_RECORD_FOUND"}, {"description", "no invoice " & invoiceNo}}
        Return New JObject From {{"fileName", invoice.Value(Of String)("so_hd") & ".html"},
                                 {"fileToBytes", Text.Encoding.UTF8.GetBytes(Preview(invoice.Value(Of String)("inv_InvoiceAuth_id")))}}
    End Function
End Module
