<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.btnRefresh = New System.Windows.Forms.Button()
        Me.timerFolder = New System.Windows.Forms.Timer(Me.components)
        Me.chkAutoPrint = New System.Windows.Forms.CheckBox()
        Me.cboProdLab = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtPrintFolder = New System.Windows.Forms.TextBox()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblFileCount = New System.Windows.Forms.Label()
        Me.timerFiles = New System.Windows.Forms.Timer(Me.components)
        Me.ReportViewer1 = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pnlTrans = New System.Windows.Forms.Panel()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.txtRightVT = New System.Windows.Forms.TextBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.txtLeftVT = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnCloseTrans = New System.Windows.Forms.Button()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.btnLoadTrans = New System.Windows.Forms.Button()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.txtTrans = New System.Windows.Forms.TextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.radQtyLab = New System.Windows.Forms.RadioButton()
        Me.radSingleLab = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.radInvoice = New System.Windows.Forms.RadioButton()
        Me.radOrder = New System.Windows.Forms.RadioButton()
        Me.btnOpenTrans = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.tlblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtBarHeight = New System.Windows.Forms.TextBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.chkAddCheckDigit = New System.Windows.Forms.CheckBox()
        Me.txtFontHeight = New System.Windows.Forms.TextBox()
        Me.chkNumbersVis = New System.Windows.Forms.CheckBox()
        Me.txtBarWidth = New System.Windows.Forms.TextBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.txtServerIP = New System.Windows.Forms.TextBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.txtDBLcn = New System.Windows.Forms.TextBox()
        Me.btnStore = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtTimerInt = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtInvoice = New System.Windows.Forms.TextBox()
        Me.txtOrderCon = New System.Windows.Forms.TextBox()
        Me.txtLocationLab = New System.Windows.Forms.TextBox()
        Me.txtProdLab = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cboInvoice = New System.Windows.Forms.ComboBox()
        Me.cboOrderCon = New System.Windows.Forms.ComboBox()
        Me.cboLocationLab = New System.Windows.Forms.ComboBox()
        Me.chkLabLine = New System.Windows.Forms.CheckBox()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlTrans.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnRefresh
        '
        Me.btnRefresh.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnRefresh.Location = New System.Drawing.Point(306, 54)
        Me.btnRefresh.Name = "btnRefresh"
        Me.btnRefresh.Size = New System.Drawing.Size(87, 27)
        Me.btnRefresh.TabIndex = 0
        Me.btnRefresh.Text = "Refresh List"
        Me.btnRefresh.UseVisualStyleBackColor = True
        '
        'chkAutoPrint
        '
        Me.chkAutoPrint.AutoSize = True
        Me.chkAutoPrint.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAutoPrint.Location = New System.Drawing.Point(13, 251)
        Me.chkAutoPrint.Name = "chkAutoPrint"
        Me.chkAutoPrint.Size = New System.Drawing.Size(137, 19)
        Me.chkAutoPrint.TabIndex = 1
        Me.chkAutoPrint.Text = "Auto Print on Startup"
        Me.chkAutoPrint.UseVisualStyleBackColor = True
        '
        'cboProdLab
        '
        Me.cboProdLab.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboProdLab.FormattingEnabled = True
        Me.cboProdLab.Location = New System.Drawing.Point(106, 46)
        Me.cboProdLab.Name = "cboProdLab"
        Me.cboProdLab.Size = New System.Drawing.Size(212, 23)
        Me.cboProdLab.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(14, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 15)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Print Jobs"
        '
        'txtPrintFolder
        '
        Me.txtPrintFolder.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPrintFolder.Location = New System.Drawing.Point(90, 19)
        Me.txtPrintFolder.Name = "txtPrintFolder"
        Me.txtPrintFolder.Size = New System.Drawing.Size(174, 21)
        Me.txtPrintFolder.TabIndex = 4
        Me.txtPrintFolder.Text = "C:\Pbsvb\AutoPrint"
        '
        'ListBox1
        '
        Me.ListBox1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.ItemHeight = 15
        Me.ListBox1.Location = New System.Drawing.Point(17, 54)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(283, 184)
        Me.ListBox1.TabIndex = 5
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(10, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(90, 15)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Product Labels"
        '
        'lblFileCount
        '
        Me.lblFileCount.AutoSize = True
        Me.lblFileCount.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileCount.Location = New System.Drawing.Point(14, 248)
        Me.lblFileCount.Name = "lblFileCount"
        Me.lblFileCount.Size = New System.Drawing.Size(16, 15)
        Me.lblFileCount.TabIndex = 8
        Me.lblFileCount.Text = "..."
        '
        'ReportViewer1
        '
        Me.ReportViewer1.DocumentMapWidth = 8
        Me.ReportViewer1.Location = New System.Drawing.Point(254, 42)
        Me.ReportViewer1.Name = "ReportViewer1"
        Me.ReportViewer1.Size = New System.Drawing.Size(241, 34)
        Me.ReportViewer1.TabIndex = 10
        Me.ReportViewer1.Visible = False
        '
        'Button3
        '
        Me.Button3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button3.Image = CType(resources.GetObject("Button3.Image"), System.Drawing.Image)
        Me.Button3.Location = New System.Drawing.Point(269, 17)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(30, 30)
        Me.Button3.TabIndex = 11
        Me.Button3.UseVisualStyleBackColor = True
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Location = New System.Drawing.Point(12, 12)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(490, 327)
        Me.TabControl1.TabIndex = 12
        '
        'TabPage1
        '
        Me.TabPage1.BackColor = System.Drawing.Color.Gainsboro
        Me.TabPage1.Controls.Add(Me.pnlTrans)
        Me.TabPage1.Controls.Add(Me.btnOpenTrans)
        Me.TabPage1.Controls.Add(Me.Button1)
        Me.TabPage1.Controls.Add(Me.StatusStrip1)
        Me.TabPage1.Controls.Add(Me.btnStop)
        Me.TabPage1.Controls.Add(Me.btnStart)
        Me.TabPage1.Controls.Add(Me.Button3)
        Me.TabPage1.Controls.Add(Me.btnRefresh)
        Me.TabPage1.Controls.Add(Me.lblFileCount)
        Me.TabPage1.Controls.Add(Me.Label1)
        Me.TabPage1.Controls.Add(Me.txtPrintFolder)
        Me.TabPage1.Controls.Add(Me.ListBox1)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(482, 299)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "      Printing Main      "
        '
        'pnlTrans
        '
        Me.pnlTrans.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.pnlTrans.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlTrans.Controls.Add(Me.chkLabLine)
        Me.pnlTrans.Controls.Add(Me.Label17)
        Me.pnlTrans.Controls.Add(Me.txtRightVT)
        Me.pnlTrans.Controls.Add(Me.Label16)
        Me.pnlTrans.Controls.Add(Me.txtLeftVT)
        Me.pnlTrans.Controls.Add(Me.GroupBox1)
        Me.pnlTrans.Controls.Add(Me.btnCloseTrans)
        Me.pnlTrans.Controls.Add(Me.Label11)
        Me.pnlTrans.Controls.Add(Me.btnLoadTrans)
        Me.pnlTrans.Controls.Add(Me.Label10)
        Me.pnlTrans.Controls.Add(Me.txtTrans)
        Me.pnlTrans.Controls.Add(Me.Panel2)
        Me.pnlTrans.Controls.Add(Me.Panel1)
        Me.pnlTrans.Location = New System.Drawing.Point(57, 3)
        Me.pnlTrans.Name = "pnlTrans"
        Me.pnlTrans.Size = New System.Drawing.Size(27, 16)
        Me.pnlTrans.TabIndex = 17
        Me.pnlTrans.Visible = False
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label17.Location = New System.Drawing.Point(43, 165)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(102, 15)
        Me.Label17.TabIndex = 25
        Me.Label17.Text = "Right Vertical Text"
        '
        'txtRightVT
        '
        Me.txtRightVT.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtRightVT.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRightVT.Location = New System.Drawing.Point(151, 163)
        Me.txtRightVT.Name = "txtRightVT"
        Me.txtRightVT.Size = New System.Drawing.Size(188, 21)
        Me.txtRightVT.TabIndex = 26
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(43, 138)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(93, 15)
        Me.Label16.TabIndex = 23
        Me.Label16.Text = "Left Vertical Text"
        '
        'txtLeftVT
        '
        Me.txtLeftVT.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtLeftVT.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLeftVT.Location = New System.Drawing.Point(151, 136)
        Me.txtLeftVT.Name = "txtLeftVT"
        Me.txtLeftVT.Size = New System.Drawing.Size(188, 21)
        Me.txtLeftVT.TabIndex = 24
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(39, 185)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(320, 10)
        Me.GroupBox1.TabIndex = 22
        Me.GroupBox1.TabStop = False
        '
        'btnCloseTrans
        '
        Me.btnCloseTrans.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCloseTrans.Location = New System.Drawing.Point(349, 5)
        Me.btnCloseTrans.Name = "btnCloseTrans"
        Me.btnCloseTrans.Size = New System.Drawing.Size(20, 27)
        Me.btnCloseTrans.TabIndex = 18
        Me.btnCloseTrans.Text = "X"
        Me.btnCloseTrans.UseVisualStyleBackColor = True
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.Location = New System.Drawing.Point(7, 11)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(261, 15)
        Me.Label11.TabIndex = 22
        Me.Label11.Text = "Recall Parts from a Transaction to print Labels"
        '
        'btnLoadTrans
        '
        Me.btnLoadTrans.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLoadTrans.Location = New System.Drawing.Point(226, 52)
        Me.btnLoadTrans.Name = "btnLoadTrans"
        Me.btnLoadTrans.Size = New System.Drawing.Size(69, 27)
        Me.btnLoadTrans.TabIndex = 18
        Me.btnLoadTrans.Text = "Load"
        Me.btnLoadTrans.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(19, 58)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(54, 15)
        Me.Label10.TabIndex = 18
        Me.Label10.Text = "Trans ID"
        '
        'txtTrans
        '
        Me.txtTrans.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtTrans.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTrans.Location = New System.Drawing.Point(95, 55)
        Me.txtTrans.Name = "txtTrans"
        Me.txtTrans.Size = New System.Drawing.Size(125, 21)
        Me.txtTrans.TabIndex = 19
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.radQtyLab)
        Me.Panel2.Controls.Add(Me.radSingleLab)
        Me.Panel2.Location = New System.Drawing.Point(151, 196)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(151, 62)
        Me.Panel2.TabIndex = 22
        '
        'radQtyLab
        '
        Me.radQtyLab.AutoSize = True
        Me.radQtyLab.Location = New System.Drawing.Point(24, 32)
        Me.radQtyLab.Name = "radQtyLab"
        Me.radQtyLab.Size = New System.Drawing.Size(107, 19)
        Me.radQtyLab.TabIndex = 21
        Me.radQtyLab.Text = "1 Label per Qty"
        Me.radQtyLab.UseVisualStyleBackColor = True
        '
        'radSingleLab
        '
        Me.radSingleLab.AutoSize = True
        Me.radSingleLab.Checked = True
        Me.radSingleLab.Location = New System.Drawing.Point(24, 7)
        Me.radSingleLab.Name = "radSingleLab"
        Me.radSingleLab.Size = New System.Drawing.Size(113, 19)
        Me.radSingleLab.TabIndex = 20
        Me.radSingleLab.TabStop = True
        Me.radSingleLab.Text = "1 Label Per Part"
        Me.radSingleLab.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.radInvoice)
        Me.Panel1.Controls.Add(Me.radOrder)
        Me.Panel1.Location = New System.Drawing.Point(40, 90)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(263, 28)
        Me.Panel1.TabIndex = 13
        '
        'radInvoice
        '
        Me.radInvoice.AutoSize = True
        Me.radInvoice.Location = New System.Drawing.Point(124, 6)
        Me.radInvoice.Name = "radInvoice"
        Me.radInvoice.Size = New System.Drawing.Size(63, 19)
        Me.radInvoice.TabIndex = 21
        Me.radInvoice.Text = "Invoice"
        Me.radInvoice.UseVisualStyleBackColor = True
        '
        'radOrder
        '
        Me.radOrder.AutoSize = True
        Me.radOrder.Checked = True
        Me.radOrder.Location = New System.Drawing.Point(55, 6)
        Me.radOrder.Name = "radOrder"
        Me.radOrder.Size = New System.Drawing.Size(63, 19)
        Me.radOrder.TabIndex = 20
        Me.radOrder.TabStop = True
        Me.radOrder.Text = "Orders"
        Me.radOrder.UseVisualStyleBackColor = True
        '
        'btnOpenTrans
        '
        Me.btnOpenTrans.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOpenTrans.Location = New System.Drawing.Point(306, 99)
        Me.btnOpenTrans.Name = "btnOpenTrans"
        Me.btnOpenTrans.Size = New System.Drawing.Size(146, 27)
        Me.btnOpenTrans.TabIndex = 16
        Me.btnOpenTrans.Text = "Trans Product Labels"
        Me.btnOpenTrans.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.BackColor = System.Drawing.Color.Yellow
        Me.Button1.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(306, 16)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(104, 27)
        Me.Button1.TabIndex = 15
        Me.Button1.Text = "Test Print Job"
        Me.Button1.UseVisualStyleBackColor = False
        Me.Button1.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tlblStatus})
        Me.StatusStrip1.Location = New System.Drawing.Point(3, 274)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(476, 22)
        Me.StatusStrip1.SizingGrip = False
        Me.StatusStrip1.TabIndex = 14
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'tlblStatus
        '
        Me.tlblStatus.BackColor = System.Drawing.Color.Transparent
        Me.tlblStatus.Name = "tlblStatus"
        Me.tlblStatus.Size = New System.Drawing.Size(16, 17)
        Me.tlblStatus.Text = "..."
        '
        'btnStop
        '
        Me.btnStop.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStop.Image = CType(resources.GetObject("btnStop.Image"), System.Drawing.Image)
        Me.btnStop.Location = New System.Drawing.Point(382, 168)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(70, 70)
        Me.btnStop.TabIndex = 13
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnStart
        '
        Me.btnStart.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStart.Image = CType(resources.GetObject("btnStart.Image"), System.Drawing.Image)
        Me.btnStart.Location = New System.Drawing.Point(306, 168)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(70, 70)
        Me.btnStart.TabIndex = 12
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'TabPage2
        '
        Me.TabPage2.BackColor = System.Drawing.Color.Gainsboro
        Me.TabPage2.Controls.Add(Me.GroupBox2)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Controls.Add(Me.Label4)
        Me.TabPage2.Controls.Add(Me.Label3)
        Me.TabPage2.Controls.Add(Me.Label13)
        Me.TabPage2.Controls.Add(Me.txtServerIP)
        Me.TabPage2.Controls.Add(Me.Label12)
        Me.TabPage2.Controls.Add(Me.txtDBLcn)
        Me.TabPage2.Controls.Add(Me.btnStore)
        Me.TabPage2.Controls.Add(Me.Label9)
        Me.TabPage2.Controls.Add(Me.Label8)
        Me.TabPage2.Controls.Add(Me.txtTimerInt)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.txtInvoice)
        Me.TabPage2.Controls.Add(Me.chkAutoPrint)
        Me.TabPage2.Controls.Add(Me.txtOrderCon)
        Me.TabPage2.Controls.Add(Me.txtLocationLab)
        Me.TabPage2.Controls.Add(Me.txtProdLab)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.cboInvoice)
        Me.TabPage2.Controls.Add(Me.cboOrderCon)
        Me.TabPage2.Controls.Add(Me.cboLocationLab)
        Me.TabPage2.Controls.Add(Me.cboProdLab)
        Me.TabPage2.Controls.Add(Me.Label2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(482, 299)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "      Settings      "
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtBarHeight)
        Me.GroupBox2.Controls.Add(Me.Label18)
        Me.GroupBox2.Controls.Add(Me.Label15)
        Me.GroupBox2.Controls.Add(Me.chkAddCheckDigit)
        Me.GroupBox2.Controls.Add(Me.txtFontHeight)
        Me.GroupBox2.Controls.Add(Me.chkNumbersVis)
        Me.GroupBox2.Controls.Add(Me.txtBarWidth)
        Me.GroupBox2.Controls.Add(Me.Label14)
        Me.GroupBox2.Location = New System.Drawing.Point(276, 80)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(200, 158)
        Me.GroupBox2.TabIndex = 34
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Barcode Properties"
        '
        'txtBarHeight
        '
        Me.txtBarHeight.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBarHeight.Location = New System.Drawing.Point(97, 75)
        Me.txtBarHeight.Name = "txtBarHeight"
        Me.txtBarHeight.Size = New System.Drawing.Size(54, 21)
        Me.txtBarHeight.TabIndex = 35
        Me.txtBarHeight.Text = "30"
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label18.Location = New System.Drawing.Point(6, 79)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(65, 15)
        Me.Label18.TabIndex = 34
        Me.Label18.Text = "Bar Height"
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label15.Location = New System.Drawing.Point(6, 26)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 15)
        Me.Label15.TabIndex = 28
        Me.Label15.Text = "Font Height"
        '
        'chkAddCheckDigit
        '
        Me.chkAddCheckDigit.AutoSize = True
        Me.chkAddCheckDigit.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkAddCheckDigit.Location = New System.Drawing.Point(9, 126)
        Me.chkAddCheckDigit.Name = "chkAddCheckDigit"
        Me.chkAddCheckDigit.Size = New System.Drawing.Size(134, 19)
        Me.chkAddCheckDigit.TabIndex = 33
        Me.chkAddCheckDigit.Text = "Auto Add check digit"
        Me.chkAddCheckDigit.UseVisualStyleBackColor = True
        '
        'txtFontHeight
        '
        Me.txtFontHeight.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFontHeight.Location = New System.Drawing.Point(97, 22)
        Me.txtFontHeight.Name = "txtFontHeight"
        Me.txtFontHeight.Size = New System.Drawing.Size(54, 21)
        Me.txtFontHeight.TabIndex = 29
        Me.txtFontHeight.Text = "0.25"
        '
        'chkNumbersVis
        '
        Me.chkNumbersVis.AutoSize = True
        Me.chkNumbersVis.Checked = True
        Me.chkNumbersVis.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkNumbersVis.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkNumbersVis.Location = New System.Drawing.Point(9, 101)
        Me.chkNumbersVis.Name = "chkNumbersVis"
        Me.chkNumbersVis.Size = New System.Drawing.Size(118, 19)
        Me.chkNumbersVis.TabIndex = 32
        Me.chkNumbersVis.Text = "Numbers Visible"
        Me.chkNumbersVis.UseVisualStyleBackColor = True
        '
        'txtBarWidth
        '
        Me.txtBarWidth.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBarWidth.Location = New System.Drawing.Point(97, 49)
        Me.txtBarWidth.Name = "txtBarWidth"
        Me.txtBarWidth.Size = New System.Drawing.Size(54, 21)
        Me.txtBarWidth.TabIndex = 31
        Me.txtBarWidth.Text = "1"
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.Location = New System.Drawing.Point(6, 53)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(60, 15)
        Me.Label14.TabIndex = 30
        Me.Label14.Text = "Bar Width"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Black
        Me.Label5.Location = New System.Drawing.Point(12, 223)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(88, 15)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "Invoice Reprint"
        Me.Label5.Visible = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(12, 203)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(85, 15)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Order Confirm"
        Me.Label4.Visible = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(12, 181)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(95, 15)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Location Labels"
        Me.Label3.Visible = False
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.Location = New System.Drawing.Point(10, 107)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(56, 15)
        Me.Label13.TabIndex = 26
        Me.Label13.Text = "Server IP"
        '
        'txtServerIP
        '
        Me.txtServerIP.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtServerIP.Location = New System.Drawing.Point(106, 103)
        Me.txtServerIP.Name = "txtServerIP"
        Me.txtServerIP.Size = New System.Drawing.Size(140, 21)
        Me.txtServerIP.TabIndex = 27
        Me.txtServerIP.Text = "Localhost"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(10, 80)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(84, 15)
        Me.Label12.TabIndex = 24
        Me.Label12.Text = "Database Lcn"
        '
        'txtDBLcn
        '
        Me.txtDBLcn.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDBLcn.Location = New System.Drawing.Point(106, 76)
        Me.txtDBLcn.Name = "txtDBLcn"
        Me.txtDBLcn.Size = New System.Drawing.Size(140, 21)
        Me.txtDBLcn.TabIndex = 25
        Me.txtDBLcn.Text = "C:\Pbsvb"
        '
        'btnStore
        '
        Me.btnStore.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnStore.Image = CType(resources.GetObject("btnStore.Image"), System.Drawing.Image)
        Me.btnStore.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btnStore.Location = New System.Drawing.Point(376, 259)
        Me.btnStore.Name = "btnStore"
        Me.btnStore.Size = New System.Drawing.Size(87, 34)
        Me.btnStore.TabIndex = 23
        Me.btnStore.Text = "Save    "
        Me.btnStore.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnStore.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Black
        Me.Label9.Location = New System.Drawing.Point(152, 273)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(34, 15)
        Me.Label9.TabIndex = 22
        Me.Label9.Text = "secs"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Black
        Me.Label8.Location = New System.Drawing.Point(10, 273)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(88, 15)
        Me.Label8.TabIndex = 21
        Me.Label8.Text = "Timer Intervals"
        '
        'txtTimerInt
        '
        Me.txtTimerInt.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTimerInt.Location = New System.Drawing.Point(106, 270)
        Me.txtTimerInt.Name = "txtTimerInt"
        Me.txtTimerInt.Size = New System.Drawing.Size(46, 21)
        Me.txtTimerInt.TabIndex = 20
        Me.txtTimerInt.Text = "1"
        Me.txtTimerInt.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.DimGray
        Me.Label7.Location = New System.Drawing.Point(332, 25)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(98, 15)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "Layout Filename"
        '
        'txtInvoice
        '
        Me.txtInvoice.Enabled = False
        Me.txtInvoice.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtInvoice.Location = New System.Drawing.Point(76, 221)
        Me.txtInvoice.Name = "txtInvoice"
        Me.txtInvoice.Size = New System.Drawing.Size(30, 21)
        Me.txtInvoice.TabIndex = 18
        Me.txtInvoice.Visible = False
        '
        'txtOrderCon
        '
        Me.txtOrderCon.Enabled = False
        Me.txtOrderCon.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtOrderCon.Location = New System.Drawing.Point(76, 199)
        Me.txtOrderCon.Name = "txtOrderCon"
        Me.txtOrderCon.Size = New System.Drawing.Size(30, 21)
        Me.txtOrderCon.TabIndex = 17
        Me.txtOrderCon.Visible = False
        '
        'txtLocationLab
        '
        Me.txtLocationLab.Enabled = False
        Me.txtLocationLab.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLocationLab.Location = New System.Drawing.Point(76, 177)
        Me.txtLocationLab.Name = "txtLocationLab"
        Me.txtLocationLab.Size = New System.Drawing.Size(30, 21)
        Me.txtLocationLab.TabIndex = 16
        Me.txtLocationLab.Visible = False
        '
        'txtProdLab
        '
        Me.txtProdLab.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtProdLab.Location = New System.Drawing.Point(335, 46)
        Me.txtProdLab.Name = "txtProdLab"
        Me.txtProdLab.Size = New System.Drawing.Size(128, 21)
        Me.txtProdLab.TabIndex = 15
        Me.txtProdLab.Text = "pdaLabel.rdl"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.DimGray
        Me.Label6.Location = New System.Drawing.Point(103, 25)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(80, 15)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "Select Printer"
        '
        'cboInvoice
        '
        Me.cboInvoice.Enabled = False
        Me.cboInvoice.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboInvoice.FormattingEnabled = True
        Me.cboInvoice.Location = New System.Drawing.Point(32, 219)
        Me.cboInvoice.Name = "cboInvoice"
        Me.cboInvoice.Size = New System.Drawing.Size(37, 23)
        Me.cboInvoice.TabIndex = 12
        Me.cboInvoice.Visible = False
        '
        'cboOrderCon
        '
        Me.cboOrderCon.Enabled = False
        Me.cboOrderCon.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboOrderCon.FormattingEnabled = True
        Me.cboOrderCon.Location = New System.Drawing.Point(32, 199)
        Me.cboOrderCon.Name = "cboOrderCon"
        Me.cboOrderCon.Size = New System.Drawing.Size(37, 23)
        Me.cboOrderCon.TabIndex = 10
        Me.cboOrderCon.Visible = False
        '
        'cboLocationLab
        '
        Me.cboLocationLab.Enabled = False
        Me.cboLocationLab.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboLocationLab.FormattingEnabled = True
        Me.cboLocationLab.Location = New System.Drawing.Point(32, 177)
        Me.cboLocationLab.Name = "cboLocationLab"
        Me.cboLocationLab.Size = New System.Drawing.Size(37, 23)
        Me.cboLocationLab.TabIndex = 8
        Me.cboLocationLab.Visible = False
        '
        'chkLabLine
        '
        Me.chkLabLine.AutoSize = True
        Me.chkLabLine.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkLabLine.Location = New System.Drawing.Point(151, 264)
        Me.chkLabLine.Name = "chkLabLine"
        Me.chkLabLine.Size = New System.Drawing.Size(162, 19)
        Me.chkLabLine.TabIndex = 36
        Me.chkLabLine.Text = "Use LabLine1 as PartNo"
        Me.chkLabLine.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(510, 351)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.ReportViewer1)
        Me.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AutoPrint - v2.1"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.pnlTrans.ResumeLayout(False)
        Me.pnlTrans.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnRefresh As System.Windows.Forms.Button
    Friend WithEvents timerFolder As System.Windows.Forms.Timer
    Friend WithEvents chkAutoPrint As System.Windows.Forms.CheckBox
    Friend WithEvents cboProdLab As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtPrintFolder As System.Windows.Forms.TextBox
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblFileCount As System.Windows.Forms.Label
    Friend WithEvents timerFiles As System.Windows.Forms.Timer
    Friend WithEvents ReportViewer1 As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents tlblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtInvoice As System.Windows.Forms.TextBox
    Friend WithEvents txtOrderCon As System.Windows.Forms.TextBox
    Friend WithEvents txtLocationLab As System.Windows.Forms.TextBox
    Friend WithEvents txtProdLab As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cboInvoice As System.Windows.Forms.ComboBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cboOrderCon As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboLocationLab As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnStore As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtTimerInt As System.Windows.Forms.TextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents btnOpenTrans As System.Windows.Forms.Button
    Friend WithEvents pnlTrans As System.Windows.Forms.Panel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnLoadTrans As System.Windows.Forms.Button
    Friend WithEvents radInvoice As System.Windows.Forms.RadioButton
    Friend WithEvents radOrder As System.Windows.Forms.RadioButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txtTrans As System.Windows.Forms.TextBox
    Friend WithEvents btnCloseTrans As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents txtDBLcn As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents txtServerIP As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents radQtyLab As System.Windows.Forms.RadioButton
    Friend WithEvents radSingleLab As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents chkAddCheckDigit As System.Windows.Forms.CheckBox
    Friend WithEvents txtFontHeight As System.Windows.Forms.TextBox
    Friend WithEvents txtBarWidth As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents chkNumbersVis As System.Windows.Forms.CheckBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtRightVT As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents txtLeftVT As System.Windows.Forms.TextBox
    Friend WithEvents txtBarHeight As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents chkLabLine As System.Windows.Forms.CheckBox

End Class
