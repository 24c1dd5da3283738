' Lets the user change which layer each element code maps to, and pick a layer mode, for the
' CdmInfo object held in objInfo. Load fills three list columns (code, name, layer) from
' objInfo.ElmCode, checks one of three radio buttons from LayerMode, and fills a hidden combo box
' with the active drawing's layer names. Double-clicking a row moves the combo box over that row
' and shows it; choosing a layer writes it into the row and hides the combo. Closing rebuilds
' ElmCode from the rows and stores the radio choice back into LayerMode. Each handler catches its
' own errors and writes them to the AutoCAD command line.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports Autodesk.AutoCAD.EditorInput
Imports AcadApp = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class frmListView

    ''' <summary>
    ''' This must be set before the form is shown, because Load and Closing read it.
    ''' </summary>
    Public objInfo As CdmInfo
#Region "プレビューコード"
    ''' <summary>
    ''' Looks up the active document on every call, so messages go to whichever drawing is current
    ''' at that moment.
    ''' </summary>
    Private Shared ReadOnly Property AcadEditor() As Editor
        Get
            Return AcadApp.DocumentManager.MdiActiveDocument.Editor
        End Get
    End Property
#End Region

    Sub New()
        Me.InitializeComponent()  ' 既存のコード（削除しないこと）

        Me.Size = New System.Drawing.Size(274, 352)
    End Sub


    Private Sub ListView1_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.SelectedIndexChanged
        ' sender is used late-bound, so this relies on the event coming from the ListView.
        Dim objSel As ListView.SelectedListViewItemCollection = sender.SelectedItems
        Dim itmTarget As ListViewItem
        Try
            ' Any selection change hides the combo first, so an unfinished edit is dropped, then
            ' the combo text is preloaded with the new row's layer from column index 2.
            cmbLayList.Visible = False
            If objSel.Count > 0 Then
                itmTarget = objSel.Item(0)
                cmbLayList.Text = itmTarget.SubItems(2).Text
            End If
        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView ListView1_SelectedIndexChanged:error!" & ex.Message & vbCrLf)
        End Try
    End Sub

    Private Sub ListView1_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.DoubleClick
        Dim objSel As ListView.SelectedListViewItemCollection = sender.SelectedItems
        Dim pt As New System.Drawing.Point
        pt.X = 0
        Dim itmTarget As ListViewItem = objSel.Item(0)
        Try
            pt.X = ListView1.Left
            ' Places the combo by item index with a fixed 14-pixel row pitch, two rows of offset
            ' and 8 more pixels: index 0 gives Top + 36 and index 3 gives Top + 78.
            pt.Y = ListView1.Top + (itmTarget.Index + 2) * 14 + 8
            cmbLayList.Location = pt
            cmbLayList.Visible = True
        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView frmListView_DoubleClick:error!" & ex.Message & vbCrLf)
        End Try

    End Sub

    ''' <summary>
    ''' Load runs once, before the form is first shown, so the row edits the user makes are kept when
    ''' the form regains focus, until Closing saves them.
    ''' </summary>
    Private Sub frmListView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lstls As CdmInfo.StElmCodeName
        Dim itmView As ListViewItem

        Try
            With ListView1.Items
                .Clear()
                For Each lstls In objInfo.ElmCode
                    itmView = New ListViewItem(CStr(lstls.Code))
                    itmView.SubItems.Add(lstls.Name)
                    itmView.SubItems.Add(lstls.LayerName)
                    .Add(itmView)
                Next lstls
            End With
            ' Any LayerMode other than 0 or 1 selects the PSTD button.
            If objInfo.LayerMode = 0 Then
                rgpKind.Checked = True
                rgpLayerList.Checked = False
                rgpPSTD.Checked = False
            ElseIf objInfo.LayerMode = 1 Then
                rgpKind.Checked = False
                rgpLayerList.Checked = True
                rgpPSTD.Checked = False
            Else
                rgpKind.Checked = False
                rgpLayerList.Checked = False
                rgpPSTD.Checked = True
            End If
        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView frmListView_Load1:error!" & ex.Message & vbCrLf)
        End Try

        Try
            ' combo box reinitialize
            Call initLayerListCombo(cmbLayList)
            ' If the list is empty, TopItem is Nothing, so the exception is logged and the
            ' drop-down size and hiding below are skipped.
            cmbLayList.Text = ListView1.TopItem.SubItems.Item(2).Text
            cmbLayList.MaxDropDownItems = 30
            cmbLayList.Visible = False

        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView frmListView_Load2:error!" & ex.Message & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the layer table of the active drawing read-only and adds each layer name in table
    ''' order.
    ''' </summary>
    Private Sub initLayerListCombo(ByRef cmbLayLst As ComboBox)
        cmbLayLst.Items.Clear()
        Dim db As Database = AcadApp.DocumentManager.MdiActiveDocument.Database
        Using Trans As Transaction = db.TransactionManager.StartTransaction
            Try
                Dim LayerTbl As LayerTable
                LayerTbl = CType(Trans.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
                Dim LayerTblId As ObjectId
                For Each LayerTblId In LayerTbl
                    Dim LayerTblRecord As LayerTableRecord
                    LayerTblRecord = CType(Trans.GetObject(LayerTblId, OpenMode.ForRead), LayerTableRecord)
                    cmbLayLst.Items.Add(LayerTblRecord.Name)
                Next LayerTblId

                ' Commit only ends the read transaction; on an exception, the Using block disposes
                ' it without committing.
                Trans.Commit()
            Catch ex As Exception
                AcadEditor.WriteMessage("frmListView initLayerListCombo:error!" & ex.Message & vbCrLf)
            End Try
        End Using
    End Sub

    Private Sub cmbLayList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbLayList.SelectedIndexChanged
        Dim comboTarget As ComboBox = CType(sender, ComboBox)
        Try
            ' Column index 2 holds the layer name, which is the only field the user can edit on
            ' this form.
            ListView1.SelectedItems(0).SubItems(2).Text = comboTarget.Text
            cmbLayList.Visible = False
        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView cmbLayList_SelectedIndexChanged:error!" & ex.Message & vbCrLf)
        End Try
    End Sub

    Private Sub ListView1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView1.Resize
    End Sub

    Private Sub frmListView_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim lstls As CdmInfo.StElmCodeName
        ' A VB Collection keyed by Name: a second row with the same name, compared
        ' case-insensitively, makes Add throw, so ElmCode and LayerMode are left unchanged.
        Dim vLayNames As Collection = New Collection
        Dim itmview As ListViewItem
        Try
            For Each itmview In ListView1.Items
                ' The code is parsed back from the first column's text, because the list stores
                ' every value as a string.
                lstls.Code = CdmlUtil.TryStrToInt(itmview.Text)
                lstls.Name = itmview.SubItems(1).Text
                lstls.LayerName = itmview.SubItems(2).Text
                vLayNames.Add(lstls, lstls.Name)
            Next itmview
            ' ElmCode is replaced only after every row has been added, so a failure partway keeps
            ' the old mapping.
            objInfo.ElmCode = vLayNames
            ' This mirrors the mapping in Load: 0 for major class, 1 for the layer list, 2
            ' for PSTD.
            If rgpKind.Checked Then
                objInfo.LayerMode = 0
            ElseIf rgpLayerList.Checked Then
                objInfo.LayerMode = 1
            Else
                objInfo.LayerMode = 2
            End If
        Catch ex As Exception
            AcadEditor.WriteMessage("frmListView frmListView_Closing:error!" & ex.Message & vbCrLf)
        End Try
    End Sub
End Class
