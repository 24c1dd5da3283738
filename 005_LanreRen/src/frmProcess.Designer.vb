<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProcess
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
        Me.txtSurfaceName = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblGVSFNo = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtKanri50 = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtKanri80 = New System.Windows.Forms.TextBox()
        Me.txtNo = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtSurfaceName
        '
        Me.txtSurfaceName.Location = New System.Drawing.Point(147, 66)
        Me.txtSurfaceName.Name = "txtSurfaceName"
        Me.txtSurfaceName.Size = New System.Drawing.Size(321, 19)
        Me.txtSurfaceName.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(50, 66)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "対象サーフェス"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(74, 112)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(53, 12)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "進行状況"
        '
        'lblGVSFNo
        '
        Me.lblGVSFNo.AutoSize = True
        Me.lblGVSFNo.Location = New System.Drawing.Point(202, 24)
        Me.lblGVSFNo.Name = "lblGVSFNo"
        Me.lblGVSFNo.Size = New System.Drawing.Size(21, 12)
        Me.lblGVSFNo.TabIndex = 4
        Me.lblGVSFNo.Text = "/ 6"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(147, 112)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(504, 26)
        Me.ProgressBar1.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(116, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(19, 12)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "No"
        '
        'txtKanri50
        '
        Me.txtKanri50.Location = New System.Drawing.Point(586, 66)
        Me.txtKanri50.Name = "txtKanri50"
        Me.txtKanri50.Size = New System.Drawing.Size(65, 19)
        Me.txtKanri50.TabIndex = 9
        Me.txtKanri50.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(493, 69)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(59, 12)
        Me.Label5.TabIndex = 10
        Me.Label5.Text = "50%管理値"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(493, 32)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(59, 12)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "80%管理値"
        '
        'txtKanri80
        '
        Me.txtKanri80.Location = New System.Drawing.Point(586, 32)
        Me.txtKanri80.Name = "txtKanri80"
        Me.txtKanri80.Size = New System.Drawing.Size(65, 19)
        Me.txtKanri80.TabIndex = 7
        Me.txtKanri80.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'txtNo
        '
        Me.txtNo.Location = New System.Drawing.Point(147, 21)
        Me.txtNo.Name = "txtNo"
        Me.txtNo.Size = New System.Drawing.Size(49, 19)
        Me.txtNo.TabIndex = 11
        Me.txtNo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'frmProcess
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(693, 165)
        Me.Controls.Add(Me.txtNo)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtKanri50)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtKanri80)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblGVSFNo)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtSurfaceName)
        Me.MinimumSize = New System.Drawing.Size(709, 203)
        Me.Name = "frmProcess"
        Me.Text = "出来形データチェック中"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents txtSurfaceName As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblGVSFNo As System.Windows.Forms.Label
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    Friend WithEvents Label3 As Label
    Friend WithEvents txtKanri50 As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtKanri80 As System.Windows.Forms.TextBox
    Friend WithEvents txtNo As TextBox
End Class
