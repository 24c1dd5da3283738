Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports LanreRen.Dekigatakanri

Partial Public Class frmSetting
    Inherits System.Windows.Forms.Form

    Private Sub btn_Make3D_Click(sender As Object, e As EventArgs) Handles btn_Make3D.Click
        acadcls.Send_Make3DPolyline()
    End Sub

    Private Sub btn_ConfirmationDesignArea_Click(sender As Object, e As EventArgs) Handles btn_ConfirmationDesignArea.Click
        ' CheckDesignArea reloads the rows from the drawing before the grid is made visible.
        CheckDesignArea()
        dgvDesignArea.Visible = True
    End Sub

    '設計エリアごとの Grid土量サーフェス名と天端選択（1=天端、2=法面）
    Private Function GetGVSurfaceName() As String(,)
        ' FlineList is refreshed first because GetGridDoryoSurface keeps only surfaces whose names
        ' match an entry in FlineList.
        CheckDesignArea()
        Dim SurfaceList As SURFACELISTINFO = GetGridDoryoSurface()
        If SurfaceList.SurfaceDataNo = 0 Then
            Application.ShowAlertDialog("土量グリッドサーフェスが作成されていません。")
            Return Nothing
        End If
        ' Upper bounds give SurfaceDataNo rows by 2 columns; for example, 3 matching surfaces give
        ' bounds (2, 1). Column 0 holds the name and column 1 holds "1" or "2".
        Dim GVSurfaceName(SurfaceList.SurfaceDataNo - 1, 1) As String
        For i As Integer = 0 To SurfaceList.SurfaceDataNo - 1
            GVSurfaceName(i, 0) = SurfaceList.SurfaceData(i).SurfaceName
            ' Each surface starts as "2" and becomes "1" only when a checked row in dgvDesignArea
            ' has the same name; an empty check cell counts as unchecked through If(..., False).
            GVSurfaceName(i, 1) = "2"
            For Each row As DataGridViewRow In dgvDesignArea.Rows
                If row.Cells(1).Value = GVSurfaceName(i, 0) AndAlso CBool(If(row.Cells(0).Value, False)) Then
                    GVSurfaceName(i, 1) = "1"
                End If
            Next
        Next
        Return GVSurfaceName
    End Function

    Private Sub btn_Export_Click(sender As Object, e As EventArgs) Handles btn_Export.Click
        ' SetKanrichi must run first, because it loads the limit values into DKanri that the later
        ' steps use.
        If SetKanrichi() = False Then Return
        Dim GVSurfaceName(,) As String = GetGVSurfaceName()
        If GVSurfaceName Is Nothing Then Return

        DKanri.OutFileFolderName = INITIALFILENAME.ExportFolder
        DKanri.SetGridInterval(GetGridIntervalFromView())
        GridInterval = GetGridIntervalFromView()
        ' The new result replaces surGridVolSurf; Gx and Gy are the design-surface values that
        ' CheckTinSurface stored.
        surGridVolSurf = DKanri.GetGridVolSurfaceData(GVSurfaceName, Gx, Gy)

        ' Index 3 is the page's original position, as TabPageManager counts it, not its current
        ' position.
        _tabPageManager.ChangeTabPageVisible(3, True)
        TabControl1.SelectedTab = TabPage3
        ShowGridVolSurface()
    End Sub

    Private Sub btn_Heatmap_Click(sender As Object, e As EventArgs) Handles btn_Heatmap.Click
        If SetKanrichi() = False Then Return
        Dim GVSurfaceName(,) As String = GetGVSurfaceName()
        If GVSurfaceName Is Nothing Then Return

        ' ReadLegendTables fills DKanri.ColorIndex before the ranges are built; a failed read only
        ' shows an alert, and the heatmap is still created with the colours already held.
        ReadLegendTables()
        DKanri.CreateElevationRanges2(GVSurfaceName)
        Application.ShowAlertDialog("ヒートマップを作成しました。")
    End Sub

    Private Sub btn_MakeImage_Click(sender As Object, e As EventArgs) Handles btn_MakeImage.Click
        Dim fileName As String = INITIALFILENAME.ExportFolder & "\" & _OutputHeatMap & _OutputHeatMapExtension
        ' The success alert appears only when CreatePreviewImage returns True.
        If DKanri.CreatePreviewImage(fileName) Then
            Application.ShowAlertDialog(fileName & " を出力しました。")
        End If
    End Sub

    Private Sub イメージ出力ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles イメージ出力ToolStripMenuItem.Click
        ACADVBDotNetCls.CreatePreviewImage()
    End Sub

    Private Sub 選択表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 選択表示ToolStripMenuItem.Click
        acadcls.Send_ISOLATEOBJECTS()
    End Sub

    Private Sub 設計サーフェスzoomToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 設計サーフェスzoomToolStripMenuItem.Click
        If txtDesignSurface.Text = "" Then CheckTinSurface()
        Dim SurfaceList As SURFACELISTINFO = DKanri.GetSurfaceData()
        For i As Integer = 0 To SurfaceList.SurfaceDataNo - 1
            With SurfaceList.SurfaceData(i)
                If .SurfaceName = txtDesignSurface.Text Then
                    acadcls.Zoom(New Point3d(.MinX, .MinY, 0), New Point3d(.MaxX, .MaxY, 0), New Point3d, 1.0)
                    Return
                End If
            End With
        Next
        Application.ShowAlertDialog("設計TINサーフェスが作成されていません。")
    End Sub

    Private Sub btn_OutputGouhi_Click(sender As Object, e As EventArgs) Handles btn_OutputGouhi.Click
        ' This check guards the export, which reads surfData(0) without testing the count.
        If surGridVolSurf Is Nothing OrElse surGridVolSurf.surfDataNo = 0 Then
            Application.ShowAlertDialog("標高較差が算出されていません。")
            Return
        End If
        Dim templateName As String = INITIALFILENAME.TemplateFolder & "\" & _OutputGouhi & _OutputGouhiExtension
        Dim fileName As String = INITIALFILENAME.ExportFolder & "\" & _OutputGouhi & _OutputGouhiExtension
        If Not File.Exists(templateName) Then
            Application.ShowAlertDialog("テンプレートファイル(" & templateName & ")がありません。")
            Return
        End If
        ' The export opens fileName, not templateName, so the sheet 計算用シート must exist in the file
        ' that this copy leaves at fileName.
        DKanri.CopyFIle(templateName, fileName)
        Dim xls As New ClosedXMLExcel
        ' The export returns True only after Save, so no alert is shown if the save does not
        ' complete.
        If xls.SdataExportClosedXMLExcel(fileName, "計算用シート", surGridVolSurf, DKanri.GetActiveAcadDocumentName()) Then
            Application.ShowAlertDialog(fileName & " を出力しました。")
        End If
    End Sub

    '出来形評価用データ：設計エリア内の格子点の X,Y と計測サーフェスの標高
    Private Sub btn_MakeCSV_Click(sender As Object, e As EventArgs) Handles btn_MakeCSV.Click
        ' The text is checked again because CheckTinSurface fills the measured name only when the
        ' drawing has a second TIN surface.
        If txtPointXloudSurface.Text = "" Then CheckTinSurface()
        If txtPointXloudSurface.Text = "" Then
            Application.ShowAlertDialog("計測TINサーフェスが作成されていません。")
            Return
        End If
        If SetKanrichi() = False Then Return
        Dim GVSurfaceName(,) As String = GetGVSurfaceName()
        If GVSurfaceName Is Nothing Then Return

        Dim fileName As String = INITIALFILENAME.ExportFolder & "\" & _OutputHyouka & _OutputHyoukaExtension
        DKanri.OutFileFolderName = INITIALFILENAME.ExportFolder
        DKanri.SetGridInterval(GetGridIntervalFromView())
        Dim measuredId As ObjectId = DKanri.GetSurfaceID(0, txtPointXloudSurface.Text)
        ' The progress form is created before the loop, and Finally disposes it even when a step
        ' throws.
        DKanri.frmProgress = New frmProcess()
        Try
            Using trans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                Dim measured As TinSurface = trans.GetObject(measuredId, OpenMode.ForRead)
                ' One pass per grid volume surface row; column 1 chooses limit pair 1 when it is
                ' "1" and limit pair 2 otherwise.
                For Kou As Integer = 0 To UBound(GVSurfaceName, 1)
                    Dim pnts As Point3dCollection
                    If GVSurfaceName(Kou, 1) = "1" Then
                        pnts = DKanri.GetGridVolumeSurfaceElevation(Gx, Gy, GVSurfaceName(Kou, 0), DKanri.KanrichiL1, DKanri.KanrichiU1)
                    Else
                        pnts = DKanri.GetGridVolumeSurfaceElevation(Gx, Gy, GVSurfaceName(Kou, 0), DKanri.KanrichiL2, DKanri.KanrichiU2)
                    End If
                    Dim colPoint As New Point3dCollection
                    For Each p As Point3d In pnts
                        ' Each grid point keeps its X and Y, and its Z is replaced by the measured
                        ' TIN surface's elevation at that point.
                        colPoint.Add(New Point3d(p.X, p.Y, measured.FindElevationAtXY(p.X, p.Y)))
                    Next
                    ' The last argument is True only for the first surface row.
                    ACADVBDotNetCls.WriteTempFile3D(colPoint, fileName, Kou = 0)
                Next
                trans.Commit()
            End Using
        Finally
            DKanri.frmProgress.Dispose()
        End Try
        ' This alert runs after Finally, so an exception in the loop skips it.
        Application.ShowAlertDialog(fileName & " を出力しました。")
    End Sub
End Class
