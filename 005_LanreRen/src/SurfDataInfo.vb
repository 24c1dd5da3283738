Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' 格子状データサーフェスの集計結果の一覧
''' </summary>
Public Class SurfDataInfo
    ''' <summary>
    ''' One result row per grid volume surface; ClosedXMLExcel writes these fields to fixed sheet
    ''' rows and ShowGridVolSurface shows them as grid columns. Neither of them reads Flag.
    ''' </summary>
    Public Class SurfDataDef
        Public SurfName As String
        Public SurfAverage As Double
        Public SurfMaxVal As Double
        Public SurfMinVal As Double
        Public SurfDataNo As Integer
        Public SurfArea As Double
        Public Kanri100 As Integer
        Public Kanri80 As Integer
        Public Kanri50 As Integer
        Public Flag As Boolean
    End Class

    ''' <summary>
    ''' The export reads surfData(0) without checking the count, so callers test surfDataNo &gt; 0
    ''' first, as btn_OutputGouhi_Click does.
    ''' </summary>
    Public surfData As New List(Of SurfDataDef)

    Public ReadOnly Property surfDataNo As Integer
        Get
            Return surfData.Count
        End Get
    End Property

    ''' <summary>
    ''' The parameter order is kanri100, kanri80, kanri50, which differs from the sheet's 80, 50,
    ''' 100 row order, so positional arguments must follow this list.
    ''' </summary>
    Public Sub Add(ByVal name As String, ByVal average As Double, ByVal maxVal As Double, ByVal minVal As Double,
                   ByVal dataNo As Integer, ByVal area As Double, ByVal kanri100 As Integer, ByVal kanri80 As Integer,
                   ByVal kanri50 As Integer, ByVal flag As Boolean)
        surfData.Add(New SurfDataDef With {.SurfName = name, .SurfAverage = average, .SurfMaxVal = maxVal,
                     .SurfMinVal = minVal, .SurfDataNo = dataNo, .SurfArea = area, .Kanri100 = kanri100,
                     .Kanri80 = kanri80, .Kanri50 = kanri50, .Flag = flag})
    End Sub
End Class

''' <summary>
''' 設計エリア（計画線）の一覧
''' </summary>
Public Class FlineDataInfo
    ''' <summary>
    ''' Pairs a feature-line name with its ObjectId; the name is what GetGridDoryoSurface compares
    ''' against surface names.
    ''' </summary>
    Public Class FlineDataDef
        Public FlineName As String
        Public FlineObjectId As ObjectId
    End Class

    Public FlineData As New List(Of FlineDataDef)

    Public ReadOnly Property FlineDataNo As Integer
        Get
            Return FlineData.Count
        End Get
    End Property

    Public Sub Add(ByVal name As String, ByVal id As ObjectId)
        ' No duplicate check is made, so a repeated name gets a second entry.
        FlineData.Add(New FlineDataDef With {.FlineName = name, .FlineObjectId = id})
    End Sub
End Class
