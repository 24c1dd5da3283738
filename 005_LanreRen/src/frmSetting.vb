' Partial Windows Forms settings form that keeps settings-screen state: fixed output base names
' with their file extensions, an existence flag for the plan terrain file, shared helper objects,
' file and folder paths, a work-type code, grid surface and line data, and two coordinates. It
' also declares three grid-interval radio buttons and a group box, and releases designer
' components when the form is disposed.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmSetting
    Inherits System.Windows.Forms.Form

    Private _tabPageManager As TabPageManager

    Dim DataSetFlag As Integer = 0          '計画地形ファイル有り　TRUE=１、無し FALSE=0    
    ''' <summary>
    ''' グローバル変数の定数
    ''' </summary>
    '出来形合否判定出力表
    Private Const _OutputGouhi As String = "出来形合否判定出力表"
    ''' <summary>
    ''' Each output kind pairs a base-name constant with an extension constant: spreadsheet for the
    ''' pass/fail table, image for the heat map, CSV for evaluation data.
    ''' </summary>
    Private Const _OutputGouhiExtension As String = ".xlsx"
    'ヒートマップ
    Private Const _OutputHeatMap As String = "ヒートマップ"
    Private Const _OutputHeatMapExtension As String = ".jpg"
    '管理基準データ
    Private Const _OutputHyouka As String = "出来形評価用データ"
    Private Const _OutputHyoukaExtension As String = ".csv"

    Public acadcls As New ACADVBDotNetCls
    Public DKanri As New Dekigatakanri()
    ''' <summary>
    ''' H30TEMPLATE使用中
    ''' </summary>
    Public TemplateFilename As String = ""
    ''' <summary>
    ''' 凡例テーブル　INIファイ
    ''' </summary>
    Public LegendTabalesINIFileName As String = ""
    ''' <summary>
    ''' 管理基準INIファイル　データ元ファイル
    ''' </summary>
    Public KanrichiINIFileName As String = ""
    ''' <summary>
    ''' ヘルプファイル
    ''' </summary>
    Public HelpFileName As String = ""

    ''' <summary>
    ''' 対象工種（１=河川土工、２=道路土工、３=海岸土工、４=砂防土工）
    ''' </summary>
    Public TaisyouKoushuCode As String = "01"
    ''' <summary>
    '''格子状データサーフェス
    ''' </summary>
    Public surGridVolSurf As New SurfDataInfo

    Public FlineList As New FlineDataInfo
    ''' <summary>
    ''' インポートフォルダ：ランドＸＭＬなどを保存
    ''' </summary>
    Public ImportFolder As String
    ''' <summary>
    ''' エクスポートフォルダ：Excel,画像を保存
    ''' </summary>
    Public ExportFolder As String
    ''' <summary>
    ''' Gx and Gy both start at -99999999999.999 until code assigns them.
    ''' </summary>
    Public Gx As Double = -99999999999.999
    Public Gy As Double = -99999999999.999
    ''' <summary>
    ''' 格子間隔　１ｍ／１０ｃｍ　１００ｃｍ
    ''' </summary>
    Dim GridInterval As Double

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist before anything uses them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the components throws.
        Try
            ' Components are released only on an explicit dispose, not during finalization, and
            ' only when the designer created the container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so event handlers can attach to these controls with Handles clauses.
    ''' </summary>
    Friend WithEvents GrpGridInterval As GroupBox
    Friend WithEvents RbtnGrid100cm As RadioButton
    Friend WithEvents RbtnGrid50cm As RadioButton
    Friend WithEvents RbtnGrid10cm As RadioButton

End Class
