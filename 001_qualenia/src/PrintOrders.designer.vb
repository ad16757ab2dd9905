<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PrintOrders
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PrintOrders))
        Me.DataGridOrders = New System.Windows.Forms.DataGridView()
        Me.OrdLne = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdDueDate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdPackSlip = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdCustCode = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdOrderNo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Printed = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.OrdSalesman = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdTotal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.OrdStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Picked = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.UID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnDisplay = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboOrdSman = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cboOrdArea = New System.Windows.Forms.ComboBox()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.lblOrdercnt = New System.Windows.Forms.Label()
        Me.btnPrintOrders = New System.Windows.Forms.Button()
        Me.ReportViewer1 = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.chkNotPrinted = New System.Windows.Forms.CheckBox()
        Me.btnPrintSelected = New System.Windows.Forms.Button()
        Me.chkSortByCustomer = New System.Windows.Forms.CheckBox()
        Me.chkSortByOrdNo = New System.Windows.Forms.CheckBox()
        Me.pnlTransType = New System.Windows.Forms.Panel()
        Me.radOrder = New System.Windows.Forms.RadioButton()
        Me.radInvoice = New System.Windows.Forms.RadioButton()
        Me.chkIncKit = New System.Windows.Forms.CheckBox()
        CType(Me.DataGridOrders, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTransType.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataGridOrders
        '
        Me.DataGridOrders.AllowUserToAddRows = False
        Me.DataGridOrders.AllowUserToDeleteRows = False
        Me.DataGridOrders.AllowUserToOrderColumns = True
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.DataGridOrders.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.DataGridOrders.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.DataGridOrders.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.Sunken
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(0, 2, 0, 2)
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.White
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridOrders.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.DataGridOrders.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridOrders.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.OrdLne, Me.OrdDueDate, Me.OrdPackSlip, Me.OrdCustCode, Me.OrdName, Me.OrdOrderNo, Me.Printed, Me.OrdSalesman, Me.OrdTotal, Me.OrdStatus, Me.Picked, Me.UID})
        Me.DataGridOrders.EnableHeadersVisualStyles = False
        Me.DataGridOrders.GridColor = System.Drawing.SystemColors.ControlLight
        Me.DataGridOrders.Location = New System.Drawing.Point(19, 75)
        Me.DataGridOrders.Name = "DataGridOrders"
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.Blue
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridOrders.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.DataGridOrders.RowHeadersVisible = False
        Me.DataGridOrders.RowHeadersWidth = 23
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.LightSkyBlue
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        Me.DataGridOrders.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridOrders.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.DataGridOrders.RowTemplate.Height = 23
        Me.DataGridOrders.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridOrders.Size = New System.Drawing.Size(938, 351)
        Me.DataGridOrders.TabIndex = 1
        '
        'OrdLne
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdLne.DefaultCellStyle = DataGridViewCellStyle5
        Me.OrdLne.HeaderText = "Lne"
        Me.OrdLne.Name = "OrdLne"
        Me.OrdLne.ReadOnly = True
        Me.OrdLne.Width = 35
        '
        'OrdDueDate
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdDueDate.DefaultCellStyle = DataGridViewCellStyle6
        Me.OrdDueDate.HeaderText = "Date"
        Me.OrdDueDate.Name = "OrdDueDate"
        Me.OrdDueDate.ReadOnly = True
        Me.OrdDueDate.Width = 80
        '
        'OrdPackSlip
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdPackSlip.DefaultCellStyle = DataGridViewCellStyle7
        Me.OrdPackSlip.HeaderText = "PackSlip"
        Me.OrdPackSlip.Name = "OrdPackSlip"
        Me.OrdPackSlip.ReadOnly = True
        Me.OrdPackSlip.Width = 80
        '
        'OrdCustCode
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdCustCode.DefaultCellStyle = DataGridViewCellStyle8
        Me.OrdCustCode.HeaderText = "CustCode"
        Me.OrdCustCode.Name = "OrdCustCode"
        Me.OrdCustCode.ReadOnly = True
        '
        'OrdName
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.OrdName.DefaultCellStyle = DataGridViewCellStyle9
        Me.OrdName.HeaderText = "Name"
        Me.OrdName.Name = "OrdName"
        Me.OrdName.ReadOnly = True
        Me.OrdName.Width = 220
        '
        'OrdOrderNo
        '
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdOrderNo.DefaultCellStyle = DataGridViewCellStyle10
        Me.OrdOrderNo.HeaderText = "Order No"
        Me.OrdOrderNo.Name = "OrdOrderNo"
        Me.OrdOrderNo.ReadOnly = True
        Me.OrdOrderNo.Width = 120
        '
        'Printed
        '
        Me.Printed.HeaderText = "Printed"
        Me.Printed.Name = "Printed"
        Me.Printed.ReadOnly = True
        Me.Printed.Width = 53
        '
        'OrdSalesman
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        Me.OrdSalesman.DefaultCellStyle = DataGridViewCellStyle11
        Me.OrdSalesman.HeaderText = "S'man"
        Me.OrdSalesman.Name = "OrdSalesman"
        Me.OrdSalesman.ReadOnly = True
        Me.OrdSalesman.Width = 47
        '
        'OrdTotal
        '
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle12.Format = "C2"
        Me.OrdTotal.DefaultCellStyle = DataGridViewCellStyle12
        Me.OrdTotal.HeaderText = "Total"
        Me.OrdTotal.Name = "OrdTotal"
        Me.OrdTotal.ReadOnly = True
        Me.OrdTotal.Width = 83
        '
        'OrdStatus
        '
        Me.OrdStatus.HeaderText = "Status"
        Me.OrdStatus.Name = "OrdStatus"
        Me.OrdStatus.ReadOnly = True
        Me.OrdStatus.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.OrdStatus.Width = 45
        '
        'Picked
        '
        Me.Picked.HeaderText = "Select"
        Me.Picked.Name = "Picked"
        Me.Picked.Width = 53
        '
        'UID
        '
        Me.UID.HeaderText = "UID"
        Me.UID.Name = "UID"
        Me.UID.ReadOnly = True
        Me.UID.Visible = False
        Me.UID.Width = 10
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 13.0!)
        Me.Label1.ForeColor = System.Drawing.Color.MidnightBlue
        Me.Label1.Location = New System.Drawing.Point(20, 10)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(238, 21)
        Me.Label1.TabIndex = 194
        Me.Label1.Text = "View Customer Transactions"
        '
        'btnDisplay
        '
        Me.btnDisplay.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDisplay.Font = New System.Drawing.Font("MS Reference Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnDisplay.Image = CType(resources.GetObject("btnDisplay.Image"), System.Drawing.Image)
        Me.btnDisplay.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnDisplay.Location = New System.Drawing.Point(850, 17)
        Me.btnDisplay.Name = "btnDisplay"
        Me.btnDisplay.Size = New System.Drawing.Size(107, 42)
        Me.btnDisplay.TabIndex = 193
        Me.btnDisplay.Text = "     Refresh "
        Me.btnDisplay.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(399, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(69, 16)
        Me.Label6.TabIndex = 196
        Me.Label6.Text = "Salesman"
        '
        'cboOrdSman
        '
        Me.cboOrdSman.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdSman.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboOrdSman.FormattingEnabled = True
        Me.cboOrdSman.Items.AddRange(New Object() {"(All Salesman)"})
        Me.cboOrdSman.Location = New System.Drawing.Point(474, 28)
        Me.cboOrdSman.Name = "cboOrdSman"
        Me.cboOrdSman.Size = New System.Drawing.Size(128, 24)
        Me.cboOrdSman.TabIndex = 195
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(616, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(37, 16)
        Me.Label2.TabIndex = 198
        Me.Label2.Text = "Area"
        '
        'cboOrdArea
        '
        Me.cboOrdArea.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboOrdArea.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboOrdArea.FormattingEnabled = True
        Me.cboOrdArea.Items.AddRange(New Object() {"(All Areas)"})
        Me.cboOrdArea.Location = New System.Drawing.Point(659, 28)
        Me.cboOrdArea.Name = "cboOrdArea"
        Me.cboOrdArea.Size = New System.Drawing.Size(97, 24)
        Me.cboOrdArea.TabIndex = 197
        '
        'lblLoading
        '
        Me.lblLoading.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLoading.AutoSize = True
        Me.lblLoading.BackColor = System.Drawing.Color.LemonChiffon
        Me.lblLoading.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblLoading.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lblLoading.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoading.ForeColor = System.Drawing.Color.MidnightBlue
        Me.lblLoading.Location = New System.Drawing.Point(412, 202)
        Me.lblLoading.MaximumSize = New System.Drawing.Size(117, 81)
        Me.lblLoading.MinimumSize = New System.Drawing.Size(152, 81)
        Me.lblLoading.Name = "lblLoading"
        Me.lblLoading.Size = New System.Drawing.Size(152, 81)
        Me.lblLoading.TabIndex = 199
        Me.lblLoading.Text = "   Loading...   "
        Me.lblLoading.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblLoading.Visible = False
        '
        'lblOrdercnt
        '
        Me.lblOrdercnt.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblOrdercnt.AutoSize = True
        Me.lblOrdercnt.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblOrdercnt.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblOrdercnt.Location = New System.Drawing.Point(15, 443)
        Me.lblOrdercnt.Name = "lblOrdercnt"
        Me.lblOrdercnt.Size = New System.Drawing.Size(109, 16)
        Me.lblOrdercnt.TabIndex = 200
        Me.lblOrdercnt.Text = "Total Orders: 0"
        '
        'btnPrintOrders
        '
        Me.btnPrintOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrintOrders.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.btnPrintOrders.Font = New System.Drawing.Font("MS Reference Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintOrders.Image = CType(resources.GetObject("btnPrintOrders.Image"), System.Drawing.Image)
        Me.btnPrintOrders.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintOrders.Location = New System.Drawing.Point(823, 432)
        Me.btnPrintOrders.Name = "btnPrintOrders"
        Me.btnPrintOrders.Size = New System.Drawing.Size(134, 40)
        Me.btnPrintOrders.TabIndex = 201
        Me.btnPrintOrders.Text = "     Print All"
        Me.btnPrintOrders.UseVisualStyleBackColor = False
        '
        'ReportViewer1
        '
        Me.ReportViewer1.Location = New System.Drawing.Point(245, 147)
        Me.ReportViewer1.Name = "ReportViewer1"
        Me.ReportViewer1.Size = New System.Drawing.Size(396, 246)
        Me.ReportViewer1.TabIndex = 202
        Me.ReportViewer1.Visible = False
        '
        'chkNotPrinted
        '
        Me.chkNotPrinted.AutoSize = True
        Me.chkNotPrinted.Checked = True
        Me.chkNotPrinted.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNotPrinted.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.chkNotPrinted.Location = New System.Drawing.Point(263, 33)
        Me.chkNotPrinted.Name = "chkNotPrinted"
        Me.chkNotPrinted.Size = New System.Drawing.Size(98, 20)
        Me.chkNotPrinted.TabIndex = 203
        Me.chkNotPrinted.Text = "Not Printed"
        Me.chkNotPrinted.UseVisualStyleBackColor = True
        '
        'btnPrintSelected
        '
        Me.btnPrintSelected.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnPrintSelected.BackColor = System.Drawing.Color.LightSkyBlue
        Me.btnPrintSelected.Font = New System.Drawing.Font("MS Reference Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnPrintSelected.Image = CType(resources.GetObject("btnPrintSelected.Image"), System.Drawing.Image)
        Me.btnPrintSelected.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnPrintSelected.Location = New System.Drawing.Point(643, 432)
        Me.btnPrintSelected.Name = "btnPrintSelected"
        Me.btnPrintSelected.Size = New System.Drawing.Size(163, 40)
        Me.btnPrintSelected.TabIndex = 204
        Me.btnPrintSelected.Text = "     Print Selected"
        Me.btnPrintSelected.UseVisualStyleBackColor = False
        '
        'chkSortByCustomer
        '
        Me.chkSortByCustomer.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSortByCustomer.AutoSize = True
        Me.chkSortByCustomer.Checked = True
        Me.chkSortByCustomer.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSortByCustomer.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.chkSortByCustomer.Location = New System.Drawing.Point(474, 432)
        Me.chkSortByCustomer.Name = "chkSortByCustomer"
        Me.chkSortByCustomer.Size = New System.Drawing.Size(137, 20)
        Me.chkSortByCustomer.TabIndex = 205
        Me.chkSortByCustomer.Text = "Sort by Customer"
        Me.chkSortByCustomer.UseVisualStyleBackColor = True
        '
        'chkSortByOrdNo
        '
        Me.chkSortByOrdNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkSortByOrdNo.AutoSize = True
        Me.chkSortByOrdNo.Checked = True
        Me.chkSortByOrdNo.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSortByOrdNo.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.chkSortByOrdNo.Location = New System.Drawing.Point(474, 454)
        Me.chkSortByOrdNo.Name = "chkSortByOrdNo"
        Me.chkSortByOrdNo.Size = New System.Drawing.Size(129, 20)
        Me.chkSortByOrdNo.TabIndex = 206
        Me.chkSortByOrdNo.Text = "Sort by OrderNo"
        Me.chkSortByOrdNo.UseVisualStyleBackColor = True
        '
        'pnlTransType
        '
        Me.pnlTransType.Controls.Add(Me.radOrder)
        Me.pnlTransType.Controls.Add(Me.radInvoice)
        Me.pnlTransType.Location = New System.Drawing.Point(24, 34)
        Me.pnlTransType.Name = "pnlTransType"
        Me.pnlTransType.Size = New System.Drawing.Size(226, 25)
        Me.pnlTransType.TabIndex = 207
        Me.pnlTransType.Visible = False
        '
        'radOrder
        '
        Me.radOrder.AutoSize = True
        Me.radOrder.Location = New System.Drawing.Point(3, 3)
        Me.radOrder.Name = "radOrder"
        Me.radOrder.Size = New System.Drawing.Size(62, 19)
        Me.radOrder.TabIndex = 33
        Me.radOrder.Text = "Orders"
        Me.radOrder.UseVisualStyleBackColor = True
        '
        'radInvoice
        '
        Me.radInvoice.AutoSize = True
        Me.radInvoice.Checked = True
        Me.radInvoice.Location = New System.Drawing.Point(93, 3)
        Me.radInvoice.Name = "radInvoice"
        Me.radInvoice.Size = New System.Drawing.Size(69, 19)
        Me.radInvoice.TabIndex = 34
        Me.radInvoice.TabStop = True
        Me.radInvoice.Text = "Invoices"
        Me.radInvoice.UseVisualStyleBackColor = True
        '
        'chkIncKit
        '
        Me.chkIncKit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkIncKit.AutoSize = True
        Me.chkIncKit.Checked = True
        Me.chkIncKit.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIncKit.Font = New System.Drawing.Font("MS Reference Sans Serif", 9.0!)
        Me.chkIncKit.Location = New System.Drawing.Point(281, 432)
        Me.chkIncKit.Name = "chkIncKit"
        Me.chkIncKit.Size = New System.Drawing.Size(142, 20)
        Me.chkIncKit.TabIndex = 208
        Me.chkIncKit.Text = "Display Kits in PDF"
        Me.chkIncKit.UseVisualStyleBackColor = True
        '
        'PrintOrders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(977, 484)
        Me.Controls.Add(Me.chkIncKit)
        Me.Controls.Add(Me.pnlTransType)
        Me.Controls.Add(Me.chkSortByOrdNo)
        Me.Controls.Add(Me.chkSortByCustomer)
        Me.Controls.Add(Me.btnPrintSelected)
        Me.Controls.Add(Me.lblLoading)
        Me.Controls.Add(Me.chkNotPrinted)
        Me.Controls.Add(Me.btnPrintOrders)
        Me.Controls.Add(Me.lblOrdercnt)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cboOrdArea)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.cboOrdSman)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnDisplay)
        Me.Controls.Add(Me.DataGridOrders)
        Me.Controls.Add(Me.ReportViewer1)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimumSize = New System.Drawing.Size(993, 522)
        Me.Name = "PrintOrders"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "View / Print Orders"
        CType(Me.DataGridOrders, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTransType.ResumeLayout(False)
        Me.pnlTransType.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DataGridOrders As System.Windows.Forms.DataGridView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnDisplay As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboOrdSman As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cboOrdArea As System.Windows.Forms.ComboBox
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents lblOrdercnt As System.Windows.Forms.Label
    Friend WithEvents btnPrintOrders As System.Windows.Forms.Button
    Friend WithEvents ReportViewer1 As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents chkNotPrinted As System.Windows.Forms.CheckBox
    Friend WithEvents btnPrintSelected As System.Windows.Forms.Button
    Friend WithEvents OrdLne As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdDueDate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdPackSlip As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdCustCode As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdOrderNo As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Printed As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents OrdSalesman As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdTotal As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents OrdStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Picked As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents UID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents chkSortByCustomer As System.Windows.Forms.CheckBox
    Friend WithEvents chkSortByOrdNo As System.Windows.Forms.CheckBox
    Friend WithEvents pnlTransType As System.Windows.Forms.Panel
    Friend WithEvents radOrder As System.Windows.Forms.RadioButton
    Friend WithEvents radInvoice As System.Windows.Forms.RadioButton
    Friend WithEvents chkIncKit As System.Windows.Forms.CheckBox
End Class
