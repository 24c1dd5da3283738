' Defines the option set for loading DM files and the AutoCAD commands that open the loader
' dialog. COptionDm holds the defaults for scale, base point, layer names, 3D drawing, attribute
' units, map symbol and folder filter. DMLOAD keeps one COptionDm instance and hands that same
' object to frmDmTree, so the dialog reads and changes these settings directly. The alias command
' simply forwards to DMLOAD.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices


''' <summary>
''' DMLOADコマンドオプション設定クラス
''' </summary>
Public Class COptionDm
    Public GeoScale As Double = 1
    Public BaseX As Double = 0
    Public BaseY As Double = 0
    Public LayFrame As String = "frame"
    Public LayerFrameId As String = "frameid"

    Public Draw3D As Boolean = True ''<z値外し "A"

    Public ElevationFromAttribute As Boolean = True
    Public AttachObjectData As Boolean = True

    '属性単位
    Public Enum eZokuseiUnit
        Millimeter ''デフォルト
        Centimeter
        Meter
    End Enum

    Public ZokuseiUnit As eZokuseiUnit = eZokuseiUnit.Millimeter

    '国土数値 記号 [D]
    Public Enum eMapSymbole
        NoneSymbol '国土交通データ
        Circle
        Point
        NoSymbol
    End Enum
    Public MapSym As eMapSymbole = eMapSymbole.Point ''国土数値データ

    ''フォルダ読込フィルタ
    Public Enum eFolderSelct
        ''' <summary>
        ''' Numbering starts at 1, so the other members are 2 to 5 and no member has the value 0.
        ''' </summary>
        DmFolder = 1 ''.dm
        DmfFolder ''.dmf
        SIN ''.sindy
        KihFolder ''.kihon
        ALL ''.*
    End Enum

    Public FolderExt As eFolderSelct = eFolderSelct.DmFolder

    ''Default Path 
    Public FolderDefaultPath As String = "C:\"


End Class

''' <summary>
''' コマンドクラス
''' </summary>
''' <remarks></remarks>
Public Class DMLoad

    ''' <summary>
    ''' Commands below pass this same object into every dialog they open, so changes made in one
    ''' dialog are seen by the next one.
    ''' </summary>
    Public dmOpt As New COptionDm

    <CommandMethod("AECCJPDMLD")>
    Public Sub RunDmLoadAlias()
        DMLOAD()
        Return
    End Sub

    <CommandMethod("DMLOAD")>
    Public Sub DMLOAD()
        Dim dmform As New frmDmTree
        Try
            'form表示
            dmform.fDmOpt = dmOpt
            Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(dmform)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            AcadEditor.WriteMessage("DMLOAD Error : " & ex.Message & vbCrLf)
        End Try
        ' Runs after the dialog closes or after an AutoCAD exception has been reported.
        dmform.Dispose()
        Return
    End Sub

    <CommandMethod("test")>
    Public Sub SetMapSrsTest()
        ' Passes a fixed coordinate system code to SetMapSRS.
        SetMapSRS("JGD2K-09")

    End Sub


End Class
