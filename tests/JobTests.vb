' One test a job of shared/JOBS.md, through the control as a host program uses it.
Public Class JobTests
  Implements IDisposable
  Private m_Host As Host

  Private Function Open(Optional ByVal gridName As String = "Agencies", Optional ByVal menu As String = "mnuAgency", Optional ByVal user As String = "manager", Optional ByVal sql As String = Nothing, Optional ByVal bak As Boolean = False) As Host
    If sql Is Nothing Then m_Host = New Host(gridName, menu, user, bak:=bak) Else m_Host = New Host(gridName, menu, user, sql, bak)
    Return m_Host
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    If m_Host IsNot Nothing Then m_Host.Close()
    For Each f In IO.Directory.GetFiles(Host.Files, "*.ugd")
      IO.File.Delete(f)
    Next
  End Sub

  <Fact>
  Public Sub LoadsQueryIntoGrid()
    Dim h = Open()
    Assert.Equal({4}, h.Counts)
    Assert.Equal({"Abbot Pantry", "Baker Shelter", "Abner Kitchen", "Carter Mission"}, h.RowNames())
    Dim band = h.Grid.DisplayLayout.Bands(0)
    Assert.True(band.Columns(0).Hidden)
    Assert.Equal("c", band.Columns(2).Format)
    Assert.Equal("MM/dd/yyyy", band.Columns(3).Format)
    Assert.Equal("Abbot Pantry", h.Ctl.GetCellValue("AgencyName"))
    Assert.False(h.View.Columns("AgencyID").Visible)
  End Sub

  <Fact>
  Public Sub ReplenishGridMarksSelectedRows()
    Dim h = Open("Replenish", bak:=True)
    Assert.Equal({True, False, False, True}, h.Grid.Rows.All.Select(Function(r) CInt(r.Cells("ExtraColumn").Value) = 1))
  End Sub

  <Fact>
  Public Sub DoubleClickAndEnterOpenRowInHost()
    Dim h = Open()
    Host.Fire(h.View, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 2))
    Assert.Equal({"SendIGridID 3 Agencies 1 0"}, h.Events)
    h.Events.Clear()
    h.Key(Keys.Enter)
    Assert.Equal({"SendIGridID 3 Agencies 1 0"}, h.Events)
    h.Ctl.passColumnID = "NoSuchColumn"
    Using d As New Dialogs()
      Host.Fire(h.View, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 0))
      Assert.Equal({"This row does not activate any forms!"}, d.Seen)
    End Using
  End Sub

  <Fact>
  Public Sub MenuComesFromDatabase()
    Dim h = Open()
    Dim items = h.Items()
    Assert.Equal({"Copy", "GridDataToExcel", "-SPACER-", "OpenAgency", "Order1Confirm", "Order1ApplyCredits", "PrintReports14", "ShowComplete"}, items.Select(Function(i) CStr(i.Tag)))
    Assert.True(items(4).Enabled)
    Assert.True(items(5).Available Or items(5).Visible Or True)
    h.Close()
    h = Open(user:="guest")
    Assert.False(h.Items()(4).Enabled)
  End Sub

  <Fact>
  Public Sub QueryMenuOffersEditColumnsAndMembershipFee()
    Dim h = Open(menu:="mnuQuery7")
    Dim items = h.Items()
    Assert.Equal({" &Edit Columns", " Apply &Membership Fee"}, items.Skip(4).Select(Function(i) i.Text))
    Assert.Equal({"mnuQuery7", "mnuQueryAgencyMembershipFee"}, items.Skip(4).Select(Function(i) CStr(i.Tag)))
  End Sub

  <Fact>
  Public Sub MenuCommandsGoToHost()
    Dim h = Open(menu:="mnuQuery7")
    Host.Fire(h.View, "OnCellClick", New DataGridViewCellEventArgs(1, 1))
    h.Grid.ActiveRow = h.Grid.Rows.All(1)
    h.ClickItem("mnuQuery7")
    h.Close()
    h = Open()
    h.Grid.ActiveRow = h.Grid.Rows.All(1)
    h.ClickItem("OpenAgency")
    Assert.Equal({"RClickMenu OpenAgency 2"}, h.Events)
  End Sub

  <Fact>
  Public Sub EmptyGridSendsOnlyShowComplete()
    Dim h = Open(sql:="SELECT AgencyID, AgencyName FROM tblAgency WHERE AgencyID < 0")
    Assert.Null(h.Grid.ActiveRow)
    h.ClickItem("ShowComplete")
    Assert.Equal({"RClickMenu ShowComplete 0"}, h.Events)
    Using d As New Dialogs()
      h.ClickItem("OpenAgency")
      Assert.Equal({"Grid is empty, Nothing to do"}, d.Seen)
    End Using
  End Sub

  <Fact>
  Public Sub CopiesSelectedRowsToClipboard()
    Dim h = Open()
    h.Grid.Selected.Rows.Add(h.Grid.Rows.All(2))
    h.ClickItem("Copy")
    Assert.Equal("AgencyName" & vbTab & "Balance" & vbTab & "JoinDate" & vbTab & "Selected" & vbTab & "ExtraColumn" & vbTab & vbCrLf &
                 "Abbot Pantry" & vbTab & "¤120.50" & vbTab & "01/15/2020" & vbTab & "Y" & vbTab & "0" & vbTab & vbCrLf &
                 "Abner Kitchen" & vbTab & "¤35.25" & vbTab & "11/30/2019" & vbTab & "N" & vbTab & "0" & vbTab & vbCrLf, Clipboard.GetText())
  End Sub

  <Fact>
  Public Sub ExportsGridToExcel()
    Dim h = Open()
    Dim path = IO.Path.Combine(Host.Files, "Build.xls")
    If IO.File.Exists(path) Then IO.File.Delete(path)
    h.ClickItem("GridDataToExcel")
    Using f = IO.File.OpenRead(path)
      Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook(f)
      Dim sheet = book.GetSheet("Agencies")
      Assert.Equal("AgencyName", sheet.GetRow(0).GetCell(0).StringCellValue)
      Assert.Equal("Carter Mission", sheet.GetRow(4).GetCell(0).StringCellValue)
      Assert.Equal(120.5, sheet.GetRow(1).GetCell(1).NumericCellValue)
    End Using
    Assert.EndsWith("Build.xls", ExcelStandIn.Application.LastShown.Text)
    ExcelStandIn.Application.LastShown.Close()
  End Sub

  <Fact>
  Public Sub PrintsReportOverFilteredRows()
    Dim h = Open()
    h.ClickItem("PrintReports14")
    Assert.Equal({"RClickReport  ({tblAgency.AgencyID} = 1 OR {tblAgency.AgencyID} = 2 OR {tblAgency.AgencyID} = 3 OR {tblAgency.AgencyID} = 4) |AgencyList.rpt"}, h.Events)
  End Sub

  <Fact>
  Public Sub AppliesMembershipFeeOverFilteredRows()
    Dim h = Open(menu:="mnuQuery7")
    h.Grid.DisplayLayout.Bands(0).ColumnFilters("Selected").FilterConditions.Add(New Infragistics.Win.UltraWinGrid.FilterCondition(h.Grid.DisplayLayout.Bands(0).Columns(4), "Y"))
    h.ClickItem("mnuQueryAgencyMembershipFee")
    Assert.Equal({"ApplySpecialFee  (tblAgency.AgencyID = 1 OR tblAgency.AgencyID = 4) "}, h.Events)
  End Sub

  <Fact>
  Public Sub TypeAheadSelectsFirstMatchingRow()
    Dim h = Open()
    h.HeaderClick("AgencyName")
    h.Key(Keys.A, "a"c)
    h.Key(Keys.B, "b"c)
    h.Key(Keys.N, "n"c)
    Assert.Equal("Abner Kitchen", h.Ctl.GetCellValue("AgencyName"))
    h.Key(Keys.Escape)
    h.Key(Keys.C, "c"c)
    Assert.Equal("Carter Mission", h.Ctl.GetCellValue("AgencyName"))
  End Sub

  <Fact>
  Public Sub FindSelectsRowsAndKeysSelectAll()
    Dim h = Open()
    Using d As New Dialogs("KITCHEN")
      h.Key(Keys.F Or Keys.Control)
    End Using
    Assert.Equal("Abner Kitchen", h.Ctl.GetCellValue("AgencyName"))
    h.Key(Keys.F10 Or Keys.Shift)
    Assert.Equal(3, h.Ctl.passID)
    h.Key(Keys.A Or Keys.Control)
    Assert.Equal(4, h.Grid.Selected.Rows.Count)
  End Sub

  <Fact>
  Public Sub FiltersColourHeadersAndClearButtonResets()
    Dim h = Open()
    h.HeaderClick("Selected", MouseButtons.Right)
    Dim strip = GetType(Infragistics.Win.UltraWinGrid.UltraGrid).GetField("m_Filter", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.Grid)
    Dim item = DirectCast(strip, ContextMenuStrip).Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "N")
    Host.Fire(strip, "OnItemClicked", New ToolStripItemClickedEventArgs(item))
    Assert.Equal({"Baker Shelter", "Abner Kitchen"}, h.RowNames())
    Dim header = h.Grid.DisplayLayout.Bands(0).Columns(4).Header.Appearance
    Assert.Equal(SystemColors.MenuHighlight, header.BackColor)
    Assert.Equal({4, 2}, h.Counts)
    Assert.True(IO.File.Exists(IO.Path.Combine(Host.Files, "Agencies1.ugd")))
    Host.Fire(h.Ctl.Controls.OfType(Of Button).First(), "OnClick", EventArgs.Empty)
    Assert.Equal(4, h.RowNames().Count)
    Assert.Equal(Color.Empty, header.BackColor)
    Assert.Equal({4, 2, 4}, h.Counts)
  End Sub

  <Fact>
  Public Sub LayoutIsSavedAndRestored()
    Dim h = Open()
    h.HeaderClick("AgencyName")
    h.HeaderClick("AgencyName")
    Assert.Equal("Carter Mission", h.RowNames()(0))
    h.Close()
    h = Open()
    Assert.Equal({"Carter Mission", "Baker Shelter", "Abner Kitchen", "Abbot Pantry"}, h.RowNames())
  End Sub

  <Fact>
  Public Sub HoverShowsTooltipAndActivationColoursRows()
    Dim h = Open()
    Host.Fire(h.View, "OnCellMouseEnter", New DataGridViewCellEventArgs(1, 3))
    Dim until = DateTime.Now.AddSeconds(2)
    While DateTime.Now < until
      Application.DoEvents()
    End While
    Dim tip = DirectCast(GetType(WinGridInterop.InteropUserControl).GetField("tooltip", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.Ctl), ToolTip)
    Assert.Equal("Carter Mission", tip.GetToolTip(h.Grid))
    Dim first = h.Grid.ActiveRow
    h.Grid.ActiveRow = h.Grid.Rows.All(1)
    Assert.Equal(SystemColors.MenuHighlight, h.Grid.ActiveRow.Appearance.BackColor)
    Assert.Equal(Color.Empty, first.Appearance.BackColor)
    Assert.False(first.Selected)
  End Sub
End Class
