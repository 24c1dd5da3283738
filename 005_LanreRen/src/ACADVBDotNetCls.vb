Imports Autodesk.AECC.Interop
Imports Autodesk.AECC.Interop.UiLand
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AECC.Interop.UiLand.AeccApplication
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.IO

Public Class ACADVBDotNetCls
    Public OutFileFolderName As String
    Private ReadOnly oAeccDocument
    Private aecckTinSurface As AeccSurfaceType
    Private m_oAcadApp As IAcadApplication
    Private m_oAeccApp As IAeccApplication
    Private m_oAeccDb As IAeccDatabase
    Private m_nSLGIndex As Integer
    Private m_sAcadProdID As String
    Private m_sAeccAppProgId As String
    Private m_sMessage As String
    ''' <summary>
    ''' It starts empty so Length is 0 before the first SetCreatePointOnGrid call.
    ''' </summary>
    Private m_aGridDoryoBaunds() As SURFACEBOUNDS = {}
#Region "Submitting Commands to AutoCAD"
    ''' <summary>
    ''' Example 'Send_Make3DPolyline'
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_Make3DPolyline")> _
    Public Sub Send_Make3DPolyline()
        'Gets the document object
        'Send to execute the 3DPoly command in AutoCAD
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("._3dpoly ", True, False, False)
    End Sub

    ''' <summary>
    ''' Example ISOLATEOBJECTS
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_ISOLATEOBJECTS")> _
    Public Sub Send_ISOLATEOBJECTS()
        'Gets the document object
        'Send to execute the ISOLATEOBJECTS command in AutoCAD
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("ISOLATEOBJECTS" & vbCr, True, False, False)
    End Sub

    ''' <summary>
    ''' Example Send_Offset
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_Offset")> _
    Sub Send_Offset()
        'Gets the document object
        'Send to execute the Offset command in AutoCAD
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute("._Offset ", True, False, False)
    End Sub
    ''' <summary>
    ''' Example Send_ConvertPlines
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_ConvertPlines")> _
    Sub Send_ConvertPlines()
        'Gets the document object
        Dim acDoc As Document
        acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        'Send to execute the ConvertPlines command in AutoCAD
        acDoc.SendStringToExecute("._AeccConvertPlines ", True, False, False)
        ' Both strings join one queue and run in order once control returns to AutoCAD.
        acDoc.SendStringToExecute("._zoom _all ", True, False, False)
    End Sub
    ''' <summary>
    ''' Example Send_Convert3dPolys
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_Convert3DPlines")> _
    Sub Send_Convert3DPlines()
        'Gets the document object
        Dim acDoc As Document
        acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        'Send to execute the Convert3dPolys command in AutoCAD
        acDoc.SendStringToExecute("._AeccConvert3dPolys ", True, False, False)
    End Sub
    ''' <summary>
    ''' Example 3
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("SendACommandToAutoCAD")> _
    Public Sub SendACommandToAutoCAD()
        'Gets the document object
        Dim acDoc As Document
        acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' The SendStringToExecute method has four parameters-a command string, a Boolean flag to represent whether
        ' the current active document is activated, another Boolean flag to represent whether the command is echoed
        ' in the command line during execution, and finally a Boolean flag to represent whether the input from any
        ' dialog boxes is expected

        ' Create a circle in the active document and then zoom all
        acDoc.SendStringToExecute("._circle 2,2,0 4 ", True, False, False)
        acDoc.SendStringToExecute("._zoom _all ", True, False, False)
    End Sub
    ''' <summary>
    ''' Example send command AeccLandXMLIn
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <remarks></remarks>
    Sub Send_AeccLandXMLIn(ByVal filename As String)
        'Gets the document object
        Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.SendStringToExecute(".-AeccLandXMLIn " & filename & vbCr, True, False, False)

    End Sub
    ''' <summary>
    ''' Example send command POINTCLOUDATTACH
    ''' </summary>
    ''' <param name="filename"></param>
    ''' <remarks></remarks>
    Sub Send_POINTCLOUDATTACH(ByVal filename As String)
        'Gets the document object
        Dim acDoc As Document
        acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        ' A space acts as Enter in SendStringToExecute, so filename must contain no spaces. The
        ' same holds for Send_AeccLandXMLIn.
        acDoc.SendStringToExecute(".-POINTCLOUDATTACH " & filename, True, False, False)
        ' These Enters accept the defaults for the prompts that follow the file name.
        acDoc.SendStringToExecute(" " & vbCr, True, False, False)
        acDoc.SendStringToExecute(" " & vbCr, True, False, False)
        acDoc.SendStringToExecute(vbCr, True, False, False)

    End Sub
    ''' <summary>
    ''' Example Send_SurfaceFromPointCloud
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("Send_SurfaceFromPointCloud")> _
   Public Sub Send_SurfaceFromPointCloud()
        'Gets the document object
        Dim acDoc As Document
        acDoc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        'Send to execute the SurfaceFromPointCloud command in AutoCAD
        acDoc.SendStringToExecute("._AeccSurfaceFromPointCloud ", True, False, False)
    End Sub

    Public Structure SURFACEBOUNDS
        Dim StartPoint As SURFACEPOINT
        Dim EndPoint As SURFACEPOINT
    End Structure
    Public Structure SURFACEPOINT
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure
    ''' <summary>
    ''' Example CreatePointOnGrid
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("SetCreatePointOnGrid")> _
    Public Sub SetCreatePointOnGrid()
        ' The host calls a command with no arguments, so the command asks for the two points.
        Dim acEd As Editor = Application.DocumentManager.MdiActiveDocument.Editor
        Dim sRes As PromptPointResult = acEd.GetPoint(vbLf & "Start point: ")
        If sRes.Status <> PromptStatus.OK Then Return
        Dim eRes As PromptPointResult = acEd.GetPoint(vbLf & "End point: ")
        If eRes.Status <> PromptStatus.OK Then Return
        SetCreatePointOnGrid(sRes.Value.X, sRes.Value.Y, sRes.Value.Z, eRes.Value.X, eRes.Value.Y, eRes.Value.Z)
    End Sub
   Public Sub SetCreatePointOnGrid(ByVal sx As Double, ByVal sy As Double, ByVal sz As Double, ByVal ex As Double, ByVal ey As Double, ByVal ez As Double, Optional ByVal bFirst As Boolean = False)
        ' nIndex starts at the current count, so each call without bFirst appends one entry at the
        ' end.
        Dim nIndex As Integer = m_aGridDoryoBaunds.Length
        If bFirst = True Then
            nIndex = 0
            ' bFirst discards all earlier bounds and leaves exactly one entry.
            ReDim m_aGridDoryoBaunds(nIndex)
        Else
            ReDim Preserve m_aGridDoryoBaunds(nIndex)
        End If
        ' The writes land in the array element itself because SURFACEBOUNDS is a structure stored
        ' in an array.
        m_aGridDoryoBaunds(nIndex).StartPoint.X = sx
        m_aGridDoryoBaunds(nIndex).StartPoint.Y = sy
        m_aGridDoryoBaunds(nIndex).StartPoint.Z = sz
        m_aGridDoryoBaunds(nIndex).EndPoint.X = ex
        m_aGridDoryoBaunds(nIndex).EndPoint.Y = ey
        m_aGridDoryoBaunds(nIndex).EndPoint.Z = ez
    End Sub


    ''' <summary>
    ''' Example CreatePointOnGrid
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("CreatePointOnGrid")> _
    Public Sub CreatePointOnGrid()
        ' The host calls a command with no arguments, so the command asks for the interval.
        Dim iRes As PromptDoubleResult = Application.DocumentManager.MdiActiveDocument.Editor.GetDouble(vbLf & "Grid interval: ")
        If iRes.Status = PromptStatus.OK Then CreatePointOnGrid(iRes.Value)
    End Sub
   Public Sub CreatePointOnGrid(ByVal interval As Double)
        ' Gets the current document.
        'start transaction
        Using acTrans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                'Get the document object
                Dim acDoc As AcadDocument
                acDoc = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument
                Dim cmd As String
                cmd = "-CreatePointOnGrid "
                'Add one grid entry per stored bounds
                For n As Integer = 0 To m_aGridDoryoBaunds.Length - 1

                    ' Build the start and end points.
                    Dim s As String = m_aGridDoryoBaunds(n).StartPoint.X & "," & m_aGridDoryoBaunds(n).StartPoint.Y & "," & m_aGridDoryoBaunds(n).StartPoint.Z
                    Dim e As String = m_aGridDoryoBaunds(n).EndPoint.X & "," & m_aGridDoryoBaunds(n).EndPoint.Y & "," & m_aGridDoryoBaunds(n).EndPoint.Z

                    ' Each bound adds its tokens in the command's prompt order. A space acts as
                    ' Enter, so the order and spacing must match the prompts.
                    cmd += s & " 0 " & interval.ToString() & " " & interval.ToString() & " " & e & " n "
                Next
                ' The trailing space ends the command. With no stored bounds, the command is sent
                ' with no grid entries.
                cmd += " "
                acDoc.SendCommand(cmd)

                acTrans.Commit()
            Catch ex As System.SystemException
                If Not acTrans Is Nothing Then
                    acTrans.Abort()
                End If
            End Try
        End Using
    End Sub
