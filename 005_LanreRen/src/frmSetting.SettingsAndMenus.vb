Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices

Partial Public Class frmSetting
    Inherits System.Windows.Forms.Form

    Private Sub frmSetting_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The manager is created before any tab is hidden, so it records every page in designer
        ' order; indices 0–4 used in this form refer to those original positions.
        _tabPageManager = New TabPageManager(TabControl1)
        ' The temp file is written by WriteTempFile and deleted by the 一時保管 menu item, so it is
        ' only loaded if it was saved earlier.
        If File.Exists(INITIALFILENAME.TempFileName) Then
            INITIALFILENAME.LoadSettings(INITIALFILENAME.TempFileName)
        End If
        '起動時は設定タブだけ
        _tabPageManager.ChangeTabPageVisible(0, False)
        ' Only tab 1 stays visible at first; ShowSettings may show tabs 2 and 3 again, and
        ' ReadKanriKijun may show tab 4.
        _tabPageManager.ChangeTabPageVisible(2, False)
        _tabPageManager.ChangeTabPageVisible(3, False)
        _tabPageManager.ChangeTabPageVisible(4, False)
        ShowSettings()
    End Sub

    '設定値を画面に表示する
    Private Sub ShowSettings()
        txtImportFolder.Text = INITIALFILENAME.ImportFolder
        txtExportFolder.Text = INITIALFILENAME.ExportFolder
        txtLegendTableIni.Text = INITIALFILENAME.LegendTabalesINIFileName
        txtKanriKijunFile.Text = INITIALFILENAME.KanrichiINIFileName
        txtTemplateFolder.Text = INITIALFILENAME.TemplateFolder
        CheckBox1.Checked = INITIALFILENAME.CsvOutput
        ' These form-level copies are what ReadKanriKijun, ReadLegendTables and the help menu
        ' read, so they must follow the module values.
        LegendTabalesINIFileName = INITIALFILENAME.LegendTabalesINIFileName
        KanrichiINIFileName = INITIALFILENAME.KanrichiINIFileName
        HelpFileName = INITIALFILENAME.HelpFileName

        ' DataSetFlag is recounted from scratch over five settings, leaving out HelpFileName; only
        ' all five filled (5 > 4) shows tabs 2 and 3, while 4 filled leaves them hidden.
        DataSetFlag = 0
        For Each s As String In {INITIALFILENAME.ImportFolder, INITIALFILENAME.ExportFolder, INITIALFILENAME.LegendTabalesINIFileName,
                                 INITIALFILENAME.KanrichiINIFileName, INITIALFILENAME.TemplateFolder}
            If s <> "" Then DataSetFlag += 1
        Next
        ReadKanriKijun()
        ' This call can hide as well as show, so loading settings that have an empty field hides
        ' tabs 2 and 3 again.
        _tabPageManager.ChangeTabPageVisible(2, DataSetFlag > 4)
        _tabPageManager.ChangeTabPageVisible(3, DataSetFlag > 4)
    End Sub

    Private Sub btnImportDataFolder_Click(sender As Object, e As EventArgs) Handles btnImportDataFolder.Click
        txtImportFolder.Text = FolderSelectDialog("読み込むフォルダを指定してください", txtImportFolder.Text)
        ' A cancelled dialog returns "", which TakeSetting replaces with the stored folder.
        TakeSetting(txtImportFolder, INITIALFILENAME.ImportFolder)
    End Sub

    Private Sub btnKanriKijunFile_Click(sender As Object, e As EventArgs) Handles btnKanriKijunFile.Click
        Dim filetextname As String = "管理基準値設定ファイル|*.csv|すべてのファイル|*.*"
        Dim filedpname As String = "管理基準値設定ファイルを指定してください"
        ' FileDIalog returns the current text on cancel, so TakeSetting finds no change and the
        ' file is not read again.
        txtKanriKijunFile.Text = FileDIalog(0, txtKanriKijunFile.Text, filetextname, filedpname)
        If TakeSetting(txtKanriKijunFile, INITIALFILENAME.KanrichiINIFileName) Then
            KanrichiINIFileName = txtKanriKijunFile.Text
            ReadKanriKijun()
        End If
    End Sub

    Private Sub btnXLSXTemplate_Click(sender As Object, e As EventArgs) Handles btnXLSXTemplate.Click
        txtTemplateFolder.Text = FolderSelectDialog("テンプレートファイルのフォルダを指定してください", txtTemplateFolder.Text)
        TakeSetting(txtTemplateFolder, INITIALFILENAME.TemplateFolder)
    End Sub

    ''' <summary>
    ''' Takes the chosen text into the setting, as btnExportDataFolder_Click does: a first setting
    ''' counts in DataSetFlag, and once all five are set 作成/結果 show; an empty choice (cancel)
    ''' restores the stored value. Returns whether the setting changed.
    ''' </summary>
    Private Function TakeSetting(box As TextBox, ByRef setting As String) As Boolean
        ' An empty box means the dialog was cancelled; the stored value is put back and counts as
        ' no change.
        If box.Text = "" Then
            box.Text = setting
            Return False
        End If
        ' Callers pass the INITIALFILENAME field as the ByRef argument, so the assignment below
        ' updates the module value directly.
        Dim changed = setting <> box.Text
        If changed Then
            ' A setting is counted only when it goes from empty to filled; replacing a value that
            ' is already set does not raise the count again.
            If setting = "" Then
                DataSetFlag += 1
            End If
            setting = box.Text
        End If
        ' Tabs are only shown here, never hidden, and the check runs even when nothing changed.
        If DataSetFlag > 4 Then
            _tabPageManager.ChangeTabPageVisible(2, True)
            _tabPageManager.ChangeTabPageVisible(3, True)
        End If
        Return changed
    End Function

    Private Sub btnSetLegendTableIni_Click(sender As Object, e As EventArgs) Handles btnSetLegendTableIni.Click
        ReadLegendTables()
    End Sub

    '土工区分
    Private Sub rdo_CheckedChanged(sender As Object, e As EventArgs) Handles rdo_KasenDrilling.CheckedChanged,
            rdo_KasenEmbankmentLow.CheckedChanged, rdo_KasenEmbankmentHigh.CheckedChanged,
            rdo_DoroDrilling.CheckedChanged, rdo_DoroEmbankment.CheckedChanged
        ' When no button is checked, TaisyouKoushuCode keeps its previous value. Both the button
        ' being cleared and the one being checked raise this event, but each call reads the
        ' current state, so both give the same code.
        If rdo_KasenDrilling.Checked Then
            TaisyouKoushuCode = "01"
        ElseIf rdo_KasenEmbankmentLow.Checked Then
            TaisyouKoushuCode = "02"
        ElseIf rdo_KasenEmbankmentHigh.Checked Then
            TaisyouKoushuCode = "03"
        ElseIf rdo_DoroDrilling.Checked Then
            TaisyouKoushuCode = "04"
        ElseIf rdo_DoroEmbankment.Checked Then
            TaisyouKoushuCode = "05"
        End If
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' The module value changes at once but reaches a file only when SaveSettings runs.
        INITIALFILENAME.CsvOutput = CheckBox1.Checked
    End Sub

    '管理基準値設定ファイル（No,土工区分,工種区分,区分,対象,平均値,計測値）を読み込む
    Private Sub ReadKanriKijun()
        ' With no file name set, the grid keeps its rows and tab 4 stays as it is.
        If KanrichiINIFileName = "" Then Return
        Try
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            ' The file is read before the grid is cleared, so a file that cannot be read leaves
            ' the previous rows in place.
            Dim lines() As String = File.ReadAllLines(KanrichiINIFileName, System.Text.Encoding.GetEncoding("shift_jis"))
            dgvKanrikijunchi.Rows.Clear()
            For Each line As String In lines
                Dim strData() As String = Split(line, ",")
                ' The header row "No" and lines with fewer than seven fields are skipped, and
                ' fields past the seventh are ignored. SetKanrichi later reads these rows in
                ' pairs, using the first two characters of column 0 and the value in column 6.
                If strData.Length >= 7 AndAlso strData(0) <> "No" Then
                    dgvKanrikijunchi.Rows.Add(strData(0), strData(1), strData(2), strData(3), strData(4), strData(5), strData(6))
                End If
            Next
            ' Tab 4 is shown after any successful read, even when no rows were added.
            _tabPageManager.ChangeTabPageVisible(4, True)
        Catch SE As SystemException
            Application.ShowAlertDialog("管理基準値設定ファイルの読込に失敗しました。")
        End Try
    End Sub

    Private Sub 保存ToolStripMenuItem2_Click(sender As Object, e As EventArgs) Handles 保存ToolStripMenuItem2.Click
        ' Mode 1 opens a save dialog; on cancel the empty text passed in is returned, so nothing
        ' is written.
        Dim fileName As String = FileDIalog(1, "", "設定ファイル|*.ini|すべてのファイル|*.*", "設定を保存するファイルを指定してください")
        If fileName <> "" Then
            INITIALFILENAME.SaveSettings(fileName)
        End If
    End Sub

    Private Sub 読込ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 読込ToolStripMenuItem.Click
        Dim fileName As String = FileDIalog(0, "", "設定ファイル|*.ini|すべてのファイル|*.*", "読み込む設定ファイルを指定してください")
        If fileName <> "" Then
            INITIALFILENAME.LoadSettings(fileName)
            ' ShowSettings copies the loaded values to the screen and recounts DataSetFlag; keys
            ' that are missing from the file keep the values already held.
            ShowSettings()
        End If
    End Sub

    Private Sub ToolStripMenuItem3_Click(sender As Object, e As EventArgs) Handles ToolStripMenuItem3.Click
        _tabPageManager.ChangeTabPageVisible(0, True)
        TabControl1.SelectedTab = TabPage5
    End Sub

    Private Sub 終了ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 終了ToolStripMenuItem.Click
        Close()
    End Sub

    '一時保管：設定を書き出す（次に開いたときに読み込まれる）
    Private Sub WriteTempFile()
        ' This writes the current module values to the file that frmSetting_Load reads on its next
        ' run.
        INITIALFILENAME.SaveSettings(INITIALFILENAME.TempFileName)
    End Sub

    Private Sub 一時保管ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 一時保管ToolStripMenuItem.Click
        If File.Exists(INITIALFILENAME.TempFileName) Then
            ' Once the file is gone, the next load skips LoadSettings and keeps the values already
            ' in INITIALFILENAME.
            File.Delete(INITIALFILENAME.TempFileName)
        End If
    End Sub

    Private Sub ヘルプ表示ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ヘルプ表示ToolStripMenuItem.Click
        If HelpFileName <> "" AndAlso File.Exists(HelpFileName) Then
            Process.Start(HelpFileName)
        Else
            Application.ShowAlertDialog("ヘルプファイルが設定されていません。")
        End If
    End Sub

    Private Sub バージョン情報ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles バージョン情報ToolStripMenuItem.Click
        ' Everything from the first "Ver" in the form title to its end is shown, so the title must
        ' contain "Ver".
        Application.ShowAlertDialog("出来形管理帳票作成 " & Text.Substring(Text.IndexOf("Ver")))
    End Sub

    Private Sub TabControl1_Selected(sender As Object, e As TabControlEventArgs) Handles TabControl1.Selected
        ' Selecting tab page 2 refreshes the surface names and buttons, and selecting tab page 3
        ' redraws the result grid.
        If e.TabPage Is TabPage2 Then
            CheckTinSurface()
        ElseIf e.TabPage Is TabPage3 Then
            ShowGridVolSurface()
        End If
    End Sub

    '結果の一覧
    Private Sub ShowGridVolSurface()
        ' The grid is cleared before the Nothing check, so with no result the grid is left empty.
        dgvGridVolSurface.Rows.Clear()
        If surGridVolSurf Is Nothing Then Return
        For i As Integer = 0 To surGridVolSurf.surfDataNo - 1
            With surGridVolSurf.surfData(i)
                ' The first column is a 1-based row number, and the limit counts follow in the
                ' order 100, 80, 50.
                dgvGridVolSurface.Rows.Add(i + 1, .SurfName, .SurfAverage, .SurfMaxVal, .SurfMinVal, .SurfDataNo, .SurfArea,
                                           .Kanri100, .Kanri80, .Kanri50)
            End With
        Next
    End Sub

    '設計エリア（計画線）の一覧を FlineList と dgvDesignArea に入れる。天端選択は名称ごとに残す
    Private Sub CheckDesignArea()
        ' Checked rows are remembered by name before the grid is rebuilt, so a check stays with
        ' its line even when the order changes. Names no longer in the drawing are dropped, and
        ' repeated names are all checked.
        Dim checkedNames As New List(Of String)
        For Each row As DataGridViewRow In dgvDesignArea.Rows
            If CBool(If(row.Cells(0).Value, False)) Then checkedNames.Add(row.Cells(1).Value)
        Next
        FlineList = DKanri.GetFeauturelineList()
        dgvDesignArea.Rows.Clear()
        For i As Integer = 0 To FlineList.FlineDataNo - 1
            dgvDesignArea.Rows.Add(checkedNames.Contains(FlineList.FlineData(i).FlineName), FlineList.FlineData(i).FlineName)
        Next
    End Sub

    Private Function GetGridIntervalFromView() As Double
        ' When neither button is checked, the interval is 1.0.
        If RbtnGrid10cm.Checked Then
            Return 0.1
        ElseIf RbtnGrid50cm.Checked Then
            Return 0.5
        Else
            Return 1.0
        End If
    End Function
End Class
