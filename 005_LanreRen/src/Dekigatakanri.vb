' Adds the Civil 3D command LanreRen, whose settings dialog drives the rest of the class. Grid
' volume surfaces are built between a base and a comparison TIN surface, each clipped to one
' feature line. They are sampled on a lattice of GridInterval spacing, and the sampled values are
' counted against lower and upper bound pairs at full, 80% and 50% width, then coloured in ten
' elevation bands under one surface style. Shared fields carry results between calls:
' GetGridVolumeSurfaceElevation resets and fills Total, zmin, MaxElevation and the KanriPoint
' counters, which GetGridVolSurfaceData reads right after each call, and it writes to frmProgress,
' which GetGridVolSurfaceData must create first. GridInterval is shared by all instances and must
' be set through SetGridInterval before surfaces are created or sampled. Among the COGO helpers,
' CogoRetainPoint must fill m_colPoint before CogoExportCSV filters against it.
Imports System.Text
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Partial Public Class Dekigatakanri
    Implements IExtensionApplication
    ''' <summary>
    ''' These four fields are read once, when the instance is constructed, so they belong to
    ''' whichever drawing was active then; most methods below instead reread MdiActiveDocument on
    ''' every call, and only promptForFeatureLine uses the stored editor.
    ''' </summary>
    Public m_DocManager As DocumentCollection = Application.DocumentManager
    Public m_MdiActiveDoc As Document = m_DocManager.MdiActiveDocument
    Public m_Editor As Editor = m_MdiActiveDoc.Editor
    Public m_CivilDoc As Autodesk.Civil.ApplicationServices.CivilDocument = _
             Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
    ''' <summary>
    ''' Created and shown by GetGridVolSurfaceData and disposed in its Finally block;
    ''' GetGridVolumeSurfaceElevation updates its progress bar and text boxes, so it must exist
    ''' before that method runs.
    ''' </summary>
    Public frmProgress As frmProcess
    ''' <summary>
    ''' Folder for the per-surface CSV files that GetGridVolumeSurfaceElevation writes when
    ''' INITIALFILENAME.CsvOutput is set; the file is named after the surface with a .csv extension.
    ''' </summary>
    Public OutFileFolderName As String
    Public KoushuType As Integer
    ''' <summary>
    ''' The L1/U1 pair is used for rows whose type column is 1 and the L2/U2 pair for every other
    ''' row, both as lower and upper bounds when counting points and as MinRange/MaxRange for the
    ''' colour bands.
    ''' </summary>
    Public KanrichiL1 As Double
    Public KanrichiU1 As Double
    Public KanrichiL2 As Double
    Public KanrichiU2 As Double
    ''' <summary>
    ''' Point counts overwritten by each GetGridVolumeSurfaceElevation call: points inside the
    ''' bounds scaled by 0.8, by 0.5, inside the unscaled bounds, and every point that returned an
    ''' elevation.
    ''' </summary>
    Public KanriPoint80 As Integer
    Public KanriPoint50 As Integer
    Public KanriPoint100 As Integer
    Public KanriPointAll As Integer
    ''' <summary>
    ''' Sum, minimum and maximum of only the elevations inside the unscaled bounds; the average is
    ''' Total divided by KanriPoint100.
    ''' </summary>
    Public Total As Double
    Public zmin As Double
    Public MaxElevation As Double
    Private Const BOUNDARY_INTERVAL As Double = 1.0
    ''' <summary>
    ''' Shared, so a value set through SetGridInterval applies to every instance. It is the X and Y
    ''' spacing of new grid volume surfaces, the step of the sampling loops and a divisor in
    ''' CalcGridArea, so it must be positive before any of these run.
    ''' </summary>
    Public Shared GridInterval As Double
    ''' <summary>
    ''' Eleven slots, indices 0 to 10; CreateElevationRegions reads entries 0 through 9, one colour
    ''' per band, with entry 0 for the highest band.
    ''' </summary>
    Public ColorIndex(10) As Color
    ''' <summary>
    ''' Class-wide transaction that CopyFIle aborts and disposes if it is set.
    ''' </summary>
    Private Shared ts As Transaction
    ''' <summary>
    ''' Starts empty; each SetCogoExportCSVBound call either restarts it with one entry or appends
    ''' one start/end pair.
    ''' </summary>
    Private m_aGridDoryoBaunds() As SURFACEBOUNDS = New SURFACEBOUNDS() {}
    ''' <summary>
    ''' Filled by CogoRetainPoint and used by CogoExportCSV as the set of X/Y positions a point must
    ''' match exactly to be exported.
    ''' </summary>
    Private m_colPoint As Point3dCollection = New Point3dCollection()

    ''' <summary>
    ''' The settings form is modeless, so the command returns while the form stays open; the methods
    ''' the form calls to change the drawing therefore lock the document themselves. Only the first
    ''' tab is shown and the design-area grid starts empty.
    ''' </summary>
    <CommandMethod("LanreRen")> _
    Public Sub ShowDlg()

        Dim frmSet As New frmSetting()

        frmSet.dgvDesignArea.Rows.Clear()
        frmSet.TabPage4.Hide()
        frmSet.TabPage3.Hide()
        frmSet.TabPage2.Hide()
        frmSet.TabPage1.Show()
        Application.ShowModelessDialog(frmSet)

    End Sub

    ''' <summary>
    ''' Builds ten colour bands from eleven descending boundary values, where band k runs from
    ''' boundary k+1 (minimum) up to boundary k (maximum) and takes ColorIndex(k). Only one of
    ''' MinRange and MaxRange is used, chosen by the sign of MaxRange.
    ''' </summary>
    Private Function CreateElevationRegions( _
     ByVal surface As GridVolumeSurface, _
     ByVal MinRange As Double, _
     ByVal MaxRange As Double, _
     ByVal ColorIndex() As Color _
     ) As SurfaceAnalysisElevationData()

        Dim aElevationData() As SurfaceAnalysisElevationData

        Dim colorCount As Integer = 10

        Dim tempColor As Color
        Dim TempMinMaxValue(11) As Double

        ' A positive upper value gives bands symmetric about zero. For MaxRange = 0.05 the
        ' boundaries are 0.5, 0.05, 0.04, 0.025, 0.01, 0, -0.01, -0.025, -0.04, -0.05 and -0.5, so
        ' band 0 covers 0.05 to 0.5 and the outer bands at ten times the value catch anything
        ' beyond ±MaxRange.
        If (MaxRange > 0) Then
            TempMinMaxValue(0) = MaxRange * 10 * 1
            TempMinMaxValue(1) = MaxRange * 1 * 1
            TempMinMaxValue(2) = MaxRange * 0.8 * 1
            TempMinMaxValue(3) = MaxRange * 0.5 * 1
            TempMinMaxValue(4) = MaxRange * 0.2 * 1
            TempMinMaxValue(5) = MaxRange * 0 * 1
            TempMinMaxValue(6) = MaxRange * -0.2 * 1
            TempMinMaxValue(7) = MaxRange * -0.5 * 1
            TempMinMaxValue(8) = MaxRange * -0.8 * 1
            TempMinMaxValue(9) = MaxRange * -1 * 1
            TempMinMaxValue(10) = MaxRange * -10 * 1
        Else
            ' When MaxRange is zero or negative, the bands are scaled from MinRange in tenths
            ' instead. For MinRange = -0.03 the boundaries are 0, -0.003, -0.006 … -0.03 and then
            ' -0.3, so band 0 covers -0.003 to 0 and band 9 covers -0.3 to -0.03.
            TempMinMaxValue(0) = MinRange * 0
            TempMinMaxValue(1) = MinRange * 0.1
            TempMinMaxValue(2) = MinRange * 0.2
            TempMinMaxValue(3) = MinRange * 0.3
            TempMinMaxValue(4) = MinRange * 0.4
            TempMinMaxValue(5) = MinRange * 0.5
            TempMinMaxValue(6) = MinRange * 0.6
            TempMinMaxValue(7) = MinRange * 0.7
            TempMinMaxValue(8) = MinRange * 0.8
            TempMinMaxValue(9) = MinRange * 1.0
            TempMinMaxValue(10) = MinRange * 10
        End If

        ' Ten bands need only ten entries, because each band uses two adjacent boundaries of the
        ' eleven.
        ReDim aElevationData(colorCount - 1)
        For colorNo As Integer = 0 To colorCount - 1

            tempColor = ColorIndex(colorNo)

            ' The lower boundary (colorNo + 1) is passed as the minimum and the upper boundary
            ' (colorNo) as the maximum, which matches the descending order filled above.
            aElevationData(colorNo) = New SurfaceAnalysisElevationData(TempMinMaxValue(colorNo + 1), _
                                                                       TempMinMaxValue(colorNo), _
                                                                       tempColor)

        Next
        CreateElevationRegions = aElevationData

    End Function


    ''' <summary>
    ''' Applies the bands to one surface given by id, inside a document lock and its own
    ''' transaction. If the id is not a grid volume surface, TryCast leaves surface as Nothing and
    ''' the SetElevationData call throws, so nothing is committed.
    ''' </summary>
    Public Sub CreateElevationRanges( _
     ByVal surfaceId As ObjectId, _
     ByVal MinRange As Double, _
     ByVal MaxRange As Double)
        ' First we ensure the document is locked,
        ' as we'll be altering the surface...

        Using doc As DocumentLock = _
          Application.DocumentManager.MdiActiveDocument.LockDocument()

            ' Open the transaction and the surface
            ' for read/write

            Using tr As Transaction = _
              Application. _
                DocumentManager.MdiActiveDocument. _
                Database.TransactionManager. _
                    StartTransaction()

                Dim surface As GridVolumeSurface = _
                   TryCast(surfaceId.GetObject( _
                         OpenMode.ForWrite), _
                     GridVolumeSurface)

                ' Setting up the ranges means defining the boundaries
                ' and relating a color to each range.

                Dim aElevationData() As SurfaceAnalysisElevationData = _
                    CreateElevationRegions( _
                        surface, MinRange, MaxRange, ColorIndex)

                ' And we attach the returned array of
                ' elevation data to our surface
                surface.Analysis.SetElevationData(aElevationData)

                ' Without this commit the transaction is rolled back when the Using block ends,
                ' and the new elevation bands are lost.
                tr.Commit()
            End Using
        End Using
    End Sub


    ''' <summary>
    ''' Linear search over all surface styles for an exact, case-sensitive name match, stopping at
    ''' the first hit. It returns a null id when no style matches or when an exception is caught,
    ''' and CreateElevationRanges2 relies on that null to decide whether to create the style.
    ''' </summary>
    Public Function GetSurfaceStyleID(ByVal SurfaceStyleName As String) As ObjectId

        Dim doc As Document = acApp.DocumentManager.MdiActiveDocument
        Dim db As Database = doc.Database
        GetSurfaceStyleID = Nothing
        Using trans As Transaction = db.TransactionManager.StartTransaction

            Try

                Dim sSurfaceStyles As SurfaceStyleCollection = _
                            Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.Styles.SurfaceStyles

                For Each mId As ObjectId In sSurfaceStyles

                    Dim tb As SurfaceStyle = mId.GetObject(OpenMode.ForRead)

                    If (tb.Name = SurfaceStyleName) Then

                        GetSurfaceStyleID = tb.ObjectId
                        Exit For

                    End If
                Next

                trans.Commit()
            Catch e As System.SystemException
                Application.ShowAlertDialog("Sample PerformProfileDemo Failed!")
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using


    End Function

    ''' <summary>
    ''' Adds a new surface style with the given name and sets its display components. In plan view
    ''' triangles, the exterior boundary and elevations are shown, while contours, directions,
    ''' slopes, slope arrows, watersheds and interior boundaries are hidden; triangles are also
    ''' shown in model view. It returns the new style id after committing.
    ''' </summary>
    Public Function SetDekigataSurfaceStyle(ByVal DekigataSurfaceStyleName As String) As ObjectId

        Using The_CDoc As DocumentLock = acApp.DocumentManager.MdiActiveDocument.LockDocument()

            Using The_Trans As Transaction = acApp.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()

                Dim CivilDoc As Autodesk.Civil.ApplicationServices.CivilDocument = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

                Dim SurfStyleId As ObjectId
                SurfStyleId = CivilDoc.Styles.SurfaceStyles.Add(DekigataSurfaceStyleName)

                Dim oSurfaceStyle As SurfaceStyle = TryCast(SurfStyleId.GetObject(OpenMode.ForWrite), SurfaceStyle)

                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Triangles).Visible = True '三角形
                oSurfaceStyle.GetDisplayStyleModel(SurfaceDisplayStyleType.Triangles).Visible = True '三角形
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Boundary).Visible = True '境界
                oSurfaceStyle.BoundaryStyle.DisplayExteriorBoundaries = True
                oSurfaceStyle.BoundaryStyle.DisplayInteriorBoundaries = False
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MajorContour).Visible = False '主等高線
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.MinorContour).Visible = False '副等高線
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.UserContours).Visible = False 'ユーザ等高線
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Directions).Visible = False '方向
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Elevations).Visible = True '標高
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Slopes).Visible = False '勾配
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.SlopeArrows).Visible = False '勾配矢印
                oSurfaceStyle.GetDisplayStylePlan(SurfaceDisplayStyleType.Watersheds).Visible = False '集水域

                The_Trans.Commit()
                Return SurfStyleId
            End Using

        End Using

    End Function

    ''' <summary>
    ''' Each row of GVSurfaceName holds a grid volume surface name in column 0 and a type flag in
    ''' column 1; a flag equal to 1 selects the L1/U1 bounds and anything else the L2/U2 bounds. The
    ''' shared style is looked up or created once. Then each row is styled and banded in its own
    ''' transaction under a single document lock, so a failure partway keeps the rows already
    ''' committed.
    ''' </summary>
    Public Sub CreateElevationRanges2(ByVal GVSurfaceName(,) As String)

        Dim NewSurfStyleID As ObjectId = GetSurfaceStyleID("TALDENO_Dekigata_Style")

        If NewSurfStyleID = Nothing Then
            NewSurfStyleID = SetDekigataSurfaceStyle("TALDENO_Dekigata_Style")
        End If

        Using doc As DocumentLock = _
            Application.DocumentManager.MdiActiveDocument.LockDocument()

            ' UBound on dimension 1 gives the last row index, so every row is visited.
            For Kou As Integer = 0 To UBound(GVSurfaceName, 1) - 0
                ' Open the transaction and the surface
                ' for read/write

                Using tr As Transaction = _
                  Application. _
                    DocumentManager.MdiActiveDocument. _
                    Database.TransactionManager. _
                        StartTransaction()
                    ' Type 1 makes GetSurfaceID match grid surface display names; an unknown name
                    ' yields a null id and the GetObject call on it throws.
                    Dim SurfaceId As ObjectId = GetSurfaceID(1, GVSurfaceName(Kou, 0))
                    Dim surface As GridVolumeSurface = _
                       TryCast(SurfaceId.GetObject( _
                             OpenMode.ForWrite), _
                         GridVolumeSurface)
                    surface.StyleId = NewSurfStyleID

                    ' Setting up the ranges means defining the boundaries
                    ' and relating a color to each range.

                    Dim aElevationData() As SurfaceAnalysisElevationData
                    ' The string flag is compared with the integer 1 by numeric conversion, so "1"
                    ' selects the first pair of bounds.
                    If GVSurfaceName(Kou, 1) = 1 Then
                        aElevationData = CreateElevationRegions(surface, KanrichiL1, KanrichiU1, ColorIndex)
                    Else
                        aElevationData = CreateElevationRegions(surface, KanrichiL2, KanrichiU2, ColorIndex)
                    End If

                    ' And we attach the returned array of
                    ' elevation data to our surface
                    surface.Analysis.SetElevationData(aElevationData)

                    tr.Commit()
                End Using
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Creates one grid volume surface per feature line, named after that line and spanning the two
    ''' named surfaces, both looked up as TIN surfaces. It returns False, creating nothing, when the
    ''' drawing has no feature lines, and True otherwise; the ids of the new surfaces are not kept.
    ''' </summary>
    Public Function makeGridVolume2(ByVal baseSurfaceName As String, ByVal comparisonSurfaceName As String) As Boolean
        Dim FObs As Integer
        Dim FlineData As New FlineDataInfo
        Dim retVal As Boolean
        Dim baseSurfaceId As ObjectId = GetSurfaceID(0, baseSurfaceName)
        Dim comparisonSurfaceId As ObjectId = GetSurfaceID(0, comparisonSurfaceName)
        FlineData = GetFeauturelineList()
        If FlineData.FlineDataNo > 0 Then
            For FObs = 0 To FlineData.FlineDataNo - 1
                Dim surfName As String = FlineData.FlineData(FObs).FlineName
                Dim objId As ObjectId = FlineData.FlineData(FObs).FlineObjectId
                CreateGridVolumeSurface(surfName, baseSurfaceId, comparisonSurfaceId, objId)
            Next
            retVal = True
        Else
            retVal = False
        End If
        makeGridVolume2 = retVal
    End Function

    ''' <summary>
    ''' Variant that builds each surface inline at a fixed 0.5 spacing in X and Y instead of
    ''' GridInterval, inside one transaction without a document lock. After each rebuild it collects
    ''' mean, maximum and minimum elevation and point count. Area and the three bounded counts are
    ''' stored as 0 and the interpolate flag as True.
    ''' </summary>
    Public Function makeGridVolumeSurf(ByVal baseSurfaceName As String, ByVal comparisonSurfaceName As String) As SurfDataInfo

        Using trans As Transaction = _
          Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()
            Dim oAcadVBDotNetCls As New ACADVBDotNetCls
            Dim FObs As Integer
            Dim FlineData As New FlineDataInfo

            Dim baseSurfaceId As ObjectId = GetSurfaceID(0, baseSurfaceName)
            Dim comparisonSurfaceId As ObjectId = GetSurfaceID(0, comparisonSurfaceName)
            FlineData = GetFeauturelineList()
            ' The result is created before the loop, so a drawing with no feature lines yields an
            ' empty list rather than Nothing.
            makeGridVolumeSurf = New SurfDataInfo

            For FObs = 0 To FlineData.FlineDataNo - 1

                Dim surfName As String = FlineData.FlineData(FObs).FlineName

                Dim FeatureID As ObjectId = FlineData.FlineData(FObs).FlineObjectId

                Dim curveIds() As ObjectId = {FeatureID}

                Dim GridVolSurfId As ObjectId = _
                    GridVolumeSurface.Create(surfName, _
                                baseSurfaceId, _
                                comparisonSurfaceId, _
                                0.5, 0.5, 0.0)

                Dim surface As GridVolumeSurface = _
                    GridVolSurfId.GetObject(OpenMode.ForWrite)

                ' Same DataClip boundary as in CreateGridVolumeSurface: the feature line limits
                ' the grid to the data inside it.
                surface.BoundariesDefinition. _
                    AddBoundaries(New ObjectIdCollection(curveIds), _
                               BOUNDARY_INTERVAL, _
                              Autodesk.Civil.SurfaceBoundaryType.DataClip, _
                              True)

                ' Rebuild must come before reading general properties, otherwise the statistics
                ' would not reflect the new boundary.
                surface.Rebuild()

                Dim generalProperties As GeneralSurfaceProperties = surface.GetGeneralProperties()
                Dim volumeProperties As GridVolumeSurfaceVolumeProperties = surface.GetVolumeProperties()

                makeGridVolumeSurf.Add(surface.Name, _
                                       generalProperties.MeanElevation, _
                                       generalProperties.MaximumElevation, _
                                       generalProperties.MinimumElevation, _
                                       generalProperties.NumberOfPoints, 0, 0, 0, 0, True)

                curveIds = Nothing
                surface.Dispose()

            Next
            trans.Commit()

        End Using

    End Function

    ''' <summary>
    ''' Prompts for the feature line tied to fname. Nothing is returned and nothing is printed when
    ''' the user cancels or picks something else.
    ''' </summary>
    Public Function SelectFlineNameCommand(ByVal fname As String) As FeatureLine
        Dim ftLine As FeatureLine = Nothing
        ftLine = SelectFautureLine(fname)
        If Not (ftLine Is Nothing) Then

            Dim strcurve As String = ""

            SelectFlineNameCommand = ftLine

            ' The selected line's name and area are echoed to the command line. The returned line is
            ' closed with its transaction, so they are read through one that opens it again.
            Using trans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
                ftLine = trans.GetObject(ftLine.ObjectId, OpenMode.ForRead)
                strcurve &= vbLf & "Feauture Line(Name) : " & _
                        ftLine.Name & ", (Area) : " & _
                                  Convert.ToString(ftLine.Area)
                trans.Commit()
            End Using

            Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(strcurve)
        Else
            SelectFlineNameCommand = Nothing
        End If


    End Function

    ''' <summary>
    ''' Lists every grid volume surface in the drawing with its elevation statistics. The area is
    ''' looked up by the surface's own name, which works because makeGridVolume2 names each volume
    ''' surface after its feature line. On an exception it shows an alert and returns Nothing.
    ''' </summary>
    Public Function GetSurface() As SurfDataInfo

        Using trans As Transaction = _
      Application. _
        DocumentManager.MdiActiveDocument. _
        Database.TransactionManager. _
          StartTransaction()

            Dim cDoc As Autodesk.Civil.ApplicationServices.CivilDocument = _
                Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
            Try

                Dim objidCol As ObjectIdCollection = cDoc.GetSurfaceIds()

                GetSurface = New SurfDataInfo
                For Each id As ObjectId In objidCol
                    Dim surf As Autodesk.Civil.DatabaseServices.Surface = id.GetObject(OpenMode.ForRead)


                    ' Only grid volume surfaces pass both checks; TIN and other surface types are
                    ' skipped without adding a row.
                    If Not TypeOf (surf) Is TinSurface Then
                        If TypeOf (surf) Is GridVolumeSurface Then
                            Dim gProp As GeneralSurfaceProperties = _
                                    DirectCast(surf, GridVolumeSurface).GetGeneralProperties()

                            Dim gvVolumeProp As GridVolumeSurfaceVolumeProperties = DirectCast(surf, GridVolumeSurface).GetVolumeProperties()

                            Dim Area As Double

                            Area = GetFeautureLineArea(surf.Name)

                            GetSurface.Add(surf.Name, gProp.MeanElevation, gProp.MaximumElevation, gProp.MinimumElevation, gProp.NumberOfPoints, Area, 0, 0, 0, True)

                        End If
                    End If
                Next

                trans.Commit()
            Catch e As System.SystemException
                Application.ShowAlertDialog("Sample PerformProfileDemo Failed!")
                GetSurface = Nothing
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using


    End Function

    ''' <summary>
    ''' Main data pass over the rows of GVSurfaceName. For each grid volume surface it shows
    ''' progress, gets the 2D area, and samples the grid through GetGridVolumeSurfaceElevation with
    ''' the bounds chosen by the type flag. It then reads the shared counters that call left behind
    ''' to build one result row per surface. The document lock is held for the whole pass, and the
    ''' progress form is shown modeless while it runs.
    ''' </summary>
    Public Function GetGridVolSurfaceData(ByVal GVSurfaceName(,) As String, ByVal Gx As Double, ByVal Gy As Double) As SurfDataInfo

        Using doc As DocumentLock = Application.DocumentManager.MdiActiveDocument.LockDocument()
            frmProgress = New frmProcess()
            Application.ShowModelessDialog(frmProgress)

            Using trans As Transaction = _
          Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

                Dim cDoc As Autodesk.Civil.ApplicationServices.CivilDocument = _
                    Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

                ' Shows the total row count after a slash, e.g. "/ 3" for three rows, next to the
                ' current row number set below.
                frmProgress.lblGVSFNo.Text = "/ " & CStr(UBound(GVSurfaceName, 1) + 1)
                frmProgress.lblGVSFNo.Update()
                frmProgress.Label1.Update()
                frmProgress.Label2.Update()
                frmProgress.Label3.Update()
                frmProgress.Label4.Update()
                frmProgress.Label5.Update()
                Try
                    Dim objidCol As ObjectIdCollection = cDoc.GetSurfaceIds()
                    GetGridVolSurfaceData = New SurfDataInfo
                    For Kou As Integer = 0 To UBound(GVSurfaceName, 1) - 0
                        Dim id As Object = GetSurfaceID(1, GVSurfaceName(Kou, 0)) 'GridVolumeSurface
                        Dim KoushuChosa As Integer = GVSurfaceName(Kou, 1)
                        Dim surf As Autodesk.Civil.DatabaseServices.Surface = id.GetObject(OpenMode.ForWrite)


                        ' Only rows whose surface is a grid volume surface produce a result row,
                        ' so the result can hold fewer rows than GVSurfaceName.
                        If Not TypeOf (surf) Is TinSurface Then
                            If Not TypeOf (surf) Is TinVolumeSurface Then
                                If Not TypeOf (surf) Is GridSurface Then
                                    If TypeOf (surf) Is GridVolumeSurface Then
                                        Dim gvSurf As GridVolumeSurface

                                        gvSurf = surf
                                        Dim gProp As GeneralSurfaceProperties = gvSurf.GetGeneralProperties()

                                        Dim gvVolumeProp As GridVolumeSurfaceVolumeProperties = gvSurf.GetVolumeProperties()
                                        Dim interpolate As Boolean
                                        ' interpolate is handed to Get2DArea, and whatever value
                                        ' it holds afterwards is stored in the result row.
                                        Dim Area As Double = Get2DArea(gvSurf, interpolate)
                                        frmProgress.txtNo.Text = Kou + 1
                                        frmProgress.txtNo.Update()
                                        frmProgress.txtSurfaceName.Text = GVSurfaceName(Kou, 0)
                                        frmProgress.txtSurfaceName.Update()
                                        If GVSurfaceName(Kou, 1) = 1 Then
                                            ' The returned point collection is ignored; only the
                                            ' shared fields this call sets (and the optional CSV
                                            ' it writes) are used. It reopens the surface by name
                                            ' in its own transaction.
                                            GetGridVolumeSurfaceElevation(Gx, Gy, GVSurfaceName(Kou, 0), KanrichiL1, KanrichiU1)
                                        Else
                                            GetGridVolumeSurfaceElevation(Gx, Gy, GVSurfaceName(Kou, 0), KanrichiL2, KanrichiU2)
                                        End If

                                        ' The average covers only points inside the unscaled
                                        ' bounds, e.g. Total 1.2 over 40 points gives 0.03. When
                                        ' no point is inside, the average stays 0, while zmin and
                                        ' MaxElevation keep their starting values of 99999999.9999
                                        ' and -99999999.9999.
                                        Dim AvgElevation As Double = 0
                                        If KanriPoint100 > 0 Then
                                            AvgElevation = Total / KanriPoint100
                                        End If
                                        ' Row order is name, average, maximum, minimum, all-points
                                        ' count, area, then the full, 80% and 50% counts and the
                                        ' interpolate flag.
                                        GetGridVolSurfaceData.Add(surf.Name, AvgElevation, MaxElevation, zmin, KanriPointAll, Area, _
                                                                KanriPoint100, KanriPoint80, KanriPoint50, interpolate)

                                    End If
                                End If
                            End If
                        End If
                    Next

                    trans.Commit()

                Catch e As System.SystemException
                    Application.ShowAlertDialog("Sample PerformProfileDemo Failed!")
                    ' On any caught exception the whole result is discarded and Nothing is
                    ' returned, even if earlier rows succeeded.
                    GetGridVolSurfaceData = Nothing
                    If Not trans Is Nothing Then
                        trans.Abort()
                    End If
                Finally
                    ' Runs on both the success and failure paths, so the progress window is always
                    ' closed before the method returns.
                    If Not trans Is Nothing Then
                        frmProgress.Dispose()
                        trans.Dispose()
                    End If
                End Try
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Samples the named grid volume surface on a lattice that starts at its minimum X/Y corner and
    ''' steps by GridInterval up to the maximum corner. Each sampled value is tested against the
    ''' bounds at full, 80% and 50% width, and the shared counters and extremes are updated along
    ''' the way. It returns every sampled point with an elevation, and it writes those points to a
    ''' CSV file when CSV output is on.
    ''' </summary>
    Public Function GetGridVolumeSurfaceElevation(ByVal GxCenter As Double, ByVal GyCenter As Double, ByVal TurgetVolSurfaceName As String, _
                            ByVal KanrichiL As Double, ByVal KanrichiU0 As Double) As Point3dCollection

        Using trans As Transaction = _
          Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

            Dim conId As ObjectId = GetSurfaceID(1, TurgetVolSurfaceName)

            Dim grSurface As GridVolumeSurface = TryCast(conId.GetObject(OpenMode.ForRead), GridVolumeSurface)
            ' Find elevation info

            Dim grSurfProp As GeneralSurfaceProperties = grSurface.GetGeneralProperties()

            Dim Gx1 As Double = grSurfProp.MinimumCoordinateX
            Dim Gy1 As Double = grSurfProp.MinimumCoordinateY
            Dim Gx2 As Double = grSurfProp.MaximumCoordinateX
            Dim Gy2 As Double = grSurfProp.MaximumCoordinateY

            Dim KanrichiU As Double

            ' An upper bound of 0 means no upper limit: it is replaced by 99999.99, so bounds
            ' (-0.05, 0) count every value from -0.05 upward.
            If KanrichiU0 = 0 Then
                KanrichiU = 99999.99
            Else
                KanrichiU = KanrichiU0
            End If

            Dim GridXYPntColliction As New Point2dCollection
            ' Both loops include the end value when it is reached exactly; extents 100 to 103 with
            ' spacing 1 give X columns 100, 101, 102 and 103. The points are stored column by
            ' column.
            For TmpGridX As Double = Gx1 To Gx2 Step GridInterval
                For TmpGridY As Double = Gy1 To Gy2 Step GridInterval
                    GridXYPntColliction.Add(New Point2d(TmpGridX, TmpGridY))
                Next
            Next

            frmProgress.ProgressBar1.Minimum = 0
            frmProgress.ProgressBar1.Maximum = GridXYPntColliction.Count - 1

            Dim CurrentElevation As Object
            GetGridVolumeSurfaceElevation = New Point3dCollection
            ' The accumulators are reset on every call, so after it returns they describe only
            ' this surface. zmin and MaxElevation start at opposite extremes so the first
            ' in-bounds point replaces both.
            Total = 0
            zmin = 99999999.9999
            MaxElevation = -zmin
            KanriPoint80 = 0
            KanriPoint50 = 0
            KanriPoint100 = 0
            KanriPointAll = 0

            For TmpGridXY As Integer = 0 To GridXYPntColliction.Count - 1

                frmProgress.ProgressBar1.Value = TmpGridXY

                CurrentElevation = GetElevationAtXY(grSurface, _
                                                    GridXYPntColliction.Item(TmpGridXY).X, _
                                                    GridXYPntColliction.Item(TmpGridXY).Y)

                ' Points where the surface has no elevation (GetElevationAtXY returned Nothing)
                ' are left out of every count, the returned collection and the CSV file.
                If Not CurrentElevation Is Nothing Then
                    ' Inclusive test on the unscaled bounds; only points that pass it feed
                    ' KanriPoint100, Total, zmin and MaxElevation. With bounds -0.05 and 0.05, a
                    ' value of 0.03 passes.
                    If KanrichiL <= CurrentElevation And CurrentElevation <= KanrichiU Then
                        KanriPoint100 += 1
                        If CurrentElevation < zmin Then
                            zmin = CurrentElevation
                        End If
                        If CurrentElevation > MaxElevation Then
                            MaxElevation = CurrentElevation
                        End If

                        Total += CurrentElevation
                    End If

                    ' Both bounds are scaled by 0.8, so -0.05 and 0.05 become -0.04 and 0.04: 0.03
                    ' is counted and 0.045 is not. The three tests are independent, so with a
                    ' lower bound at or below zero and an upper bound at or above zero, a point
                    ' counted at 50% is also counted at 80% and at full width.
                    If KanrichiL * 0.8 <= CurrentElevation And CurrentElevation <= KanrichiU * 0.8 Then
                        KanriPoint80 += 1
                    End If

                    If KanrichiL * 0.5 <= CurrentElevation And CurrentElevation <= KanrichiU * 0.5 Then
                        KanriPoint50 += 1
                    End If

                    ' Counts every point that returned an elevation, whether or not it fell inside
                    ' any bounds.
                    KanriPointAll += 1
                    frmProgress.txtKanri50.Text = KanriPoint50
                    frmProgress.txtKanri50.Update()

                    frmProgress.txtKanri80.Text = KanriPoint80
                    frmProgress.txtKanri80.Update()

                    ' CurrentElevation is an Object holding the value returned by
                    ' FindElevationAtXY, converted to Double here for the Z coordinate.
                    GetGridVolumeSurfaceElevation.Add _
                        (New Point3d(GridXYPntColliction(TmpGridXY).X, _
                        GridXYPntColliction(TmpGridXY).Y, CurrentElevation))
                End If

            Next

            ' The file path is OutFileFolderName, a backslash, the surface name and ".csv", so a
            ' surface name must be valid as a file name.
            If (INITIALFILENAME.CsvOutput) Then
                WriteTempFile2(GetGridVolumeSurfaceElevation, OutFileFolderName & "\" & TurgetVolSurfaceName & ".csv")
            End If

        End Using
    End Function

    ''' <summary>
    ''' Finds a surface by exact name and by its type display name, accepting either the Japanese or
    ''' the English form. SurfaceType 0 means TIN, and any other value means grid, which the callers
    ''' use for grid volume surfaces. The first match wins. A name that is not found returns a null
    ''' id without any message; the alert appears only when an exception is caught.
    ''' </summary>
    Public Function GetSurfaceID(ByVal SurfaceType As Integer, ByVal Surfacename As String) As ObjectId
        Dim SurfaceDisplayName, SurfaceDisplayNameEnglish As String
        If SurfaceType = 0 Then
            SurfaceDisplayName = "TIN サーフェス"
            SurfaceDisplayNameEnglish = "TIN Surface"

        Else
            SurfaceDisplayName = "グリッド サーフェス"
            SurfaceDisplayNameEnglish = "Grid Surface"
        End If

        GetSurfaceID = Nothing

        Using trans As Transaction = _
      Application. _
        DocumentManager.MdiActiveDocument. _
        Database.TransactionManager. _
          StartTransaction()

            Dim cDoc As Autodesk.Civil.ApplicationServices.CivilDocument = _
                Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument

            Try

                Dim objidCol As ObjectIdCollection = cDoc.GetSurfaceIds()

                For Each id As ObjectId In objidCol
                    Dim surf As Autodesk.Civil.DatabaseServices.Surface = id.GetObject(OpenMode.ForRead)

                    If (surf.DisplayName = SurfaceDisplayName Or surf.DisplayName = SurfaceDisplayNameEnglish) And surf.Name = Surfacename Then
                        GetSurfaceID = surf.ObjectId
                        Exit For
                    End If
                Next

                trans.Commit()
            Catch e As System.SystemException
                Application.ShowAlertDialog("サーフェス名(" & Surfacename & ")が見つかりませんでした。")
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Creates a grid volume surface between the two surfaces with GridInterval spacing in X and Y
    ''' and an orientation of 0. It clips the surface to the single feature line given by curveId
    ''' and returns the new id. It takes its own document lock, so it can be called from the
    ''' modeless form.
    ''' </summary>
    Public Function CreateGridVolumeSurface(ByVal surfName As String, _
                                         ByVal baseSurfaceId As ObjectId, _
                                         ByVal comparisonSurfaceId As ObjectId, _
                                         ByVal curveId As ObjectId) As ObjectId

        ' First we ensure the document is locked,
        ' as we'll be altering the surface...

        Using doc As DocumentLock = _
          Application.DocumentManager.MdiActiveDocument.LockDocument()

            Using trans As Transaction = _
              Application. _
                DocumentManager.MdiActiveDocument. _
                Database.TransactionManager. _
                  StartTransaction()


                Dim curveIds() As ObjectId = {curveId}

                Dim GridVolSurfId As ObjectId = _
                  GridVolumeSurface.Create(surfName, _
                                           baseSurfaceId, _
                                             comparisonSurfaceId, _
                                               GridInterval, GridInterval, 0.0)

                Dim surface As GridVolumeSurface = _
                  GridVolSurfId.GetObject(OpenMode.ForWrite)

                ' BOUNDARY_INTERVAL goes in the midordinate-distance argument of AddBoundaries. It
                ' controls how finely curved boundary segments are tessellated.
                ' A DataClip boundary restricts the grid to data inside the feature line. The
                ' final True requests a non-destructive boundary.
                surface.BoundariesDefinition. _
                    AddBoundaries( _
                      New ObjectIdCollection(curveIds), _
                      BOUNDARY_INTERVAL, _
                      Autodesk.Civil.SurfaceBoundaryType.DataClip, _
                      True)

                ' Rebuild applies the new boundary so that later property and elevation queries
                ' see the clipped grid.
                surface.Rebuild()

                CreateGridVolumeSurface = surface.ObjectId

                trans.Commit()
            End Using
        End Using


    End Function

    ''' <summary>
    ''' Lists every surface of any type with its name, id, type display name and extents, plus a
    ''' midpoint for X, Y and elevation. Each midpoint is rounded down to a multiple of 0.5.
    ''' </summary>
    Public Function GetSurfaceData() As SURFACELISTINFO

        Dim oSURFACELISTINFO As New SURFACELISTINFO
        GetSurfaceData = oSURFACELISTINFO
        Using trans As Transaction = _
      Application. _
        DocumentManager.MdiActiveDocument. _
        Database.TransactionManager. _
          StartTransaction()

            Dim cDoc As Autodesk.Civil.ApplicationServices.CivilDocument = _
                Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
            Try

                Dim objidCol As ObjectIdCollection = cDoc.GetSurfaceIds()

                For Each id As ObjectId In objidCol
                    Dim surf As Autodesk.Civil.DatabaseServices.Surface = id.GetObject(OpenMode.ForRead)
                    Dim generalProperties As GeneralSurfaceProperties = surf.GetGeneralProperties()


                    Dim SurfaceMinCoordiNateX As Double = generalProperties.MinimumCoordinateX : Dim SurfaceMinCoordinateY As Double = generalProperties.MinimumCoordinateY
                    Dim SurfaceMinElevation As Double = generalProperties.MinimumElevation : Dim SurfaceMaxCoordiNateX As Double = generalProperties.MaximumCoordinateX
                    Dim SurfaceMaxCoordiNateY As Double = generalProperties.MaximumCoordinateY : Dim SurfaceMaxElevation As Double = generalProperties.MaximumElevation
                    ' Int rounds down, so a midpoint of 101.05 gives 202.1, then 202, then 101.0,
                    ' and a midpoint of -3.3 gives -6.6, then -7, then -3.5.
                    Dim SurfaceAvgCoordiNateX As Double = Int(((SurfaceMinCoordiNateX + SurfaceMaxCoordiNateX) * 0.5) / 0.5) * 0.5
                    Dim SurfaceAvgCoordiNateY As Double = Int(((SurfaceMinCoordinateY + SurfaceMaxCoordiNateY) * 0.5) / 0.5) * 0.5
                    Dim SurfaceAvgElevation As Double = Int(((SurfaceMinElevation + SurfaceMaxElevation) * 0.5) / 0.5) * 0.5


                    oSURFACELISTINFO.Add(surf.Name, surf.ObjectId, surf.DisplayName, _
                                        SurfaceAvgCoordiNateX, SurfaceAvgCoordiNateY, SurfaceAvgElevation, _
                                        SurfaceMinCoordiNateX, SurfaceMinCoordinateY, SurfaceMinElevation, _
                                        SurfaceMaxCoordiNateX, SurfaceMaxCoordiNateY, SurfaceMaxElevation)

                Next

                ' This is the same object assigned at the start, so when an exception stops the
                ' loop, the caller still gets the surfaces listed before the failure.
                GetSurfaceData = oSURFACELISTINFO
                trans.Commit()
            Catch e As System.SystemException
                Application.ShowAlertDialog("サーフェス情報が見つかりませんでした。")
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns the number of COGO points in the drawing, or 0 when reading it throws.
    ''' </summary>
    Public Function GetCogoSum() As Integer

        Dim CogoSum As Integer = 0

        Using trans As Transaction = _
           Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

            Try
                CogoSum = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints.Count


            Catch e As System.SystemException
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using

        Return CogoSum

    End Function

    ''' <summary>
    ''' Returns the drawing's COGO point collection, or Nothing when reading it throws.
    ''' </summary>
    Public Function GetCogoAllObjects() As Autodesk.Civil.DatabaseServices.CogoPointCollection

        Dim objCogoCol As Autodesk.Civil.DatabaseServices.CogoPointCollection = Nothing

        Using trans As Transaction = _
           Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

            Try
                objCogoCol = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints

            Catch e As System.SystemException
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
            End Try
        End Using

        Return objCogoCol

    End Function

    ''' <summary>
    ''' cogoIds is the list of points to keep: every COGO point whose id is not in the array is
    ''' removed by point number, so an empty array removes all points. It returns False when an
    ''' exception is caught, and because the transaction is then aborted, none of the removals from
    ''' that call remain.
    ''' </summary>
    Public Function DeleteCogo(ByVal cogoIds() As ObjectId) As Boolean


        Dim ret As Boolean = True
        Dim flagDelete As Boolean = True

        Using doc As DocumentLock = _
          Application.DocumentManager.MdiActiveDocument.LockDocument()

            Using trans As Transaction = _
              Application. _
                DocumentManager.MdiActiveDocument. _
                Database.TransactionManager. _
                  StartTransaction()
                Try

                    Dim cogoPoints As CogoPointCollection = _
                        Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints

                    For Each pntId As ObjectId In cogoPoints

                        Dim cp As CogoPoint = _
                            TryCast(pntId.GetObject(OpenMode.ForRead), CogoPoint)

                        flagDelete = True

                        For Each cogoId As ObjectId In cogoIds
                            If cp.ObjectId = cogoId Then
                                flagDelete = False
                                Exit For

                            End If
                        Next

                        If flagDelete = True Then
                            cogoPoints.Remove(cp.PointNumber)
                        End If

                    Next

                    trans.Commit()

                Catch e As System.SystemException
                    If Not trans Is Nothing Then
                        trans.Abort()
                    End If
                    ret = False
                End Try
            End Using
        End Using
        Return ret
    End Function

    ' 座標記録をリスト化
    Public Sub SetCogoExportCSVBound(sx As Double, sy As Double, sz As Double, ex As Double, ey As Double, ez As Double, Optional bFirst As Boolean = False)

        ' With bFirst set, the array is restarted at one element. Otherwise ReDim Preserve to
        ' upper bound nCount adds one slot at the end; a length of 2 becomes 3, and the new pair
        ' goes to index 2. An empty array with bFirst unset also grows to one element.
        Dim nCount As Integer = m_aGridDoryoBaunds.Length

        If bFirst <> False Then
            nCount = 0
            ' １件目なのか？
            ReDim m_aGridDoryoBaunds(nCount)
        Else
            ReDim Preserve m_aGridDoryoBaunds(nCount)
        End If

        m_aGridDoryoBaunds(nCount).StartPoint.X = sx
        m_aGridDoryoBaunds(nCount).StartPoint.Y = sy
        m_aGridDoryoBaunds(nCount).StartPoint.Z = sz

        m_aGridDoryoBaunds(nCount).EndPoint.X = ex
        m_aGridDoryoBaunds(nCount).EndPoint.Y = ey
        m_aGridDoryoBaunds(nCount).EndPoint.Z = ez

    End Sub

    ''' <summary>
    ''' Uses the same keep-list rule as DeleteCogo, but instead of removing points it records the
    ''' locations of the points not in cogoIds in m_colPoint. The collection is emptied first and
    ''' emptied again if an exception is caught.
    ''' </summary>
    Public Sub CogoRetainPoint(ByVal cogoIds() As ObjectId)

        m_colPoint = New Point3dCollection()
        Dim flagDelete As Boolean = True

        Using trans As Transaction = Application.DocumentManager.MdiActiveDocument.Database.TransactionManager.StartTransaction()
            Try
                Dim cogoPoints As CogoPointCollection = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints
                For Each pntId As ObjectId In cogoPoints
                    Dim cp As CogoPoint = TryCast(pntId.GetObject(OpenMode.ForRead), CogoPoint)
                    flagDelete = True
                    For Each cogoId As ObjectId In cogoIds
                        If cp.ObjectId = cogoId Then
                            flagDelete = False
                            Exit For
                        End If
                    Next

                    If flagDelete = True Then
                        Dim pnt As Autodesk.AutoCAD.Geometry.Point3d = New Autodesk.AutoCAD.Geometry.Point3d(cp.Location.X, cp.Location.Y, cp.Location.Z)
                        m_colPoint.Add(pnt)
                    End If
                Next
                trans.Commit()
            Catch ex As System.SystemException
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
                m_colPoint = New Point3dCollection()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Exports the COGO points that are not in cogoIds and whose X and Y exactly equal a position
    ''' stored in m_colPoint, so CogoRetainPoint must run first. If m_colPoint is empty, no point is
    ''' collected. bFirst is passed unchanged to WriteTempFile3D. It returns False when an exception
    ''' is caught.
    ''' </summary>
    Public Function CogoExportCSV(ByVal cogoIds() As ObjectId, ByVal outputFileName As String, Optional bFirst As Boolean = False) As Boolean

        Dim ret As Boolean = True
        Dim flagDelete As Boolean = True

        Using trans As Transaction = _
           Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()
            Try
                Dim colPoint As Autodesk.AutoCAD.Geometry.Point3dCollection = New Autodesk.AutoCAD.Geometry.Point3dCollection()

                Dim cogoPoints As CogoPointCollection = _
                    Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints

                For Each pntId As ObjectId In cogoPoints

                    Dim cp As CogoPoint = _
                        TryCast(pntId.GetObject(OpenMode.ForRead), CogoPoint)

                    flagDelete = True

                    For Each cogoId As ObjectId In cogoIds
                        If cp.ObjectId = cogoId Then
                            flagDelete = False
                            Exit For

                        End If
                    Next

                    If flagDelete = True Then

                        'グリッド敷地を超える座標を除外する
                        For i = 0 To m_colPoint.Count - 1
                            ' Exact floating-point equality, which matches when m_colPoint was
                            ' filled from these same points.
                            If cp.Location.X = (m_colPoint.Item(i).X) And cp.Location.Y = (m_colPoint.Item(i).Y) Then

                                Dim pnt As Autodesk.AutoCAD.Geometry.Point3d = New Autodesk.AutoCAD.Geometry.Point3d(cp.Location.X, cp.Location.Y, cp.Location.Z)
                                colPoint.Add(pnt)

                                Exit For

                            End If
                        Next
                    End If

                Next
                Call ACADVBDotNetCls.WriteTempFile3D(colPoint, outputFileName, bFirst)

                trans.Commit()
            Catch ex As System.SystemException
                If Not trans Is Nothing Then
                    trans.Abort()
                End If
                ret = False
            End Try
        End Using
        Return ret
    End Function

    ' "FeatureLine"のオブジェクトＩＤをプロンプトを表示してユーザーに選択させる
    Private Function promptForFeatureLine(ByVal msg As String) As ObjectId

        ' Uses the editor captured when the instance was created. It returns a null id when the
        ' user cancels or the prompt fails.
        Dim peo As New PromptEntityOptions("" + vbLf + msg)
        peo.SetRejectMessage("" + vbLf + _
           "The selected object is not a " + _
           "FeatureLine.")
        ' With exactMatch set to False, classes derived from FeatureLine are also accepted.
        peo.AddAllowedClass(GetType(FeatureLine), False)

        Dim per As PromptEntityResult = _
           m_Editor.GetEntity(peo)

        If per.Status = PromptStatus.OK Then
            Return per.ObjectId
        Else
            Return ObjectId.Null
        End If

    End Function

    ' "TIN Surface"のオブジェクトＩＤをプロンプトを表示してユーザーに選択させる
    Private Function promptForTinSurface(ByVal txtString As String) As ObjectId

        Dim ed As Editor = _
        Application.DocumentManager.MdiActiveDocument.Editor()


        Dim peo As New PromptEntityOptions("" + vbLf + "Select a " + "TIN Surface" + ": ")
        peo.SetRejectMessage("" + vbLf + _
           "The selected object is not a " + "TIN Surface" + ".")
        ' Any class derived from Surface passes this filter because exactMatch is False.
        peo.AddAllowedClass(GetType(Autodesk.Civil.DatabaseServices.Surface), False)

        Dim per As PromptEntityResult = ed.GetEntity(peo)

        If per.Status = PromptStatus.OK Then
            Return per.ObjectId
        Else
            Return ObjectId.Null
        End If

    End Function

    ' グリッドポイントを書き込む
    Public Shared Sub WriteTempFile2( _
         ByVal pnt3dList As Point3dCollection, _
         ByVal FileName As String)

        ' シフトＪＩＳにてエクスポート
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        ' Code-page encodings such as shift_jis must be registered with the provider on .NET Core
        ' and later before GetEncoding can return them. The False argument makes the writer
        ' overwrite an existing file.
        Dim writer As StreamWriter = _
            New StreamWriter(FileName, False, Encoding.GetEncoding("shift_jis"))

        For i = 0 To pnt3dList.Count - 1
            ' Each line is "X,Y,Z," with a trailing comma and CRLF; CStr formats numbers using the
            ' current culture.
            writer.Write(CStr(pnt3dList(i).X) & "," & CStr(pnt3dList(i).Y) & "," & CStr(pnt3dList(i).Z) & "," & vbCrLf)
        Next

        writer.Close()

    End Sub

    '' 計画線を選択させる関数
    Public Function SelectFautureLine(ByVal fname As String) As FeatureLine
        Dim peo As New PromptEntityOptions("" & vbLf & "DS> " & fname & "に対応する計画線を選択してください: ")
        Dim ed As Editor = _
            Application.DocumentManager.MdiActiveDocument.Editor()

        peo.SetRejectMessage("" & vbLf & "DS> 計画線ではありません !")
        ' exactMatch True accepts FeatureLine itself but not derived classes.
        peo.AddAllowedClass(GetType(FeatureLine), True)

        Dim per As PromptEntityResult = ed.GetEntity(peo)

        If per.Status = PromptStatus.OK Then
            Dim ftLineId As ObjectId = per.ObjectId

            Using trans As Transaction = _
                Application. _
                DocumentManager.MdiActiveDocument. _
                Database.TransactionManager. _
                StartTransaction()

                Dim ftLine As FeatureLine = _
                DirectCast(ftLineId.GetObject(OpenMode.ForWrite), FeatureLine)

                SelectFautureLine = ftLine

            End Using

        Else
            SelectFautureLine = Nothing

        End If

    End Function

    '新規図面のアクティブドキュメントの名称（ファイルパスを含む）を取得する。
    Public Function GetActiveAcadDocumentName() As String

        ' For a saved drawing this includes the full file path.
        Return Application.DocumentManager.MdiActiveDocument.Name

    End Function

    '指定されたファイルパスにファイルをコピーする。
    Public Sub CopyFIle(ByVal orgFIleName As String, ByVal toFileName As String)

        Try
            ' The True argument overwrites an existing target. The timestamps are then reset so
            ' the copy shows the moment of copying rather than the source file's dates.
            My.Computer.FileSystem.CopyFile(orgFIleName, toFileName, True)
            FileDateUpdate(toFileName)

            Exit Sub
        Catch e As System.SystemException
            Application.ShowAlertDialog("出力ファイルの作成に失敗しました!　テンプレートファイルを確認してください。")

            ' Only the class-wide ts is touched here; it is aborted and disposed only if it has
            ' been set.
            If Not ts Is Nothing Then
                ts.Abort()  ' エラーの際の処理
            End If
        Finally
            If Not ts Is Nothing Then
                ts.Dispose()
            End If
        End Try

    End Sub

    'テキストファイルの日付を新ファイル生成日付に置き換える
    Public Sub FileDateUpdate(ByVal txtFileName As String)

        ' Each timestamp reads the clock separately, so the three values can differ slightly.
        File.SetCreationTime(txtFileName, System.DateTime.Now)
        File.SetLastWriteTime(txtFileName, System.DateTime.Now)
        File.SetLastAccessTime(txtFileName, System.DateTime.Now)

    End Sub


    ' 図面表示内容からプレビューデータを作成する
    Public Function CreatePreviewImage(ByVal fileName As String) As Boolean
        ' アクティブな図面を取得する
        Dim oDocument = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim result As Boolean = True

        If (oDocument Is Nothing) Then

            Return False

        End If

        ' プレビューイメージの幅、高さを設定
        Dim docSize As System.Windows.Size = oDocument.Window.DeviceIndependentSize
        ' プレビューイメージを作成する
        Using prevImg As Object = oDocument.CapturePreviewImage(Convert.ToUInt32(docSize.Width), Convert.ToUInt32(docSize.Height))
            ' イメージをファイルにセーブする
            prevImg.Save(fileName, GetFormat(fileName))

        End Using


        Return result


    End Function

    ''' <summary>
    ''' Picks an image format from the text after the last dot, cut to three characters and compared
    ''' in lower case, so ".TIFF" maps to Tiff. A name without a dot, or an extension not listed,
    ''' gives Png.
    ''' </summary>
    Public Shared Function GetFormat(ByVal filename As String) As System.Drawing.Imaging.ImageFormat

        Dim result As System.Drawing.Imaging.ImageFormat = System.Drawing.Imaging.ImageFormat.Png

        If filename.Contains(".") Then

            ' 拡張子に応じて選択
            Dim ext = filename.Substring(filename.LastIndexOf(".") + 1)

            If ext.Length > 3 Then
                ext = ext.Substring(0, 3)
            End If

            Select Case ext.ToLower

                Case "bmp"
                    result = System.Drawing.Imaging.ImageFormat.Bmp
                Case "gif"
                    result = System.Drawing.Imaging.ImageFormat.Gif
                Case "jpg"
                    result = System.Drawing.Imaging.ImageFormat.Jpeg
                Case "tif"
                    result = System.Drawing.Imaging.ImageFormat.Tiff
                Case "wmf"
                    result = System.Drawing.Imaging.ImageFormat.Wmf
                Case Else
                    result = System.Drawing.Imaging.ImageFormat.Png
            End Select
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns a lattice of points spaced GridInterval apart and aligned to the origin (Gx, Gy),
    ''' covering the bounding box of PntCol with at least one spare step on each side. With Gx = 10,
    ''' spacing 2 and points from X 3.5 to 15, the X range becomes 2 to 16, giving 8 columns.
    ''' </summary>
    Public Shared Function CalcGridArea(ByVal Gx As Double, ByVal Gy As Double, ByVal PntCol As Point2dCollection) As Point2dCollection

        Dim xtmp As Integer
        Dim GridX1 As Double = 99999999.99
        Dim GridY1 As Double = 99999999.99
        Dim GridX2 As Double = -99999999.99
        Dim GridY2 As Double = -99999999.99
        Dim CornerX As Double
        Dim CornerY As Double
        Dim PointNoX As Integer
        Dim PointNoY As Integer

        For xtmp = 0 To PntCol.Count - 1
            'グリッド敷地を探る
            GridX1 = Math.Min(GridX1, PntCol.Item(xtmp).X)
            GridY1 = Math.Min(GridY1, PntCol.Item(xtmp).Y)
            GridX2 = Math.Max(GridX2, PntCol.Item(xtmp).X)
            GridY2 = Math.Max(GridY2, PntCol.Item(xtmp).Y)
        Next

        'ｸﾞﾘｯﾄﾞ起点を算出する
        CornerX = Gx - ((Int((Gx - GridX1) / GridInterval) + 1.0) * GridInterval)
        CornerY = Gy - ((Int((Gy - GridY1) / GridInterval) + 1.0) * GridInterval)
        GridX1 = CornerX
        GridY1 = CornerY
        'ｸﾞﾘｯﾄﾞ終点を算出する
        CornerX = Gx + ((Int((GridX2 - Gx) / GridInterval) + 1.0) * GridInterval)
        CornerY = Gy + ((Int((GridY2 - Gy) / GridInterval) + 1.0) * GridInterval)
        GridX2 = CornerX
        GridY2 = CornerY

        'ｸﾞﾘｯﾄﾞ分割数を求める
        PointNoX = CInt((GridX2 - GridX1) / GridInterval)
        PointNoY = CInt((GridY2 - GridY1) / GridInterval)


        Dim AdjustXGap As Double
        Dim AdJustYGap As Double

        AdjustXGap = GridInterval / 2
        AdJustYGap = GridInterval / 2

        ' The offsets are zeroed after the half-interval assignment, so the points fall on the
        ' lattice lines rather than at cell centres.
        AdjustXGap = 0
        AdJustYGap = 0
        'ｸﾞﾘｯﾄﾞ設定を行う
        Dim CalGridX As Double
        Dim CalGridY As Double
        Dim Gridtmp As Integer
        Dim Gridtmp2 As Integer

        Dim PntResult As New Point2dCollection

        CalGridX = GridX1 + AdjustXGap
        ' Points are added column by column: all Y values for the first X, then the next X, giving
        ' (PointNoX + 1) × (PointNoY + 1) points in total.
        For Gridtmp = 0 To PointNoX
            CalGridY = GridY1 + AdJustYGap
            For Gridtmp2 = 0 To PointNoY
                PntResult.Add(New Point2d(CalGridX, CalGridY))
                CalGridY = CalGridY + GridInterval
            Next
            CalGridX = CalGridX + GridInterval

        Next

        CalcGridArea = PntResult
    End Function

    ''' <summary>
    ''' Returns the surface value at (x, y) as an Object, so callers can test for Nothing. Any
    ''' exception from FindElevationAtXY is caught and turned into Nothing, which
    ''' GetGridVolumeSurfaceElevation treats as a point without data.
    ''' </summary>
    Public Shared Function GetElevationAtXY(ByVal TargetGridVolSurface As GridVolumeSurface, ByVal x As Double, ByVal y As Double) As Object

        Using trans As Transaction = _
          Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

            Try
                GetElevationAtXY = TargetGridVolSurface.FindElevationAtXY(x, y)
            Catch ex As InvalidOperationException
                Return Nothing
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Same pattern as GetElevationAtXY, but for slope: any exception from FindSlopeAtXY is
    ''' returned as Nothing.
    ''' </summary>
    Public Shared Function GetSlopeAtXY(ByVal TargetGridVolSurface As GridVolumeSurface, ByVal x As Double, ByVal y As Double) As Object

        Using trans As Transaction = _
          Application. _
            DocumentManager.MdiActiveDocument. _
            Database.TransactionManager. _
              StartTransaction()

            Try
                GetSlopeAtXY = TargetGridVolSurface.FindSlopeAtXY(x, y)
            Catch ex As InvalidOperationException
                Return Nothing
            Catch ex As System.Exception
                Return Nothing
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes the shared field, so the new spacing applies to every instance and to the shared
    ''' helpers such as CalcGridArea.
    ''' </summary>
    Public Sub SetGridInterval(ByVal interval As Double)
        GridInterval = interval
    End Sub
    ''' <summary>
    ''' Loading and unloading the extension do no work here.
    ''' </summary>
    Public Sub Initialize() Implements IExtensionApplication.Initialize
    End Sub

    Public Sub Terminate() Implements IExtensionApplication.Terminate
    End Sub


End Class