#Region "Document Window Functions"
    ''' <summary>
    ''' set the document width and height equal to 400
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("SizeDocumentWindow")> _
    Public Sub SizeDocumentWindow()
        ' Get the current document
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' First set the window state to normal
        acDoc.Window.WindowState = Autodesk.AutoCAD.Windows.Window.State.Normal

        ' Create a new point object
        Dim ptWin As New System.Windows.Point(0.0, 0.0)

        ' Set the location of the document window
        acDoc.Window.DeviceIndependentLocation = ptWin

        ' Then set the height and width of the active window
        Dim winSize As New System.Windows.Size(400.0, 400.0)
        acDoc.Window.DeviceIndependentSize = winSize
    End Sub

    ''' <summary>
    ''' set the document Minimized
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("MinMaxDocumentWindow")> _
    Public Sub MinMaxDocumentWindow()
        ' Get the current document
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Minimize the window
        acDoc.Window.WindowState = Autodesk.AutoCAD.Windows.Window.State.Minimized

        ' Display a message
        MsgBox("Minimized", MsgBoxStyle.SystemModal, "MinMax")

        ' Maximize the window
        acDoc.Window.WindowState = Autodesk.AutoCAD.Windows.Window.State.Maximized

        ' Display a message
        MsgBox("Maximized", MsgBoxStyle.SystemModal, "MinMax")
    End Sub

    ''' <summary>
    ''' show the state
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("CurrentDocWindowState")> _
    Public Sub CurrentDocWindowState()
        ' Get the current document
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        ' Display the current window state
        MsgBox("The document window is " & acDoc.Window.WindowState.ToString, MsgBoxStyle.OkOnly, "Window State")
    End Sub
