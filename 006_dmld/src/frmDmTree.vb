' Lets the user pick a DM file, shows its layers as a checkable tree, and draws the elements of
' the checked layers into the active AutoCAD drawing. SelectDmfile does a preview read into
' oDmInfo, and LoadDMTreeView builds the tree from it. LoadSingleFile then rereads the same file
' in full. For each element whose layer node is checked, it picks a drawing routine by the
' element's record type. The oDmInfo and fDmOpt fields are shared by these steps and by the option
' menus, and fDmOpt must be assigned before loading or opening the folder dialog.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.EditorInput
Public Class frmDmTree
    Inherits System.Windows.Forms.Form
#Region " Windows フォーム デザイナで生成されたコード "

    Public Sub New()
        MyBase.New()
        'Windows フォーム デザイナでは、この呼び出しが必要です。
        InitializeComponent()
        txFileName.Text = ""
        ' Sets the client area to the width of the file-name box and keeps the height from the
        ' designer.
        ClientSize = New System.Drawing.Size(txFileName.Width, ClientSize.Height)
        'UserControl は、InitializeComponent() 呼び出しの後で初期化コードを追加してください。
        Me.DoubleBuffered = True
        Me.AutoScaleMode = AutoScaleMode.None
    End Sub
    ''' <summary>
    ''' Info object of the currently selected file. It is replaced on each selection and again on
    ''' each load.
    ''' </summary>
    Friend oDmInfo As CdmInfo = Nothing
    ''' <summary>
    ''' Drawing options shared with the option dialogs. Nothing here creates this object, so it must
    ''' be assigned from outside before it is dereferenced.
    ''' </summary>
    Friend fDmOpt As COptionDm = Nothing
