Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Saving and restoring the settings, downloading, a wrong password, stopping and an unwritable
''' save folder, each through MainForm with the engine stand-in (MONO_BROWSER_ENGINE=webkit) and the
''' card-site stand-in started here on a free port of 127.0.0.1. They write HKCU\Software\Downloader.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Const cstrLabel As String = "2027/02/10お支払い分"
    Const cstrHeader As String = "日付,利用者,利用店,利用金額,支払方法,摘要,今回請求額"
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly strCsv As String = Path.Combine(strFolder, "TS3請求書_2027_02_10お支払い分.csv")
    Private ReadOnly strPrefix As String
    Private site As CardSite

    Public Sub New()
        Directory.CreateDirectory(strFolder)
        Dim tcpFree As New TcpListener(IPAddress.Loopback, 0)
        tcpFree.Start()
        strPrefix = "http://127.0.0.1:" + CType(tcpFree.LocalEndpoint, IPEndPoint).Port.ToString() + "/"
        tcpFree.Stop()
        site = StartSite({cstrLabel,
            "2026/12/01,本人,スーパーまるやす,1234,1回払い,,1234",
            "2026/12/05,家族,書店さくら堂,980,1回払い,,980",
            "2026/12/09,本人,家電のヤマト,64800,分割払い,1回目/6回,10800"})
        Registry.SetValue("HKEY_CURRENT_USER\Software\Downloader", "LoginURLTS3", strPrefix + "login")
    End Sub

    ' Serves this statement (the label, then one use a line) at strPrefix to taro/secret, two rows a page.
    Private Function StartSite(strLines As String()) As CardSite
        Dim strStatement As String = Path.Combine(strFolder, "statement.txt")
        File.WriteAllLines(strStatement, strLines, Encoding.UTF8)
        Dim siteStarted As New CardSite(strPrefix, "taro", "secret", strStatement, 2)
        siteStarted.Start()
        File.Delete(strStatement)
        Return siteStarted
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        site.Stop()
        Directory.Delete(strFolder, True)
    End Sub

    Private Shared Sub PumpUntil(blnDone As Func(Of Boolean))
        Dim datLimit As Date = Date.Now.AddSeconds(60)
        While Not blnDone()
            Assert.True(Date.Now < datLimit, "timed out")
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ' The user name, password and save folder of each tab, in tab order.
    Private Shared Function Fields(frmMain As MainForm) As TextBox()
        Return {frmMain.txtTS3UserName, frmMain.txtTS3Password, frmMain.txtTS3SaveDirectory, frmMain.txtNo2Username,
            frmMain.txtNo2Password, frmMain.txtNo2SaveDirectory, frmMain.txtNo3Username, frmMain.txtNo3Password, frmMain.txtNo3SaveDirectory}
    End Function

    ' Fills tab intTab and empties the others, presses 開始 there and waits until the button reads 開始 again.
    Private Shared Sub Download(frmMain As MainForm, strSaveDirectory As String, Optional intTab As Integer = 0, Optional strPassword As String = "secret")
        Dim strTab As String() = {"taro", strPassword, strSaveDirectory}
        For intField As Integer = 0 To 8
            Fields(frmMain)(intField).Text = If(intField \ 3 = intTab, strTab(intField Mod 3), "")
        Next
        frmMain.tabSiteInformation.SelectedIndex = intTab
        frmMain.btnStartStop.PerformClick()
        PumpUntil(Function() frmMain.btnStartStop.Text = "開始")
    End Sub

    <Fact>
    Public Sub ClosingSavesAllTabsAndTheNextStartRestoresThem()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Dim strValues As String() = Enumerable.Range(1, 9).Select(Function(i) "value" + i.ToString() + strFolder).ToArray()
        For intField As Integer = 0 To 8
            Fields(frmMain)(intField).Text = strValues(intField)
        Next
        frmMain.Close()
        ' The passwords are not stored as typed.
        For intTab As Integer = 0 To 2
            Dim bytStored As Byte() = Registry.GetValue("HKEY_CURRENT_USER\Software\Downloader", {"PasswordTS3", "PasswordNo2", "PasswordNo3"}(intTab), Nothing)
            Assert.DoesNotContain(strValues(intTab * 3 + 1), Encoding.UTF8.GetString(bytStored))
        Next

        Dim frmNext As New MainForm()
        frmNext.Show()
        Assert.Equal(strValues, Fields(frmNext).Select(Function(t) t.Text))
        frmNext.Close()
    End Sub

    ' Each tab logs in with its own user name and password and saves to its own folder.
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub DownloadWritesEveryPageOfTheLatestStatementAsShiftJisCsv(intTab As Integer)
        Dim frmMain As New MainForm()
        frmMain.Show()
        Download(frmMain, strFolder, intTab)
        frmMain.Close()

        Assert.Equal({cstrHeader,
                      "2026/12/01,本人,スーパーまるやす,1234,1回払い,,1234",
                      "2026/12/05,家族,書店さくら堂,980,1回払い,,980",
                      "2026/12/09,本人,家電のヤマト,64800,分割払い,1回目/6回,10800"},
                     File.ReadAllLines(strCsv, Encoding.GetEncoding("shift_jis")))
    End Sub

    <Fact>
    Public Sub ASecondRunInTheSameWindowWritesOnlyTheRowsOfItsOwnStatement()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Download(frmMain, strFolder)
        site.Stop()
        site = StartSite({cstrLabel, "2026/12/20,本人,花のいろは,500,1回払い,,500"})
        Download(frmMain, strFolder)
        frmMain.Close()

        Assert.Equal({cstrHeader, "2026/12/20,本人,花のいろは,500,1回払い,,500"}, File.ReadAllLines(strCsv, Encoding.GetEncoding("shift_jis")))
    End Sub

    ' The site shows the login page again, so each later step finds nothing, says so and the run ends.
    <Fact>
    Public Sub WrongPasswordLogsTheStepsThatFindNothingAndEndsTheRun()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Download(frmMain, strFolder, 0, "wrong")
        frmMain.Close()

        Assert.Contains("【状態】詳細選択…リンク未発見", frmMain.txtLog.Text)
        Assert.Contains("【状態】終了", frmMain.txtLog.Text)
        Assert.False(File.Exists(strCsv))
    End Sub

    ' Each tab starts a run, and 中断 stops it before anything is written.
    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    Public Sub StopEndsTheRunWithoutWritingTheCsv(intTab As Integer)
        Dim frmMain As New MainForm()
        frmMain.Show()
        frmMain.tabSiteInformation.SelectedIndex = intTab
        Fields(frmMain)(intTab * 3 + 2).Text = strFolder
        frmMain.btnStartStop.PerformClick()
        frmMain.btnStartStop.PerformClick()
        PumpUntil(Function() frmMain.txtLog.Text.Contains("【状態】ダウンロードを中断"))
        frmMain.Close()

        Assert.Empty(Directory.GetFiles(strFolder))
    End Sub

    ' A folder that does not exist, and one that even root may not write to.
    <Theory>
    <InlineData("missing")>
    <InlineData("/sys")>
    Public Sub SaveFolderThatCannotBeWrittenShowsTheMessageAndWritesNoFile(strName As String)
        Dim strSave As String = Path.Combine(strFolder, strName)
        Dim strCaptions As New List(Of String)
        Dim tmrCloser As New Timer With {.Interval = 100}
        AddHandler tmrCloser.Tick, Sub()
                                       For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) TypeOf f IsNot MainForm).ToList()
                                           strCaptions.Add(frmOpen.Text)
                                           frmOpen.Close()
                                       Next
                                   End Sub
        tmrCloser.Start()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Download(frmMain, strSave)
        tmrCloser.Stop()
        frmMain.Close()

        Assert.Equal({"請求書ダウンローダ"}, strCaptions)
        Assert.False(File.Exists(Path.Combine(strSave, Path.GetFileName(strCsv))))
    End Sub

End Class
