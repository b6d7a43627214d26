<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lbl作業メッセージ = New System.Windows.Forms.Label()
        Me.cmd実行停止 = New System.Windows.Forms.Button()
        Me.cmd閉じる = New System.Windows.Forms.Button()
        Me.lblゲージ = New System.Windows.Forms.Label()
        Me.cmdソフトを立ち上げる = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(12, 48)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(348, 39)
        Me.ProgressBar1.TabIndex = 0
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.WebBrowser1.Location = New System.Drawing.Point(-1, 152)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.ScriptErrorsSuppressed = True
        Me.WebBrowser1.Size = New System.Drawing.Size(174, 20)
        Me.WebBrowser1.TabIndex = 7
        Me.WebBrowser1.TabStop = False
        Me.WebBrowser1.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(283, 24)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = """アップデート""ボタンを押すと最新版へアップデートできます。" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "本アップデートソ" & _
            "フトは、本体と同一フォルダにおいてください。"
        '
        'lbl作業メッセージ
        '
        Me.lbl作業メッセージ.AutoSize = True
        Me.lbl作業メッセージ.Location = New System.Drawing.Point(41, 90)
        Me.lbl作業メッセージ.Name = "lbl作業メッセージ"
        Me.lbl作業メッセージ.Size = New System.Drawing.Size(17, 12)
        Me.lbl作業メッセージ.TabIndex = 9
        Me.lbl作業メッセージ.Text = "＿"
        '
        'cmd実行停止
        '
        Me.cmd実行停止.Location = New System.Drawing.Point(179, 145)
        Me.cmd実行停止.Name = "cmd実行停止"
        Me.cmd実行停止.Size = New System.Drawing.Size(85, 27)
        Me.cmd実行停止.TabIndex = 10
        Me.cmd実行停止.Text = "アップデート"
        Me.cmd実行停止.UseVisualStyleBackColor = True
        '
        'cmd閉じる
        '
        Me.cmd閉じる.Location = New System.Drawing.Point(270, 145)
        Me.cmd閉じる.Name = "cmd閉じる"
        Me.cmd閉じる.Size = New System.Drawing.Size(85, 27)
        Me.cmd閉じる.TabIndex = 11
        Me.cmd閉じる.Text = "閉じる"
        Me.cmd閉じる.UseVisualStyleBackColor = True
        '
        'lblゲージ
        '
        Me.lblゲージ.AutoSize = True
        Me.lblゲージ.Location = New System.Drawing.Point(10, 90)
        Me.lblゲージ.Name = "lblゲージ"
        Me.lblゲージ.Size = New System.Drawing.Size(29, 12)
        Me.lblゲージ.TabIndex = 12
        Me.lblゲージ.Text = "100%"
        '
        'cmdソフトを立ち上げる
        '
        Me.cmdソフトを立ち上げる.Location = New System.Drawing.Point(180, 112)
        Me.cmdソフトを立ち上げる.Name = "cmdソフトを立ち上げる"
        Me.cmdソフトを立ち上げる.Size = New System.Drawing.Size(175, 27)
        Me.cmdソフトを立ち上げる.TabIndex = 13
        Me.cmdソフトを立ち上げる.Text = "ソフトを立ち上げる"
        Me.cmdソフトを立ち上げる.UseVisualStyleBackColor = True
        Me.cmdソフトを立ち上げる.Visible = False
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(367, 175)
        Me.Controls.Add(Me.cmdソフトを立ち上げる)
        Me.Controls.Add(Me.lblゲージ)
        Me.Controls.Add(Me.cmd閉じる)
        Me.Controls.Add(Me.cmd実行停止)
        Me.Controls.Add(Me.lbl作業メッセージ)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Name = "Form1"
        Me.Text = "RoaUpdate"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lbl作業メッセージ As System.Windows.Forms.Label
    Friend WithEvents cmd実行停止 As System.Windows.Forms.Button
    Friend WithEvents cmd閉じる As System.Windows.Forms.Button
    Friend WithEvents lblゲージ As System.Windows.Forms.Label
    Friend WithEvents cmdソフトを立ち上げる As System.Windows.Forms.Button

End Class
