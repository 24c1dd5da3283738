' Runs the AutoCAD surface-setup steps of a settings form, with each button sending a drawing
' command, scanning the current surface list or filling a text box. File and folder dialogs fill
' path text boxes, and first-time settings raise DataSetFlag until the later tab pages are shown.
' CheckTinSurface is the shared refresh step: the first TIN surface found becomes the design
' surface and the second the measured surface, and the buttons shown depend on those counts. The
' grid volume step needs both surface names and a grid interval. SetKanrichi and ReadLegendTables
' copy tolerance limits and legend colours into DKanri.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports ClosedXML.Excel
Imports LanreRen.Dekigatakanri
Imports System.Text
Partial Public Class frmSetting
    Inherits System.Windows.Forms.Form

    '名前を付けて保存するダイアログ

    Public Function FileDIalog(iMode As Integer, textname As String, filetertext As String, disptext As String) As String
        ' Declared as Object so the late-bound property calls below work on whichever dialog is
        ' created; iMode 0 gives an open dialog and any other value a save dialog.
        Dim dlg As Object

        If iMode = 0 Then
            dlg = New OpenFileDialog()
        Else
            dlg = New SaveFileDialog()
        End If


        Dim filename As String = ""
        Dim folderpath As String = ""
        If textname <> "" Then
            ' The last backslash-separated piece is the file name and the text before the final
            ' backslash is the folder, e.g. "C:\data\a.xml" gives filename "a.xml" and Lp = 13 - 5
            ' - 1 = 7, so folder "C:\data".
            Dim sAryPath() As String = Split(textname, "\", , vbBinaryCompare)
            filename = sAryPath(UBound(sAryPath))
            Dim Lp As Integer = textname.Length - filename.Length - 1

            ' When Lp is 2 or less no folder is kept, e.g. "C:\a.xml" gives Lp = 8 - 5 - 1 = 2.
            If Lp > 2 Then
                folderpath = textname.Substring(0, Lp)
            Else
                folderpath = ""
            End If
        End If

        dlg.FileName = filename
        ' A path ending in a backslash yields an empty file name, so the dialog then starts in the
        ' saved import or export folder rather than the folder in textname.
        If filename <> "" Then
            dlg.InitialDirectory = folderpath
        ElseIf iMode = 0 Then
            dlg.InitialDirectory = INITIALFILENAME.ImportFolder
        Else
            dlg.InitialDirectory = INITIALFILENAME.ExportFolder
        End If

        'Filter プロパティを設定します。
        dlg.Filter = filetertext

        ' FilterIndex is 1-based, so the first filter pair is preselected.
        dlg.FilterIndex = 1

        'タイトルを設定します。
        dlg.Title = disptext

        'ダイアログボックスを閉じる前に現在のディレクトリを復元します。
        dlg.RestoreDirectory = True
        ' An open dialog may accept a file name that does not exist yet, but its folder must
        ' exist.
        dlg.CheckFileExists = False
        dlg.CheckPathExists = True

        ' On cancel the incoming textname is returned, so callers that assign the result back to
        ' their text box keep the previous value.
        If dlg.ShowDialog() = DialogResult.OK Then
            Console.WriteLine(dlg.FileName)
            FileDIalog = dlg.FileName
        Else
            FileDIalog = textname
        End If
        '不要になった時点で破棄する（正しくはオブジェクトを破棄する）
        dlg.Dispose()

    End Function

    ''' <summary>
    ''' The TIN surface list is rescanned even when no LandXML file was given, so the text boxes and
    ''' buttons still reflect the drawing.
    ''' </summary>
    Private Sub bnt_CreateTinSurface_Click(sender As Object, e As EventArgs) Handles bnt_CreateTinSurface.Click
        If txtLandXMLFileName.Text <> "" Then
            acadcls.Send_AeccLandXMLIn(txtLandXMLFileName.Text)
            Application.ShowAlertDialog("設計TINサーフェスを作成しました。")
            btn_Make3D.Visible = True
        Else
            Application.ShowAlertDialog("設計LandXMLファイル名が指定されていません。")
        End If

        CheckTinSurface()

        Dim SurfaceList As SURFACELISTINFO = DKanri.GetSurfaceData()

        ' If the drawing holds exactly one surface after the import, that surface is taken as the
        ' design surface.
        If SurfaceList.SurfaceDataNo = 1 Then
            txtDesignSurface.Text = SurfaceList.SurfaceData.Item(0).SurfaceName
        End If

    End Sub

    Private Sub btn_CreateChikei_Click(sender As Object, e As EventArgs) Handles btn_CreateChikei.Click
        Dim acadcls As New ACADVBDotNetCls()
        Dim CLS As New Dekigatakanri()

        ' Only one point cloud surface is allowed, so the step stops before any command is sent if
        ' a name is already shown.
        If txtPointXloudSurface.Text <> "" Then
            Application.ShowAlertDialog("点群サーフェスは既に作成されています")
            Return
        End If

        Try
            If txtCloudFile.Text <> "" Then
                ' The form is hidden while the attach and surface commands are sent; the surface
                ' itself is finished by the user following the command prompts.
                Me.Hide()
                acadcls.Send_POINTCLOUDATTACH(txtCloudFile.Text)
                acadcls.Send_SurfaceFromPointCloud()
                Application.ShowAlertDialog("出来形点群サーフェスの作成をセットしました。" & vbCrLf &
                                            "点群が作成されたら、メッセージに従ってサーフェスを作成してください。")
                ' The grid surface controls appear only when both surface-creation buttons are
                ' visible.
                If bnt_CreateTinSurface.Visible And btn_CreateChikei.Visible Then
                    btn_GridSurface.Visible = True
                    GrpGridInterval.Visible = True
                End If


            Else
                Application.ShowAlertDialog("出来形点群ファイル名が指定されていません。")
            End If

        Finally
            ' The Finally block reshows the form even if a command call throws; with exactly two
            ' surfaces, the second one is taken as the point cloud surface.
            Dim SurfaceList As SURFACELISTINFO = CLS.GetSurfaceData()
            If SurfaceList.SurfaceDataNo = 2 Then
                txtPointXloudSurface.Text = SurfaceList.SurfaceData.Item(1).SurfaceName
            End If
            Me.Show()

        End Try

        acadcls = Nothing
        CLS = Nothing

    End Sub

    Private Sub btn_OpenLandXMLFile_Click(sender As Object, e As EventArgs) Handles btn_OpenLandXMLFile.Click
        ' Defaults to the export folder plus a backslash, which gives FileDIalog an empty file
        ' name; an existing LandXML path takes precedence.
        Dim textname As String = txtExportFolder.Text & "\"

        If txtLandXMLFileName.Text <> "" Then
            textname = txtLandXMLFileName.Text
        Else

        End If

        Dim filetextname As String = "LandXMLファイル(*.xml)|*.xml|すべてのファイル(*.*)|*.*"
        Dim filedpname As String = "LandXML形式の３次元設計データファイルを選択してください"
        txtLandXMLFileName.Text = FileDIalog(0, textname, filetextname, filedpname)

    End Sub

    ''' <summary>
    ''' Same default-path handling as the LandXML button, filtered to .rcs point cloud files.
    ''' </summary>
    Private Sub btn_OpenCloudFile_Click(sender As Object, e As EventArgs) Handles btn_OpenCloudFile.Click
        Dim textname As String = txtExportFolder.Text & "\"

        If txtCloudFile.Text <> "" Then
            textname = txtCloudFile.Text
        Else

        End If

        Dim filetextname As String = "点群ファイル(*.rcs)|*.rcs|すべてのファイル(*.*)|*.*"
        Dim filedpname As String = "点群ファイルを選択してください"
        txtCloudFile.Text = FileDIalog(0, textname, filetextname, filedpname)

    End Sub

    Private Sub btn_DesignArea_Click(sender As Object, e As EventArgs) Handles btn_DesignArea.Click
        ' The form is hidden while the modal AutoCAD dialog runs; after it is disposed,
        ' CheckDesignArea refreshes the design area grid before the form is shown and reactivated.
        Dim frmMakeFLine1 As New frmMakeFLine1()
        Me.Hide()
        Application.ShowModalDialog(frmMakeFLine1)
        frmMakeFLine1.Dispose()
        CheckDesignArea()

        dgvDesignArea.Visible = True

        Me.Show()
        Me.Activate()
    End Sub

    Private Sub btn_2DTrans_Click(sender As Object, e As EventArgs) Handles btn_2DTrans.Click
        Dim acadcls As New ACADVBDotNetCls()

        ' Panel1 is shown after the command is sent; its result is not checked.
        acadcls.Send_Convert3DPlines()
        Panel1.Visible = True


    End Sub
    Private Sub btnExportDataFolder_Click(sender As Object, e As EventArgs) Handles btnExportDataFolder.Click
        Dim CurFolder As String

        ' The starting folder is the export folder, then the import folder, and finally empty,
        ' which FolderSelectDialog treats as starting at the Desktop.
        If txtExportFolder.Text <> "" Then
            CurFolder = txtExportFolder.Text
        ElseIf txtImportFolder.Text <> "" Then
            CurFolder = txtImportFolder.Text
        Else
            CurFolder = ""
        End If

        ' A cancelled dialog returns "", and the Else branch then restores the saved export
        ' folder.
        txtExportFolder.Text = FolderSelectDialog("書き出すフォルダを指定してください", CurFolder)
        If txtExportFolder.Text <> "" Then
            If INITIALFILENAME.ExportFolder <> txtExportFolder.Text Then
                ' DataSetFlag grows only when the saved value goes from empty to set, so choosing
                ' a different folder later is not counted twice.
                If INITIALFILENAME.ExportFolder = "" Then
                    DataSetFlag += 1
                End If
                INITIALFILENAME.ExportFolder = txtExportFolder.Text
            End If
            ' The later tab pages 2 and 3 are shown once at least five settings have been counted.
            If DataSetFlag > 4 Then
                _tabPageManager.ChangeTabPageVisible(2, True)
                _tabPageManager.ChangeTabPageVisible(3, True)
            End If
        Else

            txtExportFolder.Text = INITIALFILENAME.ExportFolder
        End If
    End Sub
    Private Sub btnLegendTableIni_Click(sender As Object, e As EventArgs) Handles btnLegendTableIni.Click

        Dim filetextname As String = "凡例設定ファイル|*.ini|すべてのファイル|*.*"
        Dim filedpname As String = "凡例設定ファイルを指定してください"
        ' On cancel FileDIalog returns the current text, so an empty box stays empty and the saved
        ' path is restored below.
        txtLegendTableIni.Text = FileDIalog(0, txtLegendTableIni.Text, filetextname, filedpname)

        If txtLegendTableIni.Text <> "" Then
            If INITIALFILENAME.LegendTabalesINIFileName <> txtLegendTableIni.Text Then
                If INITIALFILENAME.LegendTabalesINIFileName = "" Then
                    DataSetFlag += 1
                End If
                INITIALFILENAME.LegendTabalesINIFileName = txtLegendTableIni.Text
                ' The form-level LegendTabalesINIFileName is the path ReadLegendTables opens;
                ' ReadKanriKijun runs only when the path actually changes.
                LegendTabalesINIFileName = txtLegendTableIni.Text
                ReadKanriKijun()

            End If
            If DataSetFlag > 4 Then
                _tabPageManager.ChangeTabPageVisible(2, True)
                _tabPageManager.ChangeTabPageVisible(3, True)
            End If
        Else

            txtLegendTableIni.Text = INITIALFILENAME.LegendTabalesINIFileName
        End If

    End Sub
    'フォルダを選択するダイアログ
    Private Function FolderSelectDialog(txt As String, initialFolder As String) As String
        Dim ofd As New OpenFileDialog()

        '[フォルダを選択するダイアログ]を表示する
        '[新しいフォルダーを作成する]ボタンが表示されているときは、
        'ユーザーが新しいフォルダーを作成できる
        Dim fbd As New FolderBrowserDialog()

        fbd.Description = txt
        ' With no starting folder the browser opens at the Desktop root; otherwise that folder is
        ' preselected.
        If initialFolder = "" Then
            fbd.RootFolder = Environment.SpecialFolder.Desktop

        Else
            fbd.SelectedPath = initialFolder

        End If
        fbd.ShowNewFolderButton = True

        ' Cancel returns "", which both callers treat as "keep the previous setting".
        If fbd.ShowDialog(Me) = DialogResult.OK Then
            FolderSelectDialog = fbd.SelectedPath
        Else
            FolderSelectDialog = ""
        End If
        '後始末
        ofd.Dispose()
        fbd.Dispose()
    End Function

    Private Sub 書出ToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles 書出ToolStripMenuItem.Click
        WriteTempFile()

    End Sub

    Private Sub btn_ConfirmationSurface_Click(sender As Object, e As EventArgs) Handles btn_ConfirmationSurface.Click
        CheckTinSurface()

    End Sub

    ''' <summary>
    ''' Returns the second surface whose type is the Japanese or English TIN label, treating the
    ''' first as the design surface; with fewer than two TIN surfaces no Return runs and the
    ''' function gives the type's default value.
    ''' </summary>
    Private Function GetTinSurface() As SURFACELISTINFO.SURFACEDATADEF

        Dim CLS As New Dekigatakanri()
        Dim SurfaceList As SURFACELISTINFO = CLS.GetSurfaceData()
        Dim i As Integer
        Dim TinCount As Integer = 0

        'サーフェスリストから"TIN サーフェス"のサーフェスを探す
        '2つあった場合は１つめが設計、２つめが出来形


        For i = 0 To SurfaceList.SurfaceDataNo - 1

            If SurfaceList.SurfaceData(i).SurfaceType = "TIN サーフェス" Or SurfaceList.SurfaceData(i).SurfaceType = "Tin Surface" Then
                If TinCount = 0 Then
                    TinCount += 1
                Else
                    Return SurfaceList.SurfaceData(i)
                End If

            End If

        Next i

    End Function

    ''' <summary>
    ''' Keeps, in surface-list order, each surface whose name equals the name of some entry in
    ''' FlineList.
    ''' </summary>
    Private Function GetGridDoryoSurface() As SURFACELISTINFO

        Dim CLS As New Dekigatakanri()
        Dim SurfaceList As SURFACELISTINFO = CLS.GetSurfaceData()
        Dim SurfaceRtnList As New SURFACELISTINFO()

        For i = 0 To SurfaceList.SurfaceDataNo - 1
            For j = 0 To FlineList.FlineDataNo - 1
                If FlineList.FlineData(j).FlineName = SurfaceList.SurfaceData(i).SurfaceName Then
                    SurfaceRtnList.Add(SurfaceList.SurfaceData(i))
                    ' Stops at the first matching entry so a surface is added only once, even when
                    ' several entries share its name.
                    Exit For
                End If
            Next j
        Next i
        Return SurfaceRtnList

    End Function


    ''' <summary>
    ''' The first TIN surface sets the design name and copies its Gx and Gy; every later TIN surface
    ''' overwrites the measured name, so with more than two the last one wins.
    ''' </summary>
    Private Sub CheckTinSurface()
        Dim CLS As New Dekigatakanri()
        Dim SurfaceList As SURFACELISTINFO = CLS.GetSurfaceData()
        Dim i As Integer
        Dim TinCount As Integer = 0

        'サーフェスリストから"TIN サーフェス"のサーフェスを探す
        '2つあった場合は１つめが設計、２つめが出来形


        For i = 0 To SurfaceList.SurfaceDataNo - 1
            If SurfaceList.SurfaceData(i).SurfaceType = "TIN サーフェス" Or SurfaceList.SurfaceData(i).SurfaceType = "Tin Surface" Then
                If TinCount = 0 Then
                    txtDesignSurface.Text = SurfaceList.SurfaceData(i).SurfaceName
                    Gx = SurfaceList.SurfaceData(i).Gx
                    Gy = SurfaceList.SurfaceData(i).Gy
                    TinCount += 1
                Else
                    txtPointXloudSurface.Text = SurfaceList.SurfaceData(i).SurfaceName
                    TinCount += 1
                End If
            End If
        Next i

        ' Exactly two TIN surfaces enable the grid steps and exactly one enables the 3D and 2D
        ' steps; zero or more than two change neither set.
        If TinCount = 2 Then
            Panel1.Visible = True
            GrpGridInterval.Visible = True
        ElseIf TinCount = 1 Then
            btn_Make3D.Visible = True
            btn_2DTrans.Visible = True
        End If

        ' Any surface that is not a TIN surface shows the output buttons, e.g. three surfaces with
        ' two TIN gives 3 - 2 = 1.
        If SurfaceList.SurfaceDataNo - TinCount > 0 Then
            btn_Export.Visible = True
            btn_Heatmap.Visible = True
            btn_MakeImage.Visible = True
            btn_MakeCSV.Visible = True

        End If

    End Sub

    Private Sub btn_GridSurface_Click(sender As Object, e As EventArgs) Handles btn_GridSurface.Click
        ' The list is rescanned only when a surface name is still missing.
        If txtDesignSurface.Text = "" Or txtPointXloudSurface.Text = "" Then
            CheckTinSurface()
        End If

        ' An existing grid volume surface blocks creation; the user must delete it by hand first.
        surGridVolSurf = DKanri.GetSurface

        If surGridVolSurf.surfDataNo > 0 Then
            Application.ShowAlertDialog("土量グリッドサーフェスは作成済みです。" & vbCrLf &
                                        "再度、作成する場合は手動で削除してから実行してください。")
            Return
        End If

        ' The interval is read from the view twice, once for DKanri and once for the form's
        ' GridInterval.
        DKanri.SetGridInterval(GetGridIntervalFromView)
        GridInterval = GetGridIntervalFromView()

        If txtDesignSurface.Text <> "" And txtPointXloudSurface.Text <> "" Then

            ' A False result from makeGridVolume2 is reported as a missing design area.
            If DKanri.makeGridVolume2(txtDesignSurface.Text, txtPointXloudSurface.Text) = True Then
                Application.ShowAlertDialog("土量グリッドサーフェスを作成しました。")
                btn_Export.Visible = True
                btn_Heatmap.Visible = True
                btn_MakeImage.Visible = True
                btn_MakeCSV.Visible = True
            Else
                Application.ShowAlertDialog("設計範囲が作成されていません。")
            End If

        ElseIf txtDesignSurface.Text = "" And txtPointXloudSurface.Text = "" Then
            Application.ShowAlertDialog("設計と計測TINサーフェスが作成されていません。")
        ElseIf txtDesignSurface.Text = "" Then
            Application.ShowAlertDialog("設計TINサーフェスが作成されていません。")
        ElseIf txtPointXloudSurface.Text = "" Then
            Application.ShowAlertDialog("計測TINサーフェスが作成されていません。")

        End If
    End Sub

    Private Function SetKanrichi() As Boolean

        ' Tolerance rows come in pairs, so fewer than two rows means no management file has been
        ' loaded, and False is returned.
        If dgvKanrikijunchi.RowCount < 2 Then
            Application.ShowAlertDialog("管理ファイルが読み込まれていません。")

            Return False
        Else
            Dim j As Integer

            Dim strKoushu As String

            ' Column 0 of each pair's first row must have at least two characters, since its first
            ' two characters are compared with TaisyouKoushuCode.
            For j = 0 To dgvKanrikijunchi.RowCount - 1 Step 2
                strKoushu = dgvKanrikijunchi.Rows(j).Cells(0).Value
                strKoushu = dgvKanrikijunchi.Rows(j).Cells(0).Value.Substring(0, 2)
                If dgvKanrikijunchi.Rows(j).Cells(0).Value.Substring(0, 2) = TaisyouKoushuCode Then
                    DKanri.KoushuType = dgvKanrikijunchi.Rows(j).Cells(0).Value.Substring(0, 2)

                    ' Column 6 holds an integer scaled by 0.001; a leading "±" gives a symmetric
                    ' range, e.g. "±50" gives L1 = -0.05 and U1 = 0.05, while "-30" gives L1 =
                    ' -0.03 and U1 = 0.
                    Dim KanrichiL1 As String = dgvKanrikijunchi.Rows(j).Cells(6).Value
                    If KanrichiL1.Substring(0, 1) = "±" Then
                        DKanri.KanrichiL1 = CInt(KanrichiL1.Substring(1, KanrichiL1.Length - 1)) * -1 * 0.001
                        DKanri.KanrichiU1 = CInt(KanrichiL1.Substring(1, KanrichiL1.Length - 1)) * 0.001
                    Else

                        DKanri.KanrichiL1 = CInt(KanrichiL1) * 0.001
                        DKanri.KanrichiU1 = 0
                    End If
                    ' The second row of the matching pair fills the L2 and U2 limits in the same
                    ' way; either branch then leaves the loop, so only the first matching pair is
                    ' used.
                    Dim KanrichiL2 As String = dgvKanrikijunchi.Rows(j + 1).Cells(6).Value
                    If KanrichiL2.Substring(0, 1) = "±" Then
                        DKanri.KanrichiL2 = CInt(KanrichiL2.Substring(1, KanrichiL2.Length - 1)) * -1 * 0.001
                        DKanri.KanrichiU2 = CInt(KanrichiL2.Substring(1, KanrichiL2.Length - 1)) * 0.001
                        Exit For

                    Else
                        DKanri.KanrichiL2 = CInt(KanrichiL2) * 0.001
                        DKanri.KanrichiU2 = 0
                        Exit For

                    End If

                End If
            Next j

        End If
        ' True is also returned when no row matches; the DKanri limits then keep their earlier
        ' values.
        Return True
    End Function
    Private Sub ReadLegendTables()
        Dim sr As System.IO.StreamReader = Nothing
        Try
            Dim enc As System.Text.Encoding
            Dim line As String

            ' The code-pages provider is registered so that GetEncoding can return Shift_JIS.
            System.Text.Encoding.RegisterProvider(System.Text.CodePagesEncodingProvider.Instance)
            enc = System.Text.Encoding.GetEncoding("shift_jis")
            sr = New System.IO.StreamReader(LegendTabalesINIFileName, enc)
            Dim strData() As String
            Dim strColor() As String


            Do While sr.Peek() >= 0

                line = sr.ReadLine()
                ' Key and values are split on a full-width colon; lines without one are skipped.
                strData = Split(line, "：")
                If strData.Count > 1 Then

                    ' Only elements 1 to 3 of the comma list are used as red, green and blue, e.g.
                    ' "RangeOver：0,255,0,0" sets ColorIndex(0) to RGB 255,0,0.
                    strColor = Split(strData(1), ",")
                    ' The ten keys map to ColorIndex 0 to 9, running from over-range through the
                    ' plus and minus bands to below-range; any other key is ignored.
                    Select Case strData(0)
                        Case "RangeOver"
                            DKanri.ColorIndex(0) = Color.FromRgb(strColor(1), strColor(2), strColor(3))

                        Case "Range+100"
                            DKanri.ColorIndex(1) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range+80"
                            DKanri.ColorIndex(2) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range+50"
                            DKanri.ColorIndex(3) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range+20"
                            DKanri.ColorIndex(4) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range-20"
                            DKanri.ColorIndex(5) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range-50"
                            DKanri.ColorIndex(6) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range-80"
                            DKanri.ColorIndex(7) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "Range-100"
                            DKanri.ColorIndex(8) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                        Case "RangeLower"
                            DKanri.ColorIndex(9) = Color.FromRgb(strColor(1), strColor(2), strColor(3))
                    End Select

                End If
            Loop
        Catch SE As SystemException
            ' Any system exception during reading shows a single alert, and the colours already
            ' set are kept.
            Application.ShowAlertDialog("凡例設定ファイルの読込に失敗しました。")

        Finally
            ' The reader is closed whether or not reading failed.
            If Not sr Is Nothing Then sr.Close()
        End Try

    End Sub
End Class
