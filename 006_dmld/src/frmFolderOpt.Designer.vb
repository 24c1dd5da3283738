<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmFolderOpt
    Inherits System.Windows.Forms.Form

    'Form は Dispose をオーバーライドしてコンポーネントの一覧をクリーンアップします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Button1 As Button
    Friend WithEvents optAll As RadioButton
    Friend WithEvents optKih As RadioButton
    Friend WithEvents optSin As RadioButton
    Friend WithEvents optDmf As RadioButton
    Friend WithEvents optDm As RadioButton
    Friend WithEvents grpOpt As GroupBox

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpOpt = New System.Windows.Forms.GroupBox()
        Me.optAll = New System.Windows.Forms.RadioButton()
        Me.optKih = New System.Windows.Forms.RadioButton()
        Me.optSin = New System.Windows.Forms.RadioButton()
        Me.optDmf = New System.Windows.Forms.RadioButton()
        Me.optDm = New System.Windows.Forms.RadioButton()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.grpOpt.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpOpt
        '
        Me.grpOpt.Controls.Add(Me.optAll)
        Me.grpOpt.Controls.Add(Me.optKih)
        Me.grpOpt.Controls.Add(Me.optSin)
        Me.grpOpt.Controls.Add(Me.optDmf)
        Me.grpOpt.Controls.Add(Me.optDm)
        Me.grpOpt.Location = New System.Drawing.Point(8, 8)
        Me.grpOpt.Name = "grpOpt"
        Me.grpOpt.Size = New System.Drawing.Size(112, 160)
        Me.grpOpt.TabIndex = 0
        Me.grpOpt.TabStop = False
        Me.grpOpt.Text = "選択フォーマット"
        '
        'optAll
        '
        Me.optAll.Location = New System.Drawing.Point(16, 128)
        Me.optAll.Name = "optAll"
        Me.optAll.Size = New System.Drawing.Size(56, 16)
        Me.optAll.TabIndex = 4
        Me.optAll.Text = "全て"
        '
        'optKih
        '
        Me.optKih.Location = New System.Drawing.Point(16, 102)
        Me.optKih.Name = "optKih"
        Me.optKih.Size = New System.Drawing.Size(56, 16)
        Me.optKih.TabIndex = 3
        Me.optKih.Text = "*.kih"
        '
        'optSin
        '
        Me.optSin.Location = New System.Drawing.Point(16, 76)
        Me.optSin.Name = "optSin"
        Me.optSin.Size = New System.Drawing.Size(56, 16)
        Me.optSin.TabIndex = 2
        Me.optSin.Text = "*.sin"
        '
        'optDmf
        '
        Me.optDmf.Location = New System.Drawing.Point(16, 50)
        Me.optDmf.Name = "optDmf"
        Me.optDmf.Size = New System.Drawing.Size(56, 16)
        Me.optDmf.TabIndex = 1
        Me.optDmf.Text = "*.dmf"
        '
        'optDm
        '
        Me.optDm.Location = New System.Drawing.Point(16, 24)
        Me.optDm.Name = "optDm"
        Me.optDm.Size = New System.Drawing.Size(56, 16)
        Me.optDm.TabIndex = 0
        Me.optDm.Text = "*.dm"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(8, 176)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(112, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "設定"
        '
        'frmFolderOpt
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 12)
        Me.ClientSize = New System.Drawing.Size(130, 208)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.grpOpt)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmFolderOpt"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "拡張子選択オプション"
        Me.grpOpt.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
