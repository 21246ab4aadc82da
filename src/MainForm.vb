' Holds the form's state and the shared helpers for a download run: page-state constants,
' credentials, the abort flag and the collected rows used by the download steps. The start button
' copies the selected tab's fields and starts the worker, and a second click sets the abort flag.
' Settings are restored from and saved to the current user's registry key, with passwords
' encrypted through Windows data protection. WaitNavigation and Log are the helpers the page steps
' use on the UI thread.
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Public Class MainForm

    ''' <summary>
    ''' States of DownloadThread_TS3, numbered in the order it moves through them.
    ''' </summary>
    Const cintPageIdle As Integer = 0
    Const cintPageMoveToTopPage As Integer = 1
    Const cintPageLogin As Integer = 2
    Const cintPageSelectDetail As Integer = 3
    Const cintPageSelectCard As Integer = 4
    Const cintPageSelectInvoice As Integer = 5
    Const cintPageLoginComplete As Integer = 6
    Const cintPageGetOnePage As Integer = 7
    Const cintPageLogout As Integer = 8
    Const cintPageOutputFile As Integer = 9
    Const cintPageFinish As Integer = 10
    'ユーザー名
    Private strUsername As String
    'パスワード
    Private strPassword As String
    'セーブディレクトリ
    Private strSaveDirectory As String
    ''' <summary>
    ''' Read from the registry on load and used by PageOpenTopPage for every tab.
    ''' </summary>
    Private strLoginURL As String
    '処理状態
    Private intPageState As Integer = cintPageIdle
    '中止する場合
    Private blnAbort As Boolean
    'ドキュメント読み込みが完了
    Private blnDocumentCompleted As Boolean
    '別スレッド
    Private thrDownload As Thread
    ''' <summary>
    ''' Set by PageGetOnePage on the UI thread and read by the worker to decide whether to fetch
    ''' another page.
    ''' </summary>
    Private blnFinalPage As Boolean
    'TS3ページから取得した請求書明細
    Dim strInvoiceContent(1000, 7) As String
    ''' <summary>
    ''' The next free row in strInvoiceContent. It is reset when a run reaches the login-complete
    ''' state and advances once per complete row.
    ''' </summary>
    Dim intContentIndex As Integer
    ''' <summary>
    ''' Invoice label read by PageSelectInvoice and used in the CSV file name; Nothing gives no
    ''' suffix.
    ''' </summary>
    Dim strFileNamePostfix As String
    '終了か開始か
    Private Sub btnStartStop_Click(sender As Object, e As EventArgs) Handles btnStartStop.Click
        ' The button text doubles as the run state: 開始 means idle and 中断 means a run is in
        ' progress.
        If btnStartStop.Text = "開始" Then
            btnStartStop.Text = "中断"
            ' The state, the abort flag and the invoice label are reset before the worker starts, so
            ' each run begins at the top page.
            intPageState = cintPageIdle
            blnAbort = False
            strFileNamePostfix = Nothing
            'TS3
            Select Case tabSiteInformation.SelectedTab.Text
                Case "TS3"
                    strUsername = txtTS3UserName.Text
                    strPassword = txtTS3Password.Text
                    strSaveDirectory = txtTS3SaveDirectory.Text
                    StartTS3()
                ' Each tab starts the same page sequence and login URL; only the credentials and
                ' the folder differ. A tab with any other caption starts nothing.
                Case "その2"
                    strUsername = txtNo2Username.Text
                    strPassword = txtNo2Password.Text
                    strSaveDirectory = txtNo2SaveDirectory.Text
                    StartTS3()
                Case "その3"
                    strUsername = txtNo3Username.Text
                    strPassword = txtNo3Password.Text
                    strSaveDirectory = txtNo3SaveDirectory.Text
                    StartTS3()
                Case Else
            End Select


        Else
            btnStartStop.Text = "開始"
            ' Only the flag is set; the worker stops after its current step and then logs the
            ' abort.
            blnAbort = True
        End If

    End Sub

    'コールバック用のハンドラ
    Private Sub DocLoadedHandler(ByVal sender As Object, ByVal e As WebBrowserDocumentCompletedEventArgs)
        ' WaitNavigation spins until this flag is set, which can happen only while it has the
        ' handler attached.
        blnDocumentCompleted = True
    End Sub

    'フォームの読み込み時に値を復元する
    Private Sub MainForm_Load(ByVal sender As Object, _
                              ByVal e As System.EventArgs) _
                              Handles MyBase.Load
        Dim reg As RegistryKey
        ' CreateSubKey opens the key, or creates it on first run, in which case every GetValue
        ' below returns its default.
        reg = Registry.CurrentUser.CreateSubKey(
                "Software\Downloader")

        txtTS3UserName.Text = reg.GetValue("UserNameTS3", "")
        txtTS3Password.Text = UnprotectPassword(reg.GetValue("PasswordTS3", ""))
        txtTS3SaveDirectory.Text = reg.GetValue("SaveDirectoryTS3", "C:\")
        txtNo2Username.Text = reg.GetValue("UserNameNo2", "")
        txtNo2Password.Text = UnprotectPassword(reg.GetValue("PasswordNo2", ""))
        txtNo2SaveDirectory.Text = reg.GetValue("SaveDirectoryNo2", "C:\")
        txtNo3Username.Text = reg.GetValue("UserNameNo3", "")
        txtNo3Password.Text = UnprotectPassword(reg.GetValue("PasswordNo3", ""))
        txtNo3SaveDirectory.Text = reg.GetValue("SaveDirectoryNo3", "C:\")
        ' LoginURLTS3 is read here but not written on close, so the built-in default applies
        ' unless the value already exists in the key.
        strLoginURL = reg.GetValue("LoginURLTS3", "https://my.ts3card.com/webapp/ToTP01020101Action.do?command=doInit&UNIQUEID=80691")
        reg.Close()

    End Sub

    'フォームが閉じる時に値を保存する
    Private Sub MainForm_Closed(ByVal sender As Object, _
                                ByVal e As System.EventArgs) _
                                Handles MyBase.Closed
        ' Tells a running worker to stop after its current step.
        blnAbort = True
        'レジストリを書き込む
        Dim reg As RegistryKey
        reg = Registry.CurrentUser.CreateSubKey(
            "Software\Downloader")
        reg.SetValue("UserNameTS3", txtTS3UserName.Text)
        reg.SetValue("PasswordTS3", ProtectPassword(txtTS3Password.Text))
        reg.SetValue("SaveDirectoryTS3", txtTS3SaveDirectory.Text)
        reg.SetValue("UserNameNo2", txtNo2Username.Text)
        reg.SetValue("PasswordNo2", ProtectPassword(txtNo2Password.Text))
        reg.SetValue("SaveDirectoryNo2", txtNo2SaveDirectory.Text)
        reg.SetValue("UserNameNo3", txtNo3Username.Text)
        reg.SetValue("PasswordNo3", ProtectPassword(txtNo3Password.Text))
        reg.SetValue("SaveDirectoryNo3", txtNo3SaveDirectory.Text)
        reg.Close()
    End Sub

    ''' <summary>
    ''' Passwords are kept in the registry encrypted for the current Windows user. A password saved
    ''' as plain text by an earlier version is read as it is, and encrypted at the next close.
    ''' </summary>
    Private Shared Function ProtectPassword(ByVal strPassword As String) As Byte()
        Return ProtectedData.Protect(Encoding.UTF8.GetBytes(strPassword), Nothing, DataProtectionScope.CurrentUser)
    End Function
    Private Shared Function UnprotectPassword(ByVal objStored As Object) As String
        ' SetValue with a Byte array stores a binary value, which GetValue returns as Byte(). Any
        ' other value, including the empty default, is returned unchanged.
        If TypeOf objStored IsNot Byte() Then Return objStored
        Return Encoding.UTF8.GetString(ProtectedData.Unprotect(objStored, Nothing, DataProtectionScope.CurrentUser))
    End Function

    'Webページを開く
    Delegate Sub dlgNavigate(ByVal strURL As String)
    Private Sub Navigate(ByVal strURL As String)
        WebBrowser.Navigate(strURL)
    End Sub

    'ドキュメント読み込み完了まで待つ
    Delegate Sub dlgWaitNavigation()
    Private Sub WaitNavigation()
        ' The flag is cleared before the handler is attached, so only a DocumentCompleted raised
        ' during this wait counts.
        blnDocumentCompleted = False
        ' Scales the document loaded at this moment to 33 percent.
        WebBrowser.Document.Body.Style += ";Zoom:33%"
        AddHandler WebBrowser.DocumentCompleted, AddressOf DocLoadedHandler
        ' Waiting ends only when all three conditions are met. Application.DoEvents pumps messages
        ' on the UI thread, which lets the browser load and raise DocumentCompleted while this
        ' method holds the caller.
        While WebBrowser.IsBusy OrElse
            WebBrowser.ReadyState <> WebBrowserReadyState.Complete OrElse
            blnDocumentCompleted = False
            Application.DoEvents()
        End While
        ' Removing the handler keeps each wait to a single subscription.
        RemoveHandler WebBrowser.DocumentCompleted, AddressOf DocLoadedHandler
    End Sub
    'ログ出力用
    Delegate Sub dlgLog(ByVal strOutput As String)
    Private Sub Log(ByVal strOutput As String)
        ' txtLog must be updated on the UI thread, so the worker calls this through Invoke. The
        ' newest line goes on top of the box.
        Console.Write(Date.Now.ToString("yyyy/MM/dd HH:mm:ss") + strOutput + vbCrLf)
        txtLog.Text = Date.Now.ToString("yyyy/MM/dd HH:mm:ss ") + strOutput + vbCrLf _
            + txtLog.Text
    End Sub
    Delegate Sub dlgReadFinish()
    Private Sub ReadFinish()
        ' Restores the idle caption, so the next click starts a new run.
        btnStartStop.Text = "開始"
    End Sub


End Class
