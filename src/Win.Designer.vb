<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Win
	Inherits System.Windows.Forms.Form

	'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	'Windows フォーム デザイナで必要です。
	Private components As System.ComponentModel.IContainer
	Public WithEvents _mnuFile_1 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuFile_2 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuFile_3 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuFile_4 As System.Windows.Forms.ToolStripSeparator
	Public WithEvents _mnuFile_5 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuL1_0 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuSettei_0 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuSettei_1 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuSettei_2 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuL1_1 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuHelp_0 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents _mnuHelp_1 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuL1_2 As System.Windows.Forms.ToolStripMenuItem
	Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
	Public WithEvents Picture1 As System.Windows.Forms.PictureBox
	'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
	'Windows フォーム デザイナを使用して変更できます。  
	'コード エディタを使用して変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Win))
        Me.MainMenu1 = New System.Windows.Forms.MenuStrip
        Me._mnuL1_0 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuFile_1 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuFile_2 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuFile_3 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuFile_4 = New System.Windows.Forms.ToolStripSeparator
        Me._mnuFile_5 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuL1_1 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuSettei_0 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuSettei_1 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuSettei_2 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuL1_2 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuHelp_0 = New System.Windows.Forms.ToolStripMenuItem
        Me._mnuHelp_1 = New System.Windows.Forms.ToolStripMenuItem
        Me.Picture1 = New System.Windows.Forms.PictureBox
        Me.MainMenu1.SuspendLayout()
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuL1_0, Me._mnuL1_1, Me._mnuL1_2})
        Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu1.Name = "MainMenu1"
        Me.MainMenu1.Size = New System.Drawing.Size(260, 24)
        Me.MainMenu1.TabIndex = 8
        '
        '_mnuL1_0
        '
        Me._mnuL1_0.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuFile_1, Me._mnuFile_2, Me._mnuFile_3, Me._mnuFile_4, Me._mnuFile_5})
        Me._mnuL1_0.Name = "_mnuL1_0"
        Me._mnuL1_0.Size = New System.Drawing.Size(66, 20)
        Me._mnuL1_0.Text = "ファイル(&F)"
        '
        '_mnuFile_1
        '
        Me._mnuFile_1.Name = "_mnuFile_1"
        Me._mnuFile_1.ShortcutKeys = System.Windows.Forms.Keys.F3
        Me._mnuFile_1.Size = New System.Drawing.Size(169, 22)
        Me._mnuFile_1.Text = "一時停止(&P)"
        '
        '_mnuFile_2
        '
        Me._mnuFile_2.Name = "_mnuFile_2"
        Me._mnuFile_2.ShortcutKeys = System.Windows.Forms.Keys.F4
        Me._mnuFile_2.Size = New System.Drawing.Size(169, 22)
        Me._mnuFile_2.Text = "タイトルへ戻る(&T)"
        '
        '_mnuFile_3
        '
        Me._mnuFile_3.Name = "_mnuFile_3"
        Me._mnuFile_3.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me._mnuFile_3.Size = New System.Drawing.Size(169, 22)
        Me._mnuFile_3.Text = "自爆(&J)"
        '
        '_mnuFile_4
        '
        Me._mnuFile_4.Name = "_mnuFile_4"
        Me._mnuFile_4.Size = New System.Drawing.Size(166, 6)
        '
        '_mnuFile_5
        '
        Me._mnuFile_5.Name = "_mnuFile_5"
        Me._mnuFile_5.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me._mnuFile_5.Size = New System.Drawing.Size(169, 22)
        Me._mnuFile_5.Text = "終了(&Q)"
        '
        '_mnuL1_1
        '
        Me._mnuL1_1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuSettei_0, Me._mnuSettei_1, Me._mnuSettei_2})
        Me._mnuL1_1.Name = "_mnuL1_1"
        Me._mnuL1_1.Size = New System.Drawing.Size(56, 20)
        Me._mnuL1_1.Text = "設定(&P)"
        '
        '_mnuSettei_0
        '
        Me._mnuSettei_0.Name = "_mnuSettei_0"
        Me._mnuSettei_0.Size = New System.Drawing.Size(202, 22)
        Me._mnuSettei_0.Text = "2倍拡大モード"
        '
        '_mnuSettei_1
        '
        Me._mnuSettei_1.Name = "_mnuSettei_1"
        Me._mnuSettei_1.ShortcutKeys = System.Windows.Forms.Keys.F7
        Me._mnuSettei_1.Size = New System.Drawing.Size(202, 22)
        Me._mnuSettei_1.Text = "ウェイトの設定(&W)"
        '
        '_mnuSettei_2
        '
        Me._mnuSettei_2.Name = "_mnuSettei_2"
        Me._mnuSettei_2.ShortcutKeys = System.Windows.Forms.Keys.F8
        Me._mnuSettei_2.Size = New System.Drawing.Size(202, 22)
        Me._mnuSettei_2.Text = "ジョイスティックの使用(&J)"
        '
        '_mnuL1_2
        '
        Me._mnuL1_2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me._mnuHelp_0, Me._mnuHelp_1})
        Me._mnuL1_2.Name = "_mnuL1_2"
        Me._mnuL1_2.Size = New System.Drawing.Size(62, 20)
        Me._mnuL1_2.Text = "ヘルプ(&H)"
        '
        '_mnuHelp_0
        '
        Me._mnuHelp_0.Name = "_mnuHelp_0"
        Me._mnuHelp_0.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me._mnuHelp_0.Size = New System.Drawing.Size(193, 22)
        Me._mnuHelp_0.Text = "ヘルプ(&H)"
        '
        '_mnuHelp_1
        '
        Me._mnuHelp_1.Name = "_mnuHelp_1"
        Me._mnuHelp_1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me._mnuHelp_1.Size = New System.Drawing.Size(193, 22)
        Me._mnuHelp_1.Text = "バージョン情報(&A)"
        '
        'Picture1
        '
        Me.Picture1.BackColor = System.Drawing.SystemColors.Control
        Me.Picture1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Picture1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Picture1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Picture1.Location = New System.Drawing.Point(0, 24)
        Me.Picture1.Name = "Picture1"
        Me.Picture1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Picture1.Size = New System.Drawing.Size(260, 187)
        Me.Picture1.TabIndex = 0
        Me.Picture1.TabStop = False
        '
        'Win
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(260, 211)
        Me.Controls.Add(Me.Picture1)
        Me.Controls.Add(Me.MainMenu1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(222, 254)
        Me.MaximizeBox = False
        Me.Name = "Win"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Micro War v1.1d"
        Me.MainMenu1.ResumeLayout(False)
        Me.MainMenu1.PerformLayout()
        CType(Me.Picture1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
