Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.Gis.Map
Imports Autodesk.Gis.Map.ObjectData
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports MapDataType = Autodesk.Gis.Map.Constants.DataType

''' <summary>
''' DM読み込みの作図ヘルパー（コマンドライン、座標系、文字スタイル、オブジェクトデータ、要素の作図）
''' </summary>
Public Module dmldCommon

    ''' <summary>注記に使う文字スタイル名</summary>
    Public Const DmTextStyleName As String = "DM"
    ''' <summary>要素に付けるオブジェクトデータテーブル名</summary>
    Public Const DmODTableName As String = "DM"
    ''' <summary>未定義の地図記号を円で描くときの半径</summary>
    Public Const SymbolRadius As Double = 0.5
    ''' <summary>分類番号や注記を描くときの字高</summary>
    Public Const DmTextHeight As Double = 1.0

    ''' <summary>
    ''' Turns ElemRec data into AutoCAD entities in the active drawing: it creates layers, the DM
    ''' text style and the DM object data table on demand, and appends lines, circles, arcs, symbols
    ''' and text. Every drawing routine ends in AddEntity, which commits each entity in its own
    ''' transaction and then attaches an object data record when asked. odTable is the shared state
    ''' behind that step. InitODTable must run before drawing for records to be attached, and
    ''' ClsODTable turns attachment off again. CdmlUtil supplies the lenient integer parse used when
    ''' reading fields.
    ''' </summary>
    Private odTable As Table = Nothing

    ''' <summary>
    ''' Editor of whichever document is active at the time of the call.
    ''' </summary>
    Public ReadOnly Property AcadEditor() As Editor
        Get
            Return AcadApp.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property

    ''' <summary>図面の地図座標系をコードで設定する</summary>
    Public Sub SetMapSRS(ByVal srsCode As String)
        ' Sets the projection of the active map project, which applies to the current drawing.
        HostMapApplicationServices.Application.ActiveProject.Projection = srsCode
    End Sub

    ''' <summary>注記用の文字スタイルが無ければ作る</summary>
    Public Function CheckTextStyle() As ObjectId
        ' Returns the DM style's id, creating it with its font file on first use; called once for
        ' every annotation drawn.
        Dim db As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim tst As TextStyleTable = CType(tr.GetObject(db.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
            Dim id As ObjectId
            If tst.Has(DmTextStyleName) Then
                id = tst(DmTextStyleName)
            Else
                ' The table is opened for write only when a record has to be added.
                tst.UpgradeOpen()
                Dim rec As New TextStyleTableRecord
                rec.Name = DmTextStyleName
                rec.FileName = "msgothic.ttc"
                id = tst.Add(rec)
                tr.AddNewlyCreatedDBObject(rec, True)
            End If
            ' Committed in both branches so a new style is kept; for an existing one the commit
            ' only ends the read.
            tr.Commit()
            Return id
        End Using
    End Function

    ''' <summary>DM要素のオブジェクトデータテーブルが無ければ定義し、作図中はそれを使う</summary>
    Public Sub InitODTable()
        ' An existing table named DM is reused as is, whatever its columns; only a missing one is
        ' defined here.
        Dim prj = HostMapApplicationServices.Application.ActiveProject
        Dim tbls As Tables = prj.ODTables
        If Not tbls.IsTableDefined(DmODTableName) Then
            Dim defs As FieldDefinitions = prj.MapUtility.NewODFieldDefinitions()
            ' Column indexes 0–5 must match the order in which AttachOD assigns rec(0)–rec(5).
            defs.AddColumn(FieldDefinition.Create("RecType", "レコードタイプ", MapDataType.Character), 0)
            defs.AddColumn(FieldDefinition.Create("LayCode", "レイヤコード", MapDataType.Integer), 1)
            defs.AddColumn(FieldDefinition.Create("ObjCode", "分類コード", MapDataType.Integer), 2)
            defs.AddColumn(FieldDefinition.Create("FigTyp", "図形区分", MapDataType.Integer), 3)
            defs.AddColumn(FieldDefinition.Create("DivType", "間断区分", MapDataType.Integer), 4)
            defs.AddColumn(FieldDefinition.Create("Elevation", "標高", MapDataType.Real), 5)
            tbls.Add(DmODTableName, defs, "DM要素", True)
        End If
        ' Kept for the whole drawing run so AttachOD does not look the table up for every entity.
        odTable = tbls(DmODTableName)
    End Sub

    Public Sub ClsODTable()
        odTable = Nothing
    End Sub

    Private Sub AttachOD(ByVal id As ObjectId, ByVal Sta As CdmInfo.ElemRec)
        ' Without InitODTable, or after ClsODTable, elements are drawn without records and no
        ' error is raised.
        If odTable Is Nothing Then Return
        Using rec As Record = Record.Create()
            odTable.InitRecord(rec)
            rec(0).Assign(Sta.RecType)
            rec(1).Assign(Sta.LayCode)
            rec(2).Assign(Sta.ObjCode)
            rec(3).Assign(Sta.FigTyp)
            rec(4).Assign(Sta.DivType)
            rec(5).Assign(Sta.ContElv)
            ' Links the record to the entity's id, which exists only after AddEntity has committed
            ' the entity.
            odTable.AddRecord(rec, id)
        End Using
    End Sub

    ''' <summary>画層が無ければ作る</summary>
    Private Sub MakeLayer(ByVal tr As Transaction, ByVal db As Database, ByVal layName As String)
        ' A new layer gets default properties; an existing layer is left unchanged.
        Dim lt As LayerTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
        If Not lt.Has(layName) Then
            lt.UpgradeOpen()
            Dim ltr As New LayerTableRecord
            ltr.Name = layName
            lt.Add(ltr)
            tr.AddNewlyCreatedDBObject(ltr, True)
        End If
    End Sub

    ''' <summary>図形を画層・色を付けて現在の空間に追加し、必要ならオブジェクトデータを付ける</summary>
    Private Function AddEntity(ByVal ent As Entity, ByVal layName As String, ByVal colorIdx As Integer,
                               ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean) As ObjectId
        ' One transaction per entity: the layer is created first, so it exists when the entity is
        ' appended, and the object data is added only after commit.
        Dim db As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
        Dim id As ObjectId
        Using tr As Transaction = db.TransactionManager.StartTransaction
            MakeLayer(tr, db, layName)
            ent.Layer = layName
            ent.ColorIndex = colorIdx
            ' CurrentSpaceId appends to model space or paper space, whichever is current.
            Dim btr As BlockTableRecord = CType(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
            id = btr.AppendEntity(ent)
            tr.AddNewlyCreatedDBObject(ent, True)
            tr.Commit()
        End Using
        If withOD Then AttachOD(id, Sta)
        Return id
    End Function

    ''' <summary>Point3d はそのまま, Point2d は標高 elevation を Z にする</summary>
    Private Function To3d(ByVal pt As Object, ByVal elevation As Double) As Point3d
        ' A Point3d keeps its own Z, so elevation applies only to 2D points.
        If TypeOf pt Is Point3d Then Return CType(pt, Point3d)
        Dim p2 As Point2d = CType(pt, Point2d)
        Return New Point3d(p2.X, p2.Y, elevation)
    End Function

    ''' <summary>2次元の点列を標高付きのポリラインで描く</summary>
    Public Function Lwply2DPoints(ByVal pts As Collection, ByVal elevation As Double, ByVal layName As String,
                                  ByVal colorIdx As Integer, ByVal bClose As Boolean,
                                  ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean) As ObjectId
        Dim pl As New Polyline
        Dim i As Integer = 0
        ' Every item must be a Point2d; 3D figData goes to drw3dply instead.
        For Each p As Point2d In pts
            ' Vertices are appended in order with zero bulge and width, giving straight segments.
            pl.AddVertexAt(i, p, 0, 0, 0)
            i += 1
        Next
        ' A single Z for the whole polyline, e.g. ContElv from the attribute elevation.
        pl.Elevation = elevation
        pl.Closed = bClose
        Return AddEntity(pl, layName, colorIdx, Sta, withOD)
    End Function

    ''' <summary>3次元の点列を3Dポリラインで描く</summary>
    Public Function drw3dply(ByVal pts As Collection, ByVal layName As String, ByVal colorIdx As Integer,
                             ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean) As ObjectId
        Dim col As New Point3dCollection
        ' Every item must be a Point3d.
        For Each p As Point3d In pts
            col.Add(p)
        Next
        ' Always drawn open; a closed shape such as the frame closes by repeating its first point.
        Dim pl As New Polyline3d(Poly3dType.SimplePoly, col, False)
        Return AddEntity(pl, layName, colorIdx, Sta, withOD)
    End Function

    ''' <summary>円 (figData(1) 中心, Sta.Radius 半径)</summary>
    Public Function drwCircle(ByVal figData As Collection, ByVal layName As String, ByVal colorIdx As Integer,
                              ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean) As ObjectId
        ' figData is a 1-based Collection, so item 1 is the centre.
        Dim c As New Circle(To3d(figData(1), Sta.ContElv), Vector3d.ZAxis, Sta.Radius)
        Return AddEntity(c, layName, colorIdx, Sta, withOD)
    End Function

    ''' <summary>円弧 (figData の始点・中間点・終点を通る)</summary>
    Public Function drwArc(ByVal figData As Collection, ByVal layName As String, ByVal colorIdx As Integer,
                           ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean) As ObjectId
        Dim p1 As Point3d = To3d(figData(1), Sta.ContElv)
        Dim p2 As Point3d = To3d(figData(2), Sta.ContElv)
        Dim p3 As Point3d = To3d(figData(3), Sta.ContElv)
        ' 3点を通る円の中心
        Dim bx As Double = p2.X - p1.X, by As Double = p2.Y - p1.Y
        Dim cx As Double = p3.X - p1.X, cy As Double = p3.Y - p1.Y
        Dim d As Double = 2 * (bx * cy - by * cx)
        Dim ux As Double = (cy * (bx * bx + by * by) - by * (cx * cx + cy * cy)) / d
        Dim uy As Double = (bx * (cx * cx + cy * cy) - cx * (bx * bx + by * by)) / d
        ' The arc lies at p1's Z; the Z values of the other two points are ignored.
        Dim ctr As New Point3d(p1.X + ux, p1.Y + uy, p1.Z)
        ' In the example a1 = π and a3 = 0.
        Dim a1 As Double = Math.Atan2(p1.Y - ctr.Y, p1.X - ctr.X)
        Dim a3 As Double = Math.Atan2(p3.Y - ctr.Y, p3.X - ctr.X)
        ' 円弧は反時計回り: 中間点が時計回り側 (d < 0) なら終点から始点へ
        If d < 0 Then
            Dim t As Double = a1 : a1 = a3 : a3 = t
        End If
        Dim a As New Arc(ctr, Math.Sqrt(ux * ux + uy * uy), a1, a3)
        Return AddEntity(a, layName, colorIdx, Sta, withOD)
    End Function

    ''' <summary>
    ''' 点記号: レイヤコード (4桁) 名のブロックが定義されていれば挿入し、無ければ mapSym (COptionDm.eMapSymbole) に従う
    ''' </summary>
    Public Sub dmSymbol(ByVal figData As Collection, ByVal LayCode As Integer, ByVal ObjCode As Integer,
                        ByVal layName As String, ByVal colorIdx As Integer, ByVal mapSym As Integer,
                        ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean, ByVal LayerMode As Integer)
        ' Block names are the four-digit layer code, e.g. 705 looks for block 0705.
        Dim pt As Point3d = To3d(figData(1), Sta.ContElv)
        Dim db As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
        Dim blkName As String = Format(LayCode, "0000")
        Dim blkId As ObjectId = ObjectId.Null
        Using tr As Transaction = db.TransactionManager.StartTransaction
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            If bt.Has(blkName) Then blkId = bt(blkName)
            ' The transaction only reads the block table; the reference is added later in
            ' AddEntity's own transaction.
            tr.Commit()
        End Using
        If Not blkId.IsNull Then
            Dim br As New BlockReference(pt, blkId)
            ' Sta.Angle is in radians, taken from the record's tenths of a degree.
            br.Rotation = Sta.Angle
            AddEntity(br, layName, colorIdx, Sta, withOD)
            Return
        End If
        ' A mapSym value other than these three draws nothing for this element.
        Select Case CType(mapSym, COptionDm.eMapSymbole)
            Case COptionDm.eMapSymbole.Circle
                AddEntity(New Circle(pt, Vector3d.ZAxis, SymbolRadius), layName, colorIdx, Sta, withOD)
            Case COptionDm.eMapSymbole.Point
                AddEntity(New DBPoint(pt), layName, colorIdx, Sta, withOD)
            Case COptionDm.eMapSymbole.NoSymbol
                Dim txt As New DBText
                txt.Position = pt
                txt.Height = DmTextHeight
                txt.Rotation = Sta.Angle
                ' Without a symbol, the four-digit code itself is written as the marker text.
                txt.TextString = blkName
                AddEntity(txt, layName, colorIdx, Sta, withOD)
        End Select
    End Sub

    ''' <summary>注記 (figData(1) 位置, Sta.Text, Sta.Angle) を文字スタイル DM で描く</summary>
    Public Sub dmDrwDescript(ByVal figData As Collection, ByVal LayCode As Integer, ByVal ObjCode As Integer,
                             ByVal layName As String, ByVal colorIdx As Integer, ByVal version As String,
                             ByVal Sta As CdmInfo.ElemRec, ByVal withOD As Boolean)
        Dim txt As New DBText
        ' The text is placed at the annotation position and lies at ContElv when the position is
        ' 2D.
        txt.Position = To3d(figData(1), Sta.ContElv)
        txt.Height = DmTextHeight
        txt.Rotation = Sta.Angle
        txt.TextString = Sta.Text
        ' Ensures the DM style exists and uses it, so text from every element shares one style.
        txt.TextStyleId = CheckTextStyle()
        AddEntity(txt, layName, colorIdx, Sta, withOD)
    End Sub

    ''' <summary>画面を更新する</summary>
    Public Sub AcUpdate()
        AcadApp.UpdateScreen()
    End Sub

End Module

Public Module CdmlUtil
    ''' <summary>文字列を整数に。変換できなければ 0</summary>
    Public Function TryStrToInt(ByVal s As String) As Integer
        Dim v As Integer
        If Integer.TryParse(Trim(s), v) Then Return v
        Return 0
    End Function
End Module
