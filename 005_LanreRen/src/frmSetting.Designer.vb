Partial Class frmSetting
    Inherits System.Windows.Forms.Form

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As DataGridViewCellStyle = New DataGridViewCellStyle()
        TabControl1 = New TabControl()
        TabPage5 = New TabPage()
        Panel8 = New Panel()
        Label13 = New Label()
        CheckBox1 = New CheckBox()
        Panel7 = New Panel()
        lblNote1 = New Label()
        btnKanriKijunFile = New Button()
        txtKanriKijunFile = New TextBox()
        Label9 = New Label()
        btnXLSXTemplate = New Button()
        txtTemplateFolder = New TextBox()
        Label4 = New Label()
        TabPage1 = New TabPage()
        Panel2 = New Panel()
        btn_OpenCloudFile = New Button()
        txtCloudFile = New TextBox()
        Label3 = New Label()
        btn_OpenLandXMLFile = New Button()
        txtLandXMLFileName = New TextBox()
        Label1 = New Label()
        Panel4 = New Panel()
        rdo_KasenEmbankmentHigh = New RadioButton()
        txtTemplateFile = New TextBox()
        rdo_KasenEmbankmentLow = New RadioButton()
        rdo_DoroEmbankment = New RadioButton()
        Label8 = New Label()
        rdo_KasenDrilling = New RadioButton()
        rdo_DoroDrilling = New RadioButton()
        btnLegendTableIni = New Button()
        txtLegendTableIni = New TextBox()
        Panel6 = New Panel()
        btnExportDataFolder = New Button()
        txtExportFolder = New TextBox()
        Label10 = New Label()
        Panel5 = New Panel()
        btnImportDataFolder = New Button()
        txtImportFolder = New TextBox()
        Label5 = New Label()
        btnSetLegendTableIni = New Button()
        TabPage2 = New TabPage()
        Panel3 = New Panel()
        GrpGridInterval = New GroupBox()
        RbtnGrid100cm = New RadioButton()
        RbtnGrid50cm = New RadioButton()
        RbtnGrid10cm = New RadioButton()
        btn_ConfirmationSurface = New Button()
        txtPointXloudSurface = New TextBox()
        txtDesignSurface = New TextBox()
        btn_2DTrans = New Button()
        btn_Make3D = New Button()
        btn_GridSurface = New Button()
        btn_Export = New Button()
        btn_CreateChikei = New Button()
        bnt_CreateTinSurface = New Button()
        Panel1 = New Panel()
        btn_ConfirmationDesignArea = New Button()
        Label2 = New Label()
        btn_DesignArea = New Button()
        dgvDesignArea = New DataGridView()
        FLno = New DataGridViewCheckBoxColumn()
        Column2 = New DataGridViewTextBoxColumn()
        TabPage3 = New TabPage()
        btn_MakeCSV = New Button()
        btn_Heatmap = New Button()
        btn_MakeImage = New Button()
        btn_OutputGouhi = New Button()
        dgvGridVolSurface = New DataGridView()
        No = New DataGridViewTextBoxColumn()
        Column9 = New DataGridViewTextBoxColumn()
        DataGridViewTextBoxColumn1 = New DataGridViewTextBoxColumn()
        Column3 = New DataGridViewTextBoxColumn()
        Column4 = New DataGridViewTextBoxColumn()
        Column5 = New DataGridViewTextBoxColumn()
        Column1 = New DataGridViewTextBoxColumn()
        Column16 = New DataGridViewTextBoxColumn()
        Column14 = New DataGridViewTextBoxColumn()
        Column15 = New DataGridViewTextBoxColumn()
        TabPage4 = New TabPage()
        Label11 = New Label()
        dgvKanrikijunchi = New DataGridView()
        Column6 = New DataGridViewTextBoxColumn()
        Column7 = New DataGridViewTextBoxColumn()
        Column8 = New DataGridViewTextBoxColumn()
        Column10 = New DataGridViewTextBoxColumn()
        Column11 = New DataGridViewTextBoxColumn()
        Column12 = New DataGridViewTextBoxColumn()
        Column13 = New DataGridViewTextBoxColumn()
        MenuStrip1 = New MenuStrip()
        保存ToolStripMenuItem1 = New ToolStripMenuItem()
        保存ToolStripMenuItem2 = New ToolStripMenuItem()
        読込ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem1 = New ToolStripSeparator()
        ToolStripMenuItem3 = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        終了ToolStripMenuItem = New ToolStripMenuItem()
        ZoomToolStripMenuItem = New ToolStripMenuItem()
        選択表示ToolStripMenuItem = New ToolStripMenuItem()
        設計サーフェスzoomToolStripMenuItem = New ToolStripMenuItem()
        イメージ出力ToolStripMenuItem = New ToolStripMenuItem()
        保存ToolStripMenuItem = New ToolStripMenuItem()
        書出ToolStripMenuItem = New ToolStripMenuItem()
        一時保管ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripMenuItem2 = New ToolStripMenuItem()
        ヘルプ表示ToolStripMenuItem = New ToolStripMenuItem()
        ToolStripSeparator2 = New ToolStripSeparator()
        バージョン情報ToolStripMenuItem = New ToolStripMenuItem()
        OpenFileDialog1 = New OpenFileDialog()
        TabControl1.SuspendLayout()
        TabPage5.SuspendLayout()
        Panel8.SuspendLayout()
        Panel7.SuspendLayout()
        TabPage1.SuspendLayout()
        Panel2.SuspendLayout()
        Panel4.SuspendLayout()
        Panel6.SuspendLayout()
        Panel5.SuspendLayout()
        TabPage2.SuspendLayout()
        Panel3.SuspendLayout()
        GrpGridInterval.SuspendLayout()
        Panel1.SuspendLayout()
        CType(dgvDesignArea, ComponentModel.ISupportInitialize).BeginInit()
        TabPage3.SuspendLayout()
        CType(dgvGridVolSurface, ComponentModel.ISupportInitialize).BeginInit()
        TabPage4.SuspendLayout()
        CType(dgvKanrikijunchi, ComponentModel.ISupportInitialize).BeginInit()
        MenuStrip1.SuspendLayout()
        SuspendLayout()
        ' 
        ' TabControl1
        ' 
        TabControl1.Controls.Add(TabPage5)
        TabControl1.Controls.Add(TabPage1)
        TabControl1.Controls.Add(TabPage2)
        TabControl1.Controls.Add(TabPage3)
        TabControl1.Controls.Add(TabPage4)
        TabControl1.Location = New Point(12, 31)
        TabControl1.Name = "TabControl1"
        TabControl1.SelectedIndex = 0
        TabControl1.Size = New Size(891, 474)
        TabControl1.TabIndex = 0
        ' 
        ' TabPage5
        ' 
        TabPage5.Controls.Add(Panel8)
        TabPage5.Controls.Add(Panel7)
        TabPage5.Location = New Point(4, 25)
        TabPage5.Name = "TabPage5"
        TabPage5.Padding = New Padding(3)
        TabPage5.Size = New Size(883, 445)
        TabPage5.TabIndex = 4
        TabPage5.Text = "オプション"
        TabPage5.UseVisualStyleBackColor = True
        ' 
        ' Panel8
        ' 
        Panel8.Controls.Add(Label13)
        Panel8.Controls.Add(CheckBox1)
        Panel8.Location = New Point(25, 285)
        Panel8.Name = "Panel8"
        Panel8.Size = New Size(836, 76)
        Panel8.TabIndex = 1
        ' 
        ' Label13
        ' 
        Label13.AutoSize = True
        Label13.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label13.Location = New Point(469, 26)
        Label13.Name = "Label13"
        Label13.Size = New Size(279, 20)
        Label13.TabIndex = 1
        Label13.Text = "チェックするとcsv形式で出力します"
        ' 
        ' CheckBox1
        ' 
        CheckBox1.AutoSize = True
        CheckBox1.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        CheckBox1.Location = New Point(29, 26)
        CheckBox1.Name = "CheckBox1"
        CheckBox1.Size = New Size(375, 24)
        CheckBox1.TabIndex = 0
        CheckBox1.Text = "出来形管理帳票確認時、メッシュ値の出力"
        CheckBox1.UseVisualStyleBackColor = True
        ' 
        ' Panel7
        ' 
        Panel7.BorderStyle = BorderStyle.FixedSingle
        Panel7.Controls.Add(lblNote1)
        Panel7.Controls.Add(btnKanriKijunFile)
        Panel7.Controls.Add(txtKanriKijunFile)
        Panel7.Controls.Add(Label9)
        Panel7.Controls.Add(btnXLSXTemplate)
        Panel7.Controls.Add(txtTemplateFolder)
        Panel7.Controls.Add(Label4)
        Panel7.Location = New Point(25, 20)
        Panel7.Name = "Panel7"
        Panel7.Size = New Size(837, 235)
        Panel7.TabIndex = 0
        ' 
        ' lblNote1
        ' 
        lblNote1.AutoSize = True
        lblNote1.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        lblNote1.Location = New Point(7, 14)
        lblNote1.Name = "lblNote1"
        lblNote1.Size = New Size(355, 20)
        lblNote1.TabIndex = 0
        lblNote1.Text = "この設定は、通常変更する必要はありません"
        ' 
        ' btnKanriKijunFile
        ' 
        btnKanriKijunFile.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btnKanriKijunFile.ForeColor = Color.Black
        btnKanriKijunFile.Location = New Point(793, 185)
        btnKanriKijunFile.Name = "btnKanriKijunFile"
        btnKanriKijunFile.Size = New Size(32, 27)
        btnKanriKijunFile.TabIndex = 5
        btnKanriKijunFile.Text = "..."
        btnKanriKijunFile.UseVisualStyleBackColor = True
        ' 
        ' txtKanriKijunFile
        ' 
        txtKanriKijunFile.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtKanriKijunFile.Location = New Point(64, 185)
        txtKanriKijunFile.Name = "txtKanriKijunFile"
        txtKanriKijunFile.Size = New Size(723, 27)
        txtKanriKijunFile.TabIndex = 4
        ' 
        ' Label9
        ' 
        Label9.AutoSize = True
        Label9.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label9.Location = New Point(7, 152)
        Label9.Name = "Label9"
        Label9.Size = New Size(225, 20)
        Label9.TabIndex = 3
        Label9.Text = "管理基準値設定ファイル名"
        ' 
        ' btnXLSXTemplate
        ' 
        btnXLSXTemplate.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btnXLSXTemplate.ForeColor = Color.Black
        btnXLSXTemplate.Location = New Point(793, 103)
        btnXLSXTemplate.Name = "btnXLSXTemplate"
        btnXLSXTemplate.Size = New Size(32, 27)
        btnXLSXTemplate.TabIndex = 2
        btnXLSXTemplate.Text = "..."
        btnXLSXTemplate.UseVisualStyleBackColor = True
        ' 
        ' txtTemplateFolder
        ' 
        txtTemplateFolder.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtTemplateFolder.Location = New Point(64, 103)
        txtTemplateFolder.Name = "txtTemplateFolder"
        txtTemplateFolder.Size = New Size(723, 27)
        txtTemplateFolder.TabIndex = 7
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label4.Location = New Point(7, 68)
        Label4.Name = "Label4"
        Label4.Size = New Size(352, 20)
        Label4.TabIndex = 1
        Label4.Text = "出来形管理帳票テンプレートファイルフォルダ"
        ' 
        ' TabPage1
        ' 
        TabPage1.Controls.Add(Panel2)
        TabPage1.Controls.Add(Panel4)
        TabPage1.Controls.Add(btnLegendTableIni)
        TabPage1.Controls.Add(txtLegendTableIni)
        TabPage1.Controls.Add(Panel6)
        TabPage1.Controls.Add(Panel5)
        TabPage1.Controls.Add(btnSetLegendTableIni)
        TabPage1.Location = New Point(4, 25)
        TabPage1.Name = "TabPage1"
        TabPage1.Padding = New Padding(3)
        TabPage1.Size = New Size(883, 445)
        TabPage1.TabIndex = 0
        TabPage1.Text = "設定"
        TabPage1.UseVisualStyleBackColor = True
        ' 
        ' Panel2
        ' 
        Panel2.BorderStyle = BorderStyle.FixedSingle
        Panel2.Controls.Add(btn_OpenCloudFile)
        Panel2.Controls.Add(txtCloudFile)
        Panel2.Controls.Add(Label3)
        Panel2.Controls.Add(btn_OpenLandXMLFile)
        Panel2.Controls.Add(txtLandXMLFileName)
        Panel2.Controls.Add(Label1)
        Panel2.Location = New Point(17, 210)
        Panel2.Name = "Panel2"
        Panel2.Size = New Size(838, 74)
        Panel2.TabIndex = 2
        ' 
        ' btn_OpenCloudFile
        ' 
        btn_OpenCloudFile.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btn_OpenCloudFile.ForeColor = Color.Black
        btn_OpenCloudFile.Location = New Point(791, 41)
        btn_OpenCloudFile.Name = "btn_OpenCloudFile"
        btn_OpenCloudFile.Size = New Size(32, 27)
        btn_OpenCloudFile.TabIndex = 5
        btn_OpenCloudFile.Text = "..."
        btn_OpenCloudFile.UseVisualStyleBackColor = True
        ' 
        ' txtCloudFile
        ' 
        txtCloudFile.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtCloudFile.Location = New Point(217, 42)
        txtCloudFile.Name = "txtCloudFile"
        txtCloudFile.Size = New Size(568, 27)
        txtCloudFile.TabIndex = 4
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label3.Location = New Point(6, 44)
        Label3.Name = "Label3"
        Label3.Size = New Size(185, 20)
        Label3.TabIndex = 3
        Label3.Text = "出来形点群ファイル名"
        ' 
        ' btn_OpenLandXMLFile
        ' 
        btn_OpenLandXMLFile.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btn_OpenLandXMLFile.ForeColor = Color.Black
        btn_OpenLandXMLFile.Location = New Point(791, 8)
        btn_OpenLandXMLFile.Name = "btn_OpenLandXMLFile"
        btn_OpenLandXMLFile.Size = New Size(32, 27)
        btn_OpenLandXMLFile.TabIndex = 2
        btn_OpenLandXMLFile.Text = "..."
        btn_OpenLandXMLFile.UseVisualStyleBackColor = True
        ' 
        ' txtLandXMLFileName
        ' 
        txtLandXMLFileName.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtLandXMLFileName.Location = New Point(218, 8)
        txtLandXMLFileName.Name = "txtLandXMLFileName"
        txtLandXMLFileName.Size = New Size(568, 27)
        txtLandXMLFileName.TabIndex = 1
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label1.Location = New Point(6, 11)
        Label1.Name = "Label1"
        Label1.Size = New Size(204, 20)
        Label1.TabIndex = 0
        Label1.Text = "設計LandXMLファイル名"
        ' 
        ' Panel4
        ' 
        Panel4.BorderStyle = BorderStyle.FixedSingle
        Panel4.Controls.Add(rdo_KasenEmbankmentHigh)
        Panel4.Controls.Add(txtTemplateFile)
        Panel4.Controls.Add(rdo_KasenEmbankmentLow)
        Panel4.Controls.Add(rdo_DoroEmbankment)
        Panel4.Controls.Add(Label8)
        Panel4.Controls.Add(rdo_KasenDrilling)
        Panel4.Controls.Add(rdo_DoroDrilling)
        Panel4.Location = New Point(17, 295)
        Panel4.Name = "Panel4"
        Panel4.Size = New Size(838, 83)
        Panel4.TabIndex = 3
        ' 
        ' rdo_KasenEmbankmentHigh
        ' 
        rdo_KasenEmbankmentHigh.AutoSize = True
        rdo_KasenEmbankmentHigh.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        rdo_KasenEmbankmentHigh.Location = New Point(609, 28)
        rdo_KasenEmbankmentHigh.Name = "rdo_KasenEmbankmentHigh"
        rdo_KasenEmbankmentHigh.Size = New Size(222, 24)
        rdo_KasenEmbankmentHigh.TabIndex = 5
        rdo_KasenEmbankmentHigh.Text = "河川土工(盛土工>4割)"
        rdo_KasenEmbankmentHigh.UseVisualStyleBackColor = True
        ' 
        ' txtTemplateFile
        ' 
        txtTemplateFile.Location = New Point(129, 56)
        txtTemplateFile.Name = "txtTemplateFile"
        txtTemplateFile.Size = New Size(687, 22)
        txtTemplateFile.TabIndex = 6
        ' 
        ' rdo_KasenEmbankmentLow
        ' 
        rdo_KasenEmbankmentLow.AutoSize = True
        rdo_KasenEmbankmentLow.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        rdo_KasenEmbankmentLow.Location = New Point(353, 28)
        rdo_KasenEmbankmentLow.Name = "rdo_KasenEmbankmentLow"
        rdo_KasenEmbankmentLow.Size = New Size(232, 24)
        rdo_KasenEmbankmentLow.TabIndex = 4
        rdo_KasenEmbankmentLow.Text = "河川土工(盛土工≦4割)"
        rdo_KasenEmbankmentLow.UseVisualStyleBackColor = True
        ' 
        ' rdo_DoroEmbankment
        ' 
        rdo_DoroEmbankment.AutoSize = True
        rdo_DoroEmbankment.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        rdo_DoroEmbankment.Location = New Point(129, 28)
        rdo_DoroEmbankment.Name = "rdo_DoroEmbankment"
        rdo_DoroEmbankment.Size = New Size(182, 24)
        rdo_DoroEmbankment.TabIndex = 3
        rdo_DoroEmbankment.Text = "道路土工(盛土工)"
        rdo_DoroEmbankment.UseVisualStyleBackColor = True
        ' 
        ' Label8
        ' 
        Label8.AutoSize = True
        Label8.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label8.Location = New Point(6, 13)
        Label8.Name = "Label8"
        Label8.Size = New Size(89, 20)
        Label8.TabIndex = 0
        Label8.Text = "土工区分"
        ' 
        ' rdo_KasenDrilling
        ' 
        rdo_KasenDrilling.AutoSize = True
        rdo_KasenDrilling.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        rdo_KasenDrilling.Location = New Point(353, 7)
        rdo_KasenDrilling.Name = "rdo_KasenDrilling"
        rdo_KasenDrilling.Size = New Size(182, 24)
        rdo_KasenDrilling.TabIndex = 2
        rdo_KasenDrilling.Text = "河川土工(掘削工)"
        rdo_KasenDrilling.UseVisualStyleBackColor = True
        ' 
        ' rdo_DoroDrilling
        ' 
        rdo_DoroDrilling.AutoSize = True
        rdo_DoroDrilling.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        rdo_DoroDrilling.Location = New Point(129, 7)
        rdo_DoroDrilling.Name = "rdo_DoroDrilling"
        rdo_DoroDrilling.Size = New Size(186, 24)
        rdo_DoroDrilling.TabIndex = 1
        rdo_DoroDrilling.Text = "道路土工(掘削工）"
        rdo_DoroDrilling.UseVisualStyleBackColor = True
        ' 
        ' btnLegendTableIni
        ' 
        btnLegendTableIni.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btnLegendTableIni.ForeColor = Color.Black
        btnLegendTableIni.Location = New Point(810, 391)
        btnLegendTableIni.Name = "btnLegendTableIni"
        btnLegendTableIni.Size = New Size(32, 27)
        btnLegendTableIni.TabIndex = 6
        btnLegendTableIni.Text = "..."
        btnLegendTableIni.UseVisualStyleBackColor = True
        ' 
        ' txtLegendTableIni
        ' 
        txtLegendTableIni.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtLegendTableIni.Location = New Point(132, 391)
        txtLegendTableIni.Name = "txtLegendTableIni"
        txtLegendTableIni.Size = New Size(672, 27)
        txtLegendTableIni.TabIndex = 5
        ' 
        ' Panel6
        ' 
        Panel6.BorderStyle = BorderStyle.FixedSingle
        Panel6.Controls.Add(btnExportDataFolder)
        Panel6.Controls.Add(txtExportFolder)
        Panel6.Controls.Add(Label10)
        Panel6.Location = New Point(17, 120)
        Panel6.Name = "Panel6"
        Panel6.Size = New Size(838, 81)
        Panel6.TabIndex = 1
        ' 
        ' btnExportDataFolder
        ' 
        btnExportDataFolder.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btnExportDataFolder.ForeColor = Color.Black
        btnExportDataFolder.Location = New Point(791, 30)
        btnExportDataFolder.Name = "btnExportDataFolder"
        btnExportDataFolder.Size = New Size(32, 27)
        btnExportDataFolder.TabIndex = 2
        btnExportDataFolder.Text = "..."
        btnExportDataFolder.UseVisualStyleBackColor = True
        ' 
        ' txtExportFolder
        ' 
        txtExportFolder.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtExportFolder.Location = New Point(204, 26)
        txtExportFolder.Name = "txtExportFolder"
        txtExportFolder.Size = New Size(582, 27)
        txtExportFolder.TabIndex = 1
        ' 
        ' Label10
        ' 
        Label10.AutoSize = True
        Label10.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label10.Location = New Point(6, 29)
        Label10.Name = "Label10"
        Label10.Size = New Size(192, 20)
        Label10.TabIndex = 0
        Label10.Text = "出力データ格納フォルダ"
        ' 
        ' Panel5
        ' 
        Panel5.BorderStyle = BorderStyle.FixedSingle
        Panel5.Controls.Add(btnImportDataFolder)
        Panel5.Controls.Add(txtImportFolder)
        Panel5.Controls.Add(Label5)
        Panel5.Location = New Point(17, 30)
        Panel5.Name = "Panel5"
        Panel5.Size = New Size(838, 81)
        Panel5.TabIndex = 0
        ' 
        ' btnImportDataFolder
        ' 
        btnImportDataFolder.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        btnImportDataFolder.ForeColor = Color.Black
        btnImportDataFolder.Location = New Point(792, 29)
        btnImportDataFolder.Name = "btnImportDataFolder"
        btnImportDataFolder.Size = New Size(32, 27)
        btnImportDataFolder.TabIndex = 2
        btnImportDataFolder.Text = "..."
        btnImportDataFolder.UseVisualStyleBackColor = True
        ' 
        ' txtImportFolder
        ' 
        txtImportFolder.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtImportFolder.Location = New Point(204, 29)
        txtImportFolder.Name = "txtImportFolder"
        txtImportFolder.Size = New Size(582, 27)
        txtImportFolder.TabIndex = 1
        ' 
        ' Label5
        ' 
        Label5.AutoSize = True
        Label5.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label5.Location = New Point(6, 29)
        Label5.Name = "Label5"
        Label5.Size = New Size(192, 20)
        Label5.TabIndex = 0
        Label5.Text = "読込データ格納フォルダ"
        ' 
        ' btnSetLegendTableIni
        ' 
        btnSetLegendTableIni.Location = New Point(27, 388)
        btnSetLegendTableIni.Name = "btnSetLegendTableIni"
        btnSetLegendTableIni.Size = New Size(99, 35)
        btnSetLegendTableIni.TabIndex = 4
        btnSetLegendTableIni.Text = "凡例の設定"
        btnSetLegendTableIni.UseVisualStyleBackColor = True
        ' 
        ' TabPage2
        ' 
        TabPage2.Controls.Add(Panel3)
        TabPage2.Controls.Add(Panel1)
        TabPage2.Location = New Point(4, 25)
        TabPage2.Name = "TabPage2"
        TabPage2.Padding = New Padding(3)
        TabPage2.Size = New Size(883, 445)
        TabPage2.TabIndex = 1
        TabPage2.Text = "作成"
        TabPage2.UseVisualStyleBackColor = True
        ' 
        ' Panel3
        ' 
        Panel3.BorderStyle = BorderStyle.Fixed3D
        Panel3.Controls.Add(GrpGridInterval)
        Panel3.Controls.Add(btn_ConfirmationSurface)
        Panel3.Controls.Add(txtPointXloudSurface)
        Panel3.Controls.Add(txtDesignSurface)
        Panel3.Controls.Add(btn_2DTrans)
        Panel3.Controls.Add(btn_Make3D)
        Panel3.Controls.Add(btn_GridSurface)
        Panel3.Controls.Add(btn_Export)
        Panel3.Controls.Add(btn_CreateChikei)
        Panel3.Controls.Add(bnt_CreateTinSurface)
        Panel3.Location = New Point(22, 64)
        Panel3.Name = "Panel3"
        Panel3.Size = New Size(385, 301)
        Panel3.TabIndex = 1
        ' 
        ' GrpGridInterval
        ' 
        GrpGridInterval.Controls.Add(RbtnGrid100cm)
        GrpGridInterval.Controls.Add(RbtnGrid50cm)
        GrpGridInterval.Controls.Add(RbtnGrid10cm)
        GrpGridInterval.Location = New Point(17, 176)
        GrpGridInterval.Name = "GrpGridInterval"
        GrpGridInterval.Size = New Size(192, 68)
        GrpGridInterval.TabIndex = 10
        GrpGridInterval.TabStop = False
        GrpGridInterval.Text = "Grid間隔"
        GrpGridInterval.Visible = False
        ' 
        ' RbtnGrid100cm
        ' 
        RbtnGrid100cm.CheckAlign = ContentAlignment.TopCenter
        RbtnGrid100cm.Location = New Point(128, 25)
        RbtnGrid100cm.Name = "RbtnGrid100cm"
        RbtnGrid100cm.Size = New Size(44, 33)
        RbtnGrid100cm.TabIndex = 14
        RbtnGrid100cm.TabStop = True
        RbtnGrid100cm.Text = "1m"
        RbtnGrid100cm.TextAlign = ContentAlignment.MiddleCenter
        RbtnGrid100cm.UseVisualStyleBackColor = True
        ' 
        ' RbtnGrid50cm
        ' 
        RbtnGrid50cm.CheckAlign = ContentAlignment.TopCenter
        RbtnGrid50cm.Location = New Point(71, 25)
        RbtnGrid50cm.Name = "RbtnGrid50cm"
        RbtnGrid50cm.Size = New Size(44, 33)
        RbtnGrid50cm.TabIndex = 13
        RbtnGrid50cm.TabStop = True
        RbtnGrid50cm.Text = "50cm"
        RbtnGrid50cm.TextAlign = ContentAlignment.MiddleCenter
        RbtnGrid50cm.UseVisualStyleBackColor = True
        ' 
        ' RbtnGrid10cm
        ' 
        RbtnGrid10cm.CheckAlign = ContentAlignment.TopCenter
        RbtnGrid10cm.Location = New Point(12, 25)
        RbtnGrid10cm.Name = "RbtnGrid10cm"
        RbtnGrid10cm.Size = New Size(44, 33)
        RbtnGrid10cm.TabIndex = 12
        RbtnGrid10cm.TabStop = True
        RbtnGrid10cm.Text = "10cm"
        RbtnGrid10cm.TextAlign = ContentAlignment.MiddleCenter
        RbtnGrid10cm.UseVisualStyleBackColor = True
        ' 
        ' btn_ConfirmationSurface
        ' 
        btn_ConfirmationSurface.Location = New Point(223, 50)
        btn_ConfirmationSurface.Name = "btn_ConfirmationSurface"
        btn_ConfirmationSurface.Size = New Size(145, 33)
        btn_ConfirmationSurface.TabIndex = 4
        btn_ConfirmationSurface.Text = "サーフェスの確認"
        btn_ConfirmationSurface.UseVisualStyleBackColor = True
        ' 
        ' txtPointXloudSurface
        ' 
        txtPointXloudSurface.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtPointXloudSurface.Location = New Point(223, 100)
        txtPointXloudSurface.Name = "txtPointXloudSurface"
        txtPointXloudSurface.Size = New Size(145, 27)
        txtPointXloudSurface.TabIndex = 6
        ' 
        ' txtDesignSurface
        ' 
        txtDesignSurface.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        txtDesignSurface.Location = New Point(223, 8)
        txtDesignSurface.Name = "txtDesignSurface"
        txtDesignSurface.Size = New Size(145, 27)
        txtDesignSurface.TabIndex = 1
        ' 
        ' btn_2DTrans
        ' 
        btn_2DTrans.Location = New Point(17, 66)
        btn_2DTrans.Name = "btn_2DTrans"
        btn_2DTrans.Size = New Size(192, 26)
        btn_2DTrans.TabIndex = 3
        btn_2DTrans.Text = "2D領域に変換"
        btn_2DTrans.UseVisualStyleBackColor = True
        ' 
        ' btn_Make3D
        ' 
        btn_Make3D.Location = New Point(17, 41)
        btn_Make3D.Name = "btn_Make3D"
        btn_Make3D.Size = New Size(192, 26)
        btn_Make3D.TabIndex = 2
        btn_Make3D.Text = "3D領域の作成"
        btn_Make3D.UseVisualStyleBackColor = True
        ' 
        ' btn_GridSurface
        ' 
        btn_GridSurface.Location = New Point(17, 137)
        btn_GridSurface.Name = "btn_GridSurface"
        btn_GridSurface.Size = New Size(192, 33)
        btn_GridSurface.TabIndex = 7
        btn_GridSurface.Text = "Grid土量サーフェスの作成"
        btn_GridSurface.UseVisualStyleBackColor = True
        ' 
        ' btn_Export
        ' 
        btn_Export.Location = New Point(17, 253)
        btn_Export.Name = "btn_Export"
        btn_Export.Size = New Size(192, 38)
        btn_Export.TabIndex = 9
        btn_Export.Text = "標高較差の算出"
        btn_Export.UseVisualStyleBackColor = True
        ' 
        ' btn_CreateChikei
        ' 
        btn_CreateChikei.Location = New Point(17, 98)
        btn_CreateChikei.Name = "btn_CreateChikei"
        btn_CreateChikei.Size = New Size(192, 33)
        btn_CreateChikei.TabIndex = 5
        btn_CreateChikei.Text = "点群サーフェスの作成"
        btn_CreateChikei.UseVisualStyleBackColor = True
        ' 
        ' bnt_CreateTinSurface
        ' 
        bnt_CreateTinSurface.Location = New Point(17, 9)
        bnt_CreateTinSurface.Name = "bnt_CreateTinSurface"
        bnt_CreateTinSurface.Size = New Size(192, 33)
        bnt_CreateTinSurface.TabIndex = 0
        bnt_CreateTinSurface.Text = "設計サーフェスの作成"
        bnt_CreateTinSurface.UseVisualStyleBackColor = True
        ' 
        ' Panel1
        ' 
        Panel1.BorderStyle = BorderStyle.Fixed3D
        Panel1.Controls.Add(btn_ConfirmationDesignArea)
        Panel1.Controls.Add(Label2)
        Panel1.Controls.Add(btn_DesignArea)
        Panel1.Controls.Add(dgvDesignArea)
        Panel1.Location = New Point(413, 64)
        Panel1.Name = "Panel1"
        Panel1.Size = New Size(457, 301)
        Panel1.TabIndex = 0
        Panel1.Visible = False
        ' 
        ' btn_ConfirmationDesignArea
        ' 
        btn_ConfirmationDesignArea.Location = New Point(10, 185)
        btn_ConfirmationDesignArea.Name = "btn_ConfirmationDesignArea"
        btn_ConfirmationDesignArea.Size = New Size(127, 33)
        btn_ConfirmationDesignArea.TabIndex = 2
        btn_ConfirmationDesignArea.Text = "設計エリアの確認"
        btn_ConfirmationDesignArea.UseVisualStyleBackColor = True
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Font = New Font("MS UI Gothic", 12F, FontStyle.Regular, GraphicsUnit.Point, CByte(128))
        Label2.Location = New Point(7, 11)
        Label2.Name = "Label2"
        Label2.Size = New Size(131, 20)
        Label2.TabIndex = 0
        Label2.Text = "設計エリア指定"
        ' 
        ' btn_DesignArea
        ' 
        btn_DesignArea.Location = New Point(10, 59)
        btn_DesignArea.Name = "btn_DesignArea"
        btn_DesignArea.Size = New Size(127, 33)
        btn_DesignArea.TabIndex = 1
        btn_DesignArea.Text = "設計エリアの作成"
        btn_DesignArea.UseVisualStyleBackColor = True
        ' 
        ' dgvDesignArea
        ' 
        dgvDesignArea.AllowUserToAddRows = False
        dgvDesignArea.AllowUserToDeleteRows = False
        dgvDesignArea.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvDesignArea.Columns.AddRange(New DataGridViewColumn() {FLno, Column2})
        dgvDesignArea.Location = New Point(144, 11)
        dgvDesignArea.Name = "dgvDesignArea"
        dgvDesignArea.RowHeadersVisible = False
        dgvDesignArea.RowHeadersWidth = 51
        dgvDesignArea.RowTemplate.Height = 24
        dgvDesignArea.Size = New Size(299, 244)
        dgvDesignArea.TabIndex = 3
        dgvDesignArea.Visible = False
        ' 
        ' FLno
        ' 
        DataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.Format = "N0"
        DataGridViewCellStyle1.NullValue = False
        FLno.DefaultCellStyle = DataGridViewCellStyle1
        FLno.HeaderText = "天端選択"
        FLno.MinimumWidth = 6
        FLno.Name = "FLno"
        FLno.Resizable = DataGridViewTriState.True
        FLno.SortMode = DataGridViewColumnSortMode.Automatic
        FLno.Width = 94
        ' 
        ' Column2
        ' 
        DataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.NullValue = Nothing
        Column2.DefaultCellStyle = DataGridViewCellStyle2
        Column2.HeaderText = "設計エリア名"
        Column2.MinimumWidth = 6
        Column2.Name = "Column2"
        Column2.ReadOnly = True
        Column2.Width = 200
        ' 
        ' TabPage3
        ' 
        TabPage3.Controls.Add(btn_MakeCSV)
        TabPage3.Controls.Add(btn_Heatmap)
        TabPage3.Controls.Add(btn_MakeImage)
        TabPage3.Controls.Add(btn_OutputGouhi)
        TabPage3.Controls.Add(dgvGridVolSurface)
        TabPage3.Location = New Point(4, 25)
        TabPage3.Name = "TabPage3"
        TabPage3.Padding = New Padding(3)
        TabPage3.Size = New Size(883, 445)
        TabPage3.TabIndex = 2
        TabPage3.Text = "結果"
        TabPage3.UseVisualStyleBackColor = True
        ' 
        ' btn_MakeCSV
        ' 
        btn_MakeCSV.AutoSize = True
        btn_MakeCSV.Location = New Point(33, 380)
        btn_MakeCSV.Name = "btn_MakeCSV"
        btn_MakeCSV.Size = New Size(171, 33)
        btn_MakeCSV.TabIndex = 13
        btn_MakeCSV.Text = "出来形評価用データ出力"
        btn_MakeCSV.UseVisualStyleBackColor = True
        ' 
        ' btn_Heatmap
        ' 
        btn_Heatmap.Location = New Point(33, 200)
        btn_Heatmap.Name = "btn_Heatmap"
        btn_Heatmap.Size = New Size(170, 33)
        btn_Heatmap.TabIndex = 14
        btn_Heatmap.Text = "ヒートマップ作成"
        btn_Heatmap.UseVisualStyleBackColor = True
        ' 
        ' btn_MakeImage
        ' 
        btn_MakeImage.Location = New Point(33, 260)
        btn_MakeImage.Name = "btn_MakeImage"
        btn_MakeImage.Size = New Size(170, 33)
        btn_MakeImage.TabIndex = 15
        btn_MakeImage.Text = "イメージ出力"
        btn_MakeImage.UseVisualStyleBackColor = True
        ' 
        ' btn_OutputGouhi
        ' 
        btn_OutputGouhi.AutoSize = True
        btn_OutputGouhi.Location = New Point(33, 320)
        btn_OutputGouhi.Name = "btn_OutputGouhi"
        btn_OutputGouhi.Size = New Size(170, 33)
        btn_OutputGouhi.TabIndex = 5
        btn_OutputGouhi.Text = "出来形合否判定表出力"
        btn_OutputGouhi.UseVisualStyleBackColor = True
        ' 
        ' dgvGridVolSurface
        ' 
        dgvGridVolSurface.AllowUserToAddRows = False
        dgvGridVolSurface.AllowUserToDeleteRows = False
        dgvGridVolSurface.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvGridVolSurface.Columns.AddRange(New DataGridViewColumn() {No, Column9, DataGridViewTextBoxColumn1, Column3, Column4, Column5, Column1, Column16, Column14, Column15})
        dgvGridVolSurface.Location = New Point(9, 6)
        dgvGridVolSurface.Name = "dgvGridVolSurface"
        dgvGridVolSurface.ReadOnly = True
        dgvGridVolSurface.RowHeadersVisible = False
        dgvGridVolSurface.RowHeadersWidth = 51
        dgvGridVolSurface.RowTemplate.Height = 24
        dgvGridVolSurface.Size = New Size(868, 164)
        dgvGridVolSurface.TabIndex = 3
        ' 
        ' No
        ' 
        DataGridViewCellStyle3.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.Format = "N0"
        DataGridViewCellStyle3.NullValue = Nothing
        No.DefaultCellStyle = DataGridViewCellStyle3
        No.HeaderText = "No"
        No.MinimumWidth = 6
        No.Name = "No"
        No.ReadOnly = True
        No.Width = 50
        ' 
        ' Column9
        ' 
        DataGridViewCellStyle4.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.NullValue = Nothing
        Column9.DefaultCellStyle = DataGridViewCellStyle4
        Column9.HeaderText = "   名    称"
        Column9.MinimumWidth = 6
        Column9.Name = "Column9"
        Column9.ReadOnly = True
        Column9.Width = 110
        ' 
        ' DataGridViewTextBoxColumn1
        ' 
        DataGridViewCellStyle5.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle5.Format = "N3"
        DataGridViewCellStyle5.NullValue = Nothing
        DataGridViewTextBoxColumn1.DefaultCellStyle = DataGridViewCellStyle5
        DataGridViewTextBoxColumn1.HeaderText = "平均値"
        DataGridViewTextBoxColumn1.MinimumWidth = 6
        DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        DataGridViewTextBoxColumn1.ReadOnly = True
        DataGridViewTextBoxColumn1.Width = 80
        ' 
        ' Column3
        ' 
        DataGridViewCellStyle6.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle6.Format = "N3"
        DataGridViewCellStyle6.NullValue = Nothing
        Column3.DefaultCellStyle = DataGridViewCellStyle6
        Column3.HeaderText = "最大値(差）"
        Column3.MinimumWidth = 6
        Column3.Name = "Column3"
        Column3.ReadOnly = True
        Column3.Width = 108
        ' 
        ' Column4
        ' 
        DataGridViewCellStyle7.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle7.Format = "N3"
        DataGridViewCellStyle7.NullValue = Nothing
        Column4.DefaultCellStyle = DataGridViewCellStyle7
        Column4.HeaderText = "最小値(差）"
        Column4.MinimumWidth = 6
        Column4.Name = "Column4"
        Column4.ReadOnly = True
        Column4.Width = 108
        ' 
        ' Column5
        ' 
        DataGridViewCellStyle8.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle8.Format = "N0"
        DataGridViewCellStyle8.NullValue = Nothing
        Column5.DefaultCellStyle = DataGridViewCellStyle8
        Column5.HeaderText = "データ数"
        Column5.MinimumWidth = 6
        Column5.Name = "Column5"
        Column5.ReadOnly = True
        Column5.Width = 90
        ' 
        ' Column1
        ' 
        DataGridViewCellStyle9.Alignment = DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle9.Format = "N0"
        Column1.DefaultCellStyle = DataGridViewCellStyle9
        Column1.HeaderText = "平面領域"
        Column1.MinimumWidth = 6
        Column1.Name = "Column1"
        Column1.ReadOnly = True
        Column1.Resizable = DataGridViewTriState.True
        Column1.Width = 125
        ' 
        ' Column16
        ' 
        Column16.HeaderText = "±100%範囲"
        Column16.MinimumWidth = 6
        Column16.Name = "Column16"
        Column16.ReadOnly = True
        Column16.Visible = False
        Column16.Width = 125
        ' 
        ' Column14
        ' 
        DataGridViewCellStyle10.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column14.DefaultCellStyle = DataGridViewCellStyle10
        Column14.HeaderText = "±80%範囲"
        Column14.MinimumWidth = 6
        Column14.Name = "Column14"
        Column14.ReadOnly = True
        Column14.Width = 108
        ' 
        ' Column15
        ' 
        DataGridViewCellStyle11.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column15.DefaultCellStyle = DataGridViewCellStyle11
        Column15.HeaderText = "±50%範囲"
        Column15.MinimumWidth = 6
        Column15.Name = "Column15"
        Column15.ReadOnly = True
        Column15.Width = 108
        ' 
        ' TabPage4
        ' 
        TabPage4.Controls.Add(Label11)
        TabPage4.Controls.Add(dgvKanrikijunchi)
        TabPage4.ForeColor = SystemColors.ControlText
        TabPage4.Location = New Point(4, 25)
        TabPage4.Name = "TabPage4"
        TabPage4.Padding = New Padding(3)
        TabPage4.Size = New Size(883, 445)
        TabPage4.TabIndex = 3
        TabPage4.Text = "管理基準値"
        TabPage4.UseVisualStyleBackColor = True
        ' 
        ' Label11
        ' 
        Label11.AutoSize = True
        Label11.Location = New Point(519, 31)
        Label11.Name = "Label11"
        Label11.Size = New Size(245, 15)
        Label11.TabIndex = 1
        Label11.Text = "この表は、表示だけで編集はできません。"
        ' 
        ' dgvKanrikijunchi
        ' 
        dgvKanrikijunchi.AllowUserToAddRows = False
        dgvKanrikijunchi.AllowUserToDeleteRows = False
        dgvKanrikijunchi.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgvKanrikijunchi.Columns.AddRange(New DataGridViewColumn() {Column6, Column7, Column8, Column10, Column11, Column12, Column13})
        dgvKanrikijunchi.Location = New Point(109, 53)
        dgvKanrikijunchi.Name = "dgvKanrikijunchi"
        dgvKanrikijunchi.ReadOnly = True
        dgvKanrikijunchi.RowHeadersVisible = False
        dgvKanrikijunchi.RowHeadersWidth = 51
        dgvKanrikijunchi.RowTemplate.Height = 24
        dgvKanrikijunchi.Size = New Size(655, 328)
        dgvKanrikijunchi.TabIndex = 0
        ' 
        ' Column6
        ' 
        DataGridViewCellStyle12.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column6.DefaultCellStyle = DataGridViewCellStyle12
        Column6.HeaderText = "No"
        Column6.MinimumWidth = 6
        Column6.Name = "Column6"
        Column6.ReadOnly = True
        Column6.Width = 50
        ' 
        ' Column7
        ' 
        DataGridViewCellStyle13.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column7.DefaultCellStyle = DataGridViewCellStyle13
        Column7.HeaderText = "土工区分"
        Column7.MinimumWidth = 6
        Column7.Name = "Column7"
        Column7.ReadOnly = True
        Column7.Width = 125
        ' 
        ' Column8
        ' 
        DataGridViewCellStyle14.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column8.DefaultCellStyle = DataGridViewCellStyle14
        Column8.HeaderText = "工種区分"
        Column8.MinimumWidth = 6
        Column8.Name = "Column8"
        Column8.ReadOnly = True
        Column8.Width = 125
        ' 
        ' Column10
        ' 
        DataGridViewCellStyle15.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column10.DefaultCellStyle = DataGridViewCellStyle15
        Column10.HeaderText = "区分"
        Column10.MinimumWidth = 6
        Column10.Name = "Column10"
        Column10.ReadOnly = True
        Column10.Width = 125
        ' 
        ' Column11
        ' 
        DataGridViewCellStyle16.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column11.DefaultCellStyle = DataGridViewCellStyle16
        Column11.HeaderText = "対象"
        Column11.MinimumWidth = 6
        Column11.Name = "Column11"
        Column11.ReadOnly = True
        Column11.Width = 125
        ' 
        ' Column12
        ' 
        DataGridViewCellStyle17.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column12.DefaultCellStyle = DataGridViewCellStyle17
        Column12.HeaderText = "平均値"
        Column12.MinimumWidth = 6
        Column12.Name = "Column12"
        Column12.ReadOnly = True
        Column12.Width = 125
        ' 
        ' Column13
        ' 
        DataGridViewCellStyle18.Alignment = DataGridViewContentAlignment.MiddleCenter
        Column13.DefaultCellStyle = DataGridViewCellStyle18
        Column13.HeaderText = "計測値"
        Column13.MinimumWidth = 6
        Column13.Name = "Column13"
        Column13.ReadOnly = True
        Column13.Width = 125
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.ImageScalingSize = New Size(20, 20)
        MenuStrip1.Items.AddRange(New ToolStripItem() {保存ToolStripMenuItem1, ZoomToolStripMenuItem, 保存ToolStripMenuItem, ToolStripMenuItem2})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(915, 28)
        MenuStrip1.TabIndex = 1
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' 保存ToolStripMenuItem1
        ' 
        保存ToolStripMenuItem1.DropDownItems.AddRange(New ToolStripItem() {保存ToolStripMenuItem2, 読込ToolStripMenuItem, ToolStripMenuItem1, ToolStripMenuItem3, ToolStripSeparator1, 終了ToolStripMenuItem})
        保存ToolStripMenuItem1.Name = "保存ToolStripMenuItem1"
        保存ToolStripMenuItem1.Size = New Size(82, 24)
        保存ToolStripMenuItem1.Text = "ファイル(F)"
        ' 
        ' 保存ToolStripMenuItem2
        ' 
        保存ToolStripMenuItem2.Name = "保存ToolStripMenuItem2"
        保存ToolStripMenuItem2.Size = New Size(146, 26)
        保存ToolStripMenuItem2.Text = "保存(S)"
        ' 
        ' 読込ToolStripMenuItem
        ' 
        読込ToolStripMenuItem.Name = "読込ToolStripMenuItem"
        読込ToolStripMenuItem.Size = New Size(146, 26)
        読込ToolStripMenuItem.Text = "読込(O)"
        ' 
        ' ToolStripMenuItem1
        ' 
        ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        ToolStripMenuItem1.Size = New Size(143, 6)
        ' 
        ' ToolStripMenuItem3
        ' 
        ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        ToolStripMenuItem3.Size = New Size(146, 26)
        ToolStripMenuItem3.Text = "オプション"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(143, 6)
        ' 
        ' 終了ToolStripMenuItem
        ' 
        終了ToolStripMenuItem.Name = "終了ToolStripMenuItem"
        終了ToolStripMenuItem.Size = New Size(146, 26)
        終了ToolStripMenuItem.Text = "終了(E)"
        ' 
        ' ZoomToolStripMenuItem
        ' 
        ZoomToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {選択表示ToolStripMenuItem, 設計サーフェスzoomToolStripMenuItem, イメージ出力ToolStripMenuItem})
        ZoomToolStripMenuItem.Name = "ZoomToolStripMenuItem"
        ZoomToolStripMenuItem.Size = New Size(97, 24)
        ZoomToolStripMenuItem.Text = "イメージ出力"
        ' 
        ' 選択表示ToolStripMenuItem
        ' 
        選択表示ToolStripMenuItem.Name = "選択表示ToolStripMenuItem"
        選択表示ToolStripMenuItem.Size = New Size(212, 26)
        選択表示ToolStripMenuItem.Text = "選択表示"
        ' 
        ' 設計サーフェスzoomToolStripMenuItem
        ' 
        設計サーフェスzoomToolStripMenuItem.Name = "設計サーフェスzoomToolStripMenuItem"
        設計サーフェスzoomToolStripMenuItem.Size = New Size(212, 26)
        設計サーフェスzoomToolStripMenuItem.Text = "設計サーフェスzoom"
        ' 
        ' イメージ出力ToolStripMenuItem
        ' 
        イメージ出力ToolStripMenuItem.Name = "イメージ出力ToolStripMenuItem"
        イメージ出力ToolStripMenuItem.Size = New Size(212, 26)
        イメージ出力ToolStripMenuItem.Text = "出力"
        ' 
        ' 保存ToolStripMenuItem
        ' 
        保存ToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {書出ToolStripMenuItem, 一時保管ToolStripMenuItem})
        保存ToolStripMenuItem.Name = "保存ToolStripMenuItem"
        保存ToolStripMenuItem.Size = New Size(83, 24)
        保存ToolStripMenuItem.Text = "一時保管"
        ' 
        ' 書出ToolStripMenuItem
        ' 
        書出ToolStripMenuItem.Name = "書出ToolStripMenuItem"
        書出ToolStripMenuItem.Size = New Size(122, 26)
        書出ToolStripMenuItem.Text = "書出"
        ' 
        ' 一時保管ToolStripMenuItem
        ' 
        一時保管ToolStripMenuItem.Name = "一時保管ToolStripMenuItem"
        一時保管ToolStripMenuItem.Size = New Size(122, 26)
        一時保管ToolStripMenuItem.Text = "削除"
        ' 
        ' ToolStripMenuItem2
        ' 
        ToolStripMenuItem2.DropDownItems.AddRange(New ToolStripItem() {ヘルプ表示ToolStripMenuItem, ToolStripSeparator2, バージョン情報ToolStripMenuItem})
        ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        ToolStripMenuItem2.Size = New Size(58, 24)
        ToolStripMenuItem2.Text = "ヘルプ"
        ' 
        ' ヘルプ表示ToolStripMenuItem
        ' 
        ヘルプ表示ToolStripMenuItem.Name = "ヘルプ表示ToolStripMenuItem"
        ヘルプ表示ToolStripMenuItem.Size = New Size(176, 26)
        ヘルプ表示ToolStripMenuItem.Text = "ヘルプの表示"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(173, 6)
        ' 
        ' バージョン情報ToolStripMenuItem
        ' 
        バージョン情報ToolStripMenuItem.Name = "バージョン情報ToolStripMenuItem"
        バージョン情報ToolStripMenuItem.Size = New Size(176, 26)
        バージョン情報ToolStripMenuItem.Text = "バージョン情報"
        ' 
        ' OpenFileDialog1
        ' 
        OpenFileDialog1.FileName = "OpenFileDialog1"
        ' 
        ' frmSetting
        ' 
        AutoScaleDimensions = New SizeF(120F, 120F)
        AutoScaleMode = AutoScaleMode.Dpi
        ClientSize = New Size(915, 507)
        Controls.Add(TabControl1)
        Controls.Add(MenuStrip1)
        MainMenuStrip = MenuStrip1
        MinimumSize = New Size(931, 545)
        Name = "frmSetting"
        Text = "出来形管理帳票作成 Ver1.0"
        TabControl1.ResumeLayout(False)
        TabPage5.ResumeLayout(False)
        Panel8.ResumeLayout(False)
        Panel8.PerformLayout()
        Panel7.ResumeLayout(False)
        Panel7.PerformLayout()
        TabPage1.ResumeLayout(False)
        TabPage1.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel2.PerformLayout()
        Panel4.ResumeLayout(False)
        Panel4.PerformLayout()
        Panel6.ResumeLayout(False)
        Panel6.PerformLayout()
        Panel5.ResumeLayout(False)
        Panel5.PerformLayout()
        TabPage2.ResumeLayout(False)
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        GrpGridInterval.ResumeLayout(False)
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        CType(dgvDesignArea, ComponentModel.ISupportInitialize).EndInit()
        TabPage3.ResumeLayout(False)
        TabPage3.PerformLayout()
        CType(dgvGridVolSurface, ComponentModel.ISupportInitialize).EndInit()
        TabPage4.ResumeLayout(False)
        TabPage4.PerformLayout()
        CType(dgvKanrikijunchi, ComponentModel.ISupportInitialize).EndInit()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
