' Drives an embedded web browser through a fixed sequence of pages: it logs in, opens an invoice,
' collects its detail rows across every result page and saves them as a Shift-JIS CSV file. A
' background thread steps through the page states held in intPageState. It hands each page action
' to the UI thread with Me.Invoke, because the actions touch the WebBrowser control and the log
' box. Each action finds elements by walking the descendants of a container id through
' AllInElement, clicks a link and blocks in WaitNavigation until the next document has loaded.
' Rows gather in the shared strInvoiceContent array at intContentIndex and are written once, after
' logout.
Imports System.IO
Imports System.Threading
Imports System.Text
Partial Public Class MainForm
    Private Sub StartTS3()
        ' StartTS3 expects the caller to have set the credentials and folder and to have reset
        ' intPageState, blnAbort and strFileNamePostfix, as the start button handler does.
        thrDownload = New Thread(New ThreadStart(AddressOf DownloadThread_TS3))
        ' A background thread does not keep the process running after the form closes.
        thrDownload.IsBackground = True
        thrDownload.Start()
    End Sub

    ''' <summary>
    ''' Each pass of the loop runs one state: it logs, performs that state's page action on the UI
    ''' thread and sets the next state. The order is top page, login, detail, card, invoice, row
    ''' reset, then page fetch repeated until the last page, then logout, file output and finish. A
    ''' step that finds nothing only logs it, and the state still advances. blnAbort is checked only
    ''' after a step returns, so a stop request waits for the current page to finish loading.
    ''' </summary>
    Private Sub DownloadThread_TS3()
        Do
            Select Case intPageState
                Case cintPageIdle
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】初期状態")

                    intPageState = cintPageMoveToTopPage
                Case cintPageMoveToTopPage
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】トップページへ遷移")
                    Me.Invoke(New dlgPageOpenTopPage(AddressOf PageOpenTopPage))
                    intPageState = cintPageLogin
                Case cintPageLogin
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】ログイン")
                    Me.Invoke(New dlgPageLogin(AddressOf PageLogin))
                    intPageState = cintPageSelectDetail
                Case cintPageSelectDetail
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】詳細選択")
                    Me.Invoke(New dlgPageSelectDetail(AddressOf PageSelectDetail))
                    intPageState = cintPageSelectCard
                Case cintPageSelectCard
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】カード選択")
                    Me.Invoke(New dlgPageSelectCard(AddressOf PageSelectCard))
                    intPageState = cintPageSelectInvoice
                Case cintPageSelectInvoice
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】請求書選択")
                    Me.Invoke(New dlgPageSelectInvoice(AddressOf PageSelectInvoice))
                    intPageState = cintPageLoginComplete
                Case cintPageLoginComplete
                    Me.Invoke(New dlgLog(AddressOf Log),
                                      "【状態】ログイン完了")
                    ' This sleep runs on the worker thread, so the form stays responsive during
                    ' it.
                    Thread.Sleep(1000)
                    blnFinalPage = False
                    ' Rows are stored from index 0 for every run, and the rows of an earlier run
                    ' are cleared.
                    intContentIndex = 0
                    ' Clearing to Nothing matters because PageOutputFile writes only rows whose
                    ' first column is not Nothing.
                    Array.Clear(strInvoiceContent, 0, strInvoiceContent.Length)

                    intPageState = cintPageGetOnePage
                Case cintPageGetOnePage
                    Me.Invoke(New dlgLog(AddressOf Log),
                                      "【状態】ページ取得")
                    'ページがありそうならここに戻って続きをダウンロード
                    If blnFinalPage = True Then
                        ' PageGetOnePage leaves blnFinalPage True only when it found no next-page
                        ' link, so this state repeats, reading each newly opened page, until a
                        ' page without that link.
                        intPageState = cintPageLogout
                    Else
                        Me.Invoke(New dlgPageGetOnePage(AddressOf PageGetOnePage))
                    End If
                Case cintPageLogout
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】ログアウト")
                    Me.Invoke(New dlgPageLogout(AddressOf PageLogout))
                    intPageState = cintPageOutputFile
                Case cintPageOutputFile
                    Me.Invoke(New dlgLog(AddressOf Log),
                          "【状態】ファイル出力")
                    Me.Invoke(New dlgPageOutputFile(AddressOf PageOutputFile))
                    intPageState = cintPageFinish
                Case cintPageFinish
                    Me.Invoke(New dlgLog(AddressOf Log),
                           "【状態】終了")
                    Me.Invoke(New dlgReadFinish(AddressOf ReadFinish))
                    ' Return skips the abort messages below; the start handler resets blnAbort
                    ' before the next run anyway.
                    Return
            End Select
        Loop While Not blnAbort
        ' Reached only when blnAbort was set during a step. The flag is cleared so it does not
        ' carry over, and ReadFinish puts the button back to its start text.
        blnAbort = False
        Me.Invoke(New dlgLog(AddressOf Log),
              "【状態】ダウンロードを中断")
        Me.Invoke(New dlgReadFinish(AddressOf ReadFinish))

    End Sub

    'トップページへ移動
    Delegate Sub dlgPageOpenTopPage()
    Private Sub PageOpenTopPage()
        ' Navigate returns before the page loads, so WaitNavigation is needed before the next
        ' state reads the page.
        WebBrowser.Navigate(strLoginURL)
        WaitNavigation()
    End Sub
    'ログイン
    Delegate Sub dlgPageLogin()
    'なんか怒られたので直接ログインする
    Private Sub PageLogin()
        ' Both inputs must be found before the login link is clicked. Each INPUT is matched by its
        ' NAME attribute and given its value through InnerText.
        Dim blnLoginIDFound As Boolean = False
        For Each element As HtmlElement In AllInElement("ph1")
            If element.TagName = "INPUT" And element.GetAttribute("NAME") = "vo.loginId" Then
                element.InnerText = strUsername
                blnLoginIDFound = True
            End If
        Next
        Dim blnPasswordIDFound As Boolean = False
        For Each element As HtmlElement In AllInElement("ph2")
            If element.TagName = "INPUT" And element.GetAttribute("NAME") = "vo.password" Then
                element.InnerText = strPassword
                blnPasswordIDFound = True
            End If
        Next
        ' If either input is missing, for example on an unexpected page, nothing is clicked, and
        ' the worker still moves on to the detail step.
        If blnLoginIDFound = False Or blnPasswordIDFound = False Then
            Log("【状態】ログイン…入力欄未発見")
            Return
        End If
        For Each element As HtmlElement In AllInElement("Main")
            If element.TagName = "DIV" And element.GetAttribute("ClassName") = "btn-login" Then
                ' anchors is typed Object, so Count and the indexer are bound late at run time.
                ' The link is clicked only when the login DIV holds exactly one anchor.
                Dim anchors As Object = element.GetElementsByTagName("a")
                If anchors.count = 1 Then
                    anchors(0).InvokeMember("Click")
                    Log("【状態】ログイン…リンクをクリック")
                    WaitNavigation()
                    Return
                End If
            End If

        Next
        Log("【状態】ログイン…リンク未発見")

    End Sub
    'TOP-詳細選択
    Delegate Sub dlgPageSelectDetail()
    Private Sub PageSelectDetail()
        ' The first anchor anywhere under MeisaiDetail, in document order, is taken as the detail
        ' link.
        For Each element As HtmlElement In AllInElement("MeisaiDetail")
            If element.TagName = "A" Then
                element.InvokeMember("click")
                Log("【状態】詳細選択…リンクをクリック")
                WaitNavigation()
                Return
            End If
        Next
        Log("【状態】詳細選択…リンク未発見")
    End Sub
    'TOP-カード選択
    Delegate Sub dlgPageSelectCard()
    Private Sub PageSelectCard()
        ' The first anchor under the center element, in document order, is taken as the card link.
        For Each element As HtmlElement In AllInElement("center")
            If element.TagName = "A" Then
                element.InvokeMember("Click")
                Log("【状態】カード選択…リンクをクリック")
                WaitNavigation()
                Return
            End If
        Next
        Log("【状態】カード選択…リンク未発見")
    End Sub
    'TOP-請求書選択
    Delegate Sub dlgPageSelectInvoice()
    Private Sub PageSelectInvoice()
        ' intState walks the descendants of wrap in document order as a small matcher. It looks
        ' for the table with class claim_table col3, its second TR, a TH, and the SPAN whose text
        ' becomes the file name suffix. It then passes two TD elements and clicks the first A
        ' after them. Elements other than the awaited tag are skipped, so other tags in between do
        ' not break the match.
        Dim intState As Integer = 0
        For Each element As HtmlElement In AllInElement("wrap")

            Select Case intState
                Case 0
                    ' GetAttribute is given ClassName to read the class value, and the whole class
                    ' text must equal claim_table col3 exactly.
                    If element.TagName = "TABLE" And element.GetAttribute("ClassName") = "claim_table col3" Then
                        intState = 1
                    End If
                Case 1
                    If element.TagName = "TR" Then
                        intState = 2
                    End If
                Case 2
                    If element.TagName = "TR" Then
                        intState = 3
                    End If
                Case 3
                    If element.TagName = "TH" Then
                        intState = 4
                    End If
                Case 4
                    If element.TagName = "SPAN" Then
                        ' Used in the output file name. If this SPAN is never reached, the name has
                        ' no suffix.
                        strFileNamePostfix = element.InnerText
                        intState = 5
                    End If
                Case 5
                    If element.TagName = "TD" Then
                        intState = 6
                    End If
                Case 6
                    If element.TagName = "TD" Then
                        intState = 7
                    End If
                Case 7
                    If element.TagName = "A" Then
                        element.InvokeMember("Click")
                        Log("【状態】請求書選択…リンクをクリック")
                        WaitNavigation()
                        Return
                    End If
            End Select
        Next
        ' Without the link the worker still moves on, so the later steps run against whatever page
        ' is showing.
        Log("【状態】請求書選択…リンク未発見")
    End Sub
    'TOP-明細取得-1ページ
    Delegate Sub dlgPageGetOnePage()
    Private Sub PageGetOnePage()
        ' Reads the detail rows of the page now showing, continuing from intContentIndex so that
        ' rows from later pages follow earlier ones. intState advances only on the awaited tag.
        ' The TH gives the date from its first SPAN, and each following TD gives its value from
        ' its second SPAN. One row is matched as TH, SPAN (date, column 0), SPAN, TD, SPAN, SPAN
        ' (column 1), and so on through column 6.
        Dim intState As Integer = 0
        For Each element As HtmlElement In AllInElement("wrap")
            Select Case intState
                Case 0
                    If element.TagName = "DIV" And element.GetAttribute("ClassName") = "meisaiTableDetailWrap" Then
                        intState = 1
                    End If
                Case 1
                    ' A DIV met while waiting for a TBODY moves to state 23, which matches
                    ' nothing, so no further rows on this page are read.
                    If element.TagName = "DIV" Then
                        intState = 23
                    End If

                    ' Each row starts from a TBODY; after column 6 the matcher returns to state 1
                    ' and waits for the next TBODY.
                    If element.TagName = "TBODY" Then
                        intState = 2
                    End If
                Case 2
                    If element.TagName = "TH" Then
                        intState = 3
                    End If
                    'これで揃う予定
                    '日付,利用者,利用店,利用金額,支払方法,摘要,今回請求額
                Case 3
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 0) = element.InnerText
                        intState = 4
                    End If

                Case 4
                    If element.TagName = "SPAN" Then
                        intState = 5
                    End If
                Case 5
                    If element.TagName = "TD" Then
                        intState = 6
                    End If
                Case 6
                    If element.TagName = "SPAN" Then
                        intState = 7
                    End If
                Case 7
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 1) = element.InnerText
                        intState = 8
                    End If
                Case 8
                    If element.TagName = "TD" Then
                        intState = 9
                    End If
                Case 9
                    If element.TagName = "SPAN" Then
                        intState = 10
                    End If
                Case 10
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 2) = element.InnerText
                        intState = 11
                    End If
                Case 11
                    If element.TagName = "TD" Then
                        intState = 12
                    End If
                Case 12
                    If element.TagName = "SPAN" Then
                        intState = 13
                    End If
                Case 13
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 3) = element.InnerText
                        ' The yen sign and the thousands separators are removed, so an amount
                        ' shown as 1,234円 becomes 1234 and stays in one CSV column.
                        strInvoiceContent(intContentIndex, 3) =
                            strInvoiceContent(intContentIndex, 3).Replace("円", "")
                        strInvoiceContent(intContentIndex, 3) =
                            strInvoiceContent(intContentIndex, 3).Replace(",", "")
                        intState = 14
                    End If
                Case 14
                    If element.TagName = "TD" Then
                        intState = 15
                    End If
                Case 15
                    If element.TagName = "SPAN" Then
                        intState = 16
                    End If
                Case 16
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 4) = element.InnerText
                        intState = 17
                    End If
                Case 17
                    If element.TagName = "TD" Then
                        intState = 18
                    End If
                Case 18
                    If element.TagName = "SPAN" Then
                        intState = 19
                    End If
                Case 19
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 5) = element.InnerText
                        intState = 20
                    End If
                Case 20
                    If element.TagName = "TD" Then
                        intState = 21
                    End If
                Case 21
                    If element.TagName = "SPAN" Then
                        intState = 22
                    End If
                Case 22
                    If element.TagName = "SPAN" Then
                        strInvoiceContent(intContentIndex, 6) = element.InnerText
                        strInvoiceContent(intContentIndex, 6) =
                            strInvoiceContent(intContentIndex, 6).Replace("円", "")
                        strInvoiceContent(intContentIndex, 6) =
                            strInvoiceContent(intContentIndex, 6).Replace(",", "")
                        ' intContentIndex moves on only after column 6, so a row is counted once
                        ' all seven values are stored.
                        intContentIndex = intContentIndex + 1
                        intState = 1
                    End If
                Case 23

            End Select
        Next

        ' blnFinalPage starts True and becomes False only when the 次ページへ link is found and
        ' clicked, which keeps the worker in the page-fetch state for one more pass.
        blnFinalPage = True
        '次のページへボタンがある場合は次へ
        For Each element As HtmlElement In AllInElement("center")
            If element.TagName = "A" And element.InnerText = "次ページへ" Then
                blnFinalPage = False
                element.InvokeMember("Click")
                Log("【状態】ページ読み込み…次のページへ")
                WaitNavigation()
                Return
            End If
        Next
        Log("【状態】ページ読み込み…終了")
    End Sub


    'TS3-ファイル出力
    Delegate Sub dlgPageOutputFile()
    ''' <summary>
    ''' Writes a header line and then every collected row of strInvoiceContent, in index order.
    ''' </summary>
    Private Sub PageOutputFile()
        Dim objStreamWriter As StreamWriter
        Dim strOutputLine As String
        Try
            ' The file is saved as strSaveDirectory, then "\TS3請求書_", then the sanitised suffix
            ' and ".csv". Any existing file is overwritten and the text is encoded as Shift-JIS.
            ' IOException and UnauthorizedAccessException are handled here; other exceptions
            ' propagate.
            objStreamWriter = New StreamWriter(strSaveDirectory + "\" + "TS3請求書_" + ToFileNamePart(strFileNamePostfix) + ".csv", False,
                Encoding.GetEncoding("shift_jis"))

        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            MsgBox("指定された場所にファイルを作成できません。" + vbCrLf +
                   "中断します。", MsgBoxStyle.OkOnly, "請求書ダウンローダ")
            ' Returning here still lets the worker move on to the finish state.
            Return
        End Try

        ' The header names columns 0 to 6 in the order PageGetOnePage stores them.
        objStreamWriter.WriteLine("日付,利用者,利用店,利用金額,支払方法,摘要,今回請求額")

        For intCounter As Integer = 0 To strInvoiceContent.GetLength(0) - 1
            ' Rows that were never filled keep Nothing in column 0 and are skipped, so only
            ' collected rows out of the 1001 slots are written.
            If strInvoiceContent(intCounter, 0) IsNot Nothing Then
                strOutputLine = strInvoiceContent(intCounter, 0) + "," +
                            strInvoiceContent(intCounter, 1) + "," +
                            strInvoiceContent(intCounter, 2) + "," +
                            strInvoiceContent(intCounter, 3) + "," +
                            strInvoiceContent(intCounter, 4) + "," +
                            strInvoiceContent(intCounter, 5) + "," +
                            strInvoiceContent(intCounter, 6)

                objStreamWriter.WriteLine(strOutputLine)
            End If

        Next
        objStreamWriter.Close()
        objStreamWriter.Dispose()


    End Sub

    ''' <summary>
    ''' Replaces each character reported by Path.GetInvalidFileNameChars with an underscore, so a
    ''' label such as A/B becomes A_B. Nothing becomes an empty string, which gives a name ending in
    ''' _.csv.
    ''' </summary>
    Private Function ToFileNamePart(ByVal strValue As String) As String
        If strValue Is Nothing Then Return ""
        For Each chrInvalid As Char In Path.GetInvalidFileNameChars()
            strValue = strValue.Replace(chrInvalid, "_"c)
        Next
        Return strValue
    End Function
    ''' <summary>
    ''' The descendants of the element with this id. A page without it, such as the login page
    ''' shown again after a wrong password, gives none, so the step logs that it found nothing.
    ''' </summary>
    Private Function AllInElement(ByVal strId As String) As Collections.IEnumerable
        ' WebBrowser.Document is read on the calling thread; every call comes from a page step,
        ' and those run on the UI thread through Invoke.
        Dim elmContainer As HtmlElement = WebBrowser.Document.GetElementById(strId)
        If elmContainer Is Nothing Then Return New HtmlElement() {}
        ' All lists every descendant in document order, which the tag-matching loops in the page
        ' steps depend on.
        Return elmContainer.All
    End Function
    'TS3-ログアウト
    Delegate Sub dlgPageLogout()
    Private Sub PageLogout()
        For Each element As HtmlElement In AllInElement("global_header")
            If element.TagName = "A" And element.InnerText = "ログアウト" Then
                element.InvokeMember("Click")
                Log("【状態】ログアウト…リンクをクリック")
                WaitNavigation()
                Return
            End If
        Next
        ' The worker still goes on to write the file, since the rows are already in memory.
        Log("【状態】ログアウト リンク未発見")
    End Sub

End Class
