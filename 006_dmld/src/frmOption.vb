''' <summary>
''' A dialog that shows and edits the output options held in a COptionDm: 3D drawing, the elevation
''' source, the attribute unit, whether object data is attached, and the symbol used for undefined
''' map symbols. A caller fills the form with SetData, shows it, then reads the choices back with
''' GetData; the settings button only closes the form. UpdateControlEnabled keeps the
''' elevation-source buttons usable only while 3D is checked, and the unit buttons only while the
''' attribute source is also chosen.
''' </summary>
Public Class frmOption

    ' ==========================================
    ' コンストラクタ
    ' ==========================================
    Public Sub New()
        InitializeComponent()
    End Sub

    '----------------------------------------
    '  「設定」ボタンのクリック
    '----------------------------------------
    Private Sub btn設定_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btn設定.Click
        ' ==========================================
        ' フォームを閉じる
        ' ==========================================
        Me.Close()

    End Sub

    ' ==========================================
    ' コントロールの有効・無効を更新
    ' ==========================================
    Private Sub UpdateControlEnabled()
        ' 属性値と標高値
        Me.OptZokusei.Enabled = (Me.Chk3D.Checked)
        Me.OptZVal.Enabled = (Me.Chk3D.Checked)
        '属性値の単位
        Me.optZokuseiMM.Enabled = (Me.Chk3D.Checked And Me.OptZokusei.Checked)
        Me.optZokuseiCM.Enabled = (Me.Chk3D.Checked And Me.OptZokusei.Checked)
        Me.optZokuseiM.Enabled = (Me.Chk3D.Checked And Me.OptZokusei.Checked)
    End Sub

    ''' <summary>
    ''' One handler serves three controls, so the enabled state is recomputed whether 3D is toggled
    ''' or the elevation source switches.
    ''' </summary>
    Private Sub Chk3D_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Chk3D.CheckedChanged, OptZokusei.CheckedChanged, OptZVal.CheckedChanged
        UpdateControlEnabled()
    End Sub
    Public Sub SetData(ByVal DmOpt As COptionDm)
        ' 三次元
        Me.OptZokusei.Enabled = True
        Me.OptZVal.Enabled = True
        Me.optZokuseiMM.Enabled = True
        Me.optZokuseiCM.Enabled = True
        Me.optZokuseiM.Enabled = True
        Me.Chk3D.Checked = DmOpt.Draw3D
        Me.OptZokusei.Checked = DmOpt.ElevationFromAttribute
        Me.OptZVal.Checked = Not DmOpt.ElevationFromAttribute
        Select Case DmOpt.ZokuseiUnit
            ' A ZokuseiUnit outside these three cases sets no unit button, so whichever was
            ' checked before stays checked.
            Case COptionDm.eZokuseiUnit.Millimeter
                Me.optZokuseiMM.Checked = True
            Case COptionDm.eZokuseiUnit.Centimeter
                Me.optZokuseiCM.Checked = True
            Case COptionDm.eZokuseiUnit.Meter
                Me.optZokuseiM.Checked = True
        End Select
        UpdateControlEnabled()

        'オブジェクトデータ
        If DmOpt.AttachObjectData = True Then
            Me.optODon.Checked = True
            Me.optODoff.Checked = False
        Else
            Me.optODon.Checked = False
            Me.optODoff.Checked = True
        End If

        ' 未定義の地図記号
        Select Case DmOpt.MapSym
            ' A MapSym outside these four cases leaves the symbol buttons unchanged.
            Case COptionDm.eMapSymbole.NoneSymbol
                Me.opt未挿入.Checked = True
            Case COptionDm.eMapSymbole.Circle
                Me.opt円.Checked = True
            Case COptionDm.eMapSymbole.Point
                Me.opt点.Checked = True
            Case COptionDm.eMapSymbole.NoSymbol
                Me.opt分類番号.Checked = True
        End Select
    End Sub

    ''' <summary>
    ''' When 3D is off, ElevationFromAttribute is forced False whatever the radio state, and the unit is
    ''' still written even though its buttons are disabled.
    ''' </summary>
    Public Sub GetData(ByRef DmOpt As COptionDm)
        ' DmOpt is only written here, so fields this method does not set keep whatever values the
        ' caller passed in.
        If Me.Chk3D.Checked Then
            DmOpt.Draw3D = True
            If Me.OptZokusei.Checked Then
                DmOpt.ElevationFromAttribute = True
            Else
                DmOpt.ElevationFromAttribute = False
            End If
        Else
            DmOpt.ElevationFromAttribute = False
            DmOpt.Draw3D = False
        End If

        'オブジェクトデータ
        If Me.optODon.Checked = True Then
            DmOpt.AttachObjectData = True
        Else
            DmOpt.AttachObjectData = False
        End If

        'Zの単位
        If Me.optZokuseiM.Checked = True Then
            DmOpt.ZokuseiUnit = COptionDm.eZokuseiUnit.Meter
        ElseIf Me.optZokuseiCM.Checked = True Then
            DmOpt.ZokuseiUnit = COptionDm.eZokuseiUnit.Centimeter
        Else
            ' Millimeter is the fallback, so it is also stored when no unit button is checked.
            DmOpt.ZokuseiUnit = COptionDm.eZokuseiUnit.Millimeter
        End If

        '未定義の地図記号
        If Me.opt未挿入.Checked = True Then
            DmOpt.MapSym = COptionDm.eMapSymbole.NoneSymbol
        ElseIf Me.opt円.Checked = True Then
            DmOpt.MapSym = COptionDm.eMapSymbole.Circle
        ElseIf Me.opt点.Checked = True Then
            DmOpt.MapSym = COptionDm.eMapSymbole.Point
        ElseIf Me.opt分類番号.Checked Then
            DmOpt.MapSym = COptionDm.eMapSymbole.NoSymbol
        End If
    End Sub

End Class
