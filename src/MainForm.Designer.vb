<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.WebBrowser = New System.Windows.Forms.WebBrowser()
        Me.txtLog = New System.Windows.Forms.TextBox()
        Me.btnStartStop = New System.Windows.Forms.Button()
        Me.tabSiteInformation = New System.Windows.Forms.TabControl()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtTS3SaveDirectory = New System.Windows.Forms.TextBox()
        Me.txtTS3Password = New System.Windows.Forms.TextBox()
        Me.txtTS3UserName = New System.Windows.Forms.TextBox()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtNo2SaveDirectory = New System.Windows.Forms.TextBox()
        Me.txtNo2Password = New System.Windows.Forms.TextBox()
        Me.txtNo2Username = New System.Windows.Forms.TextBox()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.txtNo3SaveDirectory = New System.Windows.Forms.TextBox()
        Me.txtNo3Password = New System.Windows.Forms.TextBox()
        Me.txtNo3Username = New System.Windows.Forms.TextBox()
        Me.tabSiteInformation.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'WebBrowser
        '
        Me.WebBrowser.Location = New System.Drawing.Point(12, 182)
        Me.WebBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser.Name = "WebBrowser"
        Me.WebBrowser.Size = New System.Drawing.Size(1146, 491)
        Me.WebBrowser.TabIndex = 0
        Me.WebBrowser.Url = New System.Uri("", System.UriKind.Relative)
        '
        'txtLog
        '
        Me.txtLog.Location = New System.Drawing.Point(306, 10)
        Me.txtLog.Multiline = True
        Me.txtLog.Name = "txtLog"
        Me.txtLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.txtLog.Size = New System.Drawing.Size(852, 166)
        Me.txtLog.TabIndex = 3
        Me.txtLog.WordWrap = False
        '
        'btnStartStop
        '
        Me.btnStartStop.Font = New System.Drawing.Font("MS UI Gothic", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.btnStartStop.Location = New System.Drawing.Point(12, 12)
        Me.btnStartStop.Name = "btnStartStop"
        Me.btnStartStop.Size = New System.Drawing.Size(131, 45)
        Me.btnStartStop.TabIndex = 1
        Me.btnStartStop.TabStop = False
        Me.btnStartStop.Text = "開始"
        Me.btnStartStop.UseVisualStyleBackColor = True
        '
        'tabSiteInformation
        '
        Me.tabSiteInformation.Controls.Add(Me.TabPage3)
        Me.tabSiteInformation.Controls.Add(Me.TabPage1)
        Me.tabSiteInformation.Controls.Add(Me.TabPage2)
        Me.tabSiteInformation.Location = New System.Drawing.Point(12, 63)
        Me.tabSiteInformation.Name = "tabSiteInformation"
        Me.tabSiteInformation.SelectedIndex = 0
        Me.tabSiteInformation.Size = New System.Drawing.Size(288, 113)
        Me.tabSiteInformation.TabIndex = 6
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.Label1)
        Me.TabPage3.Controls.Add(Me.Label3)
        Me.TabPage3.Controls.Add(Me.Label5)
        Me.TabPage3.Controls.Add(Me.txtTS3SaveDirectory)
        Me.TabPage3.Controls.Add(Me.txtTS3Password)
        Me.TabPage3.Controls.Add(Me.txtTS3UserName)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(280, 87)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "TS3"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(15, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 12)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = "パスワード"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.Color.Red
        Me.Label3.Location = New System.Drawing.Point(19, 21)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 12)
        Me.Label3.TabIndex = 18
        Me.Label3.Text = "ユーザ名"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(24, 63)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(41, 12)
        Me.Label5.TabIndex = 20
        Me.Label5.Text = "保存先"
        '
        'txtTS3SaveDirectory
        '
        Me.txtTS3SaveDirectory.Location = New System.Drawing.Point(69, 59)
        Me.txtTS3SaveDirectory.Name = "txtTS3SaveDirectory"
        Me.txtTS3SaveDirectory.Size = New System.Drawing.Size(204, 19)
        Me.txtTS3SaveDirectory.TabIndex = 15
        Me.txtTS3SaveDirectory.Text = "D:\"
        '
        'txtTS3Password
        '
        Me.txtTS3Password.Location = New System.Drawing.Point(69, 38)
        Me.txtTS3Password.Name = "txtTS3Password"
        Me.txtTS3Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtTS3Password.Size = New System.Drawing.Size(204, 19)
        Me.txtTS3Password.TabIndex = 14
        '
        'txtTS3UserName
        '
        Me.txtTS3UserName.Location = New System.Drawing.Point(69, 17)
        Me.txtTS3UserName.Name = "txtTS3UserName"
        Me.txtTS3UserName.Size = New System.Drawing.Size(204, 19)
        Me.txtTS3UserName.TabIndex = 13
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.Label7)
        Me.TabPage1.Controls.Add(Me.Label8)
        Me.TabPage1.Controls.Add(Me.Label10)
        Me.TabPage1.Controls.Add(Me.txtNo2SaveDirectory)
        Me.TabPage1.Controls.Add(Me.txtNo2Password)
        Me.TabPage1.Controls.Add(Me.txtNo2Username)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(280, 122)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "その2"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.Color.Red
        Me.Label7.Location = New System.Drawing.Point(15, 42)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(52, 12)
        Me.Label7.TabIndex = 9
        Me.Label7.Text = "パスワード"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.Color.Red
        Me.Label8.Location = New System.Drawing.Point(19, 21)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(47, 12)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "ユーザ名"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.ForeColor = System.Drawing.Color.Red
        Me.Label10.Location = New System.Drawing.Point(24, 63)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(41, 12)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "保存先"
        '
        'txtNo2SaveDirectory
        '
        Me.txtNo2SaveDirectory.Location = New System.Drawing.Point(69, 59)
        Me.txtNo2SaveDirectory.Name = "txtNo2SaveDirectory"
        Me.txtNo2SaveDirectory.Size = New System.Drawing.Size(204, 19)
        Me.txtNo2SaveDirectory.TabIndex = 8
        Me.txtNo2SaveDirectory.Text = "D:\"
        '
        'txtNo2Password
        '
        Me.txtNo2Password.Location = New System.Drawing.Point(69, 38)
        Me.txtNo2Password.Name = "txtNo2Password"
        Me.txtNo2Password.Size = New System.Drawing.Size(204, 19)
        Me.txtNo2Password.TabIndex = 7
        '
        'txtNo2Username
        '
        Me.txtNo2Username.Location = New System.Drawing.Point(69, 17)
        Me.txtNo2Username.Name = "txtNo2Username"
        Me.txtNo2Username.Size = New System.Drawing.Size(204, 19)
        Me.txtNo2Username.TabIndex = 6
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.Label11)
        Me.TabPage2.Controls.Add(Me.Label12)
        Me.TabPage2.Controls.Add(Me.Label14)
        Me.TabPage2.Controls.Add(Me.txtNo3SaveDirectory)
        Me.TabPage2.Controls.Add(Me.txtNo3Password)
        Me.TabPage2.Controls.Add(Me.txtNo3Username)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(280, 87)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "その3"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.ForeColor = System.Drawing.Color.Red
        Me.Label11.Location = New System.Drawing.Point(15, 42)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(52, 12)
        Me.Label11.TabIndex = 9
        Me.Label11.Text = "パスワード"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.ForeColor = System.Drawing.Color.Red
        Me.Label12.Location = New System.Drawing.Point(19, 21)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(47, 12)
        Me.Label12.TabIndex = 10
        Me.Label12.Text = "ユーザ名"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.ForeColor = System.Drawing.Color.Red
        Me.Label14.Location = New System.Drawing.Point(24, 63)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(41, 12)
        Me.Label14.TabIndex = 12
        Me.Label14.Text = "保存先"
        '
        'txtNo3SaveDirectory
        '
        Me.txtNo3SaveDirectory.Location = New System.Drawing.Point(69, 59)
        Me.txtNo3SaveDirectory.Name = "txtNo3SaveDirectory"
        Me.txtNo3SaveDirectory.Size = New System.Drawing.Size(204, 19)
        Me.txtNo3SaveDirectory.TabIndex = 8
        Me.txtNo3SaveDirectory.Text = "D:\"
        '
        'txtNo3Password
        '
        Me.txtNo3Password.Location = New System.Drawing.Point(69, 38)
        Me.txtNo3Password.Name = "txtNo3Password"
        Me.txtNo3Password.Size = New System.Drawing.Size(204, 19)
        Me.txtNo3Password.TabIndex = 7
        '
        'txtNo3Username
        '
        Me.txtNo3Username.Location = New System.Drawing.Point(69, 17)
        Me.txtNo3Username.Name = "txtNo3Username"
        Me.txtNo3Username.Size = New System.Drawing.Size(204, 19)
        Me.txtNo3Username.TabIndex = 6
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1170, 685)
        Me.Controls.Add(Me.tabSiteInformation)
        Me.Controls.Add(Me.txtLog)
        Me.Controls.Add(Me.btnStartStop)
        Me.Controls.Add(Me.WebBrowser)
        Me.Name = "MainForm"
        Me.Text = "ダウンローダー"
        Me.tabSiteInformation.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents WebBrowser As WebBrowser
    Friend WithEvents txtLog As TextBox
    Friend WithEvents btnStartStop As Button
    Friend WithEvents tabSiteInformation As TabControl
    Friend WithEvents TabPage1 As TabPage
    Friend WithEvents Label7 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents Label10 As Label
    Friend WithEvents txtNo2SaveDirectory As TextBox
    Friend WithEvents txtNo2Password As TextBox
    Friend WithEvents txtNo2Username As TextBox
    Friend WithEvents TabPage2 As TabPage
    Friend WithEvents Label11 As Label
    Friend WithEvents Label12 As Label
    Friend WithEvents Label14 As Label
    Friend WithEvents txtNo3SaveDirectory As TextBox
    Friend WithEvents txtNo3Password As TextBox
    Friend WithEvents txtNo3Username As TextBox
    Friend WithEvents TabPage3 As TabPage
    Friend WithEvents Label1 As Label
    Friend WithEvents Label3 As Label
    Friend WithEvents Label5 As Label
    Friend WithEvents txtTS3SaveDirectory As TextBox
    Friend WithEvents txtTS3Password As TextBox
    Friend WithEvents txtTS3UserName As TextBox
End Class
