' Holds the main window's working state and declares its Windows Forms controls: a schedule tree
' view, a data grid with a table style, a main menu, a grid context menu, a status bar with
' panels, several input controls, file dialogs and an image list. The constructor builds the
' controls through InitializeComponent, and Dispose releases the component container before the
' base form cleans up. The private fields are shared across the class's methods: grid data, the
' current list and multi-run files, the selected node name, and license, reseller and user
' objects.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Timers
Imports cViewTreeCLASSNAMESPACE
Imports cView.modcView
Imports cView.clsDataStructures
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.OleDb
Imports cView.cGlobals

Imports Chelsea

Partial Public Class frmcViewMain

	''' <summary>
	''' dtGrid is a DataTable. It holds no table until one is assigned, so code that reads its rows
	''' or columns needs a table in place first.
	''' </summary>
	Dim dtGrid As DataTable
	''' <summary>
	''' A DataView presents the rows of a DataTable in a sort order and through a row filter without
	''' changing the table. This field stays Nothing until a view is created and assigned.
	''' </summary>
	Dim dvGrid As DataView

	Dim RefreshView As String
	''' <summary>
	''' Because the watcher is declared WithEvents, handlers bound to it with Handles clauses are
	''' attached when an instance is assigned and detached when the field is reassigned or cleared.
	''' Until then no file events arrive.
	''' </summary>
	Dim WithEvents ScheduleWatch As IO.FileSystemWatcher
	''' <summary>
	''' An Integer that starts at zero with the form. Nothing in this declaration limits its range.
	''' </summary>
	Dim RefreshCount As Integer
	Dim CurrentReportID As String
	Dim DataDir As String

	''' <summary>
	''' These six tree node references start as Nothing. They only point into tvSchedule after nodes
	''' are created and stored in them, so each one needs a Nothing check before use.
	''' </summary>
	Dim nServer As TreeNode
	Dim nSchedule As TreeNode
	Dim nData As TreeNode
	Dim nTrigger As TreeNode
	Dim nMap As TreeNode
	Dim nSystem As TreeNode

	''' <summary>
	''' sCurrentListFile and sCurrentAction are strings that start as Nothing, not as empty strings.
	''' Comparisons and string calls must allow for that.
	''' </summary>
	Dim sCurrentListFile As String
	Dim sCurrentAction As String

	'for multi-runs
	Dim sCurrentMultiRunFile As String
	''' <summary>
	''' This is an array of lines for a multi-run file. It is Nothing until it is filled, so reading
	''' its Length or indexing it first needs a check against Nothing.
	''' </summary>
	Dim sCurrentMultiArray() As String
	''' <summary>
	''' Starts at -1, which lies outside any array's index range. Code that uses it to index
	''' sCurrentMultiArray must first confirm it falls between 0 and the array's upper bound.
	''' </summary>
	Dim iCurrentMultiLine As Integer = -1

	''' <summary>
	''' A string that starts as Nothing until a node name or key is stored in it.
	''' </summary>
	Dim sCurrentNode As String

	''' <summary>
	''' xmlReseller and xRemoteUsers start as Nothing. xServerLicense is created by its New
	''' initializer when the form is constructed, so it is usable from construction onward.
	''' </summary>
	Dim xmlReseller As cViewCLASS.clsReseller
	Dim xServerLicense As New cViewCLASS.clsLicense
	Dim xRemoteUsers As cViewCLASS.clsUsers

	''' <summary>
	''' A reference to a separate log form. It stays Nothing until an instance is created and
	''' assigned.
	''' </summary>
	Dim fLog As frmViewLog

	''' <summary>
	''' Visual Basic runs the base Form constructor first, then this class's field initializers
	''' (iCurrentMultiLine = -1 and the New license object), then InitializeComponent. So the
	''' WithEvents control fields are Nothing until that last call finishes, and code in the
	''' constructor must not touch them before it.
	''' </summary>
	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		' disposing is True only for an explicit Dispose call, not during finalization. Managed
		' components are released only in that case, because during finalization they may already
		' have been collected.
		If disposing Then
			' components is Nothing when no designer component was added to the container, so it
			' is checked before Dispose is called.
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		' The base class call runs in both the explicit and the finalizer paths. It releases the
		' form's window handle and child controls, so it must not be skipped.
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	''' <summary>
	''' Each control below is declared Friend WithEvents. Code in the same assembly can reach it,
	''' and handlers declared with Handles clauses attach when InitializeComponent assigns the
	''' instance. All of these fields are Nothing before that call.
	''' </summary>
	Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
	Friend WithEvents mnuList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
	Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
	Friend WithEvents mnuViewLog As System.Windows.Forms.MenuItem
	Friend WithEvents mnuFind As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRunNow As System.Windows.Forms.MenuItem
	''' <summary>
	''' sbLicense and sbStatus are StatusBarPanel objects. They only appear on sbRemote if they are
	''' added to its Panels collection and ShowPanels is enabled.
	''' </summary>
	Friend WithEvents sbRemote As System.Windows.Forms.StatusBar
	Friend WithEvents sbLicense As System.Windows.Forms.StatusBarPanel
	Friend WithEvents sbStatus As System.Windows.Forms.StatusBarPanel
	Friend WithEvents dlgOpen As System.Windows.Forms.OpenFileDialog
	Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
	''' <summary>
	''' The TreeView fields nServer through nSystem refer to nodes held in this tree. Removing a
	''' node from the tree leaves any field that still points to it holding a detached node.
	''' </summary>
	Friend WithEvents tvSchedule As System.Windows.Forms.TreeView
	Friend WithEvents mnuTest As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertRpt As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertFolder As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRefreshServer As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemove As System.Windows.Forms.MenuItem
	Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
	''' <summary>
	''' The DataGrid applies DataGridTableStyle1 only when the style's MappingName matches the name
	''' of the data source's table or list. The text box columns below bind to data columns through
	''' their own MappingName values.
	''' </summary>
	Friend WithEvents dgSchedule As System.Windows.Forms.DataGrid
	Friend WithEvents DataGridTableStyle1 As System.Windows.Forms.DataGridTableStyle
	Friend WithEvents DataGridTextBoxColumn1 As System.Windows.Forms.DataGridTextBoxColumn
	Friend WithEvents DataGridTextBoxColumn2 As System.Windows.Forms.DataGridTextBoxColumn
	Friend WithEvents DataGridTextBoxColumn4 As System.Windows.Forms.DataGridTextBoxColumn
	Friend WithEvents DataGridTextBoxColumn5 As System.Windows.Forms.DataGridTextBoxColumn
	Friend WithEvents DataGridTextBoxColumn6 As System.Windows.Forms.DataGridTextBoxColumn
	''' <summary>
	''' txtRemote, cmbRemote, dtRemote and udRemote are a TextBox, ComboBox, DateTimePicker and
	''' NumericUpDown. Declaring them here sets no position, parent or visibility.
	''' </summary>
	Friend WithEvents txtRemote As System.Windows.Forms.TextBox
	Friend WithEvents cmbRemote As System.Windows.Forms.ComboBox
	Friend WithEvents dtRemote As System.Windows.Forms.DateTimePicker
	Friend WithEvents mnuMainParm As System.Windows.Forms.MenuItem
	Friend WithEvents mnuAddParm As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemoveParm As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNewList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSaveList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuListFormat As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGeneralFormat As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDateFormat As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDateTimeFormat As System.Windows.Forms.MenuItem
	Friend WithEvents mnuListSep As System.Windows.Forms.MenuItem
	''' <summary>
	''' dlgSave and dlgOpen return their chosen path in FileName only when ShowDialog returns
	''' DialogResult.OK. Callers should check the result before reading the path.
	''' </summary>
	Friend WithEvents cmdSave As System.Windows.Forms.Button
	Friend WithEvents dlgSave As System.Windows.Forms.SaveFileDialog
	Friend WithEvents mnuNewListEntry As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemoveListEntry As System.Windows.Forms.MenuItem
	Friend WithEvents mnuEditList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultirun As System.Windows.Forms.MenuItem
	Friend WithEvents mnuFile As System.Windows.Forms.MenuItem
	Friend WithEvents mnuFileBar1 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRefreshReport As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNewMultiLine As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemoveMultiLine As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultiLineUp As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultiLineDown As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultiSep1 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultiRunFrom As System.Windows.Forms.MenuItem
	Friend WithEvents mnuMultiBar2 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTestProcessServer As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTestProcessSchedule As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSendChelsea As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelpBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuLoadProgram As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSetDebug As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDebugOff As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDebugOn As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSendTestMessage As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTestConnection As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRunLocal As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRefreshPrinter As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDeleteList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuListEntry As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelpCVR As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelpCVS As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelpCTL As System.Windows.Forms.MenuItem
	Friend WithEvents mnuServiceStatus As System.Windows.Forms.MenuItem
	Friend WithEvents mnuServiceInstall As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSetTest As System.Windows.Forms.MenuItem
	Friend WithEvents mnuEdit As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsert As System.Windows.Forms.MenuItem
	Friend WithEvents mnuCloseSchedule As System.Windows.Forms.MenuItem
	Friend WithEvents mnuView As System.Windows.Forms.MenuItem
	Friend WithEvents mnuEditBar1 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHelpBar2 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSort As System.Windows.Forms.MenuItem
	Friend WithEvents mnuFilter As System.Windows.Forms.MenuItem
	Friend WithEvents mnuResumeReports As System.Windows.Forms.MenuItem
	Friend WithEvents mnuViewBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTrouble As System.Windows.Forms.MenuItem
	Friend WithEvents mnuKnowledgebase As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTroubleBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuPreLaunch As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSuspendReports As System.Windows.Forms.MenuItem
	Friend WithEvents mnuOpenSchedule As System.Windows.Forms.MenuItem
	Friend WithEvents mnuOpenReport As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortScheduleID As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortName As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortGroup As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortFreq As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortNextRun As System.Windows.Forms.MenuItem
	Friend WithEvents mnuServiceUninstall As System.Windows.Forms.MenuItem
	Friend WithEvents mnuPurchase As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortLastRun As System.Windows.Forms.MenuItem
	Friend WithEvents mnuToolsbar2 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertCollection As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertGroup As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSortDest As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDateParm As System.Windows.Forms.MenuItem
	Friend WithEvents udRemote As System.Windows.Forms.NumericUpDown
	Friend WithEvents mnuResetRemUsers As System.Windows.Forms.MenuItem
	Friend WithEvents mnuToolsBar3 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuEditGroups As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRenameGroup As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemoveGroup As System.Windows.Forms.MenuItem
	Friend WithEvents mnuBackupSchedule As System.Windows.Forms.MenuItem
	Friend WithEvents mnuBackupRestore As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRestoreSchedule As System.Windows.Forms.MenuItem
	Friend WithEvents mnuToolsBar1a As System.Windows.Forms.MenuItem
	Friend WithEvents mnuExpired As System.Windows.Forms.MenuItem
	Friend WithEvents mnuUninstall As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTools As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRemoveMember As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRun As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNULLValue As System.Windows.Forms.MenuItem
	Friend WithEvents mnuParmBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuActivateProd As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHideTestMenu As System.Windows.Forms.MenuItem
	Friend WithEvents mnuShowIcons As System.Windows.Forms.MenuItem
	Friend WithEvents mnuRebuildUsers As System.Windows.Forms.MenuItem
	Friend WithEvents mnuProcessMail As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTestBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuPurgeBackup As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSendStats As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertTrigger As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNewMultiComment As System.Windows.Forms.MenuItem
	Friend WithEvents mnuViewCalendar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuShowDrives As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertMappedDrive As System.Windows.Forms.MenuItem
	Friend WithEvents mnuImport As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSaveDiagnostics As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertApplication As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertBar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuSetTackTrace As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertTableMap As System.Windows.Forms.MenuItem
	''' <summary>
	''' A ContextMenu shows only when assigned to a control's ContextMenu property or displayed with
	''' Show. The mnuGrid items below are its entries once they are added to its MenuItems
	''' collection.
	''' </summary>
	Friend WithEvents GridMenu As System.Windows.Forms.ContextMenu
	Friend WithEvents mnuGridBrowse As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGridDynamicDate As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGridCalendar As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGridNULL As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGridNotAvailable As System.Windows.Forms.MenuItem
	Friend WithEvents mnuPurgeLog As System.Windows.Forms.MenuItem
	Friend WithEvents mnuAddLog As System.Windows.Forms.MenuItem
	Friend WithEvents mnuShowTags As System.Windows.Forms.MenuItem
	Friend WithEvents mnuCollectionFieldP As System.Windows.Forms.MenuItem
	Friend WithEvents mnuCollectionFieldG As System.Windows.Forms.MenuItem
	Friend WithEvents mnuWriteEventLogs As System.Windows.Forms.MenuItem
	Friend WithEvents mnuTroubleBar2 As System.Windows.Forms.MenuItem
	Friend WithEvents mnuDeleteLog As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertTimeZone As System.Windows.Forms.MenuItem
	Friend WithEvents mnuHideMembers As System.Windows.Forms.MenuItem
	Friend WithEvents mnuInsertMailMessage As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNewFileCommand As System.Windows.Forms.MenuItem
	Friend WithEvents mnuNewPrinterList As System.Windows.Forms.MenuItem
	Friend WithEvents mnuEditConfig As System.Windows.Forms.MenuItem
	Friend WithEvents mnuGridSpecific As System.Windows.Forms.MenuItem
	Friend WithEvents mnuViewDestinationDomains As System.Windows.Forms.MenuItem
	''' <summary>
	''' This MenuItem, like the other menu fields, raises Click to a Handles-bound handler only
	''' after InitializeComponent has assigned it and placed it in a menu.
	''' </summary>
	Friend WithEvents mnuGetBlackList As System.Windows.Forms.MenuItem
End Class
