Imports System.IO
Imports AcadHost
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports ClosedXML.Excel
Imports LanreRen
Imports Xunit

''' <summary>The pipeline from a design and a measured surface to the results and their files.</summary>
Public Class PipelineTests
    ''' <summary>10 x 10 m design plane at z = 10; measured 0.03 higher with a 0.2 bump at (5,5); area 2..8 x 2..8.</summary>
    Private Shared Function Drawing(Optional measured As Boolean = True) As Database
        Dim db = NewDrawing()
        Dim design As New TinSurface With {.Name = "設計"}
        Dim survey As New TinSurface With {.Name = "計測"}
        For x As Integer = 0 To 10
            For y As Integer = 0 To 10
                design.Vertices.Add(New TinSurfaceVertex With {.Location = New Point3d(x, y, 10)})
                ' The grid is 11 by 11 vertices. The measured surface sits 0.03 above the design
                ' everywhere except at (5,5), where it is 0.23 above.
                survey.Vertices.Add(New TinSurfaceVertex With {.Location = New Point3d(x, y, If(x = 5 And y = 5, 10.23, 10.03))})
            Next
        Next
        db.AddToDrawing(design)
        ' With measured set to False only the design surface exists. The missing-survey tests rely
        ' on this.
        If measured Then db.AddToDrawing(survey)
        ' The square area runs 2..8 on both axes, so its area is 6 × 6 = 36.
        Dim area As New FeatureLine With {.Name = "エリア1"}
        For Each p In {New Point3d(2, 2, 10), New Point3d(8, 2, 10), New Point3d(8, 8, 10), New Point3d(2, 8, 10)}
            area.Points.Add(New FeatureLinePoint With {.Location = p})
        Next
        db.AddToDrawing(area)

        ' Fresh folders per call keep exported files from earlier tests out of the file checks.
        INITIALFILENAME.ImportFolder = NewFolder() : INITIALFILENAME.ExportFolder = NewFolder()
        INITIALFILENAME.TemplateFolder = Shipped
        INITIALFILENAME.LegendTabalesINIFileName = Path.Combine(Shipped, "凡例.ini")
        INITIALFILENAME.KanrichiINIFileName = Path.Combine(INITIALFILENAME.ImportFolder, "基準.csv")
        ' Two criteria rows in shift_jis with limits of ±50 and ±70. These are read back when
        ' 標高較差の算出 is pressed.
        File.WriteAllLines(INITIALFILENAME.KanrichiINIFileName, {"01-1,河川土工,掘削工,平場,標高較差,±50,±50", "01-2,河川土工,掘削工,法面,標高較差,±70,±70"},
                           Text.Encoding.GetEncoding("shift_jis"))
        Return db
    End Function

    ''' <summary>作成 tab: the crest box ticked, a grid volume surface made (1 m unless another interval is given), 標高較差の算出 pressed.</summary>
    Private Shared Function Export(f As frmSetting, Optional interval As RadioButton = Nothing) As String
        f.TabControl1.SelectedTab = f.TabPage2
        ' Confirming the design area fills dgvDesignArea, so row 0 exists for ticking.
        f.btn_ConfirmationDesignArea.PerformClick()
        f.dgvDesignArea.Rows(0).Cells(0).Value = True
        If interval Is Nothing Then interval = f.RbtnGrid100cm
        interval.Checked = True
        ' Both clicks run inside Output, so the returned text is everything both buttons printed.
        Return Output(Sub()
                          f.btn_GridSurface.PerformClick()
                          f.btn_Export.PerformClick()
                      End Sub)
    End Function

    <Fact>
    Public Sub TheGridVolumeSurfaceGivesTheResultGridAndTheMeshCsv()
        Dim db = Drawing()
        ' CsvOutput must be on, or the per-area mesh CSV checked below is not written.
        INITIALFILENAME.CsvOutput = True
        Using f = OpenForm()
            Dim msg = Export(f)
            ' Both surface text boxes are filled from the surfaces found in the drawing by name.
            Assert.Equal({"設計", "計測"}, {f.txtDesignSurface.Text, f.txtPointXloudSurface.Text})
            Assert.Contains("土量グリッドサーフェスを作成しました。", msg)
            ' Exactly one grid volume surface is made, named after its area feature line.
            Dim grid = ModelSpace(Of GridVolumeSurface)(db).Single()
            Assert.Equal("エリア1", grid.Name)

            ' After the export the form switches to the result tab by itself.
            Assert.Same(f.TabPage3, f.TabControl1.SelectedTab)
            Dim row = f.dgvGridVolSurface.Rows(0).Cells.Cast(Of DataGridViewCell).Select(Function(c) c.Value).ToArray()
            Assert.Equal("エリア1", row(1))
            ' The three cells are rounded to six places, because the surface differences may carry
            ' floating-point residue around 0.03.
            Assert.Equal({0.03, 0.03, 0.03}, {Math.Round(row(2), 6), Math.Round(row(3), 6), Math.Round(row(4), 6)})
            ' 49 = 7 × 7 nodes at 1 m over 2..8, and 36 = the 6 × 6 area. 48 is one less than 49,
            ' matching the single node at (5,5) that differs from the others.
            Assert.Equal({49.0, 36, 48, 48, 0}, {CDbl(row(5)), CDbl(row(6)), CDbl(row(7)), CDbl(row(8)), CDbl(row(9))})

            Dim csv = File.ReadAllLines(Path.Combine(INITIALFILENAME.ExportFolder, "エリア1.csv"))
            ' One line per grid node and no header: 49 lines.
            Assert.Equal(49, csv.Length)
            ' The node at (5,5) carries the bump's difference, which begins with 0.2.
            Assert.Contains(csv, Function(l) l.StartsWith("5,5,0.2"))
        End Using
    End Sub

    <Fact>
    Public Sub EachAreaGetsItsHalfMetreGridVolumeSurfaceAndItsFigures()
        Dim db = Drawing()
        Dim area2 As New FeatureLine With {.Name = "エリア2"}
        For Each p In {New Point3d(0, 0, 10), New Point3d(4, 0, 10), New Point3d(4, 4, 10), New Point3d(0, 4, 10)}
            area2.Points.Add(New FeatureLinePoint With {.Location = p})
        Next
        db.AddToDrawing(area2)
        ' makeGridVolumeSurf is driven directly by surface names, bypassing the form.
        Dim data = New Dekigatakanri().makeGridVolumeSurf("設計", "計測")
        Assert.Equal({"エリア1", "エリア2"}, data.surfData.Select(Function(d) d.SurfName))
        ' At 0.5 m, the 6 m side of エリア1 gives 6/0.5 + 1 = 13 nodes per side, or 169. The 4 m side
        ' of エリア2 gives 9 per side, or 81.
        Assert.Equal({169, 81}, data.surfData.Select(Function(d) d.SurfDataNo))
        ' One grid volume surface per area feature line, in the same order as the data.
        Assert.Equal({"エリア1", "エリア2"}, ModelSpace(Of GridVolumeSurface)(db).Select(Function(g) g.Name))
    End Sub

    <Fact>
    Public Sub TheGridIntervalShownWithBothSurfacesSetsTheNodeCount()
        Drawing()
        Using f = OpenForm()
            f.TabControl1.SelectedTab = f.TabPage2
            ' The interval choice is shown on the make tab once both surfaces exist.
            Assert.True(f.GrpGridInterval.Visible)
            Export(f, f.RbtnGrid50cm)
            ' With the 0.5 m button, the node count for the 6 m square is 13 × 13 = 169.
            Assert.Equal(169.0, CDbl(f.dgvGridVolSurface.Rows(0).Cells(5).Value))
        End Using
    End Sub

    <Fact>
    Public Sub TheHeatMapBandsTheSurfaceAndTheImageIsWritten()
        Dim db = Drawing()
        Using f = OpenForm()
            Export(f)
            Output(Sub()
                       f.btn_Heatmap.PerformClick()
                       f.btn_MakeImage.PerformClick()
                   End Sub)
            Dim grid = ModelSpace(Of GridVolumeSurface)(db).Single()
            Assert.Equal("TALDENO_Dekigata_Style", CType(grid.StyleId.GetObject(OpenMode.ForRead), SurfaceStyle).Name)
            ' Band limits are rounded to six places before comparison, to absorb floating-point
            ' error.
            Dim bands = grid.ElevationAnalysis.Select(Function(b) New With {.Min = Math.Round(b.MinimumElevation, 6), .Max = Math.Round(b.MaximumElevation, 6), b.SchemeColor}).ToList()
            Assert.Equal(10, bands.Count)
            ' The bands run from highest to lowest: band 0 covers 0.05..0.5 and band 1 covers
            ' 0.04..0.05.
            Assert.Equal({0.05, 0.5, 0.04, 0.05}, {bands(0).Min, bands(0).Max, bands(1).Min, bands(1).Max})
            ' The last band is the mirror of the first, -0.5..-0.05.
            Assert.Equal({-0.5, -0.05}, {bands(9).Min, bands(9).Max})
            ' The first and last band colours match the first and tenth colours of the shipped
            ' legend file.
            Assert.Equal({"255,0,0", "128,0,255"}, {bands(0).SchemeColor, bands(9).SchemeColor})
            Assert.True(File.Exists(Path.Combine(INITIALFILENAME.ExportFolder, "ヒートマップ.jpg")))
        End Using
    End Sub

    <Fact>
    Public Sub TheWorkbookAndTheEvaluationCsvAreWritten()
        Drawing()
        Using f = OpenForm()
            Export(f)
            Output(Sub()
                       f.btn_OutputGouhi.PerformClick()
                       f.btn_MakeCSV.PerformClick()
                   End Sub)
            ' The workbook is read back with ClosedXML from the export folder.
            Using wb As New XLWorkbook(Path.Combine(INITIALFILENAME.ExportFolder, "出来形合否判定出力表.xlsx"))
                Dim ws = wb.Worksheet("計算用シート")
                ' Column B holds the drawing's XML name in row 1 and the area name in row 2.
                Assert.Equal({"Drawing1.xml", "エリア1"}, {ws.Cell(1, 2).GetString(), ws.Cell(2, 2).GetString()})
                ' These are the same node counts as the result grid: 49 nodes, 48, 0 and 48.
                Assert.Equal({49.0, 48, 0, 48}, {ws.Cell(9, 2).GetDouble(), ws.Cell(15, 2).GetDouble(), ws.Cell(17, 2).GetDouble(), ws.Cell(19, 2).GetDouble()})
            End Using
            Dim csv = File.ReadAllLines(Path.Combine(INITIALFILENAME.ExportFolder, "出来形評価用データ.csv"))
            Assert.Equal(49, csv.Length)
            ' Unlike the mesh CSV, the evaluation CSV carries the measured elevation at (5,5),
            ' 10.23, rather than the difference.
            Assert.Contains("5,5,10.23", csv)
        End Using
    End Sub

    <Fact>
    Public Sub WithoutTheMeasuredSurfaceNothingIsMade()
        Dim db = Drawing(measured:=False)
        Using f = OpenForm()
            f.TabControl1.SelectedTab = f.TabPage2
            ' Without the 計測 surface the grid button only prints the message.
            Assert.Contains("計測TINサーフェスが作成されていません。", Output(Sub() f.btn_GridSurface.PerformClick()))
            Assert.Empty(ModelSpace(Of GridVolumeSurface)(db))
            f.TabControl1.SelectedTab = f.TabPage3
            ' The CSV button refuses in the same way, and the empty export folder confirms nothing
            ' was written.
            Assert.Contains("計測TINサーフェスが作成されていません。", Output(Sub() f.btn_MakeCSV.PerformClick()))
            Assert.Empty(Directory.GetFiles(INITIALFILENAME.ExportFolder))
        End Using
    End Sub
    <Fact>
    Public Sub TheMakeButtonsQueueTheirHostCommandsAndReadTheSurfacesAndAreasBack()
        Dim db = Drawing(measured:=False)
        ' sent refers to the host's live queue, so Dequeue and Clear act on it directly.
        Dim sent = Host.Document.SentCommands
        Using f = OpenForm()
            f.TabControl1.SelectedTab = f.TabPage2
            f.txtLandXMLFileName.Text = "C:\設計.xml"
            Assert.Contains("設計TINサーフェスを作成しました。", Output(Sub() f.bnt_CreateTinSurface.PerformClick()))
            ' The LandXML import is queued ending with a carriage return.
            Assert.Equal(".-AeccLandXMLIn C:\設計.xml" & vbCr, sent.Dequeue())
            ' The design surface name is read back from the drawing after the import command is
            ' queued.
            Assert.Equal("設計", f.txtDesignSurface.Text)

            Dim survey As New TinSurface With {.Name = "計測"}
            ' The survey is added only after the design step, so the point cloud button can find a
            ' 計測 surface to read back.
            survey.Vertices.AddRange({New Point3d(0, 0, 1), New Point3d(9, 0, 1), New Point3d(0, 9, 1)}.Select(Function(p) New TinSurfaceVertex With {.Location = p}))
            db.AddToDrawing(survey)
            f.txtCloudFile.Text = "C:\点群.rcs"
            Output(Sub() f.btn_CreateChikei.PerformClick())
            ' Five queued strings in this order: the attach command, two spaces each followed by
            ' Enter, a bare Enter, then the surface command ending with a space.
            Assert.Equal({".-POINTCLOUDATTACH C:\点群.rcs", " " & vbCr, " " & vbCr, vbCr, "._AeccSurfaceFromPointCloud "}, sent.ToArray())
            Assert.Equal("計測", f.txtPointXloudSurface.Text)
            sent.Clear()

            f.btn_Make3D.PerformClick()
            f.btn_2DTrans.PerformClick()
            ' Each of the two buttons queues exactly one command ending with a space.
            Assert.Equal({"._3dpoly ", "._AeccConvert3dPolys "}, sent.ToArray())
            Assert.True(f.Panel1.Visible)

            Dim area = ModelSpace(Of FeatureLine)(db).Single()
            Dim echo As String = ""
            ' Every prompt is answered with the area's handle, so the pick selects that feature
            ' line.
            Autodesk.AutoCAD.EditorInput.Editor.Input = Function(prompt) area.Handle.ToString()
            ' The dialog handler runs while frmMakeFLine1 is open modally, so the Select click's
            ' console text is captured inside it.
            OnDialogs(Sub(d)
                          Dim make = CType(d, frmMakeFLine1)
                          make.txtFlineName.Text = "法面A"
                          echo = Output(Sub() make.btnSelect.PerformClick())
                          make.btnClose.PerformClick()
                      End Sub)
            f.btn_DesignArea.PerformClick()
            ' The echo reports the picked feature line's name and its 6 × 6 area.
            Assert.Contains("Feauture Line(Name) : エリア1, (Area) : 36", echo)
            Assert.Equal("法面A", area.Name)
            ' The rename reaches both the entity and the design-area grid.
            Assert.Equal("法面A", f.dgvDesignArea.Rows(0).Cells(1).Value)
        End Using
    End Sub

    <Fact>
    Public Sub TheViewMenusIsolateZoomToTheDesignSurfaceAndSaveTheImage()
        Drawing()
        Dim image As String = Path.Combine(INITIALFILENAME.ExportFolder, "view.png")
        Using f = OpenForm()
            f.選択表示ToolStripMenuItem.PerformClick()
            ' The isolate menu queues its command ending with a carriage return.
            Assert.Equal("ISOLATEOBJECTS" & vbCr, Host.Document.SentCommands.Dequeue())

            f.設計サーフェスzoomToolStripMenuItem.PerformClick()
            Dim view = Host.Document.Editor.GetCurrentView()
            ' The view is centred on the 10 × 10 design surface, at (5,5) with height 10.
            Assert.Equal({5.0, 5, 10}, {view.CenterPoint.X, view.CenterPoint.Y, view.Height})

            ' The save prompt is answered with the path the image should be written to.
            Autodesk.AutoCAD.EditorInput.Editor.Input = Function(prompt) image
            Output(Sub() f.イメージ出力ToolStripMenuItem.PerformClick())
            Assert.Equal(New Size(800, 600), System.Drawing.Image.FromFile(image).Size)
        End Using
    End Sub
End Class
