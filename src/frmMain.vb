' Declares the main window's designer controls and the form-level fields that hold font, layout
' and data file state, instrument settings and status text. The constructor builds the controls
' through InitializeComponent. Dispose calls Form_Terminate_Renamed once per instance and then
' releases the component container before handing off to the base form. Every field here starts as
' Nothing, zero or an empty array until other code assigns it.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.FileIO
Imports Excel = Microsoft.Office.Interop.Excel


Partial Friend Class frmMain
    Inherits System.Windows.Forms.Form
#Region "Windows Form Designer generated code "
	''' <summary>
	''' The WithEvents control fields have no initializers, so they stay Nothing until
	''' InitializeComponent assigns them; any code that touches a control must run after this call.
	''' </summary>
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		' Disposing is True only on an explicit Dispose call, so the terminate routine and
		' component cleanup are skipped when the form is finalized instead.
		If Disposing Then
			' A Static local in an instance method keeps its value per form instance across calls,
			' so a second Dispose call does not run Form_Terminate_Renamed again. The flag is set
			' after the call, so if that routine throws, the flag stays False and the next Dispose
			' tries it again.
			Static fTerminateCalled As Boolean
			If Not fTerminateCalled Then
				Form_Terminate_Renamed()
				fTerminateCalled = True
			End If
			' The container can be Nothing, so it is checked before use.
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		' The base form is disposed on both paths, whether Disposing is True or False.
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	''' <summary>
	''' WithEvents lets Handles clauses bind event handlers to these controls; ToolTip1 and the
	''' three dialog fields lack it, so their events cannot be bound with Handles.
	''' </summary>
	Public WithEvents tmrDelay As System.Windows.Forms.Timer
	Public WithEvents Timer1 As System.Windows.Forms.Timer
	Public WithEvents cboContrast As System.Windows.Forms.ComboBox
	Public WithEvents _optUnit_3 As System.Windows.Forms.RadioButton
	Public WithEvents _optUnit_2 As System.Windows.Forms.RadioButton
	Public WithEvents _optUnit_1 As System.Windows.Forms.RadioButton
	Public WithEvents _optUnit_0 As System.Windows.Forms.RadioButton
	Public WithEvents cmdUpdateInstrument As System.Windows.Forms.Button
	Public WithEvents cboRounding As System.Windows.Forms.ComboBox
	Public WithEvents cboLanguageSelect As System.Windows.Forms.ComboBox
	Public WithEvents cboStaffPosition As System.Windows.Forms.ComboBox
	Public WithEvents txtAverageNo As System.Windows.Forms.TextBox
	Public WithEvents rtbUpdate As System.Windows.Forms.RichTextBox
	Public WithEvents lblContrast As System.Windows.Forms.Label
	Public WithEvents lblRounding As System.Windows.Forms.Label
	Public WithEvents lblStaffPosition As System.Windows.Forms.Label
	Public WithEvents lblLanguage As System.Windows.Forms.Label
	Public WithEvents lblUnits As System.Windows.Forms.Label
	Public WithEvents lblAverage As System.Windows.Forms.Label
	Public WithEvents fraCockpit As System.Windows.Forms.GroupBox
    Public WithEvents cmdAsciiExport As System.Windows.Forms.Button
    Public WithEvents Command1 As System.Windows.Forms.Button
    Public WithEvents rtbDataExport As System.Windows.Forms.RichTextBox
    Public WithEvents cmdDataTransfer As System.Windows.Forms.Button
    Public WithEvents lblExcelHdr2 As System.Windows.Forms.Label
    Public WithEvents fraDataExport As System.Windows.Forms.GroupBox
    Public WithEvents fraMultiLanguage As System.Windows.Forms.GroupBox
    Public WithEvents cmdUSBConnect As System.Windows.Forms.Button
	Public cmDialog1Open As System.Windows.Forms.OpenFileDialog
	Public cmDialog1Save As System.Windows.Forms.SaveFileDialog
	Public cmDialog1Print As System.Windows.Forms.PrintDialog
    Public WithEvents cmdNextInstrument As System.Windows.Forms.Button
    Public WithEvents FontView As System.Windows.Forms.TreeView
    Public WithEvents LayoutView As System.Windows.Forms.TreeView
    Public WithEvents txtFirmwareVer As System.Windows.Forms.TextBox
    Public WithEvents txtProductName As System.Windows.Forms.TextBox
    Public WithEvents txtProductType As System.Windows.Forms.TextBox
    Public WithEvents txtSerialNo As System.Windows.Forms.TextBox
    Public WithEvents lblLayoutversion As System.Windows.Forms.Label
    Public WithEvents lblFontVersion As System.Windows.Forms.Label
    Public WithEvents lblFirmwareVersion As System.Windows.Forms.Label
    Public WithEvents lblProductName As System.Windows.Forms.Label
    Public WithEvents lblProductType As System.Windows.Forms.Label
    Public WithEvents lblSerialNo As System.Windows.Forms.Label
    Public WithEvents fraInstrumentID As System.Windows.Forms.GroupBox
    Public WithEvents Image2 As System.Windows.Forms.PictureBox
    Public WithEvents MainMenu1 As System.Windows.Forms.MenuStrip
    Public WithEvents _mnuManualRecovery_0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents _mnuReleaseInstrument_0 As System.Windows.Forms.ToolStripMenuItem
    Public WithEvents optDownload As Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray
    Public WithEvents optUnit As Microsoft.VisualBasic.Compatibility.VB6.RadioButtonArray
#End Region 

    ''' <summary>
    ''' The font, layout and data files each have a path string and a Short handle; only the font
    ''' and layout files also get a byte array, which stays Nothing until something assigns it.
    ''' </summary>
    Dim FontFile As String
    Dim FontFilehandle As Short
    Dim FontData() As Byte

    Dim LayoutFile As String
    Dim LayoutFilehandle As Short
    Dim LayoutData() As Byte

    Dim DataFile As String
    Dim DataFilehandle As Short

    Dim FontNodX As System.Windows.Forms.TreeNode

    Dim K_Count As Short

    Dim mstrLabelPrinter As String
    Dim mstrMCPrinter As String

    Dim strDownLoad_Select As String
    Dim strSelect_concat As String
    Dim OptDownload_Select As Short

    Dim File_size As Integer
    Dim File_Read_Pos As Integer

    Dim AverageNr As Integer
    Dim UnitVal As Integer
    ''' <summary>
    ''' In VB.NET the As Integer clause types every name in the list, so Rounding, StaffPos and
    ''' TiltOnOff are all Integer.
    ''' </summary>
    Dim Rounding, StaffPos, TiltOnOff As Integer
    Dim LanguageSelect, ContrastSelect As Integer
    Dim strUpdate As String
    ''' <summary>
    ''' VB arrays are declared by their upper bound, so mStatus(12) holds 13 strings, at indices 0
    ''' through 12.
    ''' </summary>
    Dim mStatus(12) As String	'deal with 12 status messages
    Dim Cancel As Short
    Dim FraVis As Short
    'UPGRADE_WARNING: Dim has a new behavior. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="9B7D5ADD-D8FE-4819-A36C-6DDA42B26A7A"'
    Dim counter As Integer

End Class
