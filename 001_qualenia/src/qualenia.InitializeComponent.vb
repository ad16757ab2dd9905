Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(qualenia))
        Me.btnExportProducts = New System.Windows.Forms.Button()
        Me.chkExportProdHeaders = New System.Windows.Forms.CheckBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtDBLcn = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtBusinessName = New System.Windows.Forms.TextBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.btnOpenProduct = New System.Windows.Forms.Button()
        Me.lblProdStatus = New System.Windows.Forms.Label()
        Me.chkActiveOnly = New System.Windows.Forms.CheckBox()
        Me.chkNegStkAsZero = New System.Windows.Forms.CheckBox()
        Me.chkPriceList = New System.Windows.Forms.CheckBox()
        Me.txtQtyMask = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtPrefSupp = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtGrpCode = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtProdExportLocation = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.btnOpenCustomer = New System.Windows.Forms.Button()
        Me.lblCustStatus = New System.Windows.Forms.Label()
        Me.txtMktCode = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtCustExportLocation = New System.Windows.Forms.TextBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnExportCustomers = New System.Windows.Forms.Button()
        Me.chkExportCustHeaders = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.pnlNetManDate = New System.Windows.Forms.Panel()
        Me.dteNetoMan = New System.Windows.Forms.DateTimePicker()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.pnlDates = New System.Windows.Forms.Panel()
        Me.datePeach = New System.Windows.Forms.DateTimePicker()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.dateTo = New System.Windows.Forms.DateTimePicker()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.dateFrom = New System.Windows.Forms.DateTimePicker()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.pnlOrdersAfter = New System.Windows.Forms.Panel()
        Me.dateOnlyAfter = New System.Windows.Forms.DateTimePicker()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.pnlTransType = New System.Windows.Forms.Panel()
        Me.radOrder = New System.Windows.Forms.RadioButton()
        Me.radInvoice = New System.Windows.Forms.RadioButton()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.lblViewOrders = New System.Windows.Forms.LinkLabel()
        Me.btnStopProcess = New System.Windows.Forms.Button()
        Me.btnPrintOrders = New System.Windows.Forms.Button()
        Me.lblFileCount = New System.Windows.Forms.Label()
        Me.btnViewLog = New System.Windows.Forms.Button()
        Me.btnOpenOrders = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboOrderDef = New System.Windows.Forms.ComboBox()
        Me.txtOrderStatus = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtOrderImportLocation = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.btnImportOrders = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnLogin = New System.Windows.Forms.Button()
        Me.txtCustCode = New System.Windows.Forms.TextBox()
        Me.chkCustCode = New System.Windows.Forms.CheckBox()
        Me.txtBillTo = New System.Windows.Forms.TextBox()
        Me.chkBillTo = New System.Windows.Forms.CheckBox()
        Me.chkAlternates = New System.Windows.Forms.CheckBox()
        Me.chkDXMethod = New System.Windows.Forms.CheckBox()
        Me.chkAccount = New System.Windows.Forms.CheckBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.picCWait = New System.Windows.Forms.PictureBox()
        Me.picPWait = New System.Windows.Forms.PictureBox()
        Me.picCErr = New System.Windows.Forms.PictureBox()
        Me.picPErr = New System.Windows.Forms.PictureBox()
        Me.picCTick = New System.Windows.Forms.PictureBox()
        Me.picPTick = New System.Windows.Forms.PictureBox()
        Me.lblFTPStatus = New System.Windows.Forms.Label()
        Me.chkFTPCust = New System.Windows.Forms.CheckBox()
        Me.chkFTPProd = New System.Windows.Forms.CheckBox()
        Me.btnSend2FTP = New System.Windows.Forms.Button()
        Me.txtFTPAddress = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtFTPPwd = New System.Windows.Forms.TextBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtFTPUsername = New System.Windows.Forms.TextBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.pnlLoginBox = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtLoginLcn = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.pnlNetManDate.SuspendLayout()
        Me.pnlDates.SuspendLayout()
        Me.pnlOrdersAfter.SuspendLayout()
        Me.pnlTransType.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        CType(Me.picCWait, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPWait, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCErr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPErr, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picCTick, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picPTick, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage3.SuspendLayout()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlLoginBox.SuspendLayout()
        Me.Panel1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnExportProducts
        '
        Me.btnExportProducts.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnExportProducts.Location = New System.Drawing.Point(408, 96)
        Me.btnExportProducts.Name = "btnExportProducts"
        Me.btnExportProducts.Size = New System.Drawing.Size(101, 29)
        Me.btnExportProducts.TabIndex = 0
        Me.btnExportProducts.Text = "Export"
        Me.btnExportProducts.UseVisualStyleBackColor = True
        '
        'chkExportProdHeaders
        '
        Me.chkExportProdHeaders.AutoSize = True
        Me.chkExportProdHeaders.Checked = True
        Me.chkExportProdHeaders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportProdHeaders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkExportProdHeaders.Location = New System.Drawing.Point(374, 24)
        Me.chkExportProdHeaders.Name = "chkExportProdHeaders"
        Me.chkExportProdHeaders.Size = New System.Drawing.Size(130, 23)
        Me.chkExportProdHeaders.TabIndex = 1
        Me.chkExportProdHeaders.Text = "Export Headers"
        Me.chkExportProdHeaders.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Enabled = False
        Me.Label1.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label1.Location = New System.Drawing.Point(14, 25)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(130, 19)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Database Location"
        '
        'txtDBLcn
        '
        Me.txtDBLcn.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtDBLcn.Location = New System.Drawing.Point(127, 22)
        Me.txtDBLcn.Name = "txtDBLcn"
        Me.txtDBLcn.ReadOnly = True
        Me.txtDBLcn.Size = New System.Drawing.Size(98, 27)
        Me.txtDBLcn.TabIndex = 3
        Me.txtDBLcn.Text = "..."
        Me.txtDBLcn.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox1
        '
        Me.GroupBox1.BackColor = System.Drawing.Color.Gainsboro
        Me.GroupBox1.Controls.Add(Me.txtBusinessName)
        Me.GroupBox1.Controls.Add(Me.txtDBLcn)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox1.Location = New System.Drawing.Point(14, -4)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(538, 54)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'txtBusinessName
        '
        Me.txtBusinessName.BackColor = System.Drawing.Color.DarkGray
        Me.txtBusinessName.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtBusinessName.ForeColor = System.Drawing.Color.White
        Me.txtBusinessName.Location = New System.Drawing.Point(231, 22)
        Me.txtBusinessName.Name = "txtBusinessName"
        Me.txtBusinessName.ReadOnly = True
        Me.txtBusinessName.Size = New System.Drawing.Size(297, 27)
        Me.txtBusinessName.TabIndex = 4
        Me.txtBusinessName.Text = "..."
        Me.txtBusinessName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GroupBox2
        '
        Me.GroupBox2.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox2.Controls.Add(Me.btnOpenProduct)
        Me.GroupBox2.Controls.Add(Me.lblProdStatus)
        Me.GroupBox2.Controls.Add(Me.chkActiveOnly)
        Me.GroupBox2.Controls.Add(Me.chkNegStkAsZero)
        Me.GroupBox2.Controls.Add(Me.chkPriceList)
        Me.GroupBox2.Controls.Add(Me.txtQtyMask)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.txtPrefSupp)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtGrpCode)
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.txtProdExportLocation)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.btnExportProducts)
        Me.GroupBox2.Controls.Add(Me.chkExportProdHeaders)
        Me.GroupBox2.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox2.Location = New System.Drawing.Point(7, 7)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(515, 133)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Product Export"
        '
        'btnOpenProduct
        '
        Me.btnOpenProduct.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenProduct.Image = CType(resources.GetObject("btnOpenProduct.Image"), System.Drawing.Image)
        Me.btnOpenProduct.Location = New System.Drawing.Point(330, 22)
        Me.btnOpenProduct.Name = "btnOpenProduct"
        Me.btnOpenProduct.Size = New System.Drawing.Size(24, 24)
        Me.btnOpenProduct.TabIndex = 15
        Me.btnOpenProduct.UseVisualStyleBackColor = True
        '
        'lblProdStatus
        '
        Me.lblProdStatus.AutoSize = True
        Me.lblProdStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProdStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblProdStatus.Location = New System.Drawing.Point(11, 108)
        Me.lblProdStatus.Name = "lblProdStatus"
        Me.lblProdStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblProdStatus.TabIndex = 13
        Me.lblProdStatus.Text = "..."
        '
        'chkActiveOnly
        '
        Me.chkActiveOnly.AutoSize = True
        Me.chkActiveOnly.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkActiveOnly.Location = New System.Drawing.Point(184, 69)
        Me.chkActiveOnly.Name = "chkActiveOnly"
        Me.chkActiveOnly.Size = New System.Drawing.Size(105, 23)
        Me.chkActiveOnly.TabIndex = 12
        Me.chkActiveOnly.Text = "Active Only"
        Me.chkActiveOnly.UseVisualStyleBackColor = True
        '
        'chkNegStkAsZero
        '
        Me.chkNegStkAsZero.AutoSize = True
        Me.chkNegStkAsZero.Checked = True
        Me.chkNegStkAsZero.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNegStkAsZero.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkNegStkAsZero.Location = New System.Drawing.Point(184, 87)
        Me.chkNegStkAsZero.Name = "chkNegStkAsZero"
        Me.chkNegStkAsZero.Size = New System.Drawing.Size(132, 23)
        Me.chkNegStkAsZero.TabIndex = 11
        Me.chkNegStkAsZero.Text = "Neg Stk as Zero"
        Me.chkNegStkAsZero.UseVisualStyleBackColor = True
        '
        'chkPriceList
        '
        Me.chkPriceList.AutoSize = True
        Me.chkPriceList.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkPriceList.Location = New System.Drawing.Point(184, 50)
        Me.chkPriceList.Name = "chkPriceList"
        Me.chkPriceList.Size = New System.Drawing.Size(124, 23)
        Me.chkPriceList.TabIndex = 10
        Me.chkPriceList.Text = "Price List Only"
        Me.chkPriceList.UseVisualStyleBackColor = True
        '
        'txtQtyMask
        '
        Me.txtQtyMask.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtQtyMask.Location = New System.Drawing.Point(453, 48)
        Me.txtQtyMask.Name = "txtQtyMask"
        Me.txtQtyMask.Size = New System.Drawing.Size(32, 27)
        Me.txtQtyMask.TabIndex = 9
        Me.txtQtyMask.Text = "100"
        Me.txtQtyMask.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtQtyMask, "eg: if stock over 100, then display as ""100+""")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label5.Location = New System.Drawing.Point(311, 52)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(167, 19)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Mask InStk with ""+"" over"
        '
        'txtPrefSupp
        '
        Me.txtPrefSupp.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtPrefSupp.Location = New System.Drawing.Point(94, 80)
        Me.txtPrefSupp.Name = "txtPrefSupp"
        Me.txtPrefSupp.Size = New System.Drawing.Size(78, 27)
        Me.txtPrefSupp.TabIndex = 7
        Me.txtPrefSupp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label4.Location = New System.Drawing.Point(11, 83)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(66, 19)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "PrefSupp"
        '
        'txtGrpCode
        '
        Me.txtGrpCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtGrpCode.Location = New System.Drawing.Point(94, 50)
        Me.txtGrpCode.Name = "txtGrpCode"
        Me.txtGrpCode.Size = New System.Drawing.Size(78, 27)
        Me.txtGrpCode.TabIndex = 5
        Me.txtGrpCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label3.Location = New System.Drawing.Point(11, 53)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 19)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "GrpCode"
        '
        'txtProdExportLocation
        '
        Me.txtProdExportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtProdExportLocation.Location = New System.Drawing.Point(94, 22)
        Me.txtProdExportLocation.Name = "txtProdExportLocation"
        Me.txtProdExportLocation.Size = New System.Drawing.Size(230, 27)
        Me.txtProdExportLocation.TabIndex = 3
        Me.txtProdExportLocation.Text = "C:\WEBExport\Product"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label2.Location = New System.Drawing.Point(11, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(91, 19)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "File Location"
        '
        'GroupBox3
        '
        Me.GroupBox3.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox3.Controls.Add(Me.btnOpenCustomer)
        Me.GroupBox3.Controls.Add(Me.lblCustStatus)
        Me.GroupBox3.Controls.Add(Me.txtMktCode)
        Me.GroupBox3.Controls.Add(Me.Label10)
        Me.GroupBox3.Controls.Add(Me.txtCustExportLocation)
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.btnExportCustomers)
        Me.GroupBox3.Controls.Add(Me.chkExportCustHeaders)
        Me.GroupBox3.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 135)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(515, 110)
        Me.GroupBox3.TabIndex = 6
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Customer Export"
        '
        'btnOpenCustomer
        '
        Me.btnOpenCustomer.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenCustomer.Image = CType(resources.GetObject("btnOpenCustomer.Image"), System.Drawing.Image)
        Me.btnOpenCustomer.Location = New System.Drawing.Point(330, 26)
        Me.btnOpenCustomer.Name = "btnOpenCustomer"
        Me.btnOpenCustomer.Size = New System.Drawing.Size(24, 24)
        Me.btnOpenCustomer.TabIndex = 16
        Me.btnOpenCustomer.UseVisualStyleBackColor = True
        '
        'lblCustStatus
        '
        Me.lblCustStatus.AutoSize = True
        Me.lblCustStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblCustStatus.Location = New System.Drawing.Point(11, 85)
        Me.lblCustStatus.Name = "lblCustStatus"
        Me.lblCustStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblCustStatus.TabIndex = 13
        Me.lblCustStatus.Text = "..."
        '
        'txtMktCode
        '
        Me.txtMktCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtMktCode.Location = New System.Drawing.Point(94, 58)
        Me.txtMktCode.Name = "txtMktCode"
        Me.txtMktCode.Size = New System.Drawing.Size(107, 27)
        Me.txtMktCode.TabIndex = 5
        Me.txtMktCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label10.Location = New System.Drawing.Point(11, 61)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(67, 19)
        Me.Label10.TabIndex = 4
        Me.Label10.Text = "MktCode"
        '
        'txtCustExportLocation
        '
        Me.txtCustExportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtCustExportLocation.Location = New System.Drawing.Point(94, 26)
        Me.txtCustExportLocation.Name = "txtCustExportLocation"
        Me.txtCustExportLocation.Size = New System.Drawing.Size(230, 27)
        Me.txtCustExportLocation.TabIndex = 3
        Me.txtCustExportLocation.Text = "C:\WEBExport\Customer"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label11.Location = New System.Drawing.Point(11, 29)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(91, 19)
        Me.Label11.TabIndex = 2
        Me.Label11.Text = "File Location"
        '
        'btnExportCustomers
        '
        Me.btnExportCustomers.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnExportCustomers.Location = New System.Drawing.Point(407, 73)
        Me.btnExportCustomers.Name = "btnExportCustomers"
        Me.btnExportCustomers.Size = New System.Drawing.Size(101, 29)
        Me.btnExportCustomers.TabIndex = 0
        Me.btnExportCustomers.Text = "Export"
        Me.btnExportCustomers.UseVisualStyleBackColor = True
        '
        'chkExportCustHeaders
        '
        Me.chkExportCustHeaders.AutoSize = True
        Me.chkExportCustHeaders.Checked = True
        Me.chkExportCustHeaders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkExportCustHeaders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkExportCustHeaders.Location = New System.Drawing.Point(375, 28)
        Me.chkExportCustHeaders.Name = "chkExportCustHeaders"
        Me.chkExportCustHeaders.Size = New System.Drawing.Size(130, 23)
        Me.chkExportCustHeaders.TabIndex = 1
        Me.chkExportCustHeaders.Text = "Export Headers"
        Me.chkExportCustHeaders.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox4.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox4.Controls.Add(Me.pnlNetManDate)
        Me.GroupBox4.Controls.Add(Me.pnlDates)
        Me.GroupBox4.Controls.Add(Me.pnlOrdersAfter)
        Me.GroupBox4.Controls.Add(Me.pnlTransType)
        Me.GroupBox4.Controls.Add(Me.lblStatus)
        Me.GroupBox4.Controls.Add(Me.lblViewOrders)
        Me.GroupBox4.Controls.Add(Me.btnStopProcess)
        Me.GroupBox4.Controls.Add(Me.btnPrintOrders)
        Me.GroupBox4.Controls.Add(Me.lblFileCount)
        Me.GroupBox4.Controls.Add(Me.btnViewLog)
        Me.GroupBox4.Controls.Add(Me.btnOpenOrders)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.cboOrderDef)
        Me.GroupBox4.Controls.Add(Me.txtOrderStatus)
        Me.GroupBox4.Controls.Add(Me.Label8)
        Me.GroupBox4.Controls.Add(Me.txtOrderImportLocation)
        Me.GroupBox4.Controls.Add(Me.Label12)
        Me.GroupBox4.Controls.Add(Me.btnImportOrders)
        Me.GroupBox4.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox4.Location = New System.Drawing.Point(-1, -9)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(535, 499)
        Me.GroupBox4.TabIndex = 8
        Me.GroupBox4.TabStop = False
        '
        'pnlNetManDate
        '
        Me.pnlNetManDate.Controls.Add(Me.dteNetoMan)
        Me.pnlNetManDate.Controls.Add(Me.Label19)
        Me.pnlNetManDate.Location = New System.Drawing.Point(20, 74)
        Me.pnlNetManDate.Name = "pnlNetManDate"
        Me.pnlNetManDate.Size = New System.Drawing.Size(201, 32)
        Me.pnlNetManDate.TabIndex = 42
        Me.pnlNetManDate.Visible = False
        '
        'dteNetoMan
        '
        Me.dteNetoMan.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dteNetoMan.Location = New System.Drawing.Point(88, 3)
        Me.dteNetoMan.Name = "dteNetoMan"
        Me.dteNetoMan.Size = New System.Drawing.Size(103, 27)
        Me.dteNetoMan.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.dteNetoMan, "Orders older than this date will be skipped.")
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label19.Location = New System.Drawing.Point(8, 8)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(83, 19)
        Me.Label19.TabIndex = 20
        Me.Label19.Text = "Peach Date"
        '
        'pnlDates
        '
        Me.pnlDates.Controls.Add(Me.datePeach)
        Me.pnlDates.Controls.Add(Me.Label20)
        Me.pnlDates.Controls.Add(Me.dateTo)
        Me.pnlDates.Controls.Add(Me.Label18)
        Me.pnlDates.Controls.Add(Me.dateFrom)
        Me.pnlDates.Controls.Add(Me.Label14)
        Me.pnlDates.Location = New System.Drawing.Point(20, 74)
        Me.pnlDates.Name = "pnlDates"
        Me.pnlDates.Size = New System.Drawing.Size(351, 62)
        Me.pnlDates.TabIndex = 39
        Me.pnlDates.Visible = False
        '
        'datePeach
        '
        Me.datePeach.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.datePeach.Location = New System.Drawing.Point(84, 33)
        Me.datePeach.Name = "datePeach"
        Me.datePeach.Size = New System.Drawing.Size(103, 27)
        Me.datePeach.TabIndex = 42
        Me.ToolTip1.SetToolTip(Me.datePeach, "Transactions will be processed using this date in Peach...")
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label20.Location = New System.Drawing.Point(4, 38)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(83, 19)
        Me.Label20.TabIndex = 41
        Me.Label20.Text = "Peach Date"
        '
        'dateTo
        '
        Me.dateTo.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateTo.Location = New System.Drawing.Point(220, 4)
        Me.dateTo.Name = "dateTo"
        Me.dateTo.Size = New System.Drawing.Size(103, 27)
        Me.dateTo.TabIndex = 39
        Me.ToolTip1.SetToolTip(Me.dateTo, "Only import orders between From and To Date")
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label18.Location = New System.Drawing.Point(195, 8)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(24, 19)
        Me.Label18.TabIndex = 40
        Me.Label18.Text = "To"
        '
        'dateFrom
        '
        Me.dateFrom.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateFrom.Location = New System.Drawing.Point(84, 4)
        Me.dateFrom.Name = "dateFrom"
        Me.dateFrom.Size = New System.Drawing.Size(103, 27)
        Me.dateFrom.TabIndex = 37
        Me.ToolTip1.SetToolTip(Me.dateFrom, "Only import orders between From and To Date")
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label14.Location = New System.Drawing.Point(3, 8)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(76, 19)
        Me.Label14.TabIndex = 38
        Me.Label14.Text = "From Date"
        '
        'pnlOrdersAfter
        '
        Me.pnlOrdersAfter.Controls.Add(Me.dateOnlyAfter)
        Me.pnlOrdersAfter.Controls.Add(Me.Label7)
        Me.pnlOrdersAfter.Location = New System.Drawing.Point(17, 74)
        Me.pnlOrdersAfter.Name = "pnlOrdersAfter"
        Me.pnlOrdersAfter.Size = New System.Drawing.Size(201, 32)
        Me.pnlOrdersAfter.TabIndex = 41
        '
        'dateOnlyAfter
        '
        Me.dateOnlyAfter.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dateOnlyAfter.Location = New System.Drawing.Point(88, 3)
        Me.dateOnlyAfter.Name = "dateOnlyAfter"
        Me.dateOnlyAfter.Size = New System.Drawing.Size(103, 27)
        Me.dateOnlyAfter.TabIndex = 21
        Me.ToolTip1.SetToolTip(Me.dateOnlyAfter, "Orders older than this date will be skipped.")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label7.Location = New System.Drawing.Point(8, 8)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(88, 19)
        Me.Label7.TabIndex = 20
        Me.Label7.Text = "Orders after"
        '
        'pnlTransType
        '
        Me.pnlTransType.Controls.Add(Me.radOrder)
        Me.pnlTransType.Controls.Add(Me.radInvoice)
        Me.pnlTransType.Location = New System.Drawing.Point(389, 56)
        Me.pnlTransType.Name = "pnlTransType"
        Me.pnlTransType.Size = New System.Drawing.Size(128, 49)
        Me.pnlTransType.TabIndex = 36
        Me.pnlTransType.Visible = False
        '
        'radOrder
        '
        Me.radOrder.AutoSize = True
        Me.radOrder.Location = New System.Drawing.Point(3, 3)
        Me.radOrder.Name = "radOrder"
        Me.radOrder.Size = New System.Drawing.Size(132, 23)
        Me.radOrder.TabIndex = 33
        Me.radOrder.Text = "Import as Order"
        Me.radOrder.UseVisualStyleBackColor = True
        '
        'radInvoice
        '
        Me.radInvoice.AutoSize = True
        Me.radInvoice.Checked = True
        Me.radInvoice.Location = New System.Drawing.Point(4, 25)
        Me.radInvoice.Name = "radInvoice"
        Me.radInvoice.Size = New System.Drawing.Size(141, 23)
        Me.radInvoice.TabIndex = 34
        Me.radInvoice.TabStop = True
        Me.radInvoice.Text = "Import as Invoice"
        Me.radInvoice.UseVisualStyleBackColor = True
        '
        'lblStatus
        '
        Me.lblStatus.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.lblStatus.Location = New System.Drawing.Point(318, 434)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(29, 19)
        Me.lblStatus.TabIndex = 35
        Me.lblStatus.Text = "....."
        '
        'lblViewOrders
        '
        Me.lblViewOrders.AutoSize = True
        Me.lblViewOrders.Location = New System.Drawing.Point(432, 34)
        Me.lblViewOrders.Name = "lblViewOrders"
        Me.lblViewOrders.Size = New System.Drawing.Size(104, 19)
        Me.lblViewOrders.TabIndex = 26
        Me.lblViewOrders.TabStop = True
        Me.lblViewOrders.Text = "View CSV Files"
        '
        'btnStopProcess
        '
        Me.btnStopProcess.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnStopProcess.Enabled = False
        Me.btnStopProcess.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnStopProcess.Image = CType(resources.GetObject("btnStopProcess.Image"), System.Drawing.Image)
        Me.btnStopProcess.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStopProcess.Location = New System.Drawing.Point(316, 455)
        Me.btnStopProcess.Name = "btnStopProcess"
        Me.btnStopProcess.Size = New System.Drawing.Size(78, 32)
        Me.btnStopProcess.TabIndex = 22
        Me.btnStopProcess.Text = "Stop   "
        Me.btnStopProcess.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnStopProcess, "Import Orders")
        Me.btnStopProcess.UseVisualStyleBackColor = True
        '
        'btnPrintOrders
        '
        Me.btnPrintOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnPrintOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnPrintOrders.Image = CType(resources.GetObject("btnPrintOrders.Image"), System.Drawing.Image)
        Me.btnPrintOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintOrders.Location = New System.Drawing.Point(24, 455)
        Me.btnPrintOrders.Name = "btnPrintOrders"
        Me.btnPrintOrders.Size = New System.Drawing.Size(144, 32)
        Me.btnPrintOrders.TabIndex = 19
        Me.btnPrintOrders.Text = "Print / View Orders"
        Me.btnPrintOrders.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnPrintOrders, "Print or view all active orders...")
        Me.btnPrintOrders.UseVisualStyleBackColor = True
        '
        'lblFileCount
        '
        Me.lblFileCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblFileCount.AutoSize = True
        Me.lblFileCount.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.lblFileCount.Location = New System.Drawing.Point(24, 434)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.Size = New System.Drawing.Size(29, 19)
        Me.lblFileCount.TabIndex = 4
        Me.lblFileCount.Text = "....."
        '
        'btnViewLog
        '
        Me.btnViewLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnViewLog.BackColor = System.Drawing.SystemColors.Control
        Me.btnViewLog.FlatAppearance.BorderSize = 0
        Me.btnViewLog.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnViewLog.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnViewLog.Image = CType(resources.GetObject("btnViewLog.Image"), System.Drawing.Image)
        Me.btnViewLog.Location = New System.Drawing.Point(467, 155)
        Me.btnViewLog.Name = "btnViewLog"
        Me.btnViewLog.Size = New System.Drawing.Size(31, 32)
        Me.btnViewLog.TabIndex = 17
        Me.ToolTip1.SetToolTip(Me.btnViewLog, "View Log file for imported orders")
        Me.btnViewLog.UseVisualStyleBackColor = False
        '
        'btnOpenOrders
        '
        Me.btnOpenOrders.BackColor = System.Drawing.Color.Transparent
        Me.btnOpenOrders.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.btnOpenOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnOpenOrders.Image = CType(resources.GetObject("btnOpenOrders.Image"), System.Drawing.Image)
        Me.btnOpenOrders.Location = New System.Drawing.Point(313, 19)
        Me.btnOpenOrders.Name = "btnOpenOrders"
        Me.btnOpenOrders.Size = New System.Drawing.Size(27, 25)
        Me.btnOpenOrders.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.btnOpenOrders, "Open Folder")
        Me.btnOpenOrders.UseVisualStyleBackColor = False
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label6.Location = New System.Drawing.Point(24, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(54, 19)
        Me.Label6.TabIndex = 16
        Me.Label6.Text = "Format"
        '
        'cboOrderDef
        '
        Me.cboOrderDef.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrderDef.FormattingEnabled = True
        Me.cboOrderDef.Items.AddRange(New Object() {"", "eBay", "FoxWeb", "FSWeb", "OAPWeb", "4WDWeb", "Neto", "Magento", "NetoMan", "ChannelAdvisor"})
        Me.cboOrderDef.Location = New System.Drawing.Point(104, 47)
        Me.cboOrderDef.Name = "cboOrderDef"
        Me.cboOrderDef.Size = New System.Drawing.Size(135, 27)
        Me.cboOrderDef.TabIndex = 15
        '
        'txtOrderStatus
        '
        Me.txtOrderStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtOrderStatus.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtOrderStatus.Location = New System.Drawing.Point(24, 153)
        Me.txtOrderStatus.Multiline = True
        Me.txtOrderStatus.Name = "txtOrderStatus"
        Me.txtOrderStatus.ReadOnly = True
        Me.txtOrderStatus.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtOrderStatus.Size = New System.Drawing.Size(493, 273)
        Me.txtOrderStatus.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label8.Location = New System.Drawing.Point(24, 139)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(55, 21)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Status"
        '
        'txtOrderImportLocation
        '
        Me.txtOrderImportLocation.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtOrderImportLocation.Location = New System.Drawing.Point(104, 18)
        Me.txtOrderImportLocation.Name = "txtOrderImportLocation"
        Me.txtOrderImportLocation.Size = New System.Drawing.Size(206, 27)
        Me.txtOrderImportLocation.TabIndex = 3
        Me.txtOrderImportLocation.Text = "C:\WEBExport\Orders"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label12.Location = New System.Drawing.Point(24, 21)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(91, 19)
        Me.Label12.TabIndex = 2
        Me.Label12.Text = "File Location"
        '
        'btnImportOrders
        '
        Me.btnImportOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnImportOrders.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnImportOrders.Image = CType(resources.GetObject("btnImportOrders.Image"), System.Drawing.Image)
        Me.btnImportOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnImportOrders.Location = New System.Drawing.Point(400, 455)
        Me.btnImportOrders.Name = "btnImportOrders"
        Me.btnImportOrders.Size = New System.Drawing.Size(117, 32)
        Me.btnImportOrders.TabIndex = 0
        Me.btnImportOrders.Text = "Import Orders"
        Me.btnImportOrders.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.btnImportOrders, "Import Orders")
        Me.btnImportOrders.UseVisualStyleBackColor = True
        '
        'btnLogin
        '
        Me.btnLogin.BackColor = System.Drawing.Color.LightGray
        Me.btnLogin.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.btnLogin.Image = CType(resources.GetObject("btnLogin.Image"), System.Drawing.Image)
        Me.btnLogin.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnLogin.Location = New System.Drawing.Point(227, 74)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(107, 32)
        Me.btnLogin.TabIndex = 24
        Me.btnLogin.Text = "      Login"
        Me.ToolTip1.SetToolTip(Me.btnLogin, "View Orders in raw format")
        Me.btnLogin.UseVisualStyleBackColor = False
        '
        'txtCustCode
        '
        Me.txtCustCode.Enabled = False
        Me.txtCustCode.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtCustCode.Location = New System.Drawing.Point(178, 22)
        Me.txtCustCode.MaxLength = 10
        Me.txtCustCode.Name = "txtCustCode"
        Me.txtCustCode.Size = New System.Drawing.Size(103, 27)
        Me.txtCustCode.TabIndex = 26
        Me.txtCustCode.Text = "WEB01"
        Me.txtCustCode.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtCustCode, "Always use this CustCode for all Orders that are imported. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Do not create new customers.")
        '
        'chkCustCode
        '
        Me.chkCustCode.AutoSize = True
        Me.chkCustCode.Location = New System.Drawing.Point(17, 24)
        Me.chkCustCode.Name = "chkCustCode"
        Me.chkCustCode.Size = New System.Drawing.Size(189, 23)
        Me.chkCustCode.TabIndex = 27
        Me.chkCustCode.Text = "All Orders use CustCode"
        Me.ToolTip1.SetToolTip(Me.chkCustCode, "Always use this CustCode for all Orders that are imported. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Do not create new customers.")
        Me.chkCustCode.UseVisualStyleBackColor = True
        '
        'txtBillTo
        '
        Me.txtBillTo.Enabled = False
        Me.txtBillTo.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtBillTo.Location = New System.Drawing.Point(178, 47)
        Me.txtBillTo.MaxLength = 10
        Me.txtBillTo.Name = "txtBillTo"
        Me.txtBillTo.Size = New System.Drawing.Size(103, 27)
        Me.txtBillTo.TabIndex = 28
        Me.txtBillTo.Text = "WEB99"
        Me.txtBillTo.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip1.SetToolTip(Me.txtBillTo, "Always use this Bill To for all Customers that are created.")
        '
        'chkBillTo
        '
        Me.chkBillTo.AutoSize = True
        Me.chkBillTo.Location = New System.Drawing.Point(17, 49)
        Me.chkBillTo.Name = "chkBillTo"
        Me.chkBillTo.Size = New System.Drawing.Size(167, 23)
        Me.chkBillTo.TabIndex = 29
        Me.chkBillTo.Text = "All Orders use Bill To"
        Me.ToolTip1.SetToolTip(Me.chkBillTo, "Always use this Bill To for all Customers that are created.")
        Me.chkBillTo.UseVisualStyleBackColor = True
        '
        'chkAlternates
        '
        Me.chkAlternates.AutoSize = True
        Me.chkAlternates.Location = New System.Drawing.Point(327, 22)
        Me.chkAlternates.Name = "chkAlternates"
        Me.chkAlternates.Size = New System.Drawing.Size(194, 23)
        Me.chkAlternates.TabIndex = 30
        Me.chkAlternates.Text = "Check Product Alternates"
        Me.ToolTip1.SetToolTip(Me.chkAlternates, "If Part not found, check Alternates")
        Me.chkAlternates.UseVisualStyleBackColor = True
        '
        'chkDXMethod
        '
        Me.chkDXMethod.AutoSize = True
        Me.chkDXMethod.Checked = True
        Me.chkDXMethod.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkDXMethod.Location = New System.Drawing.Point(327, 44)
        Me.chkDXMethod.Name = "chkDXMethod"
        Me.chkDXMethod.Size = New System.Drawing.Size(151, 23)
        Me.chkDXMethod.TabIndex = 31
        Me.chkDXMethod.Text = "dx Update Method"
        Me.ToolTip1.SetToolTip(Me.chkDXMethod, "Uses new update method for Orders/Invoices.")
        Me.chkDXMethod.UseVisualStyleBackColor = True
        '
        'chkAccount
        '
        Me.chkAccount.AutoSize = True
        Me.chkAccount.Location = New System.Drawing.Point(327, 69)
        Me.chkAccount.Name = "chkAccount"
        Me.chkAccount.Size = New System.Drawing.Size(160, 23)
        Me.chkAccount.TabIndex = 32
        Me.chkAccount.Text = "Invoices on Account"
        Me.ToolTip1.SetToolTip(Me.chkAccount, "Uses new update method for Orders/Invoices.")
        Me.chkAccount.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Location = New System.Drawing.Point(14, 56)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(538, 512)
        Me.TabControl1.TabIndex = 9
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.DarkGray
        Me.TabPage1.Controls.Add(Me.GroupBox4)
        Me.TabPage1.Location = New System.Drawing.Point(4, 28)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(530, 480)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "      Import Orders      "
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.DarkGray
        Me.TabPage2.Controls.Add(Me.GroupBox6)
        Me.TabPage2.Controls.Add(Me.GroupBox5)
        Me.TabPage2.Controls.Add(Me.GroupBox3)
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 28)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(530, 480)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "      Export Data      "
        '
        'GroupBox6
        '
        Me.GroupBox6.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox6.Controls.Add(Me.chkAccount)
        Me.GroupBox6.Controls.Add(Me.chkDXMethod)
        Me.GroupBox6.Controls.Add(Me.chkAlternates)
        Me.GroupBox6.Controls.Add(Me.txtBillTo)
        Me.GroupBox6.Controls.Add(Me.chkBillTo)
        Me.GroupBox6.Controls.Add(Me.txtCustCode)
        Me.GroupBox6.Controls.Add(Me.chkCustCode)
        Me.GroupBox6.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox6.Location = New System.Drawing.Point(6, 379)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(516, 95)
        Me.GroupBox6.TabIndex = 17
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Import Options"
        '
        'GroupBox5
        '
        Me.GroupBox5.BackColor = System.Drawing.Color.DarkGray
        Me.GroupBox5.Controls.Add(Me.picCWait)
        Me.GroupBox5.Controls.Add(Me.picPWait)
        Me.GroupBox5.Controls.Add(Me.picCErr)
        Me.GroupBox5.Controls.Add(Me.picPErr)
        Me.GroupBox5.Controls.Add(Me.picCTick)
        Me.GroupBox5.Controls.Add(Me.picPTick)
        Me.GroupBox5.Controls.Add(Me.lblFTPStatus)
        Me.GroupBox5.Controls.Add(Me.chkFTPCust)
        Me.GroupBox5.Controls.Add(Me.chkFTPProd)
        Me.GroupBox5.Controls.Add(Me.btnSend2FTP)
        Me.GroupBox5.Controls.Add(Me.txtFTPAddress)
        Me.GroupBox5.Controls.Add(Me.Label16)
        Me.GroupBox5.Controls.Add(Me.txtFTPPwd)
        Me.GroupBox5.Controls.Add(Me.Label17)
        Me.GroupBox5.Controls.Add(Me.txtFTPUsername)
        Me.GroupBox5.Controls.Add(Me.Label15)
        Me.GroupBox5.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.GroupBox5.Location = New System.Drawing.Point(7, 241)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(515, 142)
        Me.GroupBox5.TabIndex = 7
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "FTP Connection"
        '
        'picCWait
        '
        Me.picCWait.Image = CType(resources.GetObject("picCWait.Image"), System.Drawing.Image)
        Me.picCWait.Location = New System.Drawing.Point(485, 49)
        Me.picCWait.Name = "picCWait"
        Me.picCWait.Size = New System.Drawing.Size(16, 16)
        Me.picCWait.TabIndex = 36
        Me.picCWait.TabStop = False
        Me.picCWait.Visible = False
        '
        'picPWait
        '
        Me.picPWait.Image = CType(resources.GetObject("picPWait.Image"), System.Drawing.Image)
        Me.picPWait.Location = New System.Drawing.Point(485, 24)
        Me.picPWait.Name = "picPWait"
        Me.picPWait.Size = New System.Drawing.Size(16, 16)
        Me.picPWait.TabIndex = 35
        Me.picPWait.TabStop = False
        Me.picPWait.Visible = False
        '
        'picCErr
        '
        Me.picCErr.Image = CType(resources.GetObject("picCErr.Image"), System.Drawing.Image)
        Me.picCErr.Location = New System.Drawing.Point(485, 49)
        Me.picCErr.Name = "picCErr"
        Me.picCErr.Size = New System.Drawing.Size(16, 16)
        Me.picCErr.TabIndex = 34
        Me.picCErr.TabStop = False
        Me.picCErr.Visible = False
        '
        'picPErr
        '
        Me.picPErr.Image = CType(resources.GetObject("picPErr.Image"), System.Drawing.Image)
        Me.picPErr.Location = New System.Drawing.Point(485, 24)
        Me.picPErr.Name = "picPErr"
        Me.picPErr.Size = New System.Drawing.Size(16, 16)
        Me.picPErr.TabIndex = 33
        Me.picPErr.TabStop = False
        Me.picPErr.Visible = False
        '
        'picCTick
        '
        Me.picCTick.Image = CType(resources.GetObject("picCTick.Image"), System.Drawing.Image)
        Me.picCTick.Location = New System.Drawing.Point(485, 49)
        Me.picCTick.Name = "picCTick"
        Me.picCTick.Size = New System.Drawing.Size(16, 16)
        Me.picCTick.TabIndex = 32
        Me.picCTick.TabStop = False
        Me.picCTick.Visible = False
        '
        'picPTick
        '
        Me.picPTick.Image = CType(resources.GetObject("picPTick.Image"), System.Drawing.Image)
        Me.picPTick.Location = New System.Drawing.Point(485, 24)
        Me.picPTick.Name = "picPTick"
        Me.picPTick.Size = New System.Drawing.Size(16, 16)
        Me.picPTick.TabIndex = 8
        Me.picPTick.TabStop = False
        Me.picPTick.Visible = False
        '
        'lblFTPStatus
        '
        Me.lblFTPStatus.AutoSize = True
        Me.lblFTPStatus.Font = New System.Drawing.Font("Calibri", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFTPStatus.ForeColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.lblFTPStatus.Location = New System.Drawing.Point(12, 112)
        Me.lblFTPStatus.Name = "lblFTPStatus"
        Me.lblFTPStatus.Size = New System.Drawing.Size(22, 21)
        Me.lblFTPStatus.TabIndex = 31
        Me.lblFTPStatus.Text = "..."
        '
        'chkFTPCust
        '
        Me.chkFTPCust.AutoSize = True
        Me.chkFTPCust.Checked = True
        Me.chkFTPCust.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFTPCust.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkFTPCust.Location = New System.Drawing.Point(374, 48)
        Me.chkFTPCust.Name = "chkFTPCust"
        Me.chkFTPCust.Size = New System.Drawing.Size(135, 23)
        Me.chkFTPCust.TabIndex = 30
        Me.chkFTPCust.Text = "Send Customers"
        Me.chkFTPCust.UseVisualStyleBackColor = True
        '
        'chkFTPProd
        '
        Me.chkFTPProd.AutoSize = True
        Me.chkFTPProd.Checked = True
        Me.chkFTPProd.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFTPProd.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.chkFTPProd.Location = New System.Drawing.Point(374, 23)
        Me.chkFTPProd.Name = "chkFTPProd"
        Me.chkFTPProd.Size = New System.Drawing.Size(122, 23)
        Me.chkFTPProd.TabIndex = 29
        Me.chkFTPProd.Text = "Send Products"
        Me.chkFTPProd.UseVisualStyleBackColor = True
        '
        'btnSend2FTP
        '
        Me.btnSend2FTP.Location = New System.Drawing.Point(406, 105)
        Me.btnSend2FTP.Name = "btnSend2FTP"
        Me.btnSend2FTP.Size = New System.Drawing.Size(101, 27)
        Me.btnSend2FTP.TabIndex = 28
        Me.btnSend2FTP.Text = "Upload to FTP"
        Me.btnSend2FTP.UseVisualStyleBackColor = True
        '
        'txtFTPAddress
        '
        Me.txtFTPAddress.Location = New System.Drawing.Point(93, 22)
        Me.txtFTPAddress.Name = "txtFTPAddress"
        Me.txtFTPAddress.Size = New System.Drawing.Size(242, 27)
        Me.txtFTPAddress.TabIndex = 22
        Me.txtFTPAddress.Text = "ftp://"
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(11, 52)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(83, 19)
        Me.Label16.TabIndex = 23
        Me.Label16.Text = "Username: "
        '
        'txtFTPPwd
        '
        Me.txtFTPPwd.Location = New System.Drawing.Point(93, 74)
        Me.txtFTPPwd.Name = "txtFTPPwd"
        Me.txtFTPPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtFTPPwd.Size = New System.Drawing.Size(182, 27)
        Me.txtFTPPwd.TabIndex = 26
        Me.txtFTPPwd.Text = "test"
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(11, 25)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(92, 19)
        Me.Label17.TabIndex = 21
        Me.Label17.Text = "FTP Address:"
        '
        'txtFTPUsername
        '
        Me.txtFTPUsername.Location = New System.Drawing.Point(93, 48)
        Me.txtFTPUsername.Name = "txtFTPUsername"
        Me.txtFTPUsername.Size = New System.Drawing.Size(182, 27)
        Me.txtFTPUsername.TabIndex = 24
        Me.txtFTPUsername.Text = "Test"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(11, 78)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(75, 19)
        Me.Label15.TabIndex = 25
        Me.Label15.Text = "Password:"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.DataGridView2)
        Me.TabPage3.Controls.Add(Me.DataGridView1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 28)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(530, 480)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "   View  "
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'DataGridView2
        '
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.Location = New System.Drawing.Point(3, 221)
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.Size = New System.Drawing.Size(524, 228)
        Me.DataGridView2.TabIndex = 1
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(3, 3)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.Size = New System.Drawing.Size(524, 191)
        Me.DataGridView1.TabIndex = 0
        '
        'pnlLoginBox
        '
        Me.pnlLoginBox.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.pnlLoginBox.BackgroundImage = CType(resources.GetObject("pnlLoginBox.BackgroundImage"), System.Drawing.Image)
        Me.pnlLoginBox.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlLoginBox.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlLoginBox.Controls.Add(Me.Panel1)
        Me.pnlLoginBox.Controls.Add(Me.PictureBox1)
        Me.pnlLoginBox.Controls.Add(Me.Label9)
        Me.pnlLoginBox.Location = New System.Drawing.Point(3, 7)
        Me.pnlLoginBox.Name = "pnlLoginBox"
        Me.pnlLoginBox.Size = New System.Drawing.Size(5, 568)
        Me.pnlLoginBox.TabIndex = 23
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Blue
        Me.Panel1.BackgroundImage = CType(resources.GetObject("Panel1.BackgroundImage"), System.Drawing.Image)
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Panel1.Controls.Add(Me.Label13)
        Me.Panel1.Controls.Add(Me.txtLoginLcn)
        Me.Panel1.Controls.Add(Me.btnLogin)
        Me.Panel1.Location = New System.Drawing.Point(91, 244)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(356, 123)
        Me.Panel1.TabIndex = 27
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.BackColor = System.Drawing.Color.Transparent
        Me.Label13.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.Label13.ForeColor = System.Drawing.Color.White
        Me.Label13.Location = New System.Drawing.Point(46, 24)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(114, 19)
        Me.Label13.TabIndex = 4
        Me.Label13.Text = "Peach Database"
        '
        'txtLoginLcn
        '
        Me.txtLoginLcn.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.txtLoginLcn.Location = New System.Drawing.Point(147, 21)
        Me.txtLoginLcn.Name = "txtLoginLcn"
        Me.txtLoginLcn.Size = New System.Drawing.Size(98, 27)
        Me.txtLoginLcn.TabIndex = 5
        Me.txtLoginLcn.Text = "C:\Pbsvb"
        Me.txtLoginLcn.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(91, 131)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(356, 110)
        Me.PictureBox1.TabIndex = 28
        Me.PictureBox1.TabStop = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Font = New System.Drawing.Font("Calibri", 10.5!, System.Drawing.FontStyle.Bold)
        Me.Label9.ForeColor = System.Drawing.Color.White
        Me.Label9.Location = New System.Drawing.Point(144, 512)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(303, 22)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "Developed by Contoso Ltd"
        '
        'qualenia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Gainsboro
        Me.ClientSize = New System.Drawing.Size(567, 580)
        Me.Controls.Add(Me.pnlLoginBox)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.TabControl1)
        Me.Font = New System.Drawing.Font("Calibri", 9.5!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(583, 618)
        Me.Name = "qualenia"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "qualenia v9.4"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.pnlNetManDate.ResumeLayout(False)
        Me.pnlNetManDate.PerformLayout()
        Me.pnlDates.ResumeLayout(False)
        Me.pnlDates.PerformLayout()
        Me.pnlOrdersAfter.ResumeLayout(False)
        Me.pnlOrdersAfter.PerformLayout()
        Me.pnlTransType.ResumeLayout(False)
        Me.pnlTransType.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        CType(Me.picCWait, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPWait, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCErr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPErr, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picCTick, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picPTick, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage3.ResumeLayout(False)
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlLoginBox.ResumeLayout(False)
        Me.pnlLoginBox.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
