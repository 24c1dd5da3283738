Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices

''' <summary>
''' 設計エリアの作成：名称を入力し、対応する計画線を選択して名前を付ける
''' </summary>
Public Class frmMakeFLine1
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtFlineName As New TextBox With {.Location = New Point(130, 12), .Width = 200}
    Friend WithEvents btnSelect As New Button With {.Text = "計画線を選択", .Location = New Point(340, 10), .Width = 120}
    Friend WithEvents lstFline As New ListBox With {.Location = New Point(12, 44), .Size = New Size(448, 120)}
    Friend WithEvents btnClose As New Button With {.Text = "閉じる", .Location = New Point(360, 172), .Width = 100}

    Public Sub New()
        Text = "設計エリアの作成"
        ClientSize = New Size(472, 206)
        Controls.Add(New Label With {.Text = "設計エリア名", .Location = New Point(12, 15), .AutoSize = True})
        Controls.AddRange(New Control() {txtFlineName, btnSelect, lstFline, btnClose})
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As EventArgs) Handles btnSelect.Click
        ' An empty name stops the click before anything in the drawing is touched.
        If txtFlineName.Text = "" Then
            Application.ShowAlertDialog("設計エリア名を入力してください。")
            Return
        End If
        Dim DKanri As New Dekigatakanri()
        Dim ftLine As FeatureLine = DKanri.SelectFlineNameCommand(txtFlineName.Text)
        ' A Nothing result ends the click, leaving the typed name in the box and the list
        ' unchanged.
        If ftLine Is Nothing Then Return

        Using trans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            ' The chosen line is reopened by its ObjectId for write inside this transaction, and
            ' the new name is kept only when Commit runs.
            Dim fl As FeatureLine = trans.GetObject(ftLine.ObjectId, OpenMode.ForWrite)
            ' The name is not compared with existing names, so two lines can share one;
            ' GetFeautureLineArea then uses the first of them.
            fl.Name = txtFlineName.Text
            trans.Commit()
        End Using
        ' The list shows only names assigned while this dialog is open, not the lines already in
        ' the drawing.
        lstFline.Items.Add(txtFlineName.Text)
        txtFlineName.Text = ""
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub
End Class
