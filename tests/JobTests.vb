' One test a job of shared/JOBS.md, through the control as a host program uses it.
Public Class JobTests
  Implements IDisposable
  ''' <summary>
  ''' Holds the host opened most recently, so Dispose can close it. Tests that reopen close the
  ''' previous host themselves before calling Open again.
  ''' </summary>
  Private m_Host As Host

  Private Function Open(Optional ByVal gridName As String = "Agencies", Optional ByVal menu As String = "mnuAgency", Optional ByVal user As String = "manager", Optional ByVal sql As String = Nothing, Optional ByVal bak As Boolean = False) As Host
    ' When sql is Nothing it is left out, so Host's default six-column query ordered by AgencyID
    ' is used. bak has to be passed by name because the sql position is skipped.
    If sql Is Nothing Then m_Host = New Host(gridName, menu, user, bak:=bak) Else m_Host = New Host(gridName, menu, user, sql, bak)
    Return m_Host
  End Function

  ''' <summary>
  ''' xUnit disposes the test class after each test. Any window still open is closed here.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    If m_Host IsNot Nothing Then m_Host.Close()
    ' Removes the .ugd files the control writes into Host.Files, such as Agencies1.ugd after a
    ' filter. Otherwise a sort or filter saved by one test would reload in the next.
    For Each f In IO.Directory.GetFiles(Host.Files, "*.ugd")
      IO.File.Delete(f)
    Next
  End Sub

  <Fact>
  Public Sub LoadsQueryIntoGrid()
    Dim h = Open()
    ' One SendRecordCount is raised for the load, carrying the four rows of tblAgency.
    Assert.Equal({4}, h.Counts)
    ' The names come in AgencyID order, not alphabetical, so any later sort shows in RowNames.
    Assert.Equal({"Abbot Pantry", "Baker Shelter", "Abner Kitchen", "Carter Mission"}, h.RowNames())
    Dim band = h.Grid.DisplayLayout.Bands(0)
    Assert.True(band.Columns(0).Hidden)
    ' Balance (column 2) gets the currency format, and JoinDate (column 3) gets month/day/year.
    Assert.Equal("c", band.Columns(2).Format)
    Assert.Equal("MM/dd/yyyy", band.Columns(3).Format)
    ' GetCellValue reads the active row, which after a load is the first row.
    Assert.Equal("Abbot Pantry", h.Ctl.GetCellValue("AgencyName"))
    Assert.False(h.View.Columns("AgencyID").Visible)
  End Sub

  <Fact>
  Public Sub ReplenishGridMarksSelectedRows()
    Dim h = Open("Replenish", bak:=True)
    ' With the bak loader, ExtraColumn is 1 on the rows with IDs 1 and 4. These are the same rows
    ' that a Selected = Y filter keeps in AppliesMembershipFeeOverFilteredRows.
    Assert.Equal({True, False, False, True}, h.Grid.Rows.All.Select(Function(r) CInt(r.Cells("ExtraColumn").Value) = 1))
  End Sub

  <Fact>
  Public Sub DoubleClickAndEnterOpenRowInHost()
    Dim h = Open()
    ' Column 1, row index 2 is Abner Kitchen, AgencyID 3. The event carries that ID, the grid
    ' name, passCurrentSQL 1 and band 0.
    Host.Fire(h.View, "OnCellDoubleClick", New DataGridViewCellEventArgs(1, 2))
    Assert.Equal({"SendIGridID 3 Agencies 1 0"}, h.Events)
    h.Events.Clear()
    ' The double click left row 2 current, so Enter sends the same event.
    h.Key(Keys.Enter)
    Assert.Equal({"SendIGridID 3 Agencies 1 0"}, h.Events)
    ' With an ID column that does not exist, no SendIGridID is raised and a message box appears.
    ' Dialogs is created first because the box is modal and would block the test.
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
    ' Tags come from the menu rows stored for mnuAgency, in their stored order.
    Assert.Equal({"Copy", "GridDataToExcel", "-SPACER-", "OpenAgency", "Order1Confirm", "Order1ApplyCredits", "PrintReports14", "ShowComplete"}, items.Select(Function(i) CStr(i.Tag)))
    Assert.True(items(4).Enabled)
    Assert.True(items(5).Available)
    h.Close()
    ' OpenCon_SYS connects through the SYSDBPath setting that Host's constructor saved.
    Dim sys As New WinGridInterop.clsSYSServer
    sys.OpenCon_SYS()
    ' Both the user and the CreditApplyPrompt flag change here, and the test checks their combined
    ' effect on items 4 and 5. The Finally block restores the flag so other tests see '1'.
    sys.Execute_SQL("UPDATE tblFoodBank SET CreditApplyPrompt = '0'")
    Try
      h = Open(user:="guest")
      Assert.False(h.Items()(4).Enabled)
      Assert.False(h.Items()(5).Available)
    Finally
      sys.Execute_SQL("UPDATE tblFoodBank SET CreditApplyPrompt = '1'")
    End Try
  End Sub

  <Fact>
  Public Sub QueryMenuOffersEditColumnsAndMembershipFee()
    Dim h = Open(menu:="mnuQuery7")
    Dim items = h.Items()
    ' Items from index 4 on. The leading space and the & mnemonic are part of the stored text.
    Assert.Equal({" &Edit Columns", " Apply &Membership Fee"}, items.Skip(4).Select(Function(i) i.Text))
    Assert.Equal({"mnuQuery7", "mnuQueryAgencyMembershipFee"}, items.Skip(4).Select(Function(i) CStr(i.Tag)))
  End Sub

  <Fact>
  Public Sub MenuCommandsGoToHost()
    Dim h = Open(menu:="mnuQuery7")
    ' The Edit Columns command reaches the host with id 0, even though the first row is active
    ' after the load.
    h.ClickItem("mnuQuery7")
    Assert.Equal({"RClickMenu mnuQuery7 0"}, h.Events)
    h.Close()
    h = Open()
    ' Row index 1 is AgencyID 2, which is the ID the OpenAgency command sends.
    h.View.CurrentCell = h.View.Rows(1).Cells(1)
    h.ClickItem("OpenAgency")
    Assert.Equal({"RClickMenu OpenAgency 2"}, h.Events)
  End Sub

  <Fact>
  Public Sub EmptyGridSendsOnlyShowComplete()
    ' No AgencyID is below zero, so the grid loads with two columns and no rows.
    Dim h = Open(sql:="SELECT AgencyID, AgencyName FROM tblAgency WHERE AgencyID < 0")
    Assert.Null(h.Grid.ActiveRow)
    ' The layout handler runs to its end on an empty grid, so the cell tooltip is set up.
    Assert.NotNull(GetType(WinGridInterop.InteropUserControl).GetField("tooltip", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.Ctl))
    ' ShowComplete goes to the host even with no rows, with id 0. A row command such as OpenAgency
    ' shows a message instead.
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
    ' A click on row 0 and a Control-click on row 2 select Abbot Pantry and Abner Kitchen; the
    ' active row becomes the Control-clicked one.
    h.Click(0)
    h.Click(2, Keys.ControlKey)
    ' The menu opens on a right click, which leaves the selection and the active row as they are.
    h.Click(0, button:=MouseButtons.Right)
    Assert.True(h.Menu.Visible)
    Assert.Equal("Abner Kitchen", h.Ctl.GetCellValue("AgencyName"))
    h.ClickItem("Copy")
    ' The copy has a header line of the visible columns only, so the hidden AgencyID is left out.
    ' Every field, the last included, is followed by a tab, and each line ends with CRLF. Values
    ' are in their display formats.
    Assert.Equal("AgencyName" & vbTab & "Balance" & vbTab & "JoinDate" & vbTab & "Selected" & vbTab & "ExtraColumn" & vbTab & vbCrLf &
                 "Abbot Pantry" & vbTab & "¤120.50" & vbTab & "01/15/2020" & vbTab & "Y" & vbTab & "0" & vbTab & vbCrLf &
                 "Abner Kitchen" & vbTab & "¤35.25" & vbTab & "11/30/2019" & vbTab & "N" & vbTab & "0" & vbTab & vbCrLf, Clipboard.GetText())
    ' After Ctrl+A a plain click leaves that one row selected, in the view as in Selected.Rows.
    h.Key(Keys.Control Or Keys.A)
    h.Click(1)
    ' Each view row carries its grid row in Tag, so the two selections can be compared row for
    ' row.
    Assert.Equal({h.View.Rows(1).Tag}, h.Grid.Selected.Rows)
    Assert.Equal({h.View.Rows(1)}, h.View.SelectedRows.Cast(Of DataGridViewRow))
  End Sub

  <Fact>
  Public Sub ExportsGridToExcel()
    Dim h = Open()
    Dim path = IO.Path.Combine(Host.Files, "Build.xls")
    ' An earlier Build.xls is removed so the assertions read the file this export writes.
    If IO.File.Exists(path) Then IO.File.Delete(path)
    h.ClickItem("GridDataToExcel")
    Using f = IO.File.OpenRead(path)
      ' The export is a binary .xls workbook with one sheet named after the grid.
      Dim book As New NPOI.HSSF.UserModel.HSSFWorkbook(f)
      Dim sheet = book.GetSheet("Agencies")
      Assert.Equal("AgencyName", sheet.GetRow(0).GetCell(0).StringCellValue)
      ' Row 0 holds the headers, so row 4 is the fourth data row. Column 0 is AgencyName because
      ' the hidden ID is not exported.
      Assert.Equal("Carter Mission", sheet.GetRow(4).GetCell(0).StringCellValue)
      ' Balance is written as a number, not as its formatted "c" text.
      Assert.Equal(120.5, sheet.GetRow(1).GetCell(1).NumericCellValue)
    End Using
    ' After writing the file, the control opens it through ExcelStandIn.Application. That window
    ' is closed here so it does not outlive the test.
    Assert.EndsWith("Build.xls", ExcelStandIn.Application.LastShown.Text)
    ExcelStandIn.Application.LastShown.Close()
  End Sub

  <Fact>
  Public Sub PrintsReportOverFilteredRows()
    Dim h = Open()
    h.ClickItem("PrintReports14")
    ' The filter ORs together the AgencyID of every filtered-in row, in braces, with a leading
    ' space. The report file name follows the "|".
    Assert.Equal({"RClickReport  ({tblAgency.AgencyID} = 1 OR {tblAgency.AgencyID} = 2 OR {tblAgency.AgencyID} = 3 OR {tblAgency.AgencyID} = 4) |AgencyList.rpt"}, h.Events)
  End Sub

  <Fact>
  Public Sub ReportsAndFeesRefuseTooManyOrNoRows()
    ' Four copies of tblAgency joined with no condition give 4^4 = 256 rows. Against the
    ' 200-record limit, that means 56 rows must be unselected, as the message says.
    Dim h = Open(sql:="SELECT a.AgencyID, a.AgencyName FROM tblAgency a, tblAgency b, tblAgency c, tblAgency d")
    Using d As New Dialogs()
      h.ClickItem("PrintReports14")
      Assert.Equal({"Cannot process more than 200 records at a time!" & vbNewLine & vbNewLine & "Please unselect 56 records"}, d.Seen)
    End Using
    ' A refused command raises nothing to the host.
    Assert.Empty(h.Events)
    h.Close()
    h = Open(menu:="mnuQuery7")
    ' No row has Selected = "Z", so the filtered row set is empty and both commands refuse with
    ' their own messages.
    h.Grid.DisplayLayout.Bands(0).ColumnFilters("Selected").FilterConditions.Add(New Infragistics.Win.UltraWinGrid.FilterCondition(h.Grid.DisplayLayout.Bands(0).Columns(4), "Z"))
    Using d As New Dialogs()
      h.ClickItem("PrintReports14")
      h.ClickItem("mnuQueryAgencyMembershipFee")
      Assert.Equal({"No records selected cannot process reports!", "No Agencies selected cannot apply fees!"}, d.Seen)
    End Using
    Assert.Empty(h.Events)
  End Sub

  <Fact>
  Public Sub AppliesMembershipFeeOverFilteredRows()
    Dim h = Open(menu:="mnuQuery7")
    ' Only IDs 1 and 4 have Selected = Y. The fee filter has the same OR shape as the report
    ' filter but without braces.
    h.Grid.DisplayLayout.Bands(0).ColumnFilters("Selected").FilterConditions.Add(New Infragistics.Win.UltraWinGrid.FilterCondition(h.Grid.DisplayLayout.Bands(0).Columns(4), "Y"))
    h.ClickItem("mnuQueryAgencyMembershipFee")
    Assert.Equal({"ApplySpecialFee  (tblAgency.AgencyID = 1 OR tblAgency.AgencyID = 4) "}, h.Events)
  End Sub

  <Fact>
  Public Sub TypeAheadSelectsFirstMatchingRow()
    Dim h = Open()
    ' One header click sorts by name ascending (Abbot, Abner, Baker, Carter) and makes typed keys
    ' search that column. "abn" then picks Abner Kitchen.
    h.HeaderClick("AgencyName")
    h.Key(Keys.A, "a"c)
    h.Key(Keys.B, "b"c)
    h.Key(Keys.N, "n"c)
    Assert.Equal("Abner Kitchen", h.Ctl.GetCellValue("AgencyName"))
    ' Escape drops the typed text, so "c" starts a new search.
    h.Key(Keys.Escape)
    h.Key(Keys.C, "c"c)
    Assert.Equal("Carter Mission", h.Ctl.GetCellValue("AgencyName"))
    h.Key(Keys.A, "a"c)
    ' After a 900 ms pause, "b" is treated as a new search rather than "ab", so it picks Baker
    ' Shelter.
    Threading.Thread.Sleep(900)
    h.Key(Keys.B, "b"c)
    Assert.Equal("Baker Shelter", h.Ctl.GetCellValue("AgencyName"))
    ' A reload drops the old matcher, whose "b" would otherwise pick Baker Shelter when "c" is typed.
    h.Ctl.InitializeDataGridViewBak("SELECT AgencyID, AgencyName FROM tblAgency")
    h.Key(Keys.C, "c"c)
    Assert.Equal("Carter Mission", h.Ctl.GetCellValue("AgencyName"))
  End Sub

  <Fact>
  Public Sub FindSelectsRowsAndKeysSelectAll()
    Dim h = Open()
    ' The answer is typed into the input box that Ctrl+F opens. "KITCHEN" finds Abner Kitchen
    ' despite the difference in case.
    Using d As New Dialogs("KITCHEN")
      h.Key(Keys.F Or Keys.Control)
    End Using
    Assert.Equal("Abner Kitchen", h.Ctl.GetCellValue("AgencyName"))
    h.Key(Keys.F10 Or Keys.Shift)
    ' Shift+F10 copies the active row's AgencyID, 3, into passID.
    Assert.Equal(3, h.Ctl.passID)
    h.Key(Keys.A Or Keys.Control)
    Assert.Equal(4, h.Grid.Selected.Rows.Count)
  End Sub

  <Fact>
  Public Sub FiltersColourHeadersAndClearButtonResets()
    Dim h = Open()
    ' Row 1, Baker Shelter, becomes active. The value filter below then hides it.
    h.Click(1)
    h.HeaderClick("AgencyName", MouseButtons.Right)
    ' A right click on a header opens the grid's own value filter strip, not the context menu.
    Dim strip = DirectCast(GetType(Infragistics.Win.UltraWinGrid.UltraGrid).GetField("m_Filter", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.Grid), ContextMenuStrip)
    Assert.True(strip.Visible)
    Assert.False(h.Menu.Visible)
    Dim item = strip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "Abbot Pantry")
    Host.Fire(strip, "OnItemClicked", New ToolStripItemClickedEventArgs(item))
    Assert.Equal({"Abbot Pantry"}, h.RowNames())
    Dim header = h.Grid.DisplayLayout.Bands(0).Columns(1).Header.Appearance
    Assert.Equal(SystemColors.MenuHighlight, header.BackColor)
    ' The filter raises a second record count of 1 and saves the layout to a file.
    Assert.Equal({4, 1}, h.Counts)
    Assert.True(IO.File.Exists(IO.Path.Combine(Host.Files, "Agencies1.ugd")))
    ' The filter hid the active row: a click on the row left activates it, and a command on it reaches the host.
    Using d As New Dialogs()
      h.Click(0)
      h.ClickItem("OpenAgency")
      Assert.Empty(d.Seen)
    End Using
    Assert.Equal({"RClickMenu OpenAgency 1"}, h.Events)
    ' The control's first Button clears the filter. That brings back all four rows, empties the
    ' header colour and sends a count of 4.
    Host.Fire(h.Ctl.Controls.OfType(Of Button).First(), "OnClick", EventArgs.Empty)
    Assert.Equal(4, h.RowNames().Count)
    Assert.Equal(Color.Empty, header.BackColor)
    Assert.Equal({4, 1, 4}, h.Counts)
  End Sub

  <Fact>
  Public Sub LayoutIsSavedAndRestored()
    Dim h = Open()
    ' A second click on the same header reverses the sort to descending.
    h.HeaderClick("AgencyName")
    h.HeaderClick("AgencyName")
    Assert.Equal("Carter Mission", h.RowNames()(0))
    h.Close()
    h = Open()
    ' The reopened grid takes the descending sort from the layout file saved by the first host.
    Assert.Equal({"Carter Mission", "Baker Shelter", "Abner Kitchen", "Abbot Pantry"}, h.RowNames())
  End Sub

  <Fact>
  Public Sub HoverShowsTooltipAndActivationColoursRows()
    Dim h = Open()
    ' Column 1 of row 3 is Carter Mission. The loop then pumps messages for two seconds, so the
    ' control's delayed tooltip work can run.
    Host.Fire(h.View, "OnCellMouseEnter", New DataGridViewCellEventArgs(1, 3))
    Dim until = DateTime.Now.AddSeconds(2)
    While DateTime.Now < until
      Application.DoEvents()
    End While
    Dim tip = DirectCast(GetType(WinGridInterop.InteropUserControl).GetField("tooltip", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.Ctl), ToolTip)
    Assert.Equal("Carter Mission", tip.GetToolTip(h.Grid))
    Dim first = h.Grid.ActiveRow
    ' Activating another row colours it, clears the colour of the row that was active, and
    ' unselects that row.
    h.Grid.ActiveRow = h.Grid.Rows.All(1)
    Assert.Equal(SystemColors.MenuHighlight, h.Grid.ActiveRow.Appearance.BackColor)
    Assert.Equal(Color.Empty, first.Appearance.BackColor)
    Assert.False(first.Selected)
  End Sub

  <Fact>
  Public Sub HostCallsActOnTheGrid()
    Dim h = Open()
    Dim raised As New List(Of String)
    AddHandler h.Ctl.Click, Sub() raised.Add("Click")
    AddHandler h.Ctl.DblClick, Sub() raised.Add("DblClick")
    ' The control raises its Click and DblClick events from OnClick and OnDoubleClick.
    Host.Fire(h.Ctl, "OnClick", EventArgs.Empty)
    Host.Fire(h.Ctl, "OnDoubleClick", EventArgs.Empty)
    Assert.Equal({"Click", "DblClick"}, raised)
    h.Ctl.SelectAll()
    Assert.Equal(4, h.Grid.Selected.Rows.Count)
    h.Grid.DisplayLayout.Bands(0).Columns(0).Hidden = False
    h.Grid.DisplayLayout.Bands(0).Columns(5).Header.Caption = "X"
    ' HideIDs hides column 0 again after it was shown.
    h.Ctl.HideIDs()
    Assert.True(h.Grid.DisplayLayout.Bands(0).Columns(0).Hidden)
    Dim path = IO.Path.Combine(Host.Files, "text.txt")
    Assert.True(h.Ctl.SaveTextToFile("abc", path))
    Assert.Equal("abc", IO.File.ReadAllText(path))
    ' The folder "none" does not exist, so the write fails and False is returned instead of an
    ' exception.
    Assert.False(h.Ctl.SaveTextToFile("abc", IO.Path.Combine(Host.Files, "none", "text.txt")))
    Using d As New Dialogs()
      ' Only the denied call shows the permission message. Setting BackgroundImage adds a message
      ' of its own.
      Assert.True(h.Ctl.Check_Security2("mnuActionsOPConfirm", True))
      Assert.False(h.Ctl.Check_Security2("mnuOther", True))
      h.Ctl.BackgroundImage = New Bitmap(1, 1)
      Assert.Equal({"You do not have permission to access this function!", "Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead."}, d.Seen)
    End Using
    ' After Terminate, the grid has no data source.
    h.Ctl.Terminate()
    Assert.Null(h.Grid.DataSource)
  End Sub

  <Fact>
  Public Sub RegistersAsActiveXControlAndRaisesLeave()
    Dim t = GetType(WinGridInterop.InteropUserControl)
    Dim key = "CLSID\{" & t.GUID.ToString().ToUpper() & "}\Control"
    ' Register and Unregister are non-public statics, so they are called through reflection. They
    ' add and remove the Control key under the type's CLSID, which is written as an upper-case
    ' GUID in braces.
    t.GetMethod("Register", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {t})
    Assert.NotNull(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
    t.GetMethod("Unregister", BindingFlags.Static Or BindingFlags.NonPublic).Invoke(Nothing, {t})
    Assert.Null(Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(key))
    Dim h = Open()
    Dim box As New TextBox
    h.Form.Controls.Add(box)
    box.Focus()
    Application.DoEvents()
    Dim raised As New List(Of String)
    AddHandler h.Ctl.Leave, Sub() raised.Add("Leave")
    AddHandler h.Ctl.Validated, Sub() raised.Add("Validated")
    ' While focus is on the text box, the view's lost-focus raises Leave and then Validated on the
    ' control.
    Host.Fire(h.View, "OnLostFocus", EventArgs.Empty)
    Assert.Equal({"Leave", "Validated"}, raised)
  End Sub

  <Fact>
  Public Sub SysServerRunsQueriesAndRaisesErrors()
    Dim sys As New WinGridInterop.clsSYSServer
    Assert.True(sys.OpenCon_SYS())
    ' The connection string equals Host.Db, the value Host's constructor stores under SYSDBPath.
    Assert.Equal(Host.Db, sys.Connect_String)
    Dim table As DataTable = Nothing
    Assert.True(sys.GetDataTable_SYS("SELECT FoodBankName FROM tblFoodBank", table))
    ' The filled table is named RClickItems even for this query.
    Assert.Equal("RClickItems", table.TableName)
    Assert.Equal("Sample Food Bank", table.Rows(0)(0))
    Assert.True(sys.PutRst("SELECT FoodBankID, FoodBankName FROM tblFoodBank", Nothing, 2, ""))
    ' A failing statement throws, and the message names the table.
    Dim ex = Assert.ThrowsAny(Of Exception)(Function() sys.Execute_SQL("UPDATE tblNoSuchTable SET x = 1"))
    Assert.Contains("tblNoSuchTable", ex.Message)
    sys.Terminate()
  End Sub

  <Fact>
  Public Sub RowLoopWalksChildrenHiddenRowsAndStopsOnCancel()
    Dim data As New DataSet
    Dim parent = data.Tables.Add("Parent")
    parent.Columns.Add("ID", GetType(Integer))
    Dim child = data.Tables.Add("Child")
    child.Columns.Add("ID", GetType(Integer))
    child.Columns.Add("ParentID", GetType(Integer))
    parent.Rows.Add(1) : parent.Rows.Add(2) : parent.Rows.Add(3)
    child.Rows.Add(11, 1) : child.Rows.Add(12, 1)
    ' The relation puts child rows 11 and 12 under parent 1. Parent 2, at index 1, is hidden
    ' below.
    data.Relations.Add(parent.Columns(0), child.Columns(1))
    Dim grid As New Infragistics.Win.UltraWinGrid.UltraGrid With {.DataSource = data}
    grid.Rows.All(1).Hidden = True
    Dim found As New List(Of String)
    ' No row has ID 0, so the first two walks never cancel.
    Dim cancelAt = 0
    Dim onRow As WinGridInterop.clsRowLoop.RowFoundEventHandler = Sub(row As Infragistics.Win.UltraWinGrid.UltraGridRow, ByRef eventData As Object, ByRef cancel As Boolean, from As String)
                                                       found.Add(CStr(row.Cells("ID").Value))
                                                       cancel = row.Cells("ID").Value = cancelAt
                                                     End Sub
    Dim onEnd As WinGridInterop.clsRowLoop.EndOfRowsEventHandler = Sub(row As Infragistics.Win.UltraWinGrid.UltraGridRow, ByRef eventData As Object) found.Add("end")
    ' RowFound and EndOfRows are shared events, so the handlers are removed in Finally so they
    ' cannot fire in later tests.
    AddHandler WinGridInterop.clsRowLoop.RowFound, onRow
    AddHandler WinGridInterop.clsRowLoop.EndOfRows, onEnd
    Try
      Dim loopRows As New WinGridInterop.clsRowLoop
      loopRows.LoopThroughRows(grid, Nothing, "test")
      ' By default the walk goes depth first, includes children and hidden rows, and then raises
      ' EndOfRows.
      Assert.Equal({"1", "11", "12", "2", "3", "end"}, found)
      found.Clear()
      loopRows.LoopThroughRows(grid, Nothing, "test", IncludeChildren:=False, IgnoreHidden:=True)
      Assert.Equal({"1", "3", "end"}, found)
      found.Clear()
      cancelAt = 11
      loopRows.LoopThroughRows(grid, Nothing, "test")
      ' Cancelling at row 11 stops the walk there, and EndOfRows is not raised.
      Assert.Equal({"1", "11"}, found)
    Finally
      RemoveHandler WinGridInterop.clsRowLoop.RowFound, onRow
      RemoveHandler WinGridInterop.clsRowLoop.EndOfRows, onEnd
    End Try
  End Sub
End Class
