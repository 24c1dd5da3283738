Imports AcadHost
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Gis.Map.ObjectData
Imports dmld

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test drives the loader through its forms the way a user would and then reads the database
''' to check what was drawn. The assembly attribute turns off parallel runs because the tests share
''' the Ui.Messages list, the Application.Idle handlers and the Console.Out redirection.
''' </summary>
Public Class DmldTests

    ''' <summary>
    ''' sample.dm is resolved next to the test binaries, so it must be copied to the output folder.
    ''' Several assertions depend on its exact contents, such as its ten elements and nine attached
    ''' records.
    ''' </summary>
    Private Shared ReadOnly Sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample.dm")

    Private Shared Function NewDrawing() As Database
        ' Every test calls this before it touches forms or commands. The returned Database belongs
        ' to the document Host.Open has just opened, and later loads draw into it.
        Host.Open()
        Host.Load(GetType(DMLoad).Assembly)
        Return Host.Document.Database
    End Function

    Private Shared Function Ents(Of T As Entity)(db As Database, layer As String) As List(Of T)
        ' Matches on the exact layer name. An empty list means nothing of type T landed on that
        ' layer, which is how the untick and option tests check that something is absent.
        Return db.Objects.OfType(Of T).Where(Function(e) e.Layer = layer).ToList()
    End Function

    Private Shared Sub AddLayer(db As Database, name As String)
        ' The layer is committed in its own transaction, so it is already in the layer table
        ' before CdmInfo or the layer dialog reads the drawing.
        Using tr = db.TransactionManager.StartTransaction
            Dim lt = CType(tr.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            Dim rec As New LayerTableRecord With {.Name = name}
            lt.Add(rec)
            tr.AddNewlyCreatedDBObject(rec, True)
            tr.Commit()
        End Using
    End Sub

    ''' <summary>Opens the tree form, picks the file in its file dialog, ticks 全要素 and unticks the named categories.</summary>
    Private Shared Function OpenFile(opt As COptionDm, file As String, ParamArray untick() As String) As frmDmTree
        ' The options object is assigned before Show, so the form works with the test's own
        ' settings.
        Dim f As New frmDmTree With {.fDmOpt = opt}
        f.Show()
        ' The single-file menu opens a file dialog. PickFile answers it by typing the path and
        ' pressing Open, and the tree is read only after that returns.
        Ui.Answering(Sub() f.MnuFileSingle.PerformClick(), Ui.PickFile(file))
        ' Ticking is skipped when the tree has no nodes, so the code never indexes a missing top
        ' node.
        If f.TrView.Nodes.Count > 0 Then
            f.TrView.Nodes(0).Checked = True
            For Each n As TreeNode In f.TrView.Nodes(0).Nodes
                ' Node texts carry a count, such as 道路(1). Splitting at the first "(" gives the
                ' bare category name to compare with the untick list.
                If untick.Contains(n.Text.Split("("c)(0)) Then n.Checked = False
            Next
        End If
        Return f
    End Function

    ''' <summary>Presses 読み込み; returns the command-line output.</summary>
    Private Shared Function Load(f As frmDmTree) As String
        ' The click runs inside Answering, so message boxes such as 読み込み終了 end up in Ui.Messages.
        ' CommandLine returns what the load wrote to the console.
        Return Ui.CommandLine(Sub() Ui.Answering(Sub() f.btn読込.PerformClick()))
    End Function

    Private Shared Function LoadSample(opt As COptionDm, ParamArray untick() As String) As Database
        Dim db = NewDrawing()
        ' The form is disposed after the load, but the entities it drew stay in the returned
        ' database.
        Using f = OpenFile(opt, Sample, untick)
            Load(f)
        End Using
        Return db
    End Function

    <Fact>
    Public Sub DmloadAndItsAliasShowTheTreeOnTheCommandsOptions()
        NewDrawing()
        Dim seen As New List(Of COptionDm)
        ' Both commands are answered by the same handler, which records the tree form's options
        ' object and closes the form.
        Dim take As Action(Of Form) = Sub(d)
                                          seen.Add(CType(d, frmDmTree).fDmOpt)
                                          d.Close()
                                      End Sub
        Ui.Answering(Sub() Host.Execute("DMLOAD"), take)
        ' MapSym is changed between the two runs, so the second command must see this same object
        ' rather than a fresh default one.
        seen(0).MapSym = COptionDm.eMapSymbole.Circle
        Ui.Answering(Sub() Host.Execute("AECCJPDMLD"), take)
        Assert.Same(seen(0), seen(1))
        Assert.Equal(COptionDm.eMapSymbole.Circle, seen(1).MapSym)
    End Sub

    <Fact>
    Public Sub SelectingAFileFillsTheTreeAndEnablesLoading()
        NewDrawing()
        Using f = OpenFile(New COptionDm, Sample)
            Assert.Equal(Sample, f.txFileName.Text)
            Assert.True(f.btn読込.Enabled)
            Dim top = f.TrView.Nodes(0)
            Assert.Equal("全要素(10)", top.Text)
            ' The eight category counts add up to the top node's total: 1+1+1+1+2+1+1+2 = 10.
            Assert.Equal({"図郭(1)", "道路(1)", "道路施設(1)", "建物(1)", "小物体(2)", "水部(1)", "等高線(1)", "注記(2)"},
                         top.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
            Assert.True(top.Nodes.Cast(Of TreeNode).All(Function(n) n.Checked))
        End Using
    End Sub

    <Fact>
    Public Sub LoadDrawsEveryTickedElementOnItsLayer()
        Dim db = LoadSample(New COptionDm)
        ' A full load shows exactly one message box, 読み込み終了.
        Assert.Equal({"読み込み終了"}, Ui.Messages.ToArray())
        Dim frame = Ents(Of Polyline)(db, "frame").Single()
        ' The frame ends on its first vertex, giving five vertices for a 150 by 100 rectangle.
        Assert.Equal({"0,0", "150,0", "150,100", "0,100", "0,0"}, frame.Vertices.Select(Function(v) $"{v.Point.X},{v.Point.Y}").ToArray())
        Dim line = Ents(Of Polyline)(db, "2101").Single()
        Assert.Equal({"20,10", "40,10", "40,30"}, line.Vertices.Select(Function(v) $"{v.Point.X},{v.Point.Y}").ToArray())
        ' 256 means ByLayer.
        Assert.Equal(256, line.ColorIndex)
        ' With default options this matches the optZokuseiMM case in the theory below, 12.345.
        Assert.Equal(12.345, Ents(Of Polyline)(db, "7101").Single().Elevation, 9)
        Assert.Equal(5, Ents(Of Polyline)(db, "3101").Single().NumberOfVertices)
        Dim p3 = Ents(Of Polyline3d)(db, "2201").Single()
        ' With 3D on, the 2201 line becomes a Polyline3d that keeps the Z value of each vertex.
        Assert.Equal({5.0, 5.5, 6.0}, p3.Vertices.Select(Function(v) v.Position.Z).ToArray())
        Dim c = Ents(Of Circle)(db, "4101").Single()
        Assert.Equal("30,70,2.5", $"{c.Center.X},{c.Center.Y},{c.Radius}")
        Dim a = Ents(Of Arc)(db, "5101").Single()
        Assert.Equal("50,80,5", $"{a.Center.X},{a.Center.Y},{a.Radius}")
        ' Start 0 and end π give the upper half circle.
        Assert.Equal(0, a.StartAngle, 9)
        Assert.Equal(Math.PI, a.EndAngle, 9)
        Assert.Equal(90.0, Ents(Of DBPoint)(db, "4105").Single().Position.X, 9)
        Dim t = Ents(Of DBText)(db, "8101").Single()
        Assert.Equal("テスト注記", t.TextString)
        Assert.Equal(Math.PI / 2, t.Rotation, 9)
        Dim tst = CType(db.TextStyleTableId.GetObject(OpenMode.ForRead), TextStyleTable)
        Assert.Equal(tst("DM"), t.TextStyleId)
        Dim tbl = db.Objects.OfType(Of Table).Single()
        ' Nine records are attached, one fewer than the ten elements in the tree.
        Assert.Equal(9, tbl.AttachedRecords.Count)
        ' Reads the first field of the first record in table 0 attached to the road line.
        Assert.Equal("E2", tbl.GetObjectTableRecords(0, line.ObjectId, Autodesk.Gis.Map.Constants.OpenMode.OpenForRead, False)(0)(0).StrValue)
    End Sub

    <Fact>
    Public Sub AnUntickedCategoryIsNotDrawn()
        ' Unticking 道路 and 図郭 removes layers 2101 and frame, while 建物's layer 3101 is still drawn.
        Dim db = LoadSample(New COptionDm, "道路", "図郭")
        Assert.Empty(Ents(Of Polyline)(db, "2101"))
        Assert.Empty(Ents(Of Polyline)(db, "frame"))
        Assert.Single(Ents(Of Polyline)(db, "3101"))
    End Sub

    ''' <summary>Sets the drawing options through frmOption, as the 作図オプション menu shows it.</summary>
    Private Shared Function Options(setUp As Action(Of frmOption)) As COptionDm
        ' The options are set through the dialog itself and applied by btn設定, so the returned
        ' object holds exactly what the dialog wrote back.
        Dim opt As New COptionDm
        Using f As New frmDmTree With {.fDmOpt = opt}
            f.Show()
            Ui.Answering(Sub() f.MenuItem4.PerformClick(),
                         Sub(d)
                             setUp(CType(d, frmOption))
                             CType(d, frmOption).btn設定.PerformClick()
                         End Sub)
        End Using
        Return opt
    End Function

    <Fact>
    Public Sub DrawingOptionsChangeWhatIsDrawn()
        ' 3D off: the 3D line is flat and the attribute gives no elevation; object data off.
        Dim db = LoadSample(Options(Sub(o)
                                        o.Chk3D.Checked = False
                                        o.optODoff.Checked = True
                                    End Sub))
        ' With 3D off, the 2201 line is drawn as a flat Polyline at elevation 0, and 7101 loses
        ' its attribute elevation.
        Assert.Empty(db.Objects.OfType(Of Polyline3d))
        Assert.Equal(0.0, Ents(Of Polyline)(db, "2201").Single().Elevation)
        Assert.Equal(0.0, Ents(Of Polyline)(db, "7101").Single().Elevation)
        ' The table still exists, but no records are attached to any entity.
        Assert.Empty(db.Objects.OfType(Of Table).Single().AttachedRecords)
        ' 標高値: Z from the coordinates only.
        db = LoadSample(Options(Sub(o) o.OptZVal.Checked = True))
        Assert.Single(db.Objects.OfType(Of Polyline3d))
        Assert.Equal(0.0, Ents(Of Polyline)(db, "7101").Single().Elevation)
    End Sub

    ''' <summary>
    ''' The same attribute value gives 12.345 in millimetres, ten times that in centimetres and a
    ''' thousand times in metres.
    ''' </summary>
    <Theory>
    <InlineData("optZokuseiMM", 12.345)>
    <InlineData("optZokuseiCM", 123.45)>
    <InlineData("optZokuseiM", 12345.0)>
    Public Sub TheAttributeUnitScalesTheElevation(button As String, elevation As Double)
        ' Find searches all child controls, so it reaches radio buttons nested in group boxes, and
        ' the first match is used.
        Dim db = LoadSample(Options(Sub(o) CType(o.Controls.Find(button, True)(0), RadioButton).Checked = True))
        Assert.Equal(elevation, Ents(Of Polyline)(db, "7101").Single().Elevation, 9)
    End Sub

    ''' <summary>
    ''' No block named 4105 exists in a new drawing, so MapSym decides what is drawn: nothing, a
    ''' circle, a point, or a text showing the code.
    ''' </summary>
    <Theory>
    <InlineData("opt未挿入", "")>
    <InlineData("opt円", "Circle")>
    <InlineData("opt点", "DBPoint")>
    <InlineData("opt分類番号", "DBText 4105")>
    Public Sub AnUndefinedSymbolIsDrawnAsMapSymSays(button As String, drawn As String)
        Dim db = LoadSample(Options(Sub(o) CType(o.Controls.Find(button, True)(0), RadioButton).Checked = True))
        Dim e = Ents(Of Entity)(db, "4105").SingleOrDefault()
        ' Empty when the layer is empty; otherwise the type name, plus the text string for a
        ' DBText, trimmed so that other types give only their name.
        Assert.Equal(drawn, If(e Is Nothing, "", (e.GetType().Name & " " & If(TryCast(e, DBText)?.TextString, "")).Trim()))
    End Sub

    <Fact>
    Public Sub ADefinedSymbolIsInsertedAsItsBlock()
        Dim db = NewDrawing()
        Using tr = db.TransactionManager.StartTransaction
            Dim bt = CType(tr.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            ' An empty block named 4105, committed before the load, makes the element come in as a
            ' BlockReference instead of the MapSym fallback.
            Dim btr As New BlockTableRecord With {.Name = "4105"}
            bt.Add(btr)
            tr.AddNewlyCreatedDBObject(btr, True)
            tr.Commit()
        End Using
        Using f = OpenFile(New COptionDm, Sample)
            Load(f)
        End Using
        Dim br = Ents(Of BlockReference)(db, "4105").Single()
        Assert.Equal(Math.PI / 4, br.Rotation, 9)
    End Sub

    <Fact>
    Public Sub LayerModesNameTheLayers()
        Dim db = NewDrawing()
        ' Only layer 21 is added. In mode 0, code 2101 maps to it, while 3101 keeps its full code
        ' as the layer name.
        AddLayer(db, "21")
        Dim info As New CdmInfo
        ' CdmInfo is driven directly here, without any forms.
        info.ReadDMfile(Sample)
        info.LayerMode = 2
        ' Mode 2 uses the full code and names the frame layer "frame". Mode 1 uses the category
        ' names.
        Assert.Equal({"2101", "frame"}, {info.figCodeLayName(2101, 0, 0, 0), info.figCodeLayName(CdmInfo.FrameCode, 0, 0, 0)})
        info.LayerMode = 0
        Assert.Equal({"21", "3101"}, {info.figCodeLayName(2101, 0, 0, 0), info.figCodeLayName(3101, 0, 0, 0)})
        info.LayerMode = 1
        Assert.Equal({"道路", "図郭"}, {info.figCodeLayName(2101, 0, 0, 0), info.figCodeLayName(CdmInfo.FrameCode, 0, 0, 0)})
    End Sub

    <Fact>
    Public Sub LayerOptionsNeedAFileThenTheirChoicesReachTheLoad()
        Dim db = NewDrawing()
        AddLayer(db, "道路線")
        Using f = OpenFile(New COptionDm, Sample)
            ' A tree form with no file loaded answers the layer menu only with the message
            ' ファイルがロードされていません.
            Dim none As New frmDmTree With {.fDmOpt = New COptionDm}
            Ui.Answering(Sub() none.MnuOptLay.PerformClick())
            none.Dispose()
            Assert.Equal({"ファイルがロードされていません"}, Ui.Messages.ToArray())
            Dim rows As String() = Nothing
            Dim pstd As Boolean, layers As Integer
            Ui.Answering(Sub() f.MnuOptLay.PerformClick(),
                         Sub(d)
                             Dim lv = CType(d, frmListView)
                             ' Each row is read as the category (column 1) = its layer (column 2).
                             rows = lv.ListView1.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text & "=" & i.SubItems(2).Text).ToArray()
                             pstd = lv.rgpPSTD.Checked
                             Dim road = lv.ListView1.Items.Cast(Of ListViewItem).First(Function(i) i.SubItems(1).Text = "道路")
                             road.Selected = True
                             ' Picks the 道路線 layer that AddLayer created, which is why it appears
                             ' in the list.
                             lv.cmbLayList.SelectedIndex = lv.cmbLayList.Items.IndexOf("道路線")
                             lv.rgpLayerList.Checked = True
                             ' The focus leaves the form and comes back: the edits stay and the layer list is not doubled.
                             Ui.Activate(lv)
                             ' The count is taken after the simulated activation, so a refilled,
                             ' doubled list would show here.
                             layers = lv.cmbLayList.Items.Count
                             lv.Close()
                         End Sub)
            Assert.True(pstd)
            Assert.Equal(2, layers)
            Assert.Contains("道路=道路", rows)
            Assert.Contains("図郭=図郭", rows)
            ' The load runs after the dialog has closed: roads go to 道路線, while 建物 keeps its
            ' category name as its layer.
            Load(f)
        End Using
        Assert.Single(Ents(Of Polyline)(db, "道路線"))
        Assert.Single(Ents(Of Polyline)(db, "建物"))
    End Sub

    <Fact>
    Public Sub FolderOptionKeepsTheChosenExtension()
        NewDrawing()
        Dim opt As New COptionDm
        Using f As New frmDmTree With {.fDmOpt = opt}
            f.Show()
            ' The dialog starts on optDm. Choosing optKih and pressing Button1 writes KihFolder
            ' into the shared options object.
            Ui.Answering(Sub() f.MnuOptFolder.PerformClick(),
                         Sub(d)
                             Dim fo = CType(d, frmFolderOpt)
                             Assert.True(fo.optDm.Checked)
                             fo.optKih.Checked = True
                             fo.Button1.PerformClick()
                         End Sub)
        End Using
        Assert.Equal(COptionDm.eFolderSelct.KihFolder, opt.FolderExt)
    End Sub

    <Fact>
    Public Sub AboutShowsAndCloseEndsTheDialog()
        NewDrawing()
        Dim shown As String = Nothing
        Using f As New frmDmTree With {.fDmOpt = New COptionDm}
            f.Show()
            ' The About dialog is closed with its OK button. Button2 then hides the tree form.
            Ui.Answering(Sub() f.MenuItem3.PerformClick(),
                         Sub(d)
                             shown = d.GetType().Name
                             CType(d, frmAboutDmLoader).btnOK.PerformClick()
                         End Sub)
            f.Button2.PerformClick()
            Assert.False(f.Visible)
        End Using
        Assert.Equal("frmAboutDmLoader", shown)
    End Sub

    <Fact>
    Public Sub TestSetsTheMapCoordinateSystem()
        NewDrawing()
        ' Host.Print dumps the drawing's state, which must name JGD2K-09 as the map coordinate
        ' system.
        Host.Execute("test")
        Dim sw As New StringWriter
        Host.Print(sw)
        Assert.Contains("MapCoordinateSystem=""JGD2K-09""", sw.ToString())
    End Sub

    <Fact>
    Public Sub ABrokenFileIsReportedOnTheCommandLine()
        ' A unique temp name keeps runs from colliding, and the Finally block deletes the file.
        Dim broken = Path.Combine(Path.GetTempPath(), "broken_" & Guid.NewGuid().ToString("N") & ".dm")
        ' Reading and writing as shift_jis keeps the Japanese text intact, so only the edited line
        ' differs from the sample.
        Dim lines = File.ReadAllLines(Sample, Text.Encoding.GetEncoding("shift_jis"))
        ' Replaces the first ten characters of the fourth line with a field containing a letter
        ' and keeps the rest of the line.
        lines(3) = "     1x000" & lines(3).Substring(10)
        File.WriteAllLines(broken, lines, Text.Encoding.GetEncoding("shift_jis"))
        Try
            NewDrawing()
            Using f = OpenFile(New COptionDm, broken)
                ' The tree still counts ten elements, so the damage only surfaces at load time,
                ' and it is reported on the command line rather than in a message box.
                Assert.Equal("全要素(10)", f.TrView.Nodes(0).Text)
                Assert.Contains("LoadSingleFile:error!", Load(f))
                Assert.Empty(Ui.Messages)
            End Using
        Finally
            File.Delete(broken)
        End Try
    End Sub

End Class
