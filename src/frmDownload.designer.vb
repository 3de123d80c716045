Partial Class frmDownload
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDownload))
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.btnDownload = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnMinimize = New System.Windows.Forms.Button()
        Me.NotifyIconAPI = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TimerAPI = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.lblGreen = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblRed = New System.Windows.Forms.Label()
        Me.Gb_ZOMEDS = New System.Windows.Forms.GroupBox()
        Me.txt_InvoiceTokenZO = New System.Windows.Forms.TextBox()
        Me.txt_OrdStatusTokenZO = New System.Windows.Forms.TextBox()
        Me.txt_OrdTokenZO = New System.Windows.Forms.TextBox()
        Me.txt_InvoiceUrlZO = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txt_OrdStatusUrlZO = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txt_OrdUrlZO = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txt_DistIDZO = New System.Windows.Forms.TextBox()
        Me.txt_VenZO = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Gb_SettingCtrl = New System.Windows.Forms.GroupBox()
        Me.btn_exitSettings = New System.Windows.Forms.Button()
        Me.btn_SaveSettings = New System.Windows.Forms.Button()
        Me.btn_Settings = New System.Windows.Forms.Button()
        Me.lblUploadText = New System.Windows.Forms.Label()
        Me.GB_Csquare = New System.Windows.Forms.GroupBox()
        Me.txtC2BranchCode = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtC2Vendor = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.rdAutoSync = New System.Windows.Forms.RadioButton()
        Me.rdManualSync = New System.Windows.Forms.RadioButton()
        Me.gbSyncType = New System.Windows.Forms.GroupBox()
        Me.GB_Medics = New System.Windows.Forms.GroupBox()
        Me.txtVendor_Medics = New System.Windows.Forms.TextBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtBaseUrl_Medics = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtPassword_Medics = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtCustId_Medics = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtScope_Medics = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Gb_ZOMEDS.SuspendLayout()
        Me.Gb_SettingCtrl.SuspendLayout()
        Me.GB_Csquare.SuspendLayout()
        Me.gbSyncType.SuspendLayout()
        Me.GB_Medics.SuspendLayout()
        Me.SuspendLayout()
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.Snow
        Me.ProgressBar1.ForeColor = System.Drawing.Color.Teal
        Me.ProgressBar1.Location = New System.Drawing.Point(0, 188)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(630, 15)
        Me.ProgressBar1.Step = 15
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 41
        Me.ProgressBar1.Visible = False
        '
        'btnDownload
        '
        Me.btnDownload.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnDownload.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnDownload.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDownload.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnDownload.Location = New System.Drawing.Point(287, 25)
        Me.btnDownload.Name = "btnDownload"
        Me.btnDownload.Size = New System.Drawing.Size(258, 52)
        Me.btnDownload.TabIndex = 40
        Me.btnDownload.Text = "Download"
        Me.btnDownload.UseVisualStyleBackColor = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnClose.Location = New System.Drawing.Point(198, 82)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(181, 52)
        Me.btnClose.TabIndex = 38
        Me.btnClose.Text = "Exit"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'btnMinimize
        '
        Me.btnMinimize.BackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.btnMinimize.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnMinimize.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMinimize.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btnMinimize.Location = New System.Drawing.Point(28, 25)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(258, 52)
        Me.btnMinimize.TabIndex = 39
        Me.btnMinimize.Text = "Click To Minimize"
        Me.btnMinimize.UseVisualStyleBackColor = False
        '
        'NotifyIconAPI
        '
        Me.NotifyIconAPI.Icon = CType(resources.GetObject("NotifyIconAPI.Icon"), System.Drawing.Icon)
        Me.NotifyIconAPI.Text = "WeldaTix"
        Me.NotifyIconAPI.Visible = True
        '
        'TimerAPI
        '
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'lblGreen
        '
        Me.lblGreen.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.Location = New System.Drawing.Point(22, 166)
        Me.lblGreen.Name = "lblGreen"
        Me.lblGreen.Size = New System.Drawing.Size(24, 13)
        Me.lblGreen.TabIndex = 44
        Me.lblGreen.Text = "Label3"
        Me.lblGreen.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(48, 164)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 15)
        Me.Label2.TabIndex = 43
        Me.Label2.Text = "Label2"
        '
        'lblRed
        '
        Me.lblRed.BackColor = System.Drawing.Color.Red
        Me.lblRed.ForeColor = System.Drawing.Color.Red
        Me.lblRed.Location = New System.Drawing.Point(20, 166)
        Me.lblRed.Name = "lblRed"
        Me.lblRed.Size = New System.Drawing.Size(24, 13)
        Me.lblRed.TabIndex = 42
        Me.lblRed.Text = "Label1"
        Me.lblRed.Visible = False
        '
        'Gb_ZOMEDS
        '
        Me.Gb_ZOMEDS.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_InvoiceTokenZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_OrdStatusTokenZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_OrdTokenZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_InvoiceUrlZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.Label10)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_OrdStatusUrlZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.Label3)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_OrdUrlZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.Label7)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_DistIDZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.txt_VenZO)
        Me.Gb_ZOMEDS.Controls.Add(Me.Label9)
        Me.Gb_ZOMEDS.Controls.Add(Me.Label8)
        Me.Gb_ZOMEDS.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Gb_ZOMEDS.Location = New System.Drawing.Point(2, 7)
        Me.Gb_ZOMEDS.Name = "Gb_ZOMEDS"
        Me.Gb_ZOMEDS.Size = New System.Drawing.Size(75, 12)
        Me.Gb_ZOMEDS.TabIndex = 51
        Me.Gb_ZOMEDS.TabStop = False
        Me.Gb_ZOMEDS.Text = "ZOMEDS Settings"
        Me.Gb_ZOMEDS.Visible = False
        '
        'txt_InvoiceTokenZO
        '
        Me.txt_InvoiceTokenZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_InvoiceTokenZO.Location = New System.Drawing.Point(375, 113)
        Me.txt_InvoiceTokenZO.MaxLength = 200
        Me.txt_InvoiceTokenZO.Name = "txt_InvoiceTokenZO"
        Me.txt_InvoiceTokenZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_InvoiceTokenZO.TabIndex = 7
        '
        'txt_OrdStatusTokenZO
        '
        Me.txt_OrdStatusTokenZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_OrdStatusTokenZO.Location = New System.Drawing.Point(375, 81)
        Me.txt_OrdStatusTokenZO.MaxLength = 200
        Me.txt_OrdStatusTokenZO.Name = "txt_OrdStatusTokenZO"
        Me.txt_OrdStatusTokenZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_OrdStatusTokenZO.TabIndex = 5
        '
        'txt_OrdTokenZO
        '
        Me.txt_OrdTokenZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_OrdTokenZO.Location = New System.Drawing.Point(375, 49)
        Me.txt_OrdTokenZO.MaxLength = 200
        Me.txt_OrdTokenZO.Name = "txt_OrdTokenZO"
        Me.txt_OrdTokenZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_OrdTokenZO.TabIndex = 3
        '
        'txt_InvoiceUrlZO
        '
        Me.txt_InvoiceUrlZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_InvoiceUrlZO.Location = New System.Drawing.Point(152, 113)
        Me.txt_InvoiceUrlZO.MaxLength = 200
        Me.txt_InvoiceUrlZO.Name = "txt_InvoiceUrlZO"
        Me.txt_InvoiceUrlZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_InvoiceUrlZO.TabIndex = 6
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(7, 116)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(143, 15)
        Me.Label10.TabIndex = 0
        Me.Label10.Text = "Invoice URL / Token :"
        '
        'txt_OrdStatusUrlZO
        '
        Me.txt_OrdStatusUrlZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_OrdStatusUrlZO.Location = New System.Drawing.Point(152, 81)
        Me.txt_OrdStatusUrlZO.MaxLength = 200
        Me.txt_OrdStatusUrlZO.Name = "txt_OrdStatusUrlZO"
        Me.txt_OrdStatusUrlZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_OrdStatusUrlZO.TabIndex = 4
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(4, 84)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(146, 15)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Order Status / Token :"
        '
        'txt_OrdUrlZO
        '
        Me.txt_OrdUrlZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_OrdUrlZO.Location = New System.Drawing.Point(152, 49)
        Me.txt_OrdUrlZO.MaxLength = 200
        Me.txt_OrdUrlZO.Name = "txt_OrdUrlZO"
        Me.txt_OrdUrlZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_OrdUrlZO.TabIndex = 2
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(16, 52)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(134, 15)
        Me.Label7.TabIndex = 0
        Me.Label7.Text = "Order URL / Token :"
        '
        'txt_DistIDZO
        '
        Me.txt_DistIDZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_DistIDZO.Location = New System.Drawing.Point(375, 17)
        Me.txt_DistIDZO.MaxLength = 30
        Me.txt_DistIDZO.Name = "txt_DistIDZO"
        Me.txt_DistIDZO.Size = New System.Drawing.Size(222, 26)
        Me.txt_DistIDZO.TabIndex = 1
        '
        'txt_VenZO
        '
        Me.txt_VenZO.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txt_VenZO.Location = New System.Drawing.Point(152, 17)
        Me.txt_VenZO.Name = "txt_VenZO"
        Me.txt_VenZO.ReadOnly = True
        Me.txt_VenZO.Size = New System.Drawing.Size(115, 26)
        Me.txt_VenZO.TabIndex = 0
        Me.txt_VenZO.Text = "ZOMEDS"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(272, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(100, 15)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Distributor ID :"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(48, 20)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(102, 15)
        Me.Label8.TabIndex = 0
        Me.Label8.Text = "Vendor Name :"
        '
        'Gb_SettingCtrl
        '
        Me.Gb_SettingCtrl.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.Gb_SettingCtrl.Controls.Add(Me.btn_exitSettings)
        Me.Gb_SettingCtrl.Controls.Add(Me.btn_SaveSettings)
        Me.Gb_SettingCtrl.Location = New System.Drawing.Point(154, 152)
        Me.Gb_SettingCtrl.Name = "Gb_SettingCtrl"
        Me.Gb_SettingCtrl.Size = New System.Drawing.Size(325, 47)
        Me.Gb_SettingCtrl.TabIndex = 52
        Me.Gb_SettingCtrl.TabStop = False
        Me.Gb_SettingCtrl.Visible = False
        '
        'btn_exitSettings
        '
        Me.btn_exitSettings.BackColor = System.Drawing.Color.SaddleBrown
        Me.btn_exitSettings.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_exitSettings.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_exitSettings.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btn_exitSettings.Location = New System.Drawing.Point(167, 11)
        Me.btn_exitSettings.Name = "btn_exitSettings"
        Me.btn_exitSettings.Size = New System.Drawing.Size(52, 32)
        Me.btn_exitSettings.TabIndex = 6
        Me.btn_exitSettings.Text = "Exit"
        Me.btn_exitSettings.UseVisualStyleBackColor = False
        '
        'btn_SaveSettings
        '
        Me.btn_SaveSettings.BackColor = System.Drawing.Color.SaddleBrown
        Me.btn_SaveSettings.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btn_SaveSettings.Font = New System.Drawing.Font("Times New Roman", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_SaveSettings.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.btn_SaveSettings.Location = New System.Drawing.Point(110, 11)
        Me.btn_SaveSettings.Name = "btn_SaveSettings"
        Me.btn_SaveSettings.Size = New System.Drawing.Size(52, 32)
        Me.btn_SaveSettings.TabIndex = 5
        Me.btn_SaveSettings.Text = "Save"
        Me.btn_SaveSettings.UseVisualStyleBackColor = False
        '
        'btn_Settings
        '
        Me.btn_Settings.BackgroundImage = CType(resources.GetObject("btn_Settings.BackgroundImage"), System.Drawing.Image)
        Me.btn_Settings.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.btn_Settings.Location = New System.Drawing.Point(592, 3)
        Me.btn_Settings.Name = "btn_Settings"
        Me.btn_Settings.Size = New System.Drawing.Size(35, 31)
        Me.btn_Settings.TabIndex = 53
        Me.btn_Settings.UseVisualStyleBackColor = True
        '
        'lblUploadText
        '
        Me.lblUploadText.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblUploadText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUploadText.ForeColor = System.Drawing.Color.RoyalBlue
        Me.lblUploadText.Location = New System.Drawing.Point(205, 162)
        Me.lblUploadText.Name = "lblUploadText"
        Me.lblUploadText.Size = New System.Drawing.Size(413, 16)
        Me.lblUploadText.TabIndex = 54
        Me.lblUploadText.Text = "Label1"
        Me.lblUploadText.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'GB_Csquare
        '
        Me.GB_Csquare.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.GB_Csquare.Controls.Add(Me.txtC2BranchCode)
        Me.GB_Csquare.Controls.Add(Me.Label4)
        Me.GB_Csquare.Controls.Add(Me.txtC2Vendor)
        Me.GB_Csquare.Controls.Add(Me.Label1)
        Me.GB_Csquare.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_Csquare.Location = New System.Drawing.Point(2, 24)
        Me.GB_Csquare.Name = "GB_Csquare"
        Me.GB_Csquare.Size = New System.Drawing.Size(84, 18)
        Me.GB_Csquare.TabIndex = 55
        Me.GB_Csquare.TabStop = False
        Me.GB_Csquare.Text = "CSquqre"
        Me.GB_Csquare.Visible = False
        '
        'txtC2BranchCode
        '
        Me.txtC2BranchCode.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtC2BranchCode.Location = New System.Drawing.Point(112, 69)
        Me.txtC2BranchCode.Name = "txtC2BranchCode"
        Me.txtC2BranchCode.Size = New System.Drawing.Size(203, 29)
        Me.txtC2BranchCode.TabIndex = 1
        Me.txtC2BranchCode.Tag = ""
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(4, 75)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(105, 16)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Branch Code :"
        '
        'txtC2Vendor
        '
        Me.txtC2Vendor.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtC2Vendor.Location = New System.Drawing.Point(112, 29)
        Me.txtC2Vendor.Name = "txtC2Vendor"
        Me.txtC2Vendor.ReadOnly = True
        Me.txtC2Vendor.Size = New System.Drawing.Size(203, 29)
        Me.txtC2Vendor.TabIndex = 1
        Me.txtC2Vendor.Tag = ""
        Me.txtC2Vendor.Text = "CSquare"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(43, 35)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(66, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Vendor :"
        '
        'rdAutoSync
        '
        Me.rdAutoSync.AutoSize = True
        Me.rdAutoSync.Checked = True
        Me.rdAutoSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdAutoSync.Location = New System.Drawing.Point(54, 40)
        Me.rdAutoSync.Name = "rdAutoSync"
        Me.rdAutoSync.Size = New System.Drawing.Size(102, 22)
        Me.rdAutoSync.TabIndex = 2
        Me.rdAutoSync.TabStop = True
        Me.rdAutoSync.Text = "Auto Sync"
        Me.rdAutoSync.UseVisualStyleBackColor = True
        '
        'rdManualSync
        '
        Me.rdManualSync.AutoSize = True
        Me.rdManualSync.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.rdManualSync.Location = New System.Drawing.Point(165, 40)
        Me.rdManualSync.Name = "rdManualSync"
        Me.rdManualSync.Size = New System.Drawing.Size(122, 22)
        Me.rdManualSync.TabIndex = 2
        Me.rdManualSync.Text = "Manual Sync"
        Me.rdManualSync.UseVisualStyleBackColor = True
        '
        'gbSyncType
        '
        Me.gbSyncType.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.gbSyncType.Controls.Add(Me.rdAutoSync)
        Me.gbSyncType.Controls.Add(Me.rdManualSync)
        Me.gbSyncType.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gbSyncType.Location = New System.Drawing.Point(3, 48)
        Me.gbSyncType.Name = "gbSyncType"
        Me.gbSyncType.Size = New System.Drawing.Size(96, 16)
        Me.gbSyncType.TabIndex = 56
        Me.gbSyncType.TabStop = False
        Me.gbSyncType.Text = "Sync Type"
        Me.gbSyncType.Visible = False
        '
        'GB_Medics
        '
        Me.GB_Medics.BackColor = System.Drawing.Color.BlanchedAlmond
        Me.GB_Medics.Controls.Add(Me.txtVendor_Medics)
        Me.GB_Medics.Controls.Add(Me.Label13)
        Me.GB_Medics.Controls.Add(Me.txtBaseUrl_Medics)
        Me.GB_Medics.Controls.Add(Me.Label12)
        Me.GB_Medics.Controls.Add(Me.txtPassword_Medics)
        Me.GB_Medics.Controls.Add(Me.Label11)
        Me.GB_Medics.Controls.Add(Me.txtCustId_Medics)
        Me.GB_Medics.Controls.Add(Me.Label6)
        Me.GB_Medics.Controls.Add(Me.txtScope_Medics)
        Me.GB_Medics.Controls.Add(Me.Label5)
        Me.GB_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GB_Medics.Location = New System.Drawing.Point(87, 6)
        Me.GB_Medics.Name = "GB_Medics"
        Me.GB_Medics.Size = New System.Drawing.Size(72, 18)
        Me.GB_Medics.TabIndex = 58
        Me.GB_Medics.TabStop = False
        Me.GB_Medics.Text = "MEDICS"
        Me.GB_Medics.Visible = False
        '
        'txtVendor_Medics
        '
        Me.txtVendor_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtVendor_Medics.Location = New System.Drawing.Point(113, 14)
        Me.txtVendor_Medics.Name = "txtVendor_Medics"
        Me.txtVendor_Medics.ReadOnly = True
        Me.txtVendor_Medics.Size = New System.Drawing.Size(111, 26)
        Me.txtVendor_Medics.TabIndex = 8
        Me.txtVendor_Medics.Text = "MEDICS"
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(42, 16)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(76, 18)
        Me.Label13.TabIndex = 7
        Me.Label13.Text = "Vendor : "
        '
        'txtBaseUrl_Medics
        '
        Me.txtBaseUrl_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBaseUrl_Medics.Location = New System.Drawing.Point(113, 44)
        Me.txtBaseUrl_Medics.Name = "txtBaseUrl_Medics"
        Me.txtBaseUrl_Medics.Size = New System.Drawing.Size(259, 24)
        Me.txtBaseUrl_Medics.TabIndex = 0
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(24, 46)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(94, 18)
        Me.Label12.TabIndex = 6
        Me.Label12.Text = "Base URl : "
        '
        'txtPassword_Medics
        '
        Me.txtPassword_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPassword_Medics.Location = New System.Drawing.Point(113, 127)
        Me.txtPassword_Medics.Name = "txtPassword_Medics"
        Me.txtPassword_Medics.Size = New System.Drawing.Size(259, 24)
        Me.txtPassword_Medics.TabIndex = 2
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(20, 129)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(98, 18)
        Me.Label11.TabIndex = 4
        Me.Label11.Text = "Password : "
        '
        'txtCustId_Medics
        '
        Me.txtCustId_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCustId_Medics.Location = New System.Drawing.Point(113, 100)
        Me.txtCustId_Medics.Name = "txtCustId_Medics"
        Me.txtCustId_Medics.Size = New System.Drawing.Size(259, 24)
        Me.txtCustId_Medics.TabIndex = 2
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(0, 102)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(118, 18)
        Me.Label6.TabIndex = 2
        Me.Label6.Text = "Customer ID : "
        '
        'txtScope_Medics
        '
        Me.txtScope_Medics.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtScope_Medics.Location = New System.Drawing.Point(113, 72)
        Me.txtScope_Medics.Name = "txtScope_Medics"
        Me.txtScope_Medics.Size = New System.Drawing.Size(259, 24)
        Me.txtScope_Medics.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(47, 74)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(71, 18)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Scope : "
        '
        'frmDownload
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.MistyRose
        Me.ClientSize = New System.Drawing.Size(630, 203)
        Me.ControlBox = False
        Me.Controls.Add(Me.GB_Medics)
        Me.Controls.Add(Me.gbSyncType)
        Me.Controls.Add(Me.GB_Csquare)
        Me.Controls.Add(Me.btn_Settings)
        Me.Controls.Add(Me.Gb_SettingCtrl)
        Me.Controls.Add(Me.Gb_ZOMEDS)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.btnDownload)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnMinimize)
        Me.Controls.Add(Me.lblGreen)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblRed)
        Me.Controls.Add(Me.lblUploadText)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmDownload"
        Me.Text = "WeldaTix"
        Me.Gb_ZOMEDS.ResumeLayout(False)
        Me.Gb_ZOMEDS.PerformLayout()
        Me.Gb_SettingCtrl.ResumeLayout(False)
        Me.GB_Csquare.ResumeLayout(False)
        Me.GB_Csquare.PerformLayout()
        Me.gbSyncType.ResumeLayout(False)
        Me.gbSyncType.PerformLayout()
        Me.GB_Medics.ResumeLayout(False)
        Me.GB_Medics.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
