''' <summary>
''' バージョン情報ダイアログ
''' </summary>
''' <remarks></remarks>
Public Class frmAboutDmLoader
    Public Sub New()
        InitializeComponent()

        ' Double buffering reduces flicker when the form repaints.
        Me.DoubleBuffered = True
        Me.AutoScaleMode = AutoScaleMode.Font

    End Sub


    ''' <summary>
    ''' Closing the form ends the dialog.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        Me.Close()

    End Sub
End Class
