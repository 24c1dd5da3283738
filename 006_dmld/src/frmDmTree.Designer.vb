<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmDmTree
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Private components As System.ComponentModel.IContainer
    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents OpnDlg As System.Windows.Forms.OpenFileDialog
    Friend WithEvents TrView As System.Windows.Forms.TreeView
    Friend WithEvents txFileName As System.Windows.Forms.Label
    Friend WithEvents btn読込 As System.Windows.Forms.Button
    Friend WithEvents CntMnu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents MenuItem1 As System.Windows.Forms.ToolStripMenuItem

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.MainMenu = New System.Windows.Forms.MenuStrip()
        Me.MnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuFileSingle = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuOpt = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItem4 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuOptLay = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItem8 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MnuOptFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItem2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuItem3 = New System.Windows.Forms.ToolStripMenuItem()
        Me.OpnDlg = New System.Windows.Forms.OpenFileDialog()
        Me.TrView = New System.Windows.Forms.TreeView()
        Me.CntMnu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.MenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.txFileName = New System.Windows.Forms.Label()
        Me.btn読込 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.MainMenu.SuspendLayout()
        Me.CntMnu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu
        '
        Me.MainMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuFile, Me.MnuOpt, Me.MenuItem2})
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Size = New System.Drawing.Size(389, 28)
        Me.MainMenu.TabIndex = 1
        '
        'MnuFile
        '
        Me.MnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MnuFileSingle})
        Me.MnuFile.MergeIndex = 0
        Me.MnuFile.Name = "MnuFile"
        Me.MnuFile.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.MnuFile.Size = New System.Drawing.Size(82, 24)
        Me.MnuFile.Text = "ファイル(&F)"
        '
        'MnuFileSingle
        '
        Me.MnuFileSingle.MergeIndex = 0
        Me.MnuFileSingle.Name = "MnuFileSingle"
        Me.MnuFileSingle.Size = New System.Drawing.Size(191, 26)
        Me.MnuFileSingle.Text = "ファイル選択(&S)..."
        '
        'MnuOpt
        '
        Me.MnuOpt.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItem4, Me.MnuOptLay, Me.MenuItem8, Me.MnuOptFolder})
        Me.MnuOpt.MergeIndex = 1
        Me.MnuOpt.Name = "MnuOpt"
        Me.MnuOpt.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.MnuOpt.ShowShortcutKeys = False
        Me.MnuOpt.Size = New System.Drawing.Size(98, 24)
        Me.MnuOpt.Text = "オプション(&O)"
        '
        'MenuItem4
        '
        Me.MenuItem4.MergeIndex = 0
        Me.MenuItem4.Name = "MenuItem4"
        Me.MenuItem4.Size = New System.Drawing.Size(247, 26)
        Me.MenuItem4.Text = "作図オプション(&D)..."
        '
        'MnuOptLay
        '
        Me.MnuOptLay.MergeIndex = 1
        Me.MnuOptLay.Name = "MnuOptLay"
        Me.MnuOptLay.Size = New System.Drawing.Size(247, 26)
        Me.MnuOptLay.Text = "画層オプション(&L)..."
        '
        'MenuItem8
        '
        Me.MenuItem8.MergeIndex = 2
        Me.MenuItem8.Name = "MenuItem8"
        Me.MenuItem8.Size = New System.Drawing.Size(247, 26)
        Me.MenuItem8.Text = "-"
        '
        'MnuOptFolder
        '
        Me.MnuOptFolder.MergeIndex = 3
        Me.MnuOptFolder.Name = "MnuOptFolder"
        Me.MnuOptFolder.Size = New System.Drawing.Size(247, 26)
        Me.MnuOptFolder.Text = "拡張子選択オプション(&F)..."
        '
        'MenuItem2
        '
        Me.MenuItem2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItem3})
        Me.MenuItem2.MergeIndex = 2
        Me.MenuItem2.Name = "MenuItem2"
        Me.MenuItem2.Size = New System.Drawing.Size(67, 24)
        Me.MenuItem2.Text = "情報(&I)"
        '
        'MenuItem3
        '
        Me.MenuItem3.MergeIndex = 0
        Me.MenuItem3.Name = "MenuItem3"
        Me.MenuItem3.Size = New System.Drawing.Size(195, 26)
        Me.MenuItem3.Text = "バージョン情報(&V)"
        '
        'TrView
        '
        Me.TrView.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TrView.HideSelection = False
        Me.TrView.Location = New System.Drawing.Point(0, 27)
        Me.TrView.Name = "TrView"
        Me.TrView.Size = New System.Drawing.Size(347, 650)
        Me.TrView.TabIndex = 1
        '
        'CntMnu
        '
        Me.CntMnu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.CntMnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuItem1})
        Me.CntMnu.Name = "CntMnu"
        Me.CntMnu.Size = New System.Drawing.Size(118, 28)
        '
        'MenuItem1
        '
        Me.MenuItem1.MergeIndex = 0
        Me.MenuItem1.Name = "MenuItem1"
        Me.MenuItem1.Size = New System.Drawing.Size(117, 24)
        Me.MenuItem1.Text = "情報..."
        '
        'txFileName
        '
        Me.txFileName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txFileName.Location = New System.Drawing.Point(0, 0)
        Me.txFileName.Name = "txFileName"
        Me.txFileName.Size = New System.Drawing.Size(347, 27)
        Me.txFileName.TabIndex = 2
        Me.txFileName.Text = "Label1"
        '
        'btn読込
        '
        Me.btn読込.Enabled = False
        Me.btn読込.Location = New System.Drawing.Point(0, 677)
        Me.btn読込.Name = "btn読込"
        Me.btn読込.Size = New System.Drawing.Size(280, 40)
        Me.btn読込.TabIndex = 4
        Me.btn読込.Text = "読み込み"
        Me.ToolTip1.SetToolTip(Me.btn読込, "DMの読み込みを実行します")
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(280, 677)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(67, 40)
        Me.Button2.TabIndex = 7
        Me.Button2.Text = "閉じる"
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(347, 0)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(347, 27)
        Me.ProgressBar.TabIndex = 8
        '
        'frmDmTree
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 20)
        Me.ClientSize = New System.Drawing.Size(389, 743)
        Me.Controls.Add(Me.MainMenu)
        Me.Controls.Add(Me.ProgressBar)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.btn読込)
        Me.Controls.Add(Me.txFileName)
        Me.Controls.Add(Me.TrView)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDmTree"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "DMファイル読み込み"
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.CntMnu.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MainMenu As System.Windows.Forms.MenuStrip
    Friend WithEvents MnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuOpt As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuFileSingle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MnuOptLay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItem4 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents MnuOptFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuItem8 As System.Windows.Forms.ToolStripMenuItem

End Class
