' Stand-in for the card company's web site, which these machines cannot reach. It serves on
' 127.0.0.1 the pages that InvoiceDownloader walks: login, top page, card list, invoice list, the
' latest statement over several pages, and logout. It checks the login id and password, keeps the
' session in a cookie and reads the statement from a UTF-8 CSV file: the invoice label on the first
' line, then one card use a line (date, user, shop, amount, payment method, note, billed amount).
' Usage: CardSite.exe <prefix, e.g. http://127.0.0.1:8080/> <login id> <password> <statement file> [rows per page]
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading

Public Class CardSite

    Private ReadOnly lsnHttp As New HttpListener()
    Private ReadOnly strLoginId As String
    Private ReadOnly strPassword As String
    Private ReadOnly strLabel As String
    Private ReadOnly strUses As List(Of String())
    Private ReadOnly intRowsPerPage As Integer
    Private ReadOnly strSessions As New HashSet(Of String)

    Public Sub New(prefix As String, loginId As String, password As String, statementFile As String, rowsPerPage As Integer)
        Dim strLines As String() = File.ReadAllLines(statementFile, Encoding.UTF8).Where(Function(l) l.Trim() <> "").ToArray()
        strLabel = strLines(0).Trim()
        strUses = strLines.Skip(1).Select(Function(l) l.Trim().Split(","c)).ToList()
        strLoginId = loginId
        strPassword = password
        intRowsPerPage = rowsPerPage
        lsnHttp.Prefixes.Add(prefix)
    End Sub

    Public Shared Sub Main(args As String())
        Dim site As New CardSite(args(0), args(1), args(2), args(3), If(args.Length > 4, CInt(args(4)), 10))
        site.Start()
        Console.WriteLine("CardSite: " + args(0) + "login (id " + args(1) + ", password " + args(2) + ")")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub Start()
        lsnHttp.Start()
        Dim thrServe As New Thread(AddressOf Serve)
        thrServe.IsBackground = True
        thrServe.Start()
    End Sub

    Public Sub [Stop]()
        lsnHttp.Close()
    End Sub

    ' Answers one request at a time until the listener is closed.
    Private Sub Serve()
        Try
            While True
                Answer(lsnHttp.GetContext())
            End While
        Catch ex As Exception When Not lsnHttp.IsListening
        End Try
    End Sub

    ''' <summary>
    ''' The page is the last segment of the path. Every page but the login page needs a session,
    ''' else it redirects to the login page.
    ''' </summary>
    Private Sub Answer(ctx As HttpListenerContext)
        Dim strPage As String = ctx.Request.Url.Segments.Last()
        Dim cokSession As Cookie = ctx.Request.Cookies("session")
        Dim blnSignedIn As Boolean = cokSession IsNot Nothing AndAlso strSessions.Contains(cokSession.Value)
        Dim strBody As String
        If strPage = "login" AndAlso ctx.Request.HttpMethod = "POST" Then
            Dim strFields As Dictionary(Of String, String) = ReadForm(ctx.Request)
            Dim strId As String = Nothing
            Dim strPass As String = Nothing
            strFields.TryGetValue("vo.loginId", strId)
            strFields.TryGetValue("vo.password", strPass)
            If strId = strLoginId AndAlso strPass = strPassword Then
                Dim strSession As String = Guid.NewGuid().ToString("N")
                strSessions.Add(strSession)
                ctx.Response.AppendCookie(New Cookie("session", strSession, "/"))
                Redirect(ctx, "top")
                Return
            End If
            strBody = LoginPage("ログインIDまたはパスワードが違います。")
        ElseIf strPage = "login" Then
            strBody = LoginPage("")
        ElseIf Not blnSignedIn Then
            Redirect(ctx, "login")
            Return
        ElseIf strPage = "top" Then
            strBody = Header() + "<div id=""MeisaiDetail""><a href=""cards"">ご利用明細</a></div>"
        ElseIf strPage = "cards" Then
            strBody = Header() + "<div id=""center""><a href=""invoices"">カード</a></div>"
        ElseIf strPage = "invoices" Then
            strBody = Header() + InvoiceList()
        ElseIf strPage = "statement" Then
            strBody = Header() + StatementPage(CInt(ctx.Request.QueryString("page")))
        ElseIf strPage = "logout" Then
            strSessions.Remove(cokSession.Value)
            strBody = "<p>ログアウトしました。</p>"
        Else
            ctx.Response.StatusCode = 404
            strBody = "<p>ページが見つかりません。</p>"
        End If
        Dim bytPage As Byte() = Encoding.UTF8.GetBytes("<html><head><meta charset=""utf-8""></head><body>" + strBody + "</body></html>")
        ctx.Response.ContentType = "text/html; charset=utf-8"
        ctx.Response.OutputStream.Write(bytPage, 0, bytPage.Length)
        ctx.Response.Close()
    End Sub

    Private Sub Redirect(ctx As HttpListenerContext, strPage As String)
        ctx.Response.Redirect(New Uri(ctx.Request.Url, strPage).AbsoluteUri)
        ctx.Response.Close()
    End Sub

    ' The fields of an urlencoded POST body.
    Private Function ReadForm(request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim strForm As String
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            strForm = reader.ReadToEnd()
        End Using
        Return strForm.Split({"&"c}, StringSplitOptions.RemoveEmptyEntries).
            Select(Function(f) f.Split({"="c}, 2).Select(Function(s) Uri.UnescapeDataString(s.Replace("+", " "))).ToArray()).
            ToDictionary(Function(f) f(0), Function(f) If(f.Length > 1, f(1), ""))
    End Function

    Private Function LoginPage(strMessage As String) As String
        Return "<div id=""Main""><form method=""post"" action=""login"">" +
            "<div id=""ph1""><input name=""vo.loginId""></div>" +
            "<div id=""ph2""><input type=""password"" name=""vo.password""></div>" +
            "<div class=""btn-login""><a href=""#"">ログイン</a></div>" +
            "</form><p>" + strMessage + "</p></div>"
    End Function

    Private Function Header() As String
        Return "<div id=""global_header""><a href=""logout"">ログアウト</a></div>"
    End Function

    ' The latest invoice's row: label, total, status, and the link to its statement.
    Private Function InvoiceList() As String
        Dim lngTotal As Long = strUses.Sum(Function(u) CLng(u(6)))
        Return "<div id=""wrap""><table class=""claim_table col3"">" +
            "<tr><th>お支払日</th><th>ご請求額</th><th>状態</th><th>明細</th></tr>" +
            "<tr><th><span>" + WebUtility.HtmlEncode(strLabel) + "</span></th><td>" + Yen(lngTotal) + "</td><td>確定</td>" +
            "<td><a href=""statement?page=1"">明細を見る</a></td></tr></table></div>"
    End Function

    ''' <summary>
    ''' Page intPage (from 1) of the statement: one TBODY a use, the date and its weekday in the
    ''' TH, then a TD a column holding its name and its value; a link to the next page if any.
    ''' </summary>
    Private Function StatementPage(intPage As Integer) As String
        Dim strColumns As String() = {"利用者", "利用店", "利用金額", "支払方法", "摘要", "今回請求額"}
        Dim sbPage As New StringBuilder("<div id=""wrap""><div class=""meisaiTableDetailWrap""><table>")
        For Each strUse As String() In strUses.Skip((intPage - 1) * intRowsPerPage).Take(intRowsPerPage)
            sbPage.Append("<tbody><tr><th><span>" + WebUtility.HtmlEncode(strUse(0)) + "</span><span>" +
                          Date.Parse(strUse(0), CultureInfo.InvariantCulture).ToString("(ddd)", New CultureInfo("ja-JP")) + "</span></th>")
            For intColumn As Integer = 1 To 6
                Dim strValue As String = If(intColumn = 3 OrElse intColumn = 6, Yen(CLng(strUse(intColumn))), strUse(intColumn))
                sbPage.Append("<td><span>" + strColumns(intColumn - 1) + "</span><span>" + WebUtility.HtmlEncode(strValue) + "</span></td>")
            Next
            sbPage.Append("</tr></tbody>")
        Next
        sbPage.Append("</table></div><div>" + intPage.ToString() + "ページ</div></div><div id=""center"">")
        If intPage * intRowsPerPage < strUses.Count Then
            sbPage.Append("<a href=""statement?page=" + (intPage + 1).ToString() + """>次ページへ</a>")
        End If
        Return sbPage.Append("</div>").ToString()
    End Function

    Private Function Yen(lngAmount As Long) As String
        Return lngAmount.ToString("#,0", CultureInfo.InvariantCulture) + "円"
    End Function

End Class
