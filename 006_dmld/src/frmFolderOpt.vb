''' <summary>
''' Form that builds its controls on construction and closes when Button1 is clicked.
''' </summary>
Public Class frmFolderOpt


    Public Sub New()
        InitializeComponent()

    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