#End Region
    Private Sub SelectDmfile()
        ' The button stays disabled until a file has been read and its tree built. Cancelling the
        ' dialog leaves it disabled, even if a file was loaded before.
        Me.btn読込.Enabled = False

        With OpnDlg
            .Title = "DMファイルを選択"
            .Filter = "DM(*.dm;*.dmf;*.kih;*.sin)|*.dm;*.dmf;*.kih;*.sin|全て(*.*)|*.*"
            .FilterIndex = 0
        End With
        If (OpnDlg.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
            Dim sFilePath As String = OpnDlg.FileName

            txFileName.Text = sFilePath
            oDmInfo = New CdmInfo()
            ' Preview read with ReadReal False. It only supplies the element and layer counts that
            ' fill the tree.
            oDmInfo.LayerMode = 2
            oDmInfo.ReadReal = False
            oDmInfo.ReadDMfile(sFilePath)
            LoadDMTreeView()
            Me.btn読込.Enabled = True
            MyBase.Tag = "File"
        End If
    End Sub

    Private Sub btn読込_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn読込.Click
        LoadSingleFile()
    End Sub

    Private Sub LoadSingleFile()
        Dim Pos As System.Drawing.Point
        Pos.X = 0
        Pos.Y = 0

        With Me.ProgressBar
            .Minimum = 0
            ' Maximum comes from the preview read's element count. If the full read yields more
            ' elements, Increment stops at Maximum.
            .Maximum = oDmInfo.Elmnts.Count
            .Value = 0
        End With
        Me.ProgressBar.Location = Pos
        Try
            Dim topNode As TreeNode = Nothing
            ' With no top node (an empty file or no tree built), topNode stays Nothing. The first
            ' layer check then raises an exception, which the Catch reports.
            If Me.TrView.Nodes.Count > 0 Then
                topNode = Me.TrView.Nodes(0)
            End If
            Dim Sta As CdmInfo.ElemRec
            Dim layName As String, layKeyCode As String
            Dim fType As String
            ' The preview read from SelectDmfile is replaced by a full read (ReadReal = True, with
            ' the drawing options); its LayerMode and the layer list (ElmCode) are carried over. The
            ' path comes from the label, so it must still hold the selected file.
            Dim keptLayerMode As Integer = oDmInfo.LayerMode
            Dim keptElmCode As Collection = oDmInfo.ElmCode
            oDmInfo = Nothing
            oDmInfo = New CdmInfo()
            oDmInfo.LayerMode = keptLayerMode
            oDmInfo.ElmCode = keptElmCode
            With oDmInfo
                .ReadReal = True
                .optdm = fDmOpt
                .ReadDMfile(Me.txFileName.Text)
            End With

            ' The text style and the object-data table are prepared before any entity is drawn.
            ' ClsODTable closes the table after the loop.
            CheckTextStyle()
            Call InitODTable()
            ' Drawing from the form requires the active document to be locked. The lock is
            ' released when the Using block ends, before the table is closed and the view is
            ' updated.
            Using dcl As DocumentLock = Core.Application.DocumentManager.MdiActiveDocument.LockDocument
                For Each Sta In oDmInfo.Elmnts
                    ' layKeyCode is matched against the tree node labels by CHECK_TF, so elements
                    ' of unchecked layers are skipped.
                    layKeyCode = oDmInfo.figCodeName(Sta.LayCode)
                    Select Case Sta.RecType
                        Case "E1", "E2", "E6"
                            If (CHECK_TF(topNode.Nodes, layKeyCode)) AndAlso (Sta.figData IsNot Nothing) AndAlso (Sta.figData.Count > 0) Then
                                ' figData is a 1-based Collection. The type of its first item
                                ' chooses a 2D polyline (with the element's contour elevation) or
                                ' a 3D polyline; any other type draws nothing.
                                fType = Sta.figData.Item(1).GetType.Name
                                layName = oDmInfo.figCodeLayName(Sta.LayCode, Sta.ObjCode, Sta.FigTyp, Sta.DivType)
                                If fType = "Point2d" Then
                                    Call Lwply2DPoints(Sta.figData, Sta.ContElv, layName, 256, False, Sta, fDmOpt.AttachObjectData)
                                ElseIf fType = "Point3d" Then
                                    Call drw3dply(Sta.figData, layName, 256, Sta, fDmOpt.AttachObjectData)
                                End If
                            End If
                        ' Circles and arcs are drawn without checking figData, unlike the other
                        ' cases.
                        Case "E3"
                            If (CHECK_TF(topNode.Nodes, layKeyCode)) Then
                                layName = oDmInfo.figCodeLayName(Sta.LayCode, Sta.ObjCode, Sta.FigTyp, Sta.DivType)
                                Call drwCircle(Sta.figData, layName, 256, Sta, fDmOpt.AttachObjectData)
                            End If
                        Case "E4"
                            If (CHECK_TF(topNode.Nodes, layKeyCode)) Then
                                layName = oDmInfo.figCodeLayName(Sta.LayCode, Sta.ObjCode, Sta.FigTyp, Sta.DivType)
                                Call drwArc(Sta.figData, layName, 256, Sta, fDmOpt.AttachObjectData)
                            End If
                        Case "E5"
                            If (CHECK_TF(topNode.Nodes, layKeyCode)) AndAlso (Sta.figData IsNot Nothing) Then
                                layName = oDmInfo.figCodeLayName(Sta.LayCode, Sta.ObjCode, Sta.FigTyp, Sta.DivType)
                                ' Symbols also take the map-symbol option from the full read's
                                ' options and the layer mode.
                                Call dmSymbol(Sta.figData, Sta.LayCode, Sta.ObjCode, layName, 256,
                      CInt(Me.oDmInfo.optdm.MapSym), Sta, fDmOpt.AttachObjectData, oDmInfo.LayerMode)
                            End If
                        Case "E7"
                            If (CHECK_TF(topNode.Nodes, layKeyCode)) AndAlso (Sta.figData IsNot Nothing) Then
                                layName = oDmInfo.figCodeLayName(Sta.LayCode, Sta.ObjCode, Sta.FigTyp, Sta.DivType)
                                ' Descriptions also need the version from the file header.
                                Call dmDrwDescript(Sta.figData, Sta.LayCode, Sta.ObjCode,
                                                layName, 256, Me.oDmInfo.fheaders.version, Sta, fDmOpt.AttachObjectData)
                            End If
                    End Select
                    ' Counts every element, including skipped ones and record types not handled
                    ' above.
                    Me.ProgressBar.Increment(1)
                    Sta = Nothing
                Next
            End Using
            ClsODTable()
            ' The bar sits at the left edge while loading and is moved to x=248 once drawing ends.
            Pos.X = 248
            ProgressBar.Location = Pos
            Call AcUpdate()
            MsgBox("読み込み終了", MsgBoxStyle.Information, "DM読み込み")
        Catch ex As Exception
            ' Any exception abandons the remaining elements. The finish message is then not shown
            ' and ClsODTable is not called.
            AcadEditor.WriteMessage("LoadSingleFile:error! " & ex.Message & vbCrLf)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the tree with one top node labelled with the total element count. Under it goes one
    ''' node per layer code that has elements, labelled Name(count), so a layer with 12 elements
    ''' reads Name(12). Nodes start unchecked, so nothing is drawn until the user checks them.
    ''' </summary>
    Private Sub LoadDMTreeView()
        Dim topNode As TreeNode
        Dim LayName As String
        With Me.TrView
            .Nodes.Clear()
            .CheckBoxes = True
        End With
        Dim Sta As CdmInfo.StElmCodeName
        If (oDmInfo.Elmnts.Count > 0) Then
            topNode = New TreeNode("全要素(" & CStr(oDmInfo.Elmnts.Count) & ")")
            Me.TrView.Nodes.Add(topNode)
            For Each Sta In oDmInfo.ElmCode
                If (Sta.Count > 0) Then
                    LayName = Sta.Name & "(" & CStr(Sta.Count) & ")"
                    Dim Node1 As New TreeNode(LayName)
                    topNode.Nodes.Add(Node1)
                End If
            Next
            topNode.Expand()
        End If
    End Sub

    ''' <summary>
    ''' Copies a node's checked state to its direct children. Each child change raises AfterCheck
    ''' again, so checking the top node cascades down the whole tree. Changing a child never updates
    ''' its parent.
    ''' </summary>
    Private Sub CheckMark(ByRef inNodes As System.Windows.Forms.TreeNode)
        Try
            Dim Node As System.Windows.Forms.TreeNode
            For Each Node In inNodes.Nodes
                Node.Checked = Node.Parent.Checked
            Next
        Catch ex As Exception
            AcadEditor.WriteMessage("CheckMark:error!" & ex.Message & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Returns the checked state of the first node whose label, up to the first "(", equals
    ''' LayName, and returns False when no node matches. For "ABC(12)", InStr gives 4, so Left takes
    ''' 3 characters, "ABC". A label without "(" gives Left a length of -1, which throws, and the
    ''' Catch logs the error and returns False.
    ''' </summary>
    Private Function CHECK_TF(ByVal inNodeColl As System.Windows.Forms.TreeNodeCollection, ByVal LayName As String) As Boolean
        Dim Node As System.Windows.Forms.TreeNode
        Try
            For Each Node In inNodeColl
                If Microsoft.VisualBasic.Left(Node.Text, InStr(Node.Text, "(") - 1) = LayName Then
                    Return Node.Checked
                End If
                Node = Nothing
            Next
        Catch ex As Exception
            AcadEditor.WriteMessage("frmDmTree:CHECK_TF:error!" & ex.Message & vbCrLf)
        End Try
        Return False
    End Function

    Private Sub TrView_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TrView.AfterCheck
        CheckMark(e.Node)
    End Sub
    Private Sub TrView_AfterSelect(ByVal sender As Object, _
                  ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TrView.AfterSelect
        With Me.TrView
            ' The context menu is offered only for nodes whose label starts with 図郭.
            If Microsoft.VisualBasic.Left(Me.TrView.SelectedNode.Text, 2) = "図郭" Then
                .ContextMenuStrip = Me.CntMnu
            Else
                .ContextMenuStrip = Nothing
            End If
        End With
    End Sub

    Private Sub btn設定_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Call Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New frmListView)
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuFileSingle.Click
        SelectDmfile()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuOptLay.Click
        Dim fLV As New frmListView
        ' The file's info object is required here. Its LayerMode and layer list are what
        ' LoadSingleFile copies into the full read.
        If oDmInfo Is Nothing Then
            MsgBox("ファイルがロードされていません", MsgBoxStyle.Information, "DM読み込み")
            Return
        End If

        With fLV
            .objInfo = oDmInfo
        End With
        Call Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(
                fLV)
    End Sub

    Private Sub MenuItem3_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItem3.Click
        Call Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(New frmAboutDmLoader())
    End Sub

    Private Sub MenuItem4_Click_1(ByVal sender As Object, ByVal e As EventArgs) Handles MenuItem4.Click
        Dim ofrm As New frmOption
        ' Options are copied into the dialog and read back after it closes, whatever the dialog
        ' result.
        ofrm.SetData(Me.fDmOpt)
        Call Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(ofrm)
        ofrm.GetData(Me.fDmOpt)
    End Sub

    Private Sub MnuOptFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuOptFolder.Click
        Dim OF1 As New frmFolderOpt
        With OF1
            ' Preselects the radio button that matches the current folder setting.
            Select Case fDmOpt.FolderExt
                Case COptionDm.eFolderSelct.DmFolder
                    .optDm.Checked = True
                Case COptionDm.eFolderSelct.DmfFolder
                    .optDmf.Checked = True
                Case COptionDm.eFolderSelct.SIN
                    .optSin.Checked = True
                Case COptionDm.eFolderSelct.KihFolder
                    .optKih.Checked = True
                Case COptionDm.eFolderSelct.ALL
                    .optAll.Checked = True
            End Select
            Call Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(OF1)
            ' Each checked option is written in turn, so if more than one is checked, the last one
            ' in this order wins. The dialog result is not consulted.
            If (.optDm.Checked) Then
                fDmOpt.FolderExt = COptionDm.eFolderSelct.DmFolder
            End If
            If (.optDmf.Checked) Then
                fDmOpt.FolderExt = COptionDm.eFolderSelct.DmfFolder
            End If
            If (.optSin.Checked) Then
                fDmOpt.FolderExt = COptionDm.eFolderSelct.SIN
            End If
            If (.optKih.Checked) Then
                fDmOpt.FolderExt = COptionDm.eFolderSelct.KihFolder
            End If
            If (.optAll.Checked) Then
                fDmOpt.FolderExt = COptionDm.eFolderSelct.ALL
            End If

        End With
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Closing raises FormClosing, whose handler does nothing.
        Me.Close()
    End Sub

    Private Sub frmDmTree_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    End Sub

End Class
