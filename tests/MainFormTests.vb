Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' The jobs, each through MainForm with the engine stand-in (MONO_BROWSER_ENGINE=webkit) and the
''' card-site stand-in started here on a free port of 127.0.0.1. They write HKCU\Software\Downloader.
''' </summary>
Public Class MainFormTests
    Implements IDisposable

    Const cstrLabel As String = "2027/02/10お支払い分"
    Private ReadOnly strFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly site As CardSite

    Public Sub New()
        Directory.CreateDirectory(strFolder)
        Dim strStatement As String = Path.Combine(strFolder, "statement.txt")
        File.WriteAllLines(strStatement, {cstrLabel,
            "2026/12/01,本人,スーパーまるやす,1234,1回払い,,1234",
            "2026/12/05,家族,書店さくら堂,980,1回払い,,980",
            "2026/12/09,本人,家電のヤマト,64800,分割払い,1回目/6回,10800"}, Encoding.UTF8)
        Dim tcpFree As New TcpListener(IPAddress.Loopback, 0)
        tcpFree.Start()
        Dim strPrefix As String = "http://127.0.0.1:" + CType(tcpFree.LocalEndpoint, IPEndPoint).Port.ToString() + "/"
        tcpFree.Stop()
        site = New CardSite(strPrefix, "taro", "secret", strStatement, 2)
        site.Start()
        Registry.SetValue("HKEY_CURRENT_USER\Software\Downloader", "LoginURLTS3", strPrefix + "login")
        File.Delete(strStatement)
    End Sub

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

    ' Fills the TS3 tab, presses 開始 and waits until the button reads 開始 again.
    Private Shared Sub Download(frmMain As MainForm, strSaveDirectory As String)
        frmMain.txtTS3UserName.Text = "taro"
        frmMain.txtTS3Password.Text = "secret"
        frmMain.txtTS3SaveDirectory.Text = strSaveDirectory
        frmMain.btnStartStop.PerformClick()
        PumpUntil(Function() frmMain.btnStartStop.Text = "開始")
    End Sub

    <Fact>
    Public Sub ClosingSavesAllTabsAndTheNextStartRestoresThem()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Dim txtFields As Func(Of MainForm, TextBox()) = Function(f) {f.txtTS3UserName, f.txtTS3Password, f.txtTS3SaveDirectory,
            f.txtNo2Username, f.txtNo2Password, f.txtNo2SaveDirectory, f.txtNo3Username, f.txtNo3Password, f.txtNo3SaveDirectory}
        Dim strValues As String() = Enumerable.Range(1, 9).Select(Function(i) "value" + i.ToString() + strFolder).ToArray()
        For intField As Integer = 0 To 8
            txtFields(frmMain)(intField).Text = strValues(intField)
        Next
        frmMain.Close()

        Dim frmNext As New MainForm()
        frmNext.Show()
        Assert.Equal(strValues, txtFields(frmNext).Select(Function(t) t.Text))
        frmNext.Close()
    End Sub

    <Fact>
    Public Sub DownloadWritesEveryPageOfTheLatestStatementAsShiftJisCsv()
        Dim frmMain As New MainForm()
        frmMain.Show()
        Download(frmMain, strFolder)
        frmMain.Close()

        Assert.Equal({"日付,利用者,利用店,利用金額,支払方法,摘要,今回請求額",
                      "2026/12/01,本人,スーパーまるやす,1234,1回払い,,1234",
                      "2026/12/05,家族,書店さくら堂,980,1回払い,,980",
                      "2026/12/09,本人,家電のヤマト,64800,分割払い,1回目/6回,10800"},
                     File.ReadAllLines(Path.Combine(strFolder, "TS3請求書_2027_02_10お支払い分.csv"), Encoding.GetEncoding("shift_jis")))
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
        frmMain.txtTS3SaveDirectory.Text = strFolder
        frmMain.btnStartStop.PerformClick()
        frmMain.btnStartStop.PerformClick()
        PumpUntil(Function() frmMain.txtLog.Text.Contains("【状態】ダウンロードを中断"))
        frmMain.Close()

        Assert.Empty(Directory.GetFiles(strFolder))
    End Sub

    <Fact>
    Public Sub SaveFolderThatCannotBeWrittenShowsTheMessageAndWritesNoFile()
        Dim strMissing As String = Path.Combine(strFolder, "missing")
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
        Download(frmMain, strMissing)
        tmrCloser.Stop()
        frmMain.Close()

        Assert.Equal({"請求書ダウンローダ"}, strCaptions)
        Assert.False(Directory.Exists(strMissing))
    End Sub

End Class
