Imports System.IO

''' <summary>
''' 利用者の設定（フォルダ、凡例・管理基準値ファイル、テンプレートフォルダ、ヘルプ、メッシュ値出力）
''' </summary>
Public Module INITIALFILENAME
    ''' <summary>
    ''' Settings live at module level and are shared by every form; an empty string means not set,
    ''' and ShowSettings counts the first five of these to decide which tabs to show.
    ''' </summary>
    Public ImportFolder As String = ""
    Public ExportFolder As String = ""
    Public LegendTabalesINIFileName As String = ""
    Public KanrichiINIFileName As String = ""
    Public TemplateFolder As String = ""
    Public HelpFileName As String = ""
    Public CsvOutput As Boolean = False

    '一時保管ファイル
    Public ReadOnly Property TempFileName As String
        Get
            ' The name is fixed inside the user's temp folder, so every session under the same
            ' user reads and writes the same file.
            Return Path.Combine(Path.GetTempPath(), "LanreRen.tmp")
        End Get
    End Property

    '設定をファイルへ書き出す（キー=値）
    Public Sub SaveSettings(ByVal fileName As String)
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        ' Each value is written raw after its key and "=", which is why LoadSettings splits at the
        ' first "=" only.
        Using sw As New StreamWriter(fileName, False, System.Text.Encoding.GetEncoding("shift_jis"))
            sw.WriteLine("ImportFolder=" & ImportFolder)
            sw.WriteLine("ExportFolder=" & ExportFolder)
            sw.WriteLine("LegendTabalesINIFileName=" & LegendTabalesINIFileName)
            sw.WriteLine("KanrichiINIFileName=" & KanrichiINIFileName)
            sw.WriteLine("TemplateFolder=" & TemplateFolder)
            sw.WriteLine("HelpFileName=" & HelpFileName)
            sw.WriteLine("CsvOutput=" & CsvOutput.ToString())
        End Using
    End Sub

    '設定をファイルから読み込む
    Public Sub LoadSettings(ByVal fileName As String)
        System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
        For Each line As String In File.ReadAllLines(fileName, System.Text.Encoding.GetEncoding("shift_jis"))
            ' Splitting at the first "=" lets a value hold "=" itself, e.g. "HelpFileName=C:\a=b"
            ' gives the value "C:\a=b". Lines without "=" and unknown keys are skipped, and keys
            ' missing from the file keep their current values.
            Dim p As Integer = line.IndexOf("=")
            If p < 0 Then Continue For
            Dim value As String = line.Substring(p + 1)
            Select Case line.Substring(0, p)
                Case "ImportFolder" : ImportFolder = value
                Case "ExportFolder" : ExportFolder = value
                Case "LegendTabalesINIFileName" : LegendTabalesINIFileName = value
                Case "KanrichiINIFileName" : KanrichiINIFileName = value
                Case "TemplateFolder" : TemplateFolder = value
                Case "HelpFileName" : HelpFileName = value
                ' Only the exact text "True", as Boolean.ToString writes it, turns the flag on;
                ' "true" or any other text reads as False.
                Case "CsvOutput" : CsvOutput = (value = "True")
            End Select
        Next
    End Sub
End Module
