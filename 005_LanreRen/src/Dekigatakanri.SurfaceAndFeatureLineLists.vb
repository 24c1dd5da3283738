Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.Civil.DatabaseServices

Partial Public Class Dekigatakanri

    ''' <summary>
    ''' 図面のサーフェスの一覧（名称、種類、中心・最小・最大座標）
    ''' </summary>
    Public Class SURFACELISTINFO
        ''' <summary>
        ''' One surface's record, filled by the long Add overload below; frmSetting zooms to the
        ''' MinX/MinY–MaxX/MaxY box and takes Gx and Gy from the first TIN surface it finds.
        ''' </summary>
        Public Class SURFACEDATADEF
            Public SurfaceName As String
            Public SurfaceObjectId As ObjectId
            Public SurfaceType As String
            Public Gx As Double
            Public Gy As Double
            Public Gz As Double
            Public MinX As Double
            Public MinY As Double
            Public MinZ As Double
            Public MaxX As Double
            Public MaxY As Double
            Public MaxZ As Double
        End Class

        Public SurfaceData As New List(Of SURFACEDATADEF)

        ''' <summary>
        ''' The count is read live from the list, so an empty list gives 0 and loops written as 0 To
        ''' SurfaceDataNo - 1 do not run.
        ''' </summary>
        Public ReadOnly Property SurfaceDataNo As Integer
            Get
                Return SurfaceData.Count
            End Get
        End Property

        ''' <summary>
        ''' The record object itself is added, so GetGridDoryoSurface's result shares its records
        ''' with the list it filters.
        ''' </summary>
        Public Sub Add(ByVal data As SURFACEDATADEF)
            SurfaceData.Add(data)
        End Sub

        Public Sub Add(ByVal name As String, ByVal id As ObjectId, ByVal type As String,
                       ByVal gx As Double, ByVal gy As Double, ByVal gz As Double,
                       ByVal minX As Double, ByVal minY As Double, ByVal minZ As Double,
                       ByVal maxX As Double, ByVal maxY As Double, ByVal maxZ As Double)
            SurfaceData.Add(New SURFACEDATADEF With {.SurfaceName = name, .SurfaceObjectId = id, .SurfaceType = type,
                            .Gx = gx, .Gy = gy, .Gz = gz, .MinX = minX, .MinY = minY, .MinZ = minZ,
                            .MaxX = maxX, .MaxY = maxY, .MaxZ = maxZ})
        End Sub
    End Class

    '図面の計画線（設計エリア）を名称と ObjectId の一覧にする
    Public Function GetFeauturelineList() As FlineDataInfo
        Dim list As New FlineDataInfo
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        ' Each entity is opened read-only and then cast; TryCast gives Nothing for anything that
        ' is not a feature line, so those are skipped.
        Using trans As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = trans.GetObject(db.BlockTableId, OpenMode.ForRead)
            Dim btr As BlockTableRecord = trans.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead)
            ' Only model space is walked, so feature lines stored in other block table records are
            ' not listed.
            For Each id As ObjectId In btr
                Dim fl As FeatureLine = TryCast(trans.GetObject(id, OpenMode.ForRead), FeatureLine)
                If fl IsNot Nothing Then
                    ' Names are not checked for repeats; two lines with the same name are both
                    ' added, in model-space order.
                    list.Add(fl.Name, id)
                End If
            Next
            trans.Commit()
        End Using
        Return list
    End Function

    '名称の計画線の平面面積（見つからなければ 0）
    Public Function GetFeautureLineArea(ByVal name As String) As Double
        ' The whole list is rebuilt on every call, and the first entry with a matching name
        ' decides the area.
        Dim list As FlineDataInfo = GetFeauturelineList()
        For Each fline As FlineDataInfo.FlineDataDef In list.FlineData
            If fline.FlineName = name Then
                Using trans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                    Dim fl As FeatureLine = trans.GetObject(fline.FlineObjectId, OpenMode.ForRead)
                    Return fl.Area
                End Using
            End If
        Next
        ' Reached when no feature line has that exact name, including when the drawing has none at
        ' all.
        Return 0
    End Function

    'Grid土量サーフェスの平面領域：同名の計画線の面積。flag は計画線が見つかったか
    Public Function Get2DArea(ByVal surface As GridVolumeSurface, ByRef flag As Boolean) As Double
        Dim area As Double = GetFeautureLineArea(surface.Name)
        ' A line that is found but has zero area also gives False, because only area > 0 counts as
        ' found.
        flag = area > 0
        Return area
    End Function
End Class
