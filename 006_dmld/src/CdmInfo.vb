Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' DMファイル（数値地形図データファイル: Shift_JIS の固定長レコード）の読み込み
''' </summary>
Public Class CdmInfo

    ''' <summary>DMファイルのヘッダ</summary>
    Public Structure StHeader
        Public name As String
        Public version As String
        Public crdSystem As Integer
    End Structure

    ''' <summary>分類（ツリーと画層一覧の1行）</summary>
    Public Structure StElmCodeName
        Public Code As Integer
        Public Name As String
        Public LayerName As String
        Public Count As Integer
    End Structure

    ''' <summary>要素（E1～E8）</summary>
    Public Class ElemRec
        Public RecType As String = ""
        Public LayCode As Integer
        Public ObjCode As Integer
        Public FigTyp As Integer
        Public DivType As Integer
        ''' <summary>2次元の点列の標高</summary>
        Public ContElv As Double
        ''' <summary>E1/E2/E6: 点列, E3/E4: 中心, E5/E7: 位置 (Point2d または Point3d, 1から)</summary>
        Public figData As Collection
        ''' <summary>E3/E4 の半径</summary>
        Public Radius As Double
        ''' <summary>E4 の開始・終了角 (ラジアン, 反時計回り)</summary>
        Public StartAngle As Double
        Public EndAngle As Double
        ''' <summary>E5/E7 の方向 (ラジアン)</summary>
        Public Angle As Double
        ''' <summary>E7 の注記文字列と字高, E8 の属性</summary>
        Public Text As String = ""
        Public TextHeight As Double
    End Class

    ''' <summary>図郭の分類コード</summary>
    Public Const FrameCode As Integer = 0

    ''' <summary>0: 大分類番号の画層 (存在する場合のみ) / 1: 画層設定一覧 / 2: PSTD テンプレート</summary>
    Public LayerMode As Integer = 2
    ''' <summary>False: 件数だけの下読み / True: optdm を適用した実座標</summary>
    Public ReadReal As Boolean = False
    Public optdm As New COptionDm
    Public fheaders As StHeader
    Public Elmnts As New List(Of ElemRec)
    Public ElmCode As Collection = Nothing

    Private Shared ReadOnly sjis As Encoding = Encoding.GetEncoding("shift_jis")

    ''' <summary>レイヤコードと分類名</summary>
    Private Shared ReadOnly codeNames As New SortedDictionary(Of Integer, String) From {
        {FrameCode, "図郭"},
        {11, "境界"}, {21, "道路"}, {22, "道路施設"}, {23, "鉄道"}, {24, "鉄道施設"},
        {31, "建物"}, {32, "建物付属物"}, {34, "建物記号"}, {41, "小物体"},
        {51, "水部"}, {52, "水部構造物"}, {61, "法面・構造物"}, {62, "構囲"},
        {63, "諸地"}, {64, "場地"}, {65, "植生"}, {71, "等高線"}, {72, "変形地"},
        {73, "基準点"}, {74, "数値地形"}, {81, "注記"}}

    Public Function figCodeName(ByVal layCode As Integer) As String
        Dim nm As String = Nothing
        If codeNames.TryGetValue(layCode, nm) Then Return nm
        Return "分類" & CStr(layCode)
    End Function

    Public Function figCodeLayName(ByVal layCode As Integer, ByVal objCode As Integer,
                                   ByVal figTyp As Integer, ByVal divType As Integer) As String
        Select Case LayerMode
            Case 0
                Dim nm As String = Format(layCode, "00")
                If layCode = FrameCode Then nm = optdm.LayFrame
                Return If(LayerExists(nm), nm, "0")
            Case 1
                For Each st As StElmCodeName In ElmCode
                    If st.Code = layCode AndAlso st.LayerName <> "" Then Return st.LayerName
                Next
                Return figCodeName(layCode)
            Case Else
                If layCode = FrameCode Then Return optdm.LayFrame
                Return Format(objCode, "0000")
        End Select
    End Function

    Private Shared Function LayerExists(ByVal name As String) As Boolean
        Dim db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction
            Dim lt = CType(tr.GetObject(db.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead),
                           Autodesk.AutoCAD.DatabaseServices.LayerTable)
            Return lt.Has(name)
        End Using
    End Function

    ' ---- 読み込み ----

    Private Function Fld(ByVal rec As Byte(), ByVal start As Integer, ByVal len As Integer) As String
        ' start は1から数える桁位置
        If start - 1 >= rec.Length Then Return ""
        len = Math.Min(len, rec.Length - (start - 1))
        Return sjis.GetString(rec, start - 1, len).Trim()
    End Function

    Private Function Num(ByVal rec As Byte(), ByVal start As Integer, ByVal len As Integer) As Integer
        Return CdmlUtil.TryStrToInt(Fld(rec, start, len))
    End Function

    ''' <summary>ファイルをレコード（行）に分ける</summary>
    Private Function ReadRecords(ByVal path As String) As List(Of Byte())
        Dim all As Byte() = File.ReadAllBytes(path)
        Dim recs As New List(Of Byte())
        Dim s As Integer = 0
        For i As Integer = 0 To all.Length
            If i = all.Length OrElse all(i) = 10 OrElse all(i) = 13 Then
                If i > s Then
                    Dim r(i - s - 1) As Byte
                    Array.Copy(all, s, r, 0, i - s)
                    recs.Add(r)
                End If
                s = i + 1
            End If
        Next
        Return recs
    End Function

    Public Sub ReadDMfile(ByVal path As String)
        Elmnts = New List(Of ElemRec)
        Dim recs As List(Of Byte()) = ReadRecords(path)
        Dim i As Integer = 0
        Dim org As New Point2d(0, 0)
        Dim last As ElemRec = Nothing
        Do While i < recs.Count
            Dim rec As Byte() = recs(i)
            Dim typ As String = Fld(rec, 1, 2)
            i += 1
            Select Case typ
                Case "H"
                    fheaders.name = Fld(rec, 5, 20)
                    fheaders.version = Fld(rec, 25, 4)
                    fheaders.crdSystem = Num(rec, 29, 2)
                Case "M"
                    ' 図郭: 左下・右上 (m) を閉じた枠の要素にする
                    Dim x0 As Double = Num(rec, 31, 7), y0 As Double = Num(rec, 38, 7)
                    Dim x1 As Double = Num(rec, 45, 7), y1 As Double = Num(rec, 52, 7)
                    org = New Point2d(x0, y0)
                    Dim fr As New ElemRec With {.RecType = "E1", .LayCode = FrameCode, .ObjCode = FrameCode}
                    If ReadReal Then
                        fr.figData = New Collection
                        For Each c As Double() In {New Double() {x0, y0}, New Double() {x0, y1}, New Double() {x1, y1},
                                                   New Double() {x1, y0}, New Double() {x0, y0}}
                            fr.figData.Add(RealPoint2d(c(0), c(1)))
                        Next
                    End If
                    Elmnts.Add(fr)
                Case "E1", "E2", "E3", "E4", "E5", "E6", "E7", "E8"
                    Dim el As New ElemRec With {.RecType = typ}
                    el.LayCode = Num(rec, 3, 2)
                    el.ObjCode = Num(rec, 5, 4)
                    el.FigTyp = Num(rec, 9, 1)
                    el.DivType = Num(rec, 10, 1)
                    Dim is3d As Boolean = (Num(rec, 11, 1) = 1)
                    Dim attr As Integer = Num(rec, 12, 7)
                    Dim nPts As Integer = Num(rec, 19, 4)
                    Dim nRecs As Integer = Num(rec, 23, 4)
                    Select Case typ
                        Case "E3", "E4"
                            el.Radius = Num(rec, 27, 7) / 100.0 * optdm.GeoScale
                            el.StartAngle = Num(rec, 34, 7) / 10000.0
                            el.EndAngle = Num(rec, 41, 7) / 10000.0
                        Case "E5", "E7"
                            el.Angle = Num(rec, 27, 7) / 10000.0
                            el.TextHeight = Num(rec, 34, 7) / 100.0 * optdm.GeoScale
                    End Select
                    Dim body As New List(Of Byte())
                    For k As Integer = 1 To nRecs
                        If i >= recs.Count Then Exit For
                        body.Add(recs(i))
                        i += 1
                    Next
                    If typ = "E8" Then
                        ' 属性: 直前の要素の属性として読むだけで作図はしない
                        el.Text = String.Join("", body.ConvertAll(Function(b) sjis.GetString(b).TrimEnd()))
                    ElseIf typ = "E7" AndAlso body.Count > 1 Then
                        el.Text = sjis.GetString(body(1)).Trim()
                        body.RemoveAt(1)
                    End If
                    If ReadReal AndAlso typ <> "E8" Then
                        el.figData = ReadPoints(body, nPts, is3d, org)
                        If Not optdm.Draw3D OrElse Not is3d Then
                            ' 2次元: 属性値を標高にする（三次元・属性値のときだけ）
                            If optdm.Draw3D AndAlso optdm.HasAttributes Then el.ContElv = attr / ZokuseiDiv()
                        End If
                    End If
                    Elmnts.Add(el)
                    last = el
            End Select
        Loop
        CountCodes()
    End Sub

    Private Function ZokuseiDiv() As Double
        Select Case optdm.ZokuseiUnit
            Case COptionDm.eZokuseiUnit.Centimeter
                Return 100.0
            Case COptionDm.eZokuseiUnit.Meter
                Return 1.0
            Case Else
                Return 1000.0
        End Select
    End Function

    ''' <summary>DM の X は北, Y は東: 図面の x に Y, y に X を置く</summary>
    Private Function RealPoint2d(ByVal dmX As Double, ByVal dmY As Double) As Point2d
        Return New Point2d(optdm.BaseX + dmY * optdm.GeoScale, optdm.BaseY + dmX * optdm.GeoScale)
    End Function

    Private Function ReadPoints(ByVal body As List(Of Byte()), ByVal nPts As Integer, ByVal is3d As Boolean,
                               ByVal org As Point2d) As Collection
        Dim pts As New Collection
        Dim w As Integer = If(is3d, 21, 14)
        Dim perRec As Integer = If(is3d, 4, 6)
        For n As Integer = 0 To nPts - 1
            Dim r As Integer = n \ perRec
            If r >= body.Count Then Exit For
            Dim p As Integer = 1 + (n Mod perRec) * w
            Dim x As Double = org.X + Num(body(r), p, 7) / 100.0
            Dim y As Double = org.Y + Num(body(r), p + 7, 7) / 100.0
            Dim p2 As Point2d = RealPoint2d(x, y)
            If is3d AndAlso optdm.Draw3D Then
                pts.Add(New Point3d(p2.X, p2.Y, Num(body(r), p + 14, 7) / 100.0))
            Else
                pts.Add(p2)
            End If
        Next
        Return pts
    End Function

    ''' <summary>分類ごとの件数を数える。画層名は既にある ElmCode のものを引き継ぐ</summary>
    Private Sub CountCodes()
        Dim layNames As New Dictionary(Of Integer, String)
        If ElmCode IsNot Nothing Then
            For Each st As StElmCodeName In ElmCode
                layNames(st.Code) = st.LayerName
            Next
        End If
        Dim counts As New SortedDictionary(Of Integer, Integer)
        For Each code As Integer In codeNames.Keys
            counts(code) = 0
        Next
        For Each el As ElemRec In Elmnts
            Dim c As Integer = 0
            counts.TryGetValue(el.LayCode, c)
            counts(el.LayCode) = c + 1
        Next
        ElmCode = New Collection
        For Each kv In counts
            Dim st As StElmCodeName
            st.Code = kv.Key
            st.Name = figCodeName(kv.Key)
            st.Count = kv.Value
            If Not layNames.TryGetValue(kv.Key, st.LayerName) Then st.LayerName = st.Name
            ElmCode.Add(st, st.Name)
        Next
    End Sub

End Class
