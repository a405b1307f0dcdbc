' The host's part: a form holding the control, set up from App.config, showing each event it raises.
Public Class HostForm
  Inherits Form
  ''' <summary>
  ''' WithEvents lets the Handles clauses below attach each handler to this control's events.
  ''' </summary>
  Private WithEvents Grid As New InteropUserControl With {.Dock = DockStyle.Fill}
  Private ReadOnly Log As New ListBox With {.Dock = DockStyle.Bottom, .Height = 120}

  Public Shared Sub Main()
    Application.Run(New HostForm)
  End Sub

  Public Sub New()
    Text = "WinGridInterop example"
    Width = 900
    Height = 600
    Controls.Add(Grid)
    Controls.Add(Log)
    Dim s = ConfigurationManager.AppSettings
    ' SaveSetting writes the connection string to the current user's VB and VBA Program Settings
    ' area of the registry, under this application, section and key.
    SaveSetting("TALNORELDataServer", "Settings", "SYSDBPath", s("ConnectionString"))
    Grid.passConnectionString = s("ConnectionString")
    Grid.passConnectSYS = s("ConnectionString")
    Grid.passUserName = s("UserName")
    Grid.passGridName = s("GridName")
    Grid.passGridCaption = s("GridCaption")
    Grid.passNameMenu = s("NameMenu")
    ' TrimEnd drops the trailing separator that the temp path usually has, so /tmp/ becomes /tmp.
    Grid.passFilesPath = IO.Path.GetTempPath().TrimEnd(IO.Path.DirectorySeparatorChar)
    ' A missing CurrentSQL setting converts to 0, but text that is not a number throws here,
    ' before the form is shown.
    Grid.passCurrentSQL = CInt(s("CurrentSQL"))
    Grid.passColumnID = s("ColumnID")
  End Sub

  Protected Overrides Sub OnShown(ByVal e As EventArgs)
    MyBase.OnShown(e)
    ' This runs once, at first display, after the constructor has set every property; InitServers
    ' comes before the App.config query is passed to InitializeDataGridView.
    Grid.InitServers()
    Grid.InitializeDataGridView(ConfigurationManager.AppSettings("Query"))
  End Sub

  Private Sub ShowEvent(ByVal line As String)
    ' Inserting at index 0 keeps the newest event at the top.
    Log.Items.Insert(0, line)
  End Sub

  Private Sub Grid_SendIGridID(ByVal id As Integer, ByVal gridName As String, ByVal currentSQL As Integer, ByVal bandIndex As Integer) Handles Grid.SendIGridID
    ShowEvent($"SendIGridID: id {id}, grid {gridName}, SQL {currentSQL}, band {bandIndex}")
  End Sub

  Private Sub Grid_RClickMenu(ByVal tag As String, ByVal id As Integer) Handles Grid.RClickMenu
    ShowEvent($"RClickMenu: {tag}, id {id}")
  End Sub

  Private Sub Grid_RClickReport(ByVal filter As String, ByVal reportName As String) Handles Grid.RClickReport
    ShowEvent($"RClickReport: {reportName} {filter}")
  End Sub

  Private Sub Grid_ApplySpecialFee(ByVal filter As String) Handles Grid.ApplySpecialFee
    ShowEvent($"ApplySpecialFee: {filter}")
  End Sub

  Private Sub Grid_SendRecordCount(ByVal count As Integer) Handles Grid.SendRecordCount
    ShowEvent($"SendRecordCount: {count}")
  End Sub
End Class
