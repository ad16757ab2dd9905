' A Windows Forms window class generated by the designer, declaring its controls and the private
' state that the form's other members share. Dispose releases the component container and then the
' base form. The constructor builds the controls through InitializeComponent, while the field
' initializers have already created the update objects, the DataSet and the DataTables.
Option Strict On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class qualenia
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' Components are released only on an explicit Dispose (disposing is True), not during
            ' finalization, and the check skips them when no container was ever created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods of this class handle these controls' events with Handles clauses,
    ''' and Friend makes the controls reachable from other code in the same assembly.
    ''' </summary>
    Friend WithEvents picCTick As System.Windows.Forms.PictureBox
    Friend WithEvents picPTick As System.Windows.Forms.PictureBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents lblViewOrders As System.Windows.Forms.LinkLabel
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents txtCustCode As System.Windows.Forms.TextBox
    Friend WithEvents chkCustCode As System.Windows.Forms.CheckBox
    Friend WithEvents txtBillTo As System.Windows.Forms.TextBox
    Friend WithEvents chkBillTo As System.Windows.Forms.CheckBox
    Friend WithEvents chkAlternates As System.Windows.Forms.CheckBox
    Friend WithEvents radInvoice As System.Windows.Forms.RadioButton
    Friend WithEvents radOrder As System.Windows.Forms.RadioButton
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents pnlTransType As System.Windows.Forms.Panel
    Friend WithEvents chkDXMethod As System.Windows.Forms.CheckBox
    Friend WithEvents pnlDates As System.Windows.Forms.Panel
    Friend WithEvents dateFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents dateTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents pnlOrdersAfter As System.Windows.Forms.Panel
    Friend WithEvents datePeach As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents chkAccount As System.Windows.Forms.CheckBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents pnlNetManDate As System.Windows.Forms.Panel
    Friend WithEvents dteNetoMan As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label19 As System.Windows.Forms.Label

    ''' <summary>
    ''' Both objects are created by field initializers, which run before the body of Sub New, so
    ''' they already exist when InitializeComponent runs.
    ''' </summary>
    Private WithEvents IE As New DraleRex.UpdateInvoice
    Private WithEvents CO As New DraleRex.UpdateCustomerOrder
    ''' <summary>
    ''' Every DataSet and DataTable starts empty and stays with the form for its whole lifetime.
    ''' </summary>
    Private UpdateOrderDS As New DataSet
    Private PbstransDT As New DataTable
    Private StktransDT As New DataTable
    Private CustomerDT As New DataTable
    Private postalDT_AP As New DataTable
    Private postalDT_FW As New DataTable
    Private StopOrderProcess As Boolean = False
    Private hiddenTab As New TabPage
    Private tabMissing As Boolean
    Private addNewParts As String = ""
    Private frmLoaded As Boolean = False
    Private gstInc As Boolean = True
    Private FreightGstInc As Boolean = True
    Private GSTRate As Double = 0
    Private GLSalesCtrl As String = ""
    Private postingID As String
    Private csgnActive As Boolean = False
    Private PrimaryArea As String = ""
    Private isSplit As Boolean = False
    Private autoExport As Boolean = False

    ''' <summary>
    ''' Calling InitializeComponent here is what creates and lays out the controls declared above.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
