Imports System.IO
Imports LanreRen
Imports Xunit

''' <summary>LanreRen opens frmSetting; its settings tab, criteria and legend files, menus.</summary>
Public Class SettingsTests
    Private Shared Function TabNames(f As frmSetting) As String()
        ' Tab captions in display order. Hidden tabs are absent from TabPages, so this lists only
        ' the shown ones.
        Return f.TabControl1.TabPages.Cast(Of TabPage).Select(Function(p) p.Text).ToArray()
    End Function

    <Fact>
    Public Sub LanreRenOpensTheFormModelessWithOnlyTheSettingsTab()
        NewDrawing()
        Run("LanreRen")
        ' Single also checks that LanreRen opened exactly one settings form.
        Dim f = Application.OpenForms.OfType(Of frmSetting).Single()
        Assert.True(f.Visible)
        ' Until all five settings are given, only the settings tab is shown.
        Assert.Equal({"設定"}, TabNames(f))
        ' The form is closed by hand here, because it was not opened through a Using block.
        f.Close()
    End Sub

    <Fact>
    Public Sub TheFiveSettingsShowTheMakeAndResultTabs()
        NewDrawing()
        Dim dir As String = NewFolder()
        Using f = OpenForm()
            ' Each folder button opens a modal dialog. OnDialogs is armed before the click because
            ' the click blocks until the dialog is answered.
            f.txtImportFolder.Text = dir : OnDialogs(Click("OK")) : f.btnImportDataFolder.PerformClick()
            f.txtExportFolder.Text = dir : OnDialogs(Click("OK")) : f.btnExportDataFolder.PerformClick()
            OnDialogs(AcceptFile(Path.Combine(Shipped, "凡例.ini"))) : f.btnLegendTableIni.PerformClick()
            ' The options menu adds the オプション tab.
            f.ToolStripMenuItem3.PerformClick()
            f.txtTemplateFolder.Text = Shipped : OnDialogs(Click("OK")) : f.btnXLSXTemplate.PerformClick()
            ' After four of the five settings the make and result tabs are still hidden.
            Assert.Equal({"オプション", "設定"}, TabNames(f))
            ' The criteria file is the fifth setting. Loading it brings in the 作成, 結果 and 管理基準値
            ' tabs.
            OnDialogs(AcceptFile(Path.Combine(Shipped, "管理基準値.csv"))) : f.btnKanriKijunFile.PerformClick()

            Assert.Equal({"オプション", "設定", "作成", "結果", "管理基準値"}, TabNames(f))
            ' The shipped criteria CSV fills ten rows.
            Assert.Equal(10, f.dgvKanrikijunchi.RowCount)
            Assert.Equal(dir, INITIALFILENAME.ExportFolder)
            Assert.Equal(Path.Combine(Shipped, "凡例.ini"), INITIALFILENAME.LegendTabalesINIFileName)
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsReadBackGiveTheSameFields()
        NewDrawing()
        Dim file As String = Path.Combine(NewFolder(), "settings.ini")
        INITIALFILENAME.ImportFolder = "C:\読込" : INITIALFILENAME.ExportFolder = "C:\出力"
        INITIALFILENAME.LegendTabalesINIFileName = "C:\凡例.ini" : INITIALFILENAME.TemplateFolder = "C:\テンプレート"
        INITIALFILENAME.CsvOutput = True
        Using f = OpenForm()
            OnDialogs(AcceptFile(file)) : f.保存ToolStripMenuItem2.PerformClick()
        End Using
        ' NewDrawing clears every setting and the temp file, so the values checked below can only
        ' come from the saved file.
        NewDrawing()
        Using f = OpenForm()
            OnDialogs(AcceptFile(file)) : f.読込ToolStripMenuItem.PerformClick()
            ' The criteria file text is empty because no criteria path was set before saving.
            Assert.Equal({"C:\読込", "C:\出力", "C:\凡例.ini", "", "C:\テンプレート"},
                         {f.txtImportFolder.Text, f.txtExportFolder.Text, f.txtLegendTableIni.Text, f.txtKanriKijunFile.Text, f.txtTemplateFolder.Text})
            ' CheckBox1 shows the saved CsvOutput flag.
            Assert.True(f.CheckBox1.Checked)
            ' With the criteria file missing, the read-back settings show only the settings tab.
            Assert.Equal({"設定"}, TabNames(f))
        End Using
    End Sub

    <Fact>
    Public Sub TheCriteriaRowsOfTheChosenEarthworkGiveTheLimits()
        NewDrawing()
        INITIALFILENAME.ImportFolder = "C:\読込" : INITIALFILENAME.ExportFolder = "C:\出力"
        INITIALFILENAME.LegendTabalesINIFileName = "C:\凡例.ini" : INITIALFILENAME.TemplateFolder = "C:\テンプレート"
        INITIALFILENAME.KanrichiINIFileName = "C:\管理基準値.csv"
        Using f = OpenForm()
            f.TabControl1.SelectedTab = f.TabPage2
            Dim msg = Output(Sub() f.btn_Export.PerformClick())
            ' Export refuses while no criteria rows are loaded, even though a criteria path is
            ' set.
            Assert.Contains("管理ファイルが読み込まれていません。", msg)

            f.ToolStripMenuItem3.PerformClick()
            OnDialogs(AcceptFile(Path.Combine(Shipped, "管理基準値.csv"))) : f.btnKanriKijunFile.PerformClick()
            f.TabControl1.SelectedTab = f.TabPage1
            ' The earthwork is chosen on tab 1. Its criteria rows are looked up when 標高較差の算出 is
            ' pressed.
            f.rdo_KasenDrilling.Checked = True
            f.TabControl1.SelectedTab = f.TabPage2
            Output(Sub() f.btn_Export.PerformClick())
            ' For this earthwork the shipped file gives symmetric limits of ±0.15 and ±0.16.
            Assert.Equal({-0.15, 0.15, -0.16, 0.16}, {f.DKanri.KanrichiL1, f.DKanri.KanrichiU1, f.DKanri.KanrichiL2, f.DKanri.KanrichiU2})

            f.TabControl1.SelectedTab = f.TabPage1
            f.rdo_DoroEmbankment.Checked = True
            Assert.Equal("05", f.TaisyouKoushuCode)
            f.TabControl1.SelectedTab = f.TabPage2
            Output(Sub() f.btn_Export.PerformClick())
            ' For road embankment both upper limits come out as 0.
            Assert.Equal({-0.15, 0, -0.17, 0}, {f.DKanri.KanrichiL1, f.DKanri.KanrichiU1, f.DKanri.KanrichiL2, f.DKanri.KanrichiU2})
        End Using
    End Sub

    <Fact>
    Public Sub TheLegendFileGivesTheTenColourBands()
        NewDrawing()
        INITIALFILENAME.LegendTabalesINIFileName = Path.Combine(Shipped, "凡例.ini")
        Using f = OpenForm()
            f.btnSetLegendTableIni.PerformClick()
            ' Only the first ten colours are compared, in order from red to purple.
            Assert.Equal({"255,0,0", "255,128,0", "255,255,0", "128,255,0", "0,255,0", "0,255,128", "0,255,255", "0,128,255", "0,0,255", "128,0,255"},
                         f.DKanri.ColorIndex.Take(10).Select(Function(c) c.ToString()).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub TheMenusShowOptionsKeepAndDeleteTheTempFileTellHelpAndVersionAndClose()
        NewDrawing()
        INITIALFILENAME.ExportFolder = "C:\出力"
        ' No Using block here: the 終了 menu at the end must dispose the form itself.
        Dim f = OpenForm()
        f.ToolStripMenuItem3.PerformClick()
        Assert.Same(f.TabPage5, f.TabControl1.SelectedTab)
        ' The options page is shown and the settings page is hidden.
        Assert.Equal({True, False}, {f.TabPage5.Visible, f.TabPage1.Visible})
        f.CheckBox1.Checked = True
        ' Ticking the box updates the shared CsvOutput setting at once.
        Assert.True(INITIALFILENAME.CsvOutput)

        f.書出ToolStripMenuItem.PerformClick()
        ' The temp file is written in shift_jis with key=value lines.
        Assert.Contains("ExportFolder=C:\出力", File.ReadAllText(INITIALFILENAME.TempFileName, Text.Encoding.GetEncoding("shift_jis")))
        f.一時保管ToolStripMenuItem.PerformClick()
        ' The 一時保管 menu removes the temp file.
        Assert.False(File.Exists(INITIALFILENAME.TempFileName))

        ' NewDrawing cleared HelpFileName, so the help menu can only report that it is missing.
        Assert.Contains("ヘルプファイルが設定されていません。", Output(Sub() f.ヘルプ表示ToolStripMenuItem.PerformClick()))
        Assert.Contains("Ver1.0", Output(Sub() f.バージョン情報ToolStripMenuItem.PerformClick()))
        f.終了ToolStripMenuItem.PerformClick()
        Assert.True(f.IsDisposed)
    End Sub
End Class