#End Region

    ''' <summary>
    ''' Add Lightweight Polyline to the specified DrawingCollection.
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("AddLightweightPolyline")> _
    Public Sub AddLightweightPolyline()

        Dim acCurDb As Database
        acCurDb = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Database

        ' Start a transaction
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

            ' Open the Block table record for read
            Dim acBlkTbl As BlockTable
            acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

            ' Open the Block table record Model space for write
            Dim acBlkTblRec As BlockTableRecord
            acBlkTblRec = acTrans.GetObject(acBlkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)

            ' Create a lightweight Polyline
            Using acPoly As New Polyline()
                acPoly.AddVertexAt(0, New Point2d(2, 4), 0, 0, 0)
                acPoly.AddVertexAt(1, New Point2d(4, 2), 0, 0, 0)
                acPoly.AddVertexAt(2, New Point2d(6, 4), 0, 0, 0)

                ' Add the new object to the Block table record and the transaction
                acBlkTblRec.AppendEntity(acPoly)
                acTrans.AddNewlyCreatedDBObject(acPoly, True)
            End Using

            ' Save the changes to the database
            acTrans.Commit()
        End Using
    End Sub
    ''' <summary>
    ''' Zoom (Win, Ext, Limits)
    ''' </summary>
    ''' <param name="pMin"></param>
    ''' <param name="pMax"></param>
    ''' <param name="pCenter"></param>
    ''' <param name="dFactor"></param>
    ''' <remarks></remarks>
    Public Sub Zoom(ByVal pMin As Point3d, ByVal pMax As Point3d, ByVal pCenter As Point3d, ByVal dFactor As Double)

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        ' Determine if in a Viewport
        Dim iCVport As Integer = System.Convert.ToInt32(Application.GetSystemVariable("CVPORT"))

        ' If User is not in Paperspace/Model in one and only one Viewport (maximized viewport)
        If acCurDb.TileMode = True Then
            ' All-zero pMin and pMax mean "use the extents". TileMode True means the model tab.
            If pMin.Equals(New Point3d) = True And pMax.Equals(New Point3d) = True Then
                pMin = acCurDb.Extmin
                pMax = acCurDb.Extmax
            End If
        Else
            ' CVPORT 1 is the paper space viewport, so the paper space extents are used there.
            If iCVport = 1 Then
                ' If User is in Paperspace and there is only one Viewport (the norm)
                If pMin.Equals(New Point3d) = True And pMax.Equals(New Point3d) = True Then
                    pMin = acCurDb.Pextmin
                    pMax = acCurDb.Pextmax
                End If
            Else
                ' If user is in a non-maximized Viewport
                If pMin.Equals(New Point3d) = True And pMax.Equals(New Point3d) = True Then
                    pMin = acCurDb.Extmin
                    pMax = acCurDb.Extmax
                End If
            End If
        End If
        ' Start a transaction
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            ' Gets the current view, 
            Using acViewTbl As ViewTableRecord = acDoc.Editor.GetCurrentView()

                Dim matWCS2DCS As Matrix3d
                matWCS2DCS = Matrix3d.PlaneToWorld(acViewTbl.ViewDirection)
                matWCS2DCS = Matrix3d.Displacement(acViewTbl.Target - Point3d.Origin) * matWCS2DCS
                matWCS2DCS = Matrix3d.Rotation(-acViewTbl.ViewTwist, acViewTbl.ViewDirection, acViewTbl.Target) * matWCS2DCS

                '
                ' If a center point is specified, then define the min and max point
                ' of extents of Current View
                '
                If pCenter.DistanceTo(Point3d.Origin) <> 0 Then
                    pMin = New Point3d(pCenter.X - (acViewTbl.Width / 2), _
                                                    pCenter.Y - (acViewTbl.Height / 2), 0)

                    pMax = New Point3d((acViewTbl.Width / 2) + pCenter.X, _
                                                    (acViewTbl.Height / 2) + pCenter.Y, 0)
                End If

                ' Creates and returns a Extents3d object
                Dim acExtents As Extents3d

                ' Create an extents object using a line
                Using acLine As Line = New Line(pMin, pMax)
                    ' The bounds of a temporary line order the two corners, so pMin and pMax may
                    ' be passed in either order.
                    acExtents = New Extents3d(acLine.Bounds.Value.MinPoint, acLine.Bounds.Value.MaxPoint)
                End Using

                Dim viewRatio As Double
                viewRatio = acViewTbl.Width / acViewTbl.Height

                ' The matrix was built DCS to WCS, and inverting it sends the extents into view
                ' coordinates.
                matWCS2DCS = matWCS2DCS.Inverse()
                ' Tranform the extents of the view
                acExtents.TransformBy(matWCS2DCS)

                Dim dWidth As Double
                Dim dHeight As Double
                Dim pNewCentPt As Point2d

                If pCenter.DistanceTo(Point3d.Origin) <> 0 Then
                    dWidth = acViewTbl.Width
                    dHeight = acViewTbl.Height

                    If dFactor = 0 Then
                        pCenter = pCenter.TransformBy(matWCS2DCS)
                    End If

                    pNewCentPt = New Point2d(pCenter.X, pCenter.Y)
                Else ' Find the center of view will become a new center point
                    dWidth = acExtents.MaxPoint.X - acExtents.MinPoint.X
                    dHeight = acExtents.MaxPoint.Y - acExtents.MinPoint.Y
                    pNewCentPt = New Point2d(((acExtents.MaxPoint.X + acExtents.MinPoint.X) * 0.5), _
                                             ((acExtents.MaxPoint.Y + acExtents.MinPoint.Y) * 0.5))
                End If

                ' Check to see if the new width fits in current window
                If dWidth > (dHeight * viewRatio) Then dHeight = dWidth / viewRatio
                ' Resize the height of the current view
                If dFactor <> 0 Then
                    acViewTbl.Height = dHeight * dFactor
                    acViewTbl.Width = dWidth * dFactor
                End If
                ' Set the center of the current view
                acViewTbl.CenterPoint = pNewCentPt
                ' Update the Active View
                acDoc.Editor.SetCurrentView(acViewTbl)
            End Using
            ' Commit the changes
            acTrans.Commit()
        End Using
    End Sub
    Public Sub ZoomExtents()
        ' This calls the zoom function with empty points which zooms the drawing to extents.
        Zoom(New Point3d, New Point3d, New Point3d, 1.01075)
    End Sub
    Public Sub ZoomLimits()
        ' This calls the zoom function with the limits points which zooms the drawing to limits.
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Zoom(New Point3d(acCurDb.Limmin.X, acCurDb.Limmin.Y, 0), _
             New Point3d(acCurDb.Limmax.X, acCurDb.Limmax.Y, 0), New Point3d, 1.0)
    End Sub

    ''' <summary>
    ''' onscreen selection
    ''' </summary>
    ''' <remarks></remarks>
    <CommandMethod("SelectObjectsOnscreen")> _
    Public Sub SelectObjectsOnscreen()
        Dim acDocument As Document = Application.DocumentManager.MdiActiveDocument
        Dim acEditor As Editor = acDocument.Editor

        ' Start a transaction.
        Using acTrans As Transaction = acDocument.Database.TransactionManager.StartTransaction()

            ' Select object.
            Dim acPSRes As PromptSelectionResult = acEditor.GetSelection

            ' Change the color of the selected objects to green
            'if valid
            If acPSRes.Status = PromptStatus.OK Then
                Dim acSSet As SelectionSet = acPSRes.Value
                Dim acEnt As Entity
                Dim acID As SelectedObject

                For Each acID In acSSet
                    If (IsDBNull(acID) = False) Then
                        ' Open the selected entity
                        acEnt = acTrans.GetObject(acID.ObjectId, OpenMode.ForWrite)
                        If (IsDBNull(acEnt) = False) Then
                            ' Color index 3 is green in the AutoCAD color index.
                            acEnt.ColorIndex = 3
                        End If
                    End If
                Next

                ' Save the new object to the database.
                acTrans.Commit()
            End If
        End Using
    End Sub



    Public Shared Sub WriteTempFile2D(ByVal pnt2dList As Point2dCollection, ByVal FileName As String)

        ' Shift_JIS is not built into .NET without the code pages provider. Without this call,
        ' GetEncoding throws.
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        ' Append is False, so every call replaces the file. Each row ends with a trailing comma.
        Dim fs As New StreamWriter(FileName, False, System.Text.Encoding.GetEncoding("shift_jis"))

        With fs
            For i As Integer = 0 To pnt2dList.Count - 1
                ' Numbers take the current culture's format, as the & operator converts them.
                fs.Write(pnt2dList(i).X & "," & pnt2dList(i).Y & "," & vbCrLf)
            Next
        End With
        fs.Close()

    End Sub

    Public Shared Sub WriteTempFile3D(ByVal pnt3dList As Point3dCollection, ByVal FileName As String, Optional ByVal bFirst As Boolean = False)

        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)

        ' bFirst True starts a new file, and later calls append to it.
        Dim fs As New StreamWriter(FileName, Not bFirst, System.Text.Encoding.GetEncoding("shift_jis"))

        With fs
            For i As Integer = 0 To pnt3dList.Count - 1
                fs.Write(pnt3dList(i).X & "," & pnt3dList(i).Y & "," & pnt3dList(i).Z & vbCrLf)
            Next
        End With
        fs.Close()

    End Sub

    Public Shared Sub CreatePreviewImage()

        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument

        If Not acDoc Is Nothing Then

            ' Get the pathname of the image file to save.
            Dim acEd As Editor = acDoc.Editor

            Dim sPmtOpt As New PromptSaveFileOptions _
            ("" & vbLf & "Select image location")

            sPmtOpt.Filter = "Bitmap (*.bmp)|*.bmp|" + _
            "GIF (*.gif)|*.gif|" + _
            "JPEG (*.jpg)|*.jpg|" + _
            "PNG (*.png)|*.png|" + _
            "TIFF (*.tif)|*.tif"

            Dim filename As String = acDoc.Database.Filename
            ' The initial folder is offered only for a drawing whose name has a path and whose
            ' extension is not the template extension dwt. This comparison is case-sensitive.
            If filename.Contains(".") Then
                Dim indexOf As Integer = filename.LastIndexOf(".")
                If filename.Substring(indexOf + 1) <> "dwt" Then
                    If filename.Contains("\") Then
                        sPmtOpt.InitialDirectory = System.IO.Path.GetDirectoryName(acDoc.Database.Filename)
                    End If
                End If
            End If

            Dim sPmtRes As PromptFileNameResult = acEd.GetFileNameForSave(sPmtOpt)

            If sPmtRes.Status = PromptStatus.OK Then
                Dim sImageFile As String

                sImageFile = sPmtRes.StringResult

                Dim size = acDoc.Window.DeviceIndependentSize

                ' Use default image size to save.
                Using preview = acDoc.CapturePreviewImage(Convert.ToUInt32(size.Width), Convert.ToUInt32(size.Height))
                    preview.Save(sImageFile, GetFormat(sImageFile))
                End Using

            End If
        End If
    End Sub

    Public Shared Function GetFormat(ByVal filename As String) As System.Drawing.Imaging.ImageFormat
        Dim format As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png

        If filename.Contains(".") Then
            Dim index As Integer = filename.LastIndexOf(".") + 1
            Dim extension As String = filename.Substring(index)
            ' Only the first three characters of the extension count, so .tiff maps to Tiff. Case
            ' is ignored. A name with no dot, or with an unlisted extension, gives Png.
            If extension.Length > 3 Then
                extension = extension.Substring(0, 3)
            End If

            Select Case extension.ToLower()
                Case "bmp"
                    format = System.Drawing.Imaging.ImageFormat.Bmp
                Case "gif"
                    format = System.Drawing.Imaging.ImageFormat.Gif
                Case "jpg"
                    format = System.Drawing.Imaging.ImageFormat.Jpeg
                Case "tif"
                    format = System.Drawing.Imaging.ImageFormat.Tiff
                Case "wmf"
                    format = System.Drawing.Imaging.ImageFormat.Wmf
                Case Else
                    format = System.Drawing.Imaging.ImageFormat.Png
            End Select
        End If

        Return format
    End Function

    '多角形の面積の符号から向きを求める。
    Function CheckDirection(ByVal pline As Polyline, ByVal FlineName As String) As Double

        'http://d.hatena.ne.jp/keyword/%C0%DE%B6%F5%B7%C1
        Dim Area As Double
        Dim S As Double

        Area = CalcArea(pline, FlineName)

        ' The test is for an exact zero, so 0 is returned only for a fully degenerate ring, for
        ' example collinear or repeated points.
        If Area = 0 Then
            S = 0
        ElseIf Area > 0 Then
            ' A positive area means counterclockwise, yet it maps to -1. Callers depend on this
            ' mapping, the inverse of the area's sign.
            S = -1 'counter clockowise
        Else
            S = 1 'cloackwise
        End If


        Return S

    End Function
    Function CalcArea(ByVal pline As Polyline, ByVal FlineName As String) As Double

        'http://d.hatena.ne.jp/keyword/%C0%DE%B6%F5%B7%C1

        Dim area_p As New Point2dCollection

        ' This changes the caller's polyline itself, so the entity must be open for write. It
        ' stays closed after the call.
        If pline.Closed = False Then pline.Closed = True

        For i As Integer = 0 To pline.NumberOfVertices - 1
            area_p.Add(pline.GetPoint2dAt(i))
        Next

        '始点と終点が異なれば
        If Not ((area_p(area_p.Count - 1).X = area_p(0).X) And (area_p(area_p.Count - 1).Y = area_p(0).Y)) Then
            area_p.Add(pline.GetPoint2dAt(0))
        End If

        ' The CSV is written before the area is summed, and it holds the closed ring, including
        ' the repeated first point.
        If INITIALFILENAME.CsvOutput = True Then
            WriteTempFile2D(area_p, INITIALFILENAME.ExportFolder & "\" & FlineName & "_Area" & ".csv")
        End If
        Dim Area As Double = 0

        For i As Integer = 0 To area_p.Count - 2

            ' Shoelace term for edge i to i+1. Example: the unit square
            ' (0,0),(1,0),(1,1),(0,1),(0,0) sums to 2, so the area is 1. Counterclockwise rings
            ' give a positive sum and clockwise rings a negative one. Only vertices count, so arc
            ' bulges are ignored.
            Area += area_p(i).X * area_p(i + 1).Y - area_p(i + 1).X * area_p(i).Y

        Next

        CalcArea = Area * (1 / 2)

    End Function

    Public Shared Function OffsetCurve(ByVal Pline As Polyline, ByVal Offsetvalue As Double) As ObjectId
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acDB As Database
        acDB = acDoc.Database

        '戻り値
        OffsetCurve = New ObjectId
        'トランザクション開始
        Using tr As Transaction = acDB.TransactionManager.StartTransaction
            Dim bt As BlockTable

            bt = tr.GetObject(acDB.BlockTableId, OpenMode.ForRead)

            '書き込み用にモデル空間を開く
            Dim btr As BlockTableRecord = tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForWrite)


            Dim col As DBObjectCollection

            ' Disposing Pline here ends the caller's use of the polyline that was passed in. The
            ' caller must not touch it after this call.
            Using Pline
                'オフセット実行
                'ＣａｄのOffsetコマンドそのもの
                col = Pline.GetOffsetCurves(Offsetvalue)

                '登録処理
                '戻り値を作成したオフセットされたオブジェクトにするので
                'ダイアログオブジェクトのアイテムの数はチェックしないようにする
                For Each newCrv As Entity In col

                    'ブロックテーブルへポリライン登録
                    btr.AppendEntity(newCrv)

                    'トランザクションへ登録
                    tr.AddNewlyCreatedDBObject(newCrv, True)

                    '戻り値設定
                    OffsetCurve = newCrv.ObjectId
                Next
            End Using
            tr.Commit()
        End Using
    End Function

    Public Shared Function IsRightDirection(ByVal pCurv As Curve, ByVal p As Point3d, ByVal vDir As Vector3d) As Boolean

        Dim vNormal As Vector3d, vFirstDeriv As Vector3d
        Dim projP As Point3d

        Dim projVec As Vector3d

        ' If the curve is planar, we'll project the point onto
        ' the curve's plane

        vNormal = Vector3d.ZAxis

        If pCurv.IsPlanar Then
            Dim ucsPlane As Plane = pCurv.GetPlane()
            vNormal = ucsPlane.Normal
            ' p is moved into the curve's plane along vDir before the nearest point is looked up.
            ' Non-planar curves keep the Z axis as the normal and the point as given.
            p = p.Project(ucsPlane, vDir)
        End If

        ' Get the point on the curve

        projP = pCurv.GetClosestPointTo(p, True)

        ' Calculate the projected vector and
        ' get the curve's firstderivative at the point


        projVec = p - projP
        vFirstDeriv = pCurv.GetFirstDerivative(projP)

        ' If Z cross deriv dot projVec is < 0,
        ' then the vector's pointing to the right


        If vNormal.CrossProduct(vFirstDeriv).DotProduct(projVec) < 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    'ポリラインのセントロイド漢字
    Public Shared Function CenterPointasPline(ByVal poly As Polyline) As Point2d

        '中心点を求める
        'http://d.hatena.ne.jp/keyword/%C2%BF%CB%E7%B7%C1%C1%CB%B5%BE
        '処理１：中心点を求める処理。

        Dim k As Integer = 3 '四角ポリラインなら3をセットする
        Dim x(k) As Double
        Dim y(k) As Double
        ' These limits act as starting values, so the first vertex read replaces them.
        Dim xMax As Double = Double.MinValue
        Dim xMin As Double = Double.MaxValue
        Dim yMax As Double = Double.MinValue
        Dim yMin As Double = Double.MaxValue

        '１－１．ポリラインから座標値取得
        For i = 0 To k    '座標数-1
            x(i) = poly.GetPoint2dAt(i).X
            y(i) = poly.GetPoint2dAt(i).Y
            '１－２．Ｘ及びＹのＭＩＮ／ＭＡＸ値を取得
            'Ｘ
            If x(i) > xMax Then
                xMax = x(i)
            End If
            If x(i) < xMin Then
                xMin = x(i)
            End If
            'Ｙ
            If y(i) > yMax Then
                yMax = y(i)
            End If
            If y(i) < yMin Then
                yMin = y(i)
            End If
        Next i
        ' The result is the midpoint of the min/max box of the vertices read above, not an
        ' area-weighted centroid. Example: x from 0 to 10 and y from 0 to 4 gives (5,2).
        Dim CenterPoint As New Point2d((xMax + xMin) * (1.0 / 2.0), _
                              (yMax + yMin) * (1.0 / 2.0))

        '１－３．中心点座標を求める
        Return CenterPoint


    End Function

#End Region
End Class
