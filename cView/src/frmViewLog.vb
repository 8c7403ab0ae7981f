Partial Public Class frmViewLog

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	Friend WithEvents dgLog As System.Windows.Forms.DataGridView

	''' <summary>
	''' Lists the entries of the open server's cViewLOG.xml, newest first.
	''' </summary>
	Public Sub LoadLogTable()
		Dim xLog As New cViewCLASS.clsLog
		Dim dtLog As New DataTable("cViewLog")
		Dim drLog As DataRow
		Dim i As Integer
		Dim sFile As String = RMain.xmlServer.xmlDir & "\cViewLOG.xml"

		dtLog.Columns.Add("Start", GetType(Date))
		dtLog.Columns.Add("Finish", GetType(Date))
		dtLog.Columns.Add("Schedule", GetType(String))
		dtLog.Columns.Add("Message", GetType(String))
		dtLog.Columns.Add("Pages", GetType(Integer))

		' Only an existing log is read: LoadFile would write an empty one into the server's folder.
		If System.IO.File.Exists(sFile) Then
			xLog.AppName = RMain.AppName
			xLog.AppVersion = RMain.AppVersion
			xLog.LoadFile(sFile, "cViewLogDoc")
			xLog.GetLogList()
			For i = 0 To xLog.Count - 1
				xLog.ScanLogNode(i)
				drLog = dtLog.NewRow
				drLog("Start") = xLog.LogStart
				If xLog.LogFinish.Year > 2000 Then drLog("Finish") = xLog.LogFinish
				drLog("Schedule") = xLog.LogReportID
				drLog("Message") = xLog.LogText
				If xLog.LogPages <> 0 Then drLog("Pages") = xLog.LogPages
				dtLog.Rows.Add(drLog)
			Next
		End If

		dtLog.DefaultView.Sort = "Start DESC"
		dgLog.DataSource = dtLog.DefaultView
		dgLog.AutoResizeColumns()
		Me.Text = RMain.xmlServer.ServerName & ": cViewSERVER Log"
	End Sub

End Class
