Imports System.IO
Imports System.Text
Imports Autodesk.AutoCAD.Geometry

''' <summary>
''' DMファイル（数値地形図データファイル: Shift_JIS の固定長レコード）の読み込み
''' </summary>
Public Class CdmInfo

    ''' <summary>DMファイルのヘッダ</summary>
    Public Structure StHeader
        ''' <summary>
        ''' Reads a fixed-column Shift_JIS DM file into a header, a list of element records and
        ''' per-category counts, which the drawing helpers then draw. ReadDMfile splits the file
        ''' into lines, turns each H1, M and E1–E8 header into an ElemRec, skips the coordinate
        ''' lines that follow it, and finishes with CountCodes. With ReadReal off, it only counts
        ''' elements. With ReadReal on, it also converts coordinates through optdm into drawing
        ''' points. ElmCode, built by CountCodes, must exist before figCodeLayName is used with
        ''' LayerMode 1.
        ''' </summary>
        Public name As String
        Public version As String
    End Structure

    ''' <summary>分類（ツリーと画層一覧の1行）</summary>
    Public Structure StElmCodeName
        ''' <summary>
        ''' Category number from CategoryOf, e.g. 21 for layer code 2101, or FrameCode for the
        ''' frame.
        ''' </summary>
        Public Code As Integer
        Public Name As String
        ''' <summary>
        ''' Layer name that figCodeLayName returns in LayerMode 1 when it is not empty; CountCodes
        ''' carries it over from the previous ElmCode.
        ''' </summary>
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
        ''' <summary>2次元データの標高 (E3/E5/E7 では位置の Z)</summary>
        Public ContElv As Double
        ''' <summary>E1/E2/E6: 点列, E3: 中心, E4: 始点・中間点・終点, E5/E7: 位置 (Point2d または Point3d, 1から)</summary>
        Public figData As Collection
        ''' <summary>E3 の半径</summary>
        Public Radius As Double
        ''' <summary>E5/E7 の方向 (ラジアン)</summary>
        Public Angle As Double
        ''' <summary>E7 の注記文字列</summary>
        Public Text As String = ""
    End Class

    ''' <summary>図郭の分類コード</summary>
    Public Const FrameCode As Integer = -1

    ''' <summary>0: 大分類番号の画層 (存在する場合のみ) / 1: 画層設定一覧 / 2: PSTD テンプレート</summary>
    Public LayerMode As Integer = 2
    ''' <summary>False: 件数だけの下読み / True: optdm を適用した実座標</summary>
    Public ReadReal As Boolean = False
    Public optdm As New COptionDm
    Public fheaders As StHeader
    Public Elmnts As New List(Of ElemRec)
    ''' <summary>
    ''' Collection of StElmCodeName keyed by category name, replaced on every ReadDMfile by
    ''' CountCodes; Nothing until the first read.
    ''' </summary>
    Public ElmCode As Collection = Nothing

    ''' <summary>
    ''' Column positions are byte offsets, so decoding must happen per field after slicing; a
    ''' double-byte character takes two columns.
    ''' </summary>
    Private Shared ReadOnly sjis As Encoding = Encoding.GetEncoding("shift_jis")

    ''' <summary>分類（レイヤコードの上2桁, 図郭は FrameCode）と分類名</summary>
    Private Shared ReadOnly codeNames As New SortedDictionary(Of Integer, String) From {
        {FrameCode, "図郭"}, {0, "未分類"},
        {11, "境界"}, {21, "道路"}, {22, "道路施設"}, {23, "鉄道"}, {24, "鉄道施設"},
        {31, "建物"}, {32, "建物付属物"}, {34, "建物記号"}, {41, "小物体"},
        {51, "水部"}, {52, "水部構造物"}, {61, "法面・構造物"}, {62, "構囲"},
        {63, "諸地"}, {64, "場地"}, {65, "植生"}, {71, "等高線"}, {72, "変形地"},
        {73, "基準点"}, {74, "数値地形"}, {81, "注記"}}

    ''' <summary>
    ''' FrameCode needs its own case because VB integer division gives -1 \ 100 = 0, which would put
    ''' the frame under 0 (未分類); otherwise 2101 \ 100 = 21.
    ''' </summary>
    Private Shared Function CategoryOf(ByVal layCode As Integer) As Integer
        Return If(layCode = FrameCode, FrameCode, layCode \ 100)
    End Function

    ''' <summary>
    ''' Unknown categories get a generated name such as 分類99, so every code yields a distinct,
    ''' non-empty key for ElmCode.
    ''' </summary>
    Private Shared Function CategoryName(ByVal cat As Integer) As String
        Dim nm As String = Nothing
        If codeNames.TryGetValue(cat, nm) Then Return nm
        Return "分類" & CStr(cat)
    End Function

    Public Function figCodeName(ByVal layCode As Integer) As String
        Return CategoryName(CategoryOf(layCode))
    End Function

    ''' <summary>
    ''' Chooses the layer for an element by LayerMode; pstd, the four-digit code such as 0705 for
    ''' 705 or optdm.LayFrame for the frame, is the fallback in every mode.
    ''' </summary>
    Public Function figCodeLayName(ByVal layCode As Integer, ByVal objCode As Integer,
                                   ByVal figTyp As Integer, ByVal divType As Integer) As String
        Dim pstd As String = If(layCode = FrameCode, optdm.LayFrame, Format(layCode, "0000"))
        Select Case LayerMode
            Case 0
                ' Mode 0 uses the two-digit category layer, e.g. 21 for 2101, only if the active
                ' drawing already has it.
                Dim nm As String = If(layCode = FrameCode, optdm.LayFrame, Format(CategoryOf(layCode), "00"))
                Return If(LayerExists(nm), nm, pstd)
            Case 1
                ' Takes the first entry of the element's category with a non-empty LayerName;
                ' ElmCode must already be filled by ReadDMfile.
                For Each st As StElmCodeName In ElmCode
                    If st.Code = CategoryOf(layCode) AndAlso st.LayerName <> "" Then Return st.LayerName
                Next
                Return pstd
            Case Else
                Return pstd
        End Select
    End Function

    ''' <summary>
    ''' Looks the name up in the active document's layer table inside a read-only transaction.
    ''' </summary>
    Private Shared Function LayerExists(ByVal name As String) As Boolean
        Dim db = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database
        Using tr = db.TransactionManager.StartTransaction
            Dim lt = CType(tr.GetObject(db.LayerTableId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead),
                           Autodesk.AutoCAD.DatabaseServices.LayerTable)
            Return lt.Has(name)
        End Using
    End Function

    ' ---- 読み込み (レコード様式は 002_DMOut の DmWriter.cs 冒頭の説明に同じ) ----

    ''' <summary>レコードの桁 (1から数えるバイト位置) の文字列</summary>
    Private Function Fld(ByVal rec As Byte(), ByVal start As Integer, ByVal len As Integer) As String
        ' A field starting past the end of a short line reads as empty, so truncated records give
        ' 0 or "" rather than an index error.
        If start - 1 >= rec.Length Then Return ""
        ' Clips the length to the bytes left on the line.
        len = Math.Min(len, rec.Length - (start - 1))
        Return sjis.GetString(rec, start - 1, len).Trim()
    End Function

    ''' <summary>
    ''' Blank or non-numeric fields become 0 through TryStrToInt, as do ten-digit values beyond the
    ''' Integer range.
    ''' </summary>
    Private Function Num(ByVal rec As Byte(), ByVal start As Integer, ByVal len As Integer) As Integer
        Return CdmlUtil.TryStrToInt(Fld(rec, start, len))
    End Function

    ''' <summary>mm の桁を m に (数字でなければ例外)</summary>
    Private Function Metres(ByVal rec As Byte(), ByVal start As Integer) As Double
        ' Invariant culture keeps the decimal point independent of the system locale; e.g. field
        ' "12345" gives 12.345.
        Return Double.Parse(Fld(rec, start, 10), Globalization.CultureInfo.InvariantCulture) / 1000.0
    End Function

    ''' <summary>ファイルをレコード（行）に分ける</summary>
    Private Function ReadRecords(ByVal path As String) As List(Of Byte())
        ' A line ends at every CR or LF byte, so CRLF and LF files both work.
        Dim all As Byte() = File.ReadAllBytes(path)
        Dim recs As New List(Of Byte())
        Dim s As Integer = 0
        ' The loop runs one past the last byte so a final line without a line break is still
        ' flushed, e.g. "AB",CR,LF,"C" gives "AB" and "C".
        For i As Integer = 0 To all.Length
            If i = all.Length OrElse all(i) = 10 OrElse all(i) = 13 Then
                ' Skips the empty gap between CR and LF and any blank lines.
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

    ''' <summary>
    ''' Each call replaces Elmnts and rebuilds ElmCode; fheaders keeps old values if the file has no
    ''' H1 line.
    ''' </summary>
    Public Sub ReadDMfile(ByVal path As String)
        Elmnts = New List(Of ElemRec)
        Dim recs As List(Of Byte()) = ReadRecords(path)
        Dim i As Integer = 0
        Do While i < recs.Count
            Dim rec As Byte() = recs(i)
            Dim typ As String = Fld(rec, 1, 2)
            ' i now points at the first coordinate line of an E record, which the body loop below
            ' relies on.
            i += 1
            Select Case typ
                Case "H1"
                    fheaders.name = Fld(rec, 3, 20)
                    fheaders.version = Fld(rec, 31, 4)
                Case "M"
                    ' 図郭: 範囲を閉じた枠 (始点を最後に繰り返す) の要素にする
                    Dim fr As New ElemRec With {.RecType = "E1", .LayCode = FrameCode, .ObjCode = FrameCode}
                    ' In a counting pass the frame element has no points; it only adds to the
                    ' frame count.
                    If ReadReal Then
                        Dim x0 As Double = Metres(rec, 31), y0 As Double = Metres(rec, 41)
                        Dim x1 As Double = Metres(rec, 51), y1 As Double = Metres(rec, 61)
                        fr.figData = New Collection
                        fr.figData.Add(RealPoint2d(x0, y0))
                        fr.figData.Add(RealPoint2d(x0, y1))
                        fr.figData.Add(RealPoint2d(x1, y1))
                        fr.figData.Add(RealPoint2d(x1, y0))
                        ' The start point is repeated to close the rectangle, since drw3dply and
                        ' the polyline call draw what they are given.
                        fr.figData.Add(RealPoint2d(x0, y0))
                    End If
                    Elmnts.Add(fr)
                Case "E1", "E2", "E3", "E4", "E5", "E6", "E7", "E8"
                    Dim el As New ElemRec With {.RecType = typ}
                    el.LayCode = Num(rec, 3, 4)
                    el.ObjCode = Num(rec, 7, 4)
                    el.FigTyp = Num(rec, 11, 2)
                    ' Column 13 set to "3" marks three-value coordinates; anything else is read as
                    ' two-dimensional.
                    Dim is3d As Boolean = (Fld(rec, 13, 1) = "3")
                    Dim nPts As Integer = Num(rec, 14, 6)
                    Dim nRecs As Integer = Num(rec, 20, 6)
                    ' elev and param are raw integers whose meaning depends on the record type, as
                    ' applied below.
                    Dim elev As Integer = Num(rec, 26, 10)
                    Dim param As Integer = Num(rec, 36, 10)
                    ' Columns 46–80 are read for every element type, but only E7 uses them as
                    ' annotation text.
                    el.Text = Fld(rec, 46, 35)
                    If ReadReal Then
                        Dim body As New List(Of Byte())
                        ' Coordinate lines are recs(i) through recs(i + nRecs - 1), immediately
                        ' after the header line.
                        For k As Integer = 1 To nRecs
                            body.Add(recs(i + k - 1))
                        Next
                        el.figData = ReadPoints(body, nPts, is3d)
                        ' 2次元データの標高は三次元・属性値のときだけ属性値 (単位は ZokuseiUnit) から
                        If optdm.Draw3D AndAlso optdm.ElevationFromAttribute AndAlso Not is3d Then el.ContElv = elev / ZokuseiDiv()
                        ' e.g. param 2500 with GeoScale 1 gives radius 2.5.
                        If typ = "E3" Then el.Radius = param / 1000.0 * optdm.GeoScale
                        ' param is in tenths of a degree: 900 × π / 1800 gives π/2, i.e. 90°.
                        If typ = "E5" OrElse typ = "E7" Then el.Angle = param * Math.PI / 1800.0
                    End If
                    ' Skips the coordinate lines in both passes, so a counting pass stays aligned
                    ' with the next header.
                    i += nRecs
                    Elmnts.Add(el)
            End Select
        Loop
        CountCodes()
    End Sub

    ''' <summary>
    ''' Divisor that turns the attribute elevation into metres; any unit other than centimetre or
    ''' metre divides by 1000.
    ''' </summary>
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

    ''' <summary>DM の X は北, Y は東 (基準点からの m): 図面の x に Y, y に X を置く</summary>
    Private Function RealPoint2d(ByVal dmX As Double, ByVal dmY As Double) As Point2d
        ' e.g. dmX 100, dmY 200 with base (0,0) and scale 1 give drawing point (200, 100).
        Return New Point2d(optdm.BaseX + dmY * optdm.GeoScale, optdm.BaseY + dmX * optdm.GeoScale)
    End Function

    ''' <summary>座標レコード: 2次元は1レコード4点 X(10) Y(10), 3次元は2点 X(10) Y(10) Z(10)</summary>
    Private Function ReadPoints(ByVal body As List(Of Byte()), ByVal nPts As Integer, ByVal is3d As Boolean) As Collection
        Dim pts As New Collection
        ' A 2D point takes 20 columns (X, Y) and a 3D point takes 30 (X, Y, Z), so each 80-column
        ' line holds 4 or 2 points.
        Dim w As Integer = If(is3d, 30, 20)
        Dim perRec As Integer = If(is3d, 2, 4)
        For n As Integer = 0 To nPts - 1
            Dim rec As Byte() = body(n \ perRec)
            Dim p As Integer = 1 + (n Mod perRec) * w
            Dim p2 As Point2d = RealPoint2d(Metres(rec, p), Metres(rec, p + 10))
            ' Z is kept only when drawing in 3D; otherwise 3D data is flattened to Point2d, so
            ' each figData holds only one point type.
            If is3d AndAlso optdm.Draw3D Then
                pts.Add(New Point3d(p2.X, p2.Y, Metres(rec, p + 20)))
            Else
                pts.Add(p2)
            End If
        Next
        Return pts
    End Function

    ''' <summary>分類ごとの件数を数える。画層名は既にある ElmCode のものを引き継ぐ</summary>
    Private Sub CountCodes()
        ' Saves layer names from the previous ElmCode so a re-read keeps names already chosen for
        ' each category.
        Dim layNames As New Dictionary(Of Integer, String)
        If ElmCode IsNot Nothing Then
            For Each st As StElmCodeName In ElmCode
                layNames(st.Code) = st.LayerName
            Next
        End If
        ' Every known category starts at 0 so it is listed even with no elements; sorting puts the
        ' frame (-1) first.
        Dim counts As New SortedDictionary(Of Integer, Integer)
        For Each cat As Integer In codeNames.Keys
            counts(cat) = 0
        Next
        For Each el As ElemRec In Elmnts
            Dim c As Integer = 0
            ' Categories outside codeNames start from 0 here and are added to the list.
            counts.TryGetValue(CategoryOf(el.LayCode), c)
            counts(CategoryOf(el.LayCode)) = c + 1
        Next
        ElmCode = New Collection
        For Each kv In counts
            Dim st As StElmCodeName
            st.Code = kv.Key
            st.Name = CategoryName(kv.Key)
            st.Count = kv.Value
            Dim ln As String = Nothing
            ' Without a carried-over name, the layer name defaults to the category name.
            st.LayerName = If(layNames.TryGetValue(kv.Key, ln), ln, st.Name)
            ' Keyed by category name, which CategoryName keeps distinct per code.
            ElmCode.Add(st, st.Name)
        Next
    End Sub

End Class
