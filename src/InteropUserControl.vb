' Wraps an UltraGrid in a user control that is exposed to COM as an ActiveX control. The host sets
' connection strings, grid settings and menu names through the pass properties, calls InitServers,
' and then calls InitializeDataGridView to load the query and bind it to the grid. Grid activity
' goes back to the host as COM events: a double click or Enter raises SendIGridID with the active
' row's key, context menu choices raise RClickMenu, RClickReport or ApplySpecialFee, and filter
' changes raise SendRecordCount. The context menu is rebuilt from database tables each time it
' opens. The grid layout is saved to, and reloaded from, a .ugd file named from the files path,
' the caption and the current SQL number. Terminate releases the data and servers that a load
' created.
Imports Infragistics.Win.UltraWinGrid

<ComClass(InteropUserControl.ClassId, InteropUserControl.InterfaceId, InteropUserControl.EventsId)> _
Partial Public Class InteropUserControl

#Region "COM GUIDs"
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "78d9c2d6-a729-4b2a-83f2-2c0d7b728980"
  Public Const InterfaceId As String = "f4e8b406-230a-453c-9aa0-2d4929b08732"
  Public Const EventsId As String = "9ff69c04-5053-4b33-9115-bd0f6181aadd"
#End Region

  ''' <summary>
  ''' Event signatures for COM clients. SendIDEventHandler carries the active row's value from the
  ''' strColumnID column, the grid name, the current SQL number and the band index of that row.
  ''' </summary>
  Public Delegate Sub SendIDEventHandler(ByVal intPassingID As Integer, ByVal strGridName As String, ByVal lngCurrentSQL As Integer, ByVal lngBandIndex As Integer)
  Public Delegate Sub RClickMenuHandler(ByVal strRClick As String, ByVal lngCurrentID As Integer)
  Public Delegate Sub RClickReportHandler(ByVal CompletefilterString As String, ByVal ReportName As String)
  Public Delegate Sub ApplySpecialFeeHandler(ByVal CompletefilterString As String)
  Public Delegate Sub SendRecordCountHandler(ByVal lngRecordCount As Integer)

  ''' <summary>
  ''' Each event is raised only from the grid and menu handlers below; none is raised while
  ''' properties are being set.
  ''' </summary>
  Public Event SendIGridID As SendIDEventHandler
  Public Event RClickMenu As RClickMenuHandler
  Public Event RClickReport As RClickReportHandler
  Public Event ApplySpecialFee As ApplySpecialFeeHandler
  Public Event SendRecordCount As SendRecordCountHandler

  ''' <summary>
  ''' Shadows the base Click so COM clients see a parameterless Click; the base Click handler below
  ''' raises it again.
  ''' </summary>
  Public Shadows Event Click()
  Public Event DblClick()

  ''' <summary>
  ''' Sits between pDataSet and the grid; InitializeDataGridView disposes it and creates a new one
  ''' on every load.
  ''' </summary>
  Private bindingSource1 As BindingSource
  Private pDataSet As DataSet
  Private strSQLQuery As String
  Private ADODB1 As ADODB.Recordset
  ''' <summary>
  ''' Created once with the grid name on the first successful load; it receives every key press and
  ''' the key-down codes that the KeyDown handler does not consume.
  ''' </summary>
  Private objRowSearch As clsExtendedMatching
  Private strSearch As String
  Private strSQL As String
  ''' <summary>
  ''' Key of the active data row at the moment of a right mouse-up, set in UltraGrid1_MouseUp.
  ''' </summary>
  Private lngCurrentID As Integer

  ''' <summary>
  ''' Current query number. It forms part of the layout file name and goes back to the host with
  ''' SendIGridID.
  ''' </summary>
  Private lngCurrentSQL As Integer
  Private lngBandIndex As Integer
  Private intPassingID As Integer
  Private gstrConnectSYS As String
  Private strConnectionStr As String
  Private gstrUserName As String
  Private strGridName As String
  Private strNameMenu As String
  Private strFilesPath As String
  Private strGridCaption As String
  ''' <summary>
  ''' Number of rows that pass the current filters, recounted after loads, filter changes and filter
  ''' clearing, and then sent with SendRecordCount.
  ''' </summary>
  Private intRecordCount As Integer
  ''' <summary>
  ''' Column whose value serves as the row key for events, reports and the Copy-free menu actions;
  ''' the membership-fee item overwrites it with AgencyID.
  ''' </summary>
  Private strColumnID As String
  Private strSpecialFormat As String

  Private Sub InteropUserControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
    RaiseEvent Click()
  End Sub

  Private Sub InteropUserControl_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
    RaiseEvent DblClick()
  End Sub

#Region "Properties"
  '------------------------------------------------------
  Public Property passCurrentSQL() As Integer
    Get
      Return lngCurrentSQL
    End Get
    Set(ByVal Value As Integer)
      lngCurrentSQL = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passBandIndex() As Integer
    Get
      Return lngBandIndex
    End Get
    Set(ByVal Value As Integer)
      lngBandIndex = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passSQLQuery() As String
    Get
      Return strSQLQuery
    End Get
    Set(ByVal Value As String)
      ' Stored only for the host to read back; InitializeDataGridView receives its query as a
      ' parameter that hides this field.
      strSQLQuery = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Shadows Property Visible() As Boolean
    Get
      ' Shadowed so that Visible appears on this class's COM interface while still reading and
      ' writing the base control.
      Return MyBase.Visible
    End Get
    Set(ByVal Value As Boolean)
      MyBase.Visible = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Shadows Property Enabled() As Boolean
    Get
      Return MyBase.Enabled
    End Get
    Set(ByVal Value As Boolean)
      MyBase.Enabled = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Overrides Property BackgroundImage() As Drawing.Image
    Get
      ' Always reports no image, whatever was assigned.
      Return Nothing
    End Get
    Set(ByVal value As Drawing.Image)
      ' Only a non-null value shows the notice; in both cases the base image ends up cleared.
      If value IsNot Nothing Then
        MsgBox("Setting the background image of an Interop UserControl is not supported, please use a PictureBox instead.", MsgBoxStyle.Information)
      End If

      MyBase.BackgroundImage = Nothing
    End Set
  End Property
  '------------------------------------------------------
  Public Property passID() As Integer
    Get
      Return intPassingID
    End Get
    Set(ByVal Value As Integer)
      intPassingID = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passConnectSYS() As String
    Get
      Return gstrConnectSYS
    End Get
    Set(ByVal Value As String)
      ' Given to gobjSYSServer as its connection string right after OpenCon_SYS in
      ' InitializeDataGridView.
      gstrConnectSYS = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passConnectionString() As String
    Get
      Return strConnectionStr
    End Get
    Set(ByVal Value As String)
      ' Used by the data server on each load and directly by the SqlConnection in GetData.
      strConnectionStr = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passUserName() As String
    Get
      Return gstrUserName
    End Get
    Set(ByVal Value As String)
      ' Passed with the menu name to procGetPermission in Check_Security2.
      gstrUserName = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passGridName() As String
    Get
      Return strGridName
    End Get
    Set(ByVal Value As String)
      ' Names the dataset request, the row matcher, the Ctrl+F prompt title and the exported
      ' worksheet; the value Replenish also turns on the ExtraColumn pass during loading.
      strGridName = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passNameMenu() As String
    Get
      Return strNameMenu
    End Get
    Set(ByVal Value As String)
      ' Selects the right-click menu group. When it begins with mnuQuery, the rest must convert
      ' with CLng, because cms_Opening reads it as a UserQueryID.
      strNameMenu = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passFilesPath() As String
    Get
      Return strFilesPath
    End Get
    Set(ByVal Value As String)
      ' Folder for the .ugd layout files and for Build.xls. For example, files path P, caption
      ' Orders and SQL number 3 give the layout file P\Orders3.ugd.
      strFilesPath = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passGridCaption() As String
    Get
      Return strGridCaption
    End Get
    Set(ByVal Value As String)
      strGridCaption = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passRecordCount() As Integer
    Get
      Return intRecordCount
    End Get
    Set(ByVal Value As Integer)
      ' A value set by the host stays only until the next load, filter change or filter clearing
      ' recounts it.
      intRecordCount = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passColumnID() As String
    Get
      Return strColumnID
    End Get
    Set(ByVal Value As String)
      strColumnID = Value
    End Set
  End Property
  '------------------------------------------------------
  Public Property passSpecialFormat() As String
    Get
      Return strSpecialFormat
    End Get
    Set(ByVal Value As String)
      strSpecialFormat = Value
    End Set
  End Property
#End Region

  Public Overrides Sub Refresh()
    MyBase.Refresh()
  End Sub

  Private Sub UserControl_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
    ' Focus loss is handed to ActiveXControlHelpers together with this control.
    ActiveXControlHelpers.HandleFocus(Me)
  End Sub

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()
    'Add any initialization after the InitializeComponent() call
    OnCreateControl()
  End Sub

  REM These next two subs allow for registering this control for use in COM containers.
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  <System.Runtime.InteropServices.ComRegisterFunction()> _
  Private Shared Sub Register(ByVal t As Type)
    ' Register the control for use as an ActiveX control
    ComRegistration.RegisterControl(t)
  End Sub

  ''' <summary>
  ''' The ComUnregisterFunction attribute makes COM unregistration call this method. EditorBrowsable
  ''' Never keeps it out of IntelliSense.
  ''' </summary>
  <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
  <System.Runtime.InteropServices.ComUnregisterFunction()> _
  Private Shared Sub Unregister(ByVal t As Type)
    ' Unregister the control
    ComRegistration.UnregisterControl(t)
  End Sub

  ''' <summary>
  ''' The LinkDemand requires direct callers of this override to hold unmanaged-code permission.
  ''' </summary>
  <System.Security.Permissions.SecurityPermission( _
      System.Security.Permissions.SecurityAction.LinkDemand, _
      Flags:=System.Security.Permissions.SecurityPermissionFlag.UnmanagedCode)> _
  Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)

    ' These are the standard Win32 message numbers for set-focus, parent-notify, left and right
    ' button down, and destroy.
    Const WM_SETFOCUS As Integer = 7
    Const WM_PARENTNOTIFY As Integer = 528
    Const WM_LBUTTONDOWN As Integer = 513
    Const WM_RBUTTONDOWN As Integer = 516
    Const WM_DESTROY As Integer = 2

    ' Focus that arrives at the window raises Enter directly, so Enter handlers run when the host
    ' gives focus to the control.
    If m.Msg = WM_SETFOCUS Then
      Me.OnEnter(New EventArgs)
    ElseIf m.Msg = WM_PARENTNOTIFY AndAlso _
        (m.WParam.ToInt32() = WM_LBUTTONDOWN OrElse _
        m.WParam.ToInt32() = WM_RBUTTONDOWN) Then
      ' A mouse click on a child reaches this window as WM_PARENTNOTIFY, with the button message
      ' in WParam. Enter is raised only when focus is not already inside, so clicks within the
      ' control do not repeat it.
      If Not Me.ContainsFocus Then Me.OnEnter(New EventArgs)
    ElseIf m.Msg = WM_DESTROY AndAlso _
        Not Me.IsDisposed AndAlso Not Me.Disposing Then
      ' When the window is destroyed, the control disposes itself, unless disposal is already in
      ' progress.
      Dispose()
    End If

    ' Every message, including those handled above, still reaches the base handler.
    MyBase.WndProc(m)
  End Sub

  Private Sub InteropUserControl_ControlAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.ControlEventArgs) Handles Me.ControlAdded
    ' Every child control that is added gets ValidationHandler wired through the helper, so
    ' leaving any child can raise this control's Leave and validation events.
    ActiveXControlHelpers.WireUpHandlers(e.Control, AddressOf ValidationHandler)
  End Sub

  Friend Sub ValidationHandler(ByVal sender As Object, ByVal e As EventArgs)
    'SI1: When the app is being closed by the container's FormClosing event
    ' The Container tries to close this control. But in this case setting
    ' e.cancel = true in any child control won't stop the form from closing.
    If Me.ContainsFocus Then Exit Sub
    ' This point is reached only when focus has left the control and all its children, so Leave
    ' fires once for the whole control.
    Me.OnLeave(e)

    'SI2: perform validation    
    If Me.CausesValidation Then
      Dim ev As New System.ComponentModel.CancelEventArgs()
      ' If a Validating handler cancels, focus returns to the last active child. Validated fires
      ' when validation was not cancelled, or when it was cancelled but no child is active.
      Me.OnValidating(ev)
      If ev.Cancel AndAlso Me.ActiveControl IsNot Nothing Then
        'SI1b: Can't set cancel = true in the child control 
        ' so we need to force the focus back here.
        Me.ActiveControl.Focus()
      Else
        Me.OnValidated(e)
      End If
    End If
  End Sub

  Dim myDataSet As DataSet
  Dim rstSearch As ADODB.Recordset

  Const OBJNAME = "TALNORELDataServer"

  Dim conMain As ADODB.Connection, conData As ADODB.Connection
  Dim rstData As ADODB.Recordset

  Dim DataTable As DataTable
  ''' <summary>
  ''' The first row of tblFoodBank is kept in gfbRow; cms_Opening reads its CreditApplyPrompt column
  ''' for every menu row.
  ''' </summary>
  Dim gFoodBankDataTable As DataTable
  Dim gfbRow As DataRow

  Dim gstrSQL As String
  Dim gstrServerType As String
  Dim gstrConnectData As String
  Dim gstrConnectClient As String
  Dim gstrConnectRPT As String
  Dim gstrReportPath As String
  Dim gstrEXEPath As String
  Dim gstrCurrentMMR As String
  Dim gstrProvider As String

  ''' <summary>
  ''' Created by InitServers and used for the grid, menu and report queries; Terminate releases it.
  ''' </summary>
  Private gobjDataServer As clsDataServer
  Private gobjSYSServer As clsSYSServer
  ''' <summary>
  ''' The tooltip shows msg for the hovered cell when the timer fires. InitializeLayout sets the
  ''' interval and the Tick handler.
  ''' </summary>
  Private tooltip As System.Windows.Forms.ToolTip
  Private timer As New System.Windows.Forms.Timer
  Private msg As String
  ''' <summary>
  ''' Working row shared by the Replenish pass in InitializeDataGridView and the Ctrl+F search in
  ''' KeyDown.
  ''' </summary>
  Private rowSelected As Infragistics.Win.UltraWinGrid.UltraGridRow
  Private rowSelected1 As Infragistics.Win.UltraWinGrid.UltraGridRow
  Dim SQLConnection() As ADODB.Connection
  ''' <summary>
  ''' Last filter built for a report or fee; cmdAction_Click empties it.
  ''' </summary>
  Dim CompletefilterString As String
  Dim ReportName As String
  Dim CompletesortString As String

  Public Sub HideIDs()
    ' hide the ID columns
    For Each uBand As UltraGridBand In Me.UltraGrid1.DisplayLayout.Bands
      For Each uColumn As UltraGridColumn In uBand.Columns
        Dim str As String = uColumn.Header.Caption
        'ID Columns hide
        If (UCase(Strings.Right(str, 2)) = "ID") And (UCase(str) <> "PALLET ID") Then
          uColumn.Hidden = True
        End If
      Next
    Next
  End Sub

  Public Function GetCellValue(ByVal strCellName As String)

    ' Reads from the active row, so a row must be active and strCellName must name a column in
    ' that row's band. No return type is declared, so the value comes back as Object.
    Return Me.UltraGrid1.ActiveRow.Cells(strCellName).Value

  End Function


  Public Sub Refresh_Grid()
    Me.UltraGrid1.Refresh()
  End Sub

  Public Sub SelectAll()
    Me.UltraGrid1.Focus()
    ' Selects the same set of rows as Ctrl+A in UltraGrid1_KeyDown, but focuses the grid first.
    Me.UltraGrid1.Selected.Rows.AddRange(CType(Me.UltraGrid1.Rows.All, Infragistics.Win.UltraWinGrid.UltraGridRow()))
  End Sub

  Public Sub InitServers()
    ' Each server is created only when missing, so repeated calls keep the existing objects.
    ' InitializeDataGridView uses both without checking.
    If gobjSYSServer Is Nothing Then gobjSYSServer = New clsSYSServer
    If gobjDataServer Is Nothing Then gobjDataServer = New clsDataServer

  End Sub

  ''' <summary>
  ''' Loads strSQLQuery into a new dataset and binds it to the grid through a fresh binding source.
  ''' It then reports the filtered row count and, for the Replenish grid, sets ExtraColumn from
  ''' Selected. InitServers must have run first.
  ''' </summary>
  Public Sub InitializeDataGridView(ByVal strSQLQuery As String)

    ' Until the handler switch before the record count, any failing step is skipped and the next
    ' step runs.
    On Error Resume Next

    ' The system server opens first and receives its connection string from gstrConnectSYS only
    ' afterwards.
    gobjSYSServer.OpenCon_SYS()
    gobjSYSServer.Connect_String = gstrConnectSYS

    'put in the strConnectionStr we got from the Form passConnectionString variable
    gobjDataServer.passConnectionStr = strConnectionStr


    ' Loading and binding happen only when OpenCon_Data returns True; otherwise only the final
    ' refresh and focus run.
    If (gobjDataServer.OpenCon_Data()) Then

      Me.UltraGrid1.Refresh()

      strSQL = "SELECT * FROM tblFoodBank"
      gFoodBankDataTable = gobjDataServer.GetDataTable(strSQL)
      ' gfbRow requires tblFoodBank to contain at least one row.
      gfbRow = gFoodBankDataTable.Rows(0)

      If pDataSet Is Nothing Then pDataSet = New DataSet
      ' The dataset for the query comes from the data server, together with the grid name, and
      ' replaces any earlier dataset.
      pDataSet = gobjDataServer.GetDataADODB(strSQLQuery, strGridName)

      ' The old binding source is discarded and a new one is bound, so the grid does not keep
      ' bindings to the previous dataset.
      bindingSource1.Dispose()
      bindingSource1 = Nothing

      If bindingSource1 Is Nothing Then
        bindingSource1 = New BindingSource
      End If


      bindingSource1.DataSource = pDataSet

      ' Pending window messages are processed before the grid is unbound and bound again.
      Application.DoEvents()

      ' Clearing DataSource before the assignment makes the grid bind from scratch, even when the
      ' binding source shape is unchanged.
      Me.UltraGrid1.DataSource = Nothing

      Me.UltraGrid1.DataSource = bindingSource1

      ' Created only once, so a later change of strGridName does not reach the existing matcher.
      If objRowSearch Is Nothing Then
        objRowSearch = New clsExtendedMatching(strGridName)
      End If

      'Send the RecordCount to the form
      On Error GoTo Proc_Error
      ' From here on, errors jump to Proc_Error and show a message box, so failures in counting or
      ' in the Replenish pass are reported instead of skipped.
      intRecordCount = UltraGrid1.Rows.FilteredInRowCount
      RaiseEvent SendRecordCount(intRecordCount)


      ' The pass walks the top-level siblings from the first row and sets ExtraColumn to True
      ' where Selected holds Y and to False elsewhere. For example, rows with Y, N, Y end as True,
      ' False, True.
      If strGridName = "Replenish" Then
        Me.UltraGrid1.Refresh()
        rowSelected = Me.UltraGrid1.GetRow(ChildRow.First)

        Do
          ' Each row is reset to False first, so only the current Y rows end up True.
          rowSelected.Cells("ExtraColumn").Value = False

          If rowSelected.Cells("Selected").Value = "Y" Then
            rowSelected.Cells("ExtraColumn").Value = True
          End If

          If Not rowSelected.HasNextSibling Then
            Exit Do
          End If

          rowSelected = rowSelected.GetSibling(Infragistics.Win.UltraWinGrid.SiblingRow.Next, False)
        Loop
      End If
    End If

    ' Runs even when the data connection did not open, and leaves focus in the grid.
    Me.UltraGrid1.Refresh()
    Me.UltraGrid1.Focus()

    Exit Sub

Proc_Error:
    ' Shows the error, then switches back to skipping errors; the method ends straight after.
    MsgBox(Err.Number & " ' " & Err.Description)
    On Error Resume Next

  End Sub

  ''' <summary>
  ''' Alternative load. After an earlier load, it terminates and disposes the servers, dataset,
  ''' binding source and row matcher, then creates all of them again. It does not raise
  ''' SendRecordCount.
  ''' </summary>
  Public Sub InitializeDataGridViewBak(ByVal strSQLQuery As String)

    On Error Resume Next

    ' Teardown runs only when a dataset exists, which means a load has happened before.
    If Not IsNothing(pDataSet) Then
      gobjSYSServer.Terminate()
      pDataSet.Dispose()
      bindingSource1.Dispose()
      objRowSearch.Terminate()
      gobjDataServer.Terminate()
    End If


    gobjSYSServer = New clsSYSServer
    gobjSYSServer.OpenCon_SYS()
    gobjSYSServer.Connect_String = gstrConnectSYS

    gobjDataServer = New clsDataServer
    gobjDataServer.passConnectionStr = strConnectionStr


    If (gobjDataServer.OpenCon_Data()) Then

      Me.UltraGrid1.Refresh()

      strSQL = "SELECT * FROM tblFoodBank"
      gFoodBankDataTable = gobjDataServer.GetDataTable(strSQL)
      gfbRow = gFoodBankDataTable.Rows(0)

      pDataSet = New DataSet

      pDataSet = gobjDataServer.GetDataADODB(strSQLQuery, strGridName)

      bindingSource1 = New BindingSource
      bindingSource1.DataSource = pDataSet
      ' ResetBindings with True tells bound controls that the schema may have changed as well as
      ' the data.
      bindingSource1.ResetBindings(True)

      Application.DoEvents()

      Me.UltraGrid1.DataSource = Nothing
      Me.UltraGrid1.DataSource = bindingSource1
      objRowSearch = New clsExtendedMatching(strGridName)
      ' The count is stored, but unlike InitializeDataGridView it is not sent to the host.
      intRecordCount = UltraGrid1.Rows.FilteredInRowCount

      If strGridName = "Replenish" Then
        Me.UltraGrid1.Refresh()
        rowSelected = Me.UltraGrid1.GetRow(ChildRow.First)

        Do
          rowSelected.Cells("ExtraColumn").Value = False

          If rowSelected.Cells("Selected").Value = "Y" Then
            rowSelected.Cells("ExtraColumn").Value = True
          End If
          If rowSelected.HasNextSibling = False Then
            Exit Do
          End If

          rowSelected = rowSelected.GetSibling(Infragistics.Win.UltraWinGrid.SiblingRow.Next, False)
        Loop
      End If
    End If
    Me.UltraGrid1.Refresh()
    Me.UltraGrid1.Focus()

  End Sub

  'Save text to a text file
  Public Function SaveTextToFile(ByVal strData As String, ByVal FullPath As String, Optional ByRef ErrInfo As String = "") As Boolean
    ' Returns True only when creating, writing and closing the file all succeed. On any exception,
    ' ErrInfo receives the message and False is returned.
    Dim bAns As Boolean = False
    Dim objWriter As System.IO.StreamWriter
    Try
      objWriter = New System.IO.StreamWriter(FullPath)
      objWriter.Write(strData)
      objWriter.Close()
      bAns = True
    Catch Ex As Exception
      ErrInfo = Ex.Message
    End Try
    Return bAns
  End Function

  ''' <summary>
  ''' Builds a two-table dataset of top-level agencies, where ParentAgencyID is 0, and child
  ''' agencies. The tables are related from AgencyID to ParentAgencyID, so a grid can show the
  ''' children under their parent.
  ''' </summary>
  Private Function GetData() As DataSet
    Dim strSQL1 As String = "SELECT * FROM tblAgency WHERE ParentAgencyID = 0"
    Dim strSQL2 As String = "SELECT * FROM tblAgency WHERE ParentAgencyID <> 0"


    ' Connects with strConnectionStr directly through SqlClient instead of going through the data
    ' server.
    Dim dataConnection As New System.Data.SqlClient.SqlConnection(strConnectionStr)
    dataConnection.Open()

    Dim dataAdapter As New System.Data.SqlClient.SqlDataAdapter()
    Dim dataCommand As New System.Data.SqlClient.SqlCommand(strSQL1, dataConnection)

    dataAdapter.SelectCommand = dataCommand

    Dim agenciesDataSet As New DataSet()

    dataAdapter.Fill(agenciesDataSet, "Parent")

    dataAdapter = New System.Data.SqlClient.SqlDataAdapter()
    dataCommand = New System.Data.SqlClient.SqlCommand(strSQL2, dataConnection)

    dataAdapter.SelectCommand = dataCommand
    dataAdapter.Fill(agenciesDataSet, "Child")

    ' By default the relation also adds constraints, so Add throws if a child row's ParentAgencyID
    ' has no matching parent AgencyID.
    agenciesDataSet.Relations.Add("Agencies", agenciesDataSet.Tables("Parent").Columns("AgencyID"), agenciesDataSet.Tables("Child").Columns("ParentAgencyID"))

    Return agenciesDataSet
  End Function

  REM Runs before the context menu shows
  Public Sub cms_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)

    ' Rebuilds the menu on every opening. The fixed Copy, Excel and separator items come first,
    ' then the items of the group named by strNameMenu in Priority order, then query items when
    ' strNameMenu begins with mnuQuery. Each item's Tag holds the action that
    ' ContextMenuStrip1_ItemClicked dispatches on.
    On Error GoTo Proc_Error

    Dim ctrl As Control = ContextMenuStrip1.SourceControl
    Dim CurrentItem As ToolStripDropDownItem
    Dim i As Integer

    CurrentItem = CType(ContextMenuStrip1.OwnerItem, ToolStripDropDownItem)
    ' Clearing first keeps the fixed items at indexes 0 to 2, which the Tag assignments below rely
    ' on.
    ContextMenuStrip1.Items.Clear()


    If Not ctrl Is Nothing Then
    Else
      If Not CurrentItem Is Nothing Then

      End If
    End If

    REM add copy to clipboard option
    ContextMenuStrip1.Items.Add("Copy")
    ContextMenuStrip1.Items(0).Tag = "Copy"

    REM add copy to Excel option
    ContextMenuStrip1.Items.Add("Copy Grid Data to Excel")
    ContextMenuStrip1.Items(1).Tag = "GridDataToExcel"

    REM adding a separator
    ContextMenuStrip1.Items.Add("-")
    ContextMenuStrip1.Items(2).Tag = "-SPACER-"

    REM Add SecondLevelEntries
    Dim strSQL As String
    Dim strText As String

    Dim Rsdet As DataTable

    ' Single quotes in the group name are doubled, so a name containing an apostrophe stays one
    ' SQL string literal.
    strSQL = "SELECT tblRClickMenuGroup.RClickMenuGroupName, tblRClickMenuDet.Priority, tblRClickMenuDet.RClickMenuText, tblRClickMenuGroup.RClickMenuGroupID, " & _
             " tblRClickMenuDet.RClickMenuTag " & _
             "FROM tblRClickMenuDet INNER JOIN  " & _
             "tblRClickMenuGroup ON tblRClickMenuDet.RClickMenuGroupID = tblRClickMenuGroup.RClickMenuGroupID  " & _
             "WHERE (tblRClickMenuGroup.RClickMenuGroupName = '" & Replace(strNameMenu, "'", "''") & "')  ORDER BY tblRClickMenuDet.Priority "

    Rsdet = gobjDataServer.GetDataTable(strSQL)

    Dim drMenuDet As DataRow

    strText = ""
    Dim strTAG As String = ""
    ' i is the index of the next item to be added, starting after the three fixed items, so each
    ' new item can be configured by index.
    i = ContextMenuStrip1.Items.Count
    For Each drMenuDet In Rsdet.Rows
      strText = drMenuDet("RClickMenuText")
      strTAG = drMenuDet("RClickMenuTag")
      ContextMenuStrip1.Items.Add(strText)
      ContextMenuStrip1.Items(i).Tag = strTAG


      ' The order-confirm item stays visible but is disabled unless Check_Security2 finds a
      ' permission row for mnuActionsOPConfirm. False suppresses the denial message.
      If strTAG = "Order1Confirm" And Not Check_Security2("mnuActionsOPConfirm", False) Then
        ContextMenuStrip1.Items(i).Enabled = False
      End If

      ' Apply Credits is shown and enabled only when the food bank's CreditApplyPrompt is not "0";
      ' otherwise it is hidden. Because And evaluates both sides, gfbRow is read for every menu
      ' row and must already be loaded.
      If strTAG = "Order1ApplyCredits" And gfbRow("CreditApplyPrompt") <> "0" Then
        ContextMenuStrip1.Items(i).Enabled = True
        ContextMenuStrip1.Items(i).Visible = True

      ElseIf strTAG = "Order1ApplyCredits" Then
        ContextMenuStrip1.Items(i).Visible = False

      End If

      i = i + 1
    Next

    If strNameMenu.Contains("mnuQuery") Then
      ' Contains guarantees at least eight characters, and this test requires the prefix at the
      ' start. The remainder must be numeric: mnuQuery12 queries UserQueryID 12.
      If strNameMenu.Substring(0, 8) = "mnuQuery" Then
        ContextMenuStrip1.Items.Add(" &Edit Columns")
        ' The Edit Columns tag is the full menu name, so ItemClicked sends it through RClickMenu
        ' with an ID of 0.
        ContextMenuStrip1.Items(i).Tag = strNameMenu
        strSQL = "SELECT tblUserQuery.UserQueryID, tblQueryTemplate.QueryTemplateID, tblQueryTemplate.QueryDisplayName " & _
                  "FROM tblUserQuery INNER JOIN tblQueryTemplate ON" & _
                  " tblUserQuery.QueryTemplateID = tblQueryTemplate.QueryTemplateID " & _
                  "WHERE     tblUserQuery.UserQueryID = " & CLng(strNameMenu.Substring(8))
        i = i + 1
        Dim RsQuery As DataTable
        RsQuery = gobjDataServer.GetDataTable(strSQL)
        For Each drmenuquery As Object In RsQuery.Rows
          ' The membership-fee item is added only when the query's template display name is
          ' exactly Agency Membership Fee; its tag routes to ApplySpecialFee in ItemClicked.
          If drmenuquery("QueryDisplayName") = "Agency Membership Fee" Then
            ContextMenuStrip1.Items.Add(" Apply &Membership Fee")
            ContextMenuStrip1.Items(i).Tag = "mnuQueryAgencyMembershipFee"
          End If
        Next
      End If
    End If

    ' The opening goes ahead with the rebuilt items.
    e.Cancel = False

    Exit Sub

Proc_Error:

    ' One specific error code gets a shorter message, and any other error shows its number and
    ' description. Items added before the error remain in the menu.
    If Err.Number = -2147217865 Then
      MsgBox("Right click Menu not loaded!", MsgBoxStyle.Exclamation)
    Else
      MsgBox(Err.Number & " ' " & Err.Description)
    End If
  End Sub

  Private Sub UltraGrid1_AfterColPosChanged(ByVal sender As System.Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterColPosChangedEventArgs) Handles UltraGrid1.AfterColPosChanged
    On Error Resume Next
    ' Every column move saves the whole layout to the file that InitializeLayout loads, so column
    ' order persists per caption and SQL number. A failed save is ignored.
    Me.UltraGrid1.DisplayLayout.Save(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd")

  End Sub
  ''' <summary>
  ''' Columns that still have at least one filter condition get a MenuHighlight header, because the
  ''' inner loop runs only when conditions exist. The layout is then saved and the new filtered-in
  ''' count is sent to the host.
  ''' </summary>
  Private Sub UltraGrid1_AfterRowFilterChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.AfterRowFilterChangedEventArgs) Handles UltraGrid1.AfterRowFilterChanged
    On Error Resume Next

    With Me.UltraGrid1
      REM ' indentify the filter row
      Debug.Print(.Rows.FilterRow.ToString())

      REM ' look all forClumnsFilter options at the band level
      For Each band As Infragistics.Win.UltraWinGrid.UltraGridBand In Me.UltraGrid1.DisplayLayout.Bands
        For Each colfilter As Infragistics.Win.UltraWinGrid.ColumnFilter In band.ColumnFilters
          For Each filtercondition As Infragistics.Win.UltraWinGrid.FilterCondition In colfilter.FilterConditions
            colfilter.Column.Header.Appearance.BackColor = System.Drawing.SystemColors.MenuHighlight

          Next
        Next
      Next
    End With

    '##########################################################################
    'save the ugd file 
    Me.UltraGrid1.DisplayLayout.Save(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd")

    intRecordCount = UltraGrid1.Rows.FilteredInRowCount
    RaiseEvent SendRecordCount(intRecordCount)

    '##########################################################################
  End Sub

  ''' <summary>
  ''' A sort change saves the layout in the same way, so sort order is restored on the next
  ''' InitializeLayout.
  ''' </summary>
  Private Sub UltraGrid1_AfterSortChange(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BandEventArgs) Handles UltraGrid1.AfterSortChange
    On Error Resume Next

    '##########################################################################
    'save the ugd file 
    Me.UltraGrid1.DisplayLayout.Save(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd")
    '##########################################################################

  End Sub

  ''' <summary>
  ''' Before another row becomes active, the outgoing row loses the yellow or highlight colours set
  ''' by search or activation and is deselected. With no active row, the errors are skipped.
  ''' </summary>
  Private Sub UltraGrid1_BeforeRowDeactivate(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles UltraGrid1.BeforeRowDeactivate
    On Error Resume Next

    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.ForeColor = System.Drawing.Color.Black


    Me.UltraGrid1.ActiveRow.Appearance.BackColor = Drawing.Color.Empty
    Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = Drawing.Color.Empty
    Me.UltraGrid1.ActiveRow.Appearance.ForeColor = System.Drawing.Color.Black
    Me.UltraGrid1.ActiveRow.Selected = False

  End Sub


  ''' <summary>
  ''' Group-by rows do nothing. For data rows, the key from strColumnID, the grid name, the SQL
  ''' number and the band index go to the host. KeyDown also calls this with Nothing arguments,
  ''' which are not read here.
  ''' </summary>
  Private Sub UltraGrid1_DoubleClickRow(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.DoubleClickRowEventArgs) Handles UltraGrid1.DoubleClickRow

    Try

      Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.BackColor = System.Drawing.Color.Empty
      Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.ForeColor = System.Drawing.Color.Empty

      Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = System.Drawing.SystemColors.MenuHighlight
      Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = Drawing.Color.Empty


      If Me.UltraGrid1.ActiveRow.IsGroupByRow = True Then

      Else
        ' The key cell must convert to Integer. An ArgumentException while reading the row shows
        ' the no-form message below, and other exceptions are not caught here.
        intPassingID = CType(Me.UltraGrid1.ActiveRow.Cells(strColumnID).Value, Integer)

        lngBandIndex = Me.UltraGrid1.ActiveRow.Band.Index

        RaiseEvent SendIGridID(intPassingID, strGridName, lngCurrentSQL, lngBandIndex)
        Me.UltraGrid1.Focus()

      End If

    Catch eArg As ArgumentException

      MsgBox("This row does not activate any forms!", MsgBoxStyle.Exclamation)

    End Try
  End Sub


  ''' <summary>
  ''' Runs when the grid lays out its bound data. It rewires the menu, restores any saved layout,
  ''' applies fixed behaviour, hides ID columns, sets formats, activates the first row and prepares
  ''' hover tooltips.
  ''' </summary>
  Private Sub UltraGrid1_InitializeLayout(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.InitializeLayoutEventArgs) Handles UltraGrid1.InitializeLayout
    ' Removing the handler before adding it keeps exactly one cms_Opening subscription, however
    ' often the layout is initialised.
    RemoveHandler Me.ContextMenuStrip1.Opening, AddressOf Me.cms_Opening
    AddHandler Me.ContextMenuStrip1.Opening, New System.ComponentModel.CancelEventHandler(AddressOf Me.cms_Opening)

    ' The saved layout loads first, so the settings below, HideIDs and SetFormat are applied on
    ' top of it every time.
    If System.IO.File.Exists(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd") = True Then
      Me.UltraGrid1.DisplayLayout.Load(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd")
    End If

    ' Scroll Regions - max columns and rows that can be visible
    Me.UltraGrid1.DisplayLayout.MaxColScrollRegions = 5
    Me.UltraGrid1.DisplayLayout.MaxRowScrollRegions = 10

    With e.Layout.Override
      .AllowDelete = Infragistics.Win.DefaultableBoolean.False
      .GroupByColumnHeaderAppearance.FontData.SizeInPoints = 7
      .RowAppearance.FontData.SizeInPoints = 10
      .HeaderAppearance.FontData.SizeInPoints = 10
      .TipStyleCell = Infragistics.Win.UltraWinGrid.TipStyle.Hide
      Me.UltraGrid1.UpdateMode = Infragistics.Win.UltraWinGrid.UpdateMode.OnCellChangeOrLostFocus
      .ExpansionIndicator = Infragistics.Win.UltraWinGrid.ShowExpansionIndicator.CheckOnExpand

      .AllowRowFiltering = Infragistics.Win.DefaultableBoolean.True
      .RowFilterMode = Infragistics.Win.UltraWinGrid.RowFilterMode.AllRowsInBand
      .FilterComparisonType = Infragistics.Win.UltraWinGrid.FilterComparisonType.Default
      .FilterOperandStyle = Infragistics.Win.UltraWinGrid.FilterOperandStyle.DropDownList
      ' With AllowDelete and AllowUpdate off, users cannot edit or delete rows through the grid.
      .AllowUpdate = Infragistics.Win.DefaultableBoolean.False

      .AllowColSizing = AllowColSizing.Free

      ' A click on any cell selects the whole row, and a single header click sorts by that column
      ' alone.
      .CellClickAction = CellClickAction.RowSelect
      'REM Only one click to sort
      .HeaderClickAction = HeaderClickAction.SortSingle

      .AllowColSizing = Infragistics.Win.UltraWinGrid.AllowColSizing.Free
      .RowSelectors = Infragistics.Win.DefaultableBoolean.True
      .RowAppearance.TextTrimming = Infragistics.Win.TextTrimming.CharacterWithLineLimit


    End With

    HideIDs()

    SetFormat()

    ' The first row becomes active and selected, if the grid has any rows.
    Me.UltraGrid1.ActiveRow = Me.UltraGrid1.GetRow(ChildRow.First)
    If Me.UltraGrid1.ActiveRow IsNot Nothing Then Me.UltraGrid1.ActiveRow.Selected = True


    ' The button is placed from the control's size. For example, a control 600 wide and a button
    ' 80 wide give Left 510. Resize repeats the same placement.
    cmdAction.Top = Me.Top - 17
    cmdAction.Left = Me.Width - cmdAction.Width - 10


    '**************************************************************************************


    If tooltip IsNot Nothing Then tooltip.Dispose()
    ' A new tooltip is made for each layout, and the previous one is disposed first.
    tooltip = New System.Windows.Forms.ToolTip()


    ' The grid's own cell tips stay hidden, so only this tooltip shows cell text.
    Me.UltraGrid1.DisplayLayout.Override.TipStyleCell = TipStyle.Hide


    ' A cell must be hovered for 400 ms before OnTimerTick shows its text.
    timer.Interval = 400
    '####################################################################################
    RemoveHandler timer.Tick, AddressOf OnTimerTick
    AddHandler timer.Tick, AddressOf OnTimerTick
    '####################################################################################
    msg = String.Empty
    '********************************************************************************
  End Sub


  Private Sub SetFormat()
    On Error Resume Next
    For Each band As Infragistics.Win.UltraWinGrid.UltraGridBand In Me.UltraGrid1.DisplayLayout.Bands
      For Each column As Infragistics.Win.UltraWinGrid.UltraGridColumn In band.Columns
        Dim str As String = column.Header.Caption
        If InStr(UCase(str), "NAME") Or _
        InStr(UCase(str), "COMMENTS") Or _
        InStr(UCase(str), "COMMENT") Then
          column.CellMultiLine = Infragistics.Win.DefaultableBoolean.Default
        Else
          column.CellMultiLine = Infragistics.Win.DefaultableBoolean.Default
        End If
        ' Decimal columns use the current culture's currency format.
        If column.DataType.ToString = "System.Decimal" Then column.Format = "c"
        If InStr(UCase(str), "DATE") And (column.DataType.ToString = "System.DateTime") Then
          ' The four exact captions below are checked after this rule. A DateTime column captioned
          ' EnteredDate therefore ends with date plus 12-hour time, although it also contains
          ' DATE.
          column.Format = "MM/dd/yyyy"
        End If
        If (str = "Deliver/Pick Up Date" Or str = "EnteredDate" Or str = "ChangeDate" Or str = "AuditDate") Then
          column.Format = "MM/dd/yyyy hh:mm:ss tt"
        End If
      Next
    Next

  End Sub


  ''' <summary>
  ''' Dispatches on the clicked item's Tag. PrintReports tags build a report filter from the
  ''' filtered rows, the fee tag builds an agency filter, and Copy and Excel are handled here. Every
  ''' other tag is passed on to the host through RClickMenu.
  ''' </summary>
  Private Sub ContextMenuStrip1_ItemClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked

    Dim strReportFilter As String = ""
    ' This array is replaced by the filtered-in rows before it is read.
    Dim ArrselectedRows(200) As UltraGridRow
    Dim iSelectedRows As Integer
    Dim rsReportTable As DataTable
    Dim strReportCaption As String = ""
    Dim strSQL As String
    Dim lngReportID As Integer

    '############################################################################
    REM removing all activities if there is no selected row on the grid.
    If Me.UltraGrid1.ActiveRow Is Nothing Then

      ' With no active row, only ShowComplete still reaches the host, with an ID of 0.
      If e.ClickedItem.Tag = "ShowComplete" Then
        RaiseEvent RClickMenu(e.ClickedItem.Tag, 0)

      Else
        MsgBox("Grid is empty, Nothing to do")
      End If

      Exit Sub

    End If

    '############################################################################
    If Me.UltraGrid1.ActiveRow.IsGroupByRow Then
      MsgBox("Operation not allowed on groups!", MsgBoxStyle.Exclamation)
    Else
      'Save the selected rows cell value

      If Mid(e.ClickedItem.Tag, 1, 12) = "PrintReports" Then
        ' Report tags are PrintReports followed by a tblRClickMenuDet ID. That row supplies the
        ' report name and the table used in the filter. Grouped grids are refused.
        If Me.UltraGrid1.Rows.IsGroupByRows = False Then
          Dim drDetail As DataRow
          Dim strReportTable As String
          System.Windows.Forms.Cursor.Current = Cursors.Default

          REM remove the PrintReports prefix from the tag
          REM Ex.: PrintReportsXX
          lngReportID = Mid(e.ClickedItem.Tag, 13, Len(e.ClickedItem.Tag) - 12)

          ' Mid from position 13 strips the twelve-character prefix, so the tag PrintReports45
          ' gives 45. The ID must match a row, because Rows(0) is read without a check.
          strSQL = "SELECT RClickMenuDetID, ReportName, FromTable " _
                 & "FROM tblRClickMenuDet WHERE tblRClickMenuDet.RClickMenuDetID = " & lngReportID
          rsReportTable = gobjDataServer.GetDataTable(strSQL)
          drDetail = rsReportTable.Rows(0)
          strReportTable = drDetail("FromTable")
          ReportName = drDetail("ReportName")
          strReportFilter = " ("
          intRecordCount = Me.UltraGrid1.Rows.FilteredInRowCount
          ' These are all rows that pass the filters, not only the selected ones.
          ArrselectedRows = Me.UltraGrid1.Rows.GetFilteredInNonGroupByRows()
          If intRecordCount = 0 Then
            System.Windows.Forms.Cursor.Current = Cursors.Default
            MsgBox("No records selected cannot process reports!", MsgBoxStyle.Exclamation)
            Exit Sub
          End If
          ' At most 200 rows are allowed. For example, 230 filtered rows produce a request to
          ' unselect 30.
          If intRecordCount > 200 Then
            System.Windows.Forms.Cursor.Current = Cursors.Default
            MsgBox("Cannot process more than 200 records at a time!" & vbNewLine & vbNewLine & "Please unselect " & intRecordCount - 200 & " records", MsgBoxStyle.Exclamation)
            Exit Sub
          End If

          ' Each row adds a brace-wrapped field test joined by OR. For example, keys 7 and 9 on
          ' table tblOrder with column OrderID give ({tblOrder.OrderID} = 7 OR {tblOrder.OrderID}
          ' = 9).
          For iSelectedRows = 0 To intRecordCount - 1
            strReportFilter = strReportFilter & "{" & strReportTable & "." & strColumnID & "} = " & ArrselectedRows(iSelectedRows).Cells(strColumnID).Value & " OR "
          Next

          ' remove the last OR and close the filter
          strReportFilter = Mid(strReportFilter, 1, Len(strReportFilter) - 4)
          strReportFilter = strReportFilter & ") "
          CompletefilterString = strReportFilter
          System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
          ' The wait cursor is set before the host handles the report.
          RaiseEvent RClickReport(CompletefilterString, ReportName)
          Exit Sub
        Else
          MsgBox("Operation not allowed on groups, use filters!", MsgBoxStyle.Exclamation)
          Exit Sub
        End If
      End If

      ' strColumnID is overwritten with AgencyID and keeps that value for later double clicks,
      ' menu events and reports.
      If e.ClickedItem.Tag = "mnuQueryAgencyMembershipFee" Then
        If Me.UltraGrid1.Rows.IsGroupByRows = False Then
          strColumnID = "AgencyID"
          System.Windows.Forms.Cursor.Current = Cursors.Default
          strReportFilter = " ("
          intRecordCount = Me.UltraGrid1.Rows.FilteredInRowCount
          ArrselectedRows = Me.UltraGrid1.Rows.GetFilteredInNonGroupByRows()
          If intRecordCount = 0 Then
            System.Windows.Forms.Cursor.Current = Cursors.Default
            MsgBox("No Agencies selected cannot apply fees!", MsgBoxStyle.Exclamation)
            Exit Sub
          End If
          For iSelectedRows = 0 To intRecordCount - 1
            ' Agencies 3 and 5 give (tblAgency.AgencyID = 3 OR tblAgency.AgencyID = 5). There is
            ' no 200-row limit on this path.
            strReportFilter = strReportFilter & "tblAgency." & strColumnID & " = " & ArrselectedRows(iSelectedRows).Cells(strColumnID).Value & " OR "
          Next
          strReportFilter = Mid(strReportFilter, 1, Len(strReportFilter) - 4)
          strReportFilter = strReportFilter & ") "
          CompletefilterString = strReportFilter
          System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

          RaiseEvent ApplySpecialFee(CompletefilterString)
          Exit Sub
        Else
          MsgBox("Operation not allowed on groups, use filters!", MsgBoxStyle.Exclamation)
          Exit Sub
        End If
      End If

      Select Case e.ClickedItem.Tag
        ' Builds tab-separated text: first a header line of the visible captions from the first
        ' selected row's band, then one line per selected row. Every value, including the last in
        ' a line, is followed by a tab.
        Case "Copy"
          'Copy selected row data to clipboard
          On Error Resume Next
          System.Windows.Forms.Cursor.Current = Cursors.Default

          Dim strText As String = ""
          Dim uc1 As UltraGridColumn
          Dim uc2 As UltraGridColumn
          Dim uRow As UltraGridRow

          Clipboard.Clear()

          'Add Selected Columns
          For Each uc1 In Me.UltraGrid1.Selected.Rows(0).Band.Columns
            If Me.UltraGrid1.Selected.Rows(0).Band.Columns(uc1.Index).Hidden = False Then
              strText = strText & Me.UltraGrid1.Selected.Rows(0).Band.Columns(uc1.Index).Header.Caption & vbTab
            End If
          Next

          'Add Return char
          strText = strText & vbCrLf


          'Add Selected Rows
          For Each uRow In Me.UltraGrid1.Selected.Rows
            ' Every row is read against the first selected row's band columns by index, so the
            ' selected rows are expected to share one band.
            For Each uc2 In Me.UltraGrid1.Selected.Rows(0).Band.Columns
              If Me.UltraGrid1.Selected.Rows(0).Band.Columns(uc2.Index).Hidden = False Then
                ' Masked values are copied with their literals and padding, as they are displayed.
                strText = strText & uRow.Cells(uc2.Index).GetText(Infragistics.Win.UltraWinMaskedEdit.MaskMode.IncludeLiteralsWithPadding) & vbTab
              End If
            Next uc2
            'Add Return char            
            strText = strText & vbCrLf
          Next uRow
          Clipboard.SetText(strText)
          System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Case "GridDataToExcel"

          System.Windows.Forms.Cursor.Current = Cursors.Default

          ' The cursor is reset around the export and the start of Excel.
          Grid_Excel()

          System.Windows.Forms.Cursor.Current = Cursors.WaitCursor

        Case "-SPACER-"
          ' The separator item does nothing.
          Exit Sub

        Case Else


          ' Query tags carry no row key and are sent with 0. Every other tag is sent with the
          ' active row's strColumnID value, which must convert to Integer.
          If Mid(e.ClickedItem.Tag, 1, 8) = "mnuQuery" Then
            RaiseEvent RClickMenu(e.ClickedItem.Tag, 0)

          Else
            RaiseEvent RClickMenu(e.ClickedItem.Tag, CType(Me.UltraGrid1.ActiveRow.Cells(strColumnID).Value, Integer))

          End If
      End Select
    End If
  End Sub

  ''' <summary>
  ''' Ctrl+A selects all rows, Shift+F10 stores the active key, and Ctrl+F searches the visible cell
  ''' text. Other Ctrl or Alt combinations only focus the grid, Enter acts like a double click, and
  ''' any other key goes to objRowSearch.
  ''' </summary>
  Private Sub UltraGrid1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles UltraGrid1.KeyDown
    ' The last search term persists between calls, so pressing Ctrl+F again with the same text
    ' continues after the active row instead of starting from the top.
    Static strLastSearch As String

    On Error Resume Next


    If e.KeyCode = System.Windows.Forms.Keys.A And e.Control = True Then

      ' After selecting, Ctrl+A still reaches the Ctrl or Alt branch below, which focuses the grid
      ' and exits.
      Me.UltraGrid1.Selected.Rows.AddRange(CType(Me.UltraGrid1.Rows.All, Infragistics.Win.UltraWinGrid.UltraGridRow()))

    End If

    If e.KeyCode = Keys.F10 And e.Shift Then
      ' Only stores the key in intPassingID, which is readable through passID; no event is raised.
      intPassingID = CType(Me.UltraGrid1.ActiveRow.Cells(strColumnID).Value, Integer)
      Exit Sub
    End If

    REM Ctrl - F for repetitive searches
    If e.KeyCode = System.Windows.Forms.Keys.F And e.Control = True Then
      If e.Control = True Then
        ' The prompt starts with the previous term. Cancelling returns an empty string, which ends
        ' the search.
        strSearch = InputBox("Find What?", strGridName, strSearch)
      End If


      If strSearch = "" Then
        Exit Sub

      ElseIf strSearch <> strLastSearch Then
        ' A new term starts at the first row. The same term starts at the row after the active
        ' one, moving across bands.
        rowSelected = Me.UltraGrid1.GetRow(ChildRow.First)
      Else
        rowSelected = Me.UltraGrid1.ActiveRow
        If rowSelected.HasNextSibling(True) Then
          rowSelected = rowSelected.GetSibling(SiblingRow.Next, True)
        End If
      End If

      strLastSearch = strSearch

StartSearch:
      UltraGrid1.Focus()
      Cursor.Current = Cursors.WaitCursor
      Application.DoEvents()

      Do
        ' Read each cell of each row     
        For Each cell As Infragistics.Win.UltraWinGrid.UltraGridCell In rowSelected.Cells

          ' Only visible, non-null cells are compared, as lower-case text, so searching for box
          ' finds a cell holding Boxes.
          If cell.Column.Hidden = False Then
            If IsDBNull(cell.Value) = False Then
              Dim strCellValue As String = CType(cell.Value, String)

              REM case insensitive
              If InStr(1, LCase(strCellValue), LCase(strSearch)) Then

                ' These colours are set after activation, so they replace the highlight that
                ' AfterRowActivate applies. BeforeRowDeactivate clears them when the search moves
                ' on.
                Me.UltraGrid1.ActiveRow = rowSelected
                Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = Color.Yellow
                Me.UltraGrid1.ActiveRow.Appearance.BackColor = Color.Yellow
                Me.UltraGrid1.ActiveRow.Appearance.ForeColor = Color.Black


                Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.BackColor = Color.Yellow
                Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.ForeColor = Color.Black


                Cursor.Current = Cursors.Default
                GoTo ExitFind

              End If

            End If
          End If

        Next

        ' At the last row the user can wrap to the top, which restarts the loop through
        ' StartSearch; otherwise the search stops.
        If rowSelected.HasNextSibling(True) = False Then

          Cursor.Current = Cursors.Default
          ' entire grid was searched and a matching item was not found

          If (MsgBox("Do you want to start from the top? ", MsgBoxStyle.YesNo + MsgBoxStyle.Question)) = MsgBoxResult.Yes Then
            rowSelected = Me.UltraGrid1.GetRow(ChildRow.First)
            GoTo StartSearch
          Else
            Me.UltraGrid1.Focus()
            Exit Do
          End If

        End If
        rowSelected = rowSelected.GetSibling(SiblingRow.Next, True)

        ' Any error recorded during this row's pass, such as a failed conversion, ends the search
        ' and is cleared.
        If Err.Number <> 0 Then
          Err.Clear()
          Exit Do
        End If

      Loop
ExitFind:

      Cursor.Current = Cursors.Default

      ' The matching item was found and the correct row was selected
      ' in the grid  

    ElseIf e.Control = True Or e.Alt = True Then
      ' Other Ctrl or Alt combinations stop here, so they reach neither the Enter handling nor
      ' objRowSearch. After a Ctrl+F search, the key falls through to the checks below.
      Me.UltraGrid1.Focus()
      Exit Sub

    End If

    '********************************************************************************************
    'Enter is handled the same way as the double click on a row

    If e.KeyValue = System.Windows.Forms.Keys.Enter Then


      ' Enter reuses the double-click path, so both raise SendIGridID for the active row.
      UltraGrid1_DoubleClickRow(sender, Nothing)

    Else
      objRowSearch.ProcessKeycode(e.KeyCode)

    End If
    '========================================================================================================================

  End Sub

  Private Sub UltraGrid1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles UltraGrid1.KeyPress

    On Error Resume Next
    ' Characters go to the row matcher together with the grid and its name. An error, such as no
    ' matcher before the first load, is skipped.
    objRowSearch.ProcessKeypress(Me.UltraGrid1, e.KeyChar, strGridName)

  End Sub


  Private Sub UltraGrid1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles UltraGrid1.MouseUp
    Try
      'get the selected row
      If e.Button = Windows.Forms.MouseButtons.Right Then
        If Me.UltraGrid1.ActiveRow.IsGroupByRow Then

        Else
          ' Stores the key of the active data row; group-by rows are skipped. Any exception, such
          ' as no active row, is swallowed.
          lngCurrentID = CType(Me.UltraGrid1.ActiveRow.Cells(strColumnID).Value, Integer)
        End If

      End If
    Catch ex As Exception

    End Try

  End Sub

  ''' <summary>
  ''' The grid is unbound before the dataset is disposed, and each server is terminated before its
  ''' reference is dropped. Every object must exist, because nothing here checks for Nothing or
  ''' handles errors.
  ''' </summary>
  Public Sub Terminate()
    '############################################################################################################

    bindingSource1.Dispose()
    bindingSource1 = Nothing
    Me.UltraGrid1.DataSource = Nothing

    pDataSet.Dispose()
    pDataSet = Nothing

    objRowSearch.Terminate()
    gobjSYSServer.Terminate()
    gobjDataServer.Terminate()

    objRowSearch = Nothing
    gobjSYSServer = Nothing
    gobjDataServer = Nothing

    Finalize()
    '############################################################################################################

  End Sub

  'Send the Grid to an Excel spreadsheet
  Public Sub Grid_Excel()
    'Create "Build.xls" spreadsheet, if does not exists
    UltraGridExcelExporter1.Export(UltraGrid1, strFilesPath + "\Build.xls")
    ' The grid is exported to Build.xls under strFilesPath first. Excel is then started by late
    ' binding and opens the file visibly. Clearing objExcel drops only this reference, and Excel
    ' stays open.
    Dim objExcel As Object
    objExcel = CreateObject("Excel.Application")
    objExcel.Workbooks.open(strFilesPath + "\Build.xls")
    objExcel.Visible = True
    objExcel = Nothing

  End Sub

  REM This is to change the sheet name of the active sheet so the system don't break
  REM if you open multiple excels.
  Private Sub UltraGridExcelExporter1_BeginExport(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.ExcelExport.BeginExportEventArgs) Handles UltraGridExcelExporter1.BeginExport
    e.Workbook.Worksheets("Sheet1").Name = strGridName
  End Sub

  Public Function Check_Security2(ByVal strMenu As String, ByVal booDisplayMsg As Boolean) As Boolean

    On Error Resume Next

    ' Returns True when procGetPermission returns at least one row for the menu and user. When the
    ' call fails, rsPermission stays Nothing, so the result is False.
    Dim bOK As Boolean = False

    Dim rsPermission As DataTable
    ' Both names are bracketed with any ] doubled, so a name such as a]b is sent as [a]]b].
    gobjSYSServer.GetDataTable_SYS("EXEC procGetPermission [" & Replace(strMenu, "]", "]]") & "], [" & Replace(gstrUserName, "]", "]]") & "]", rsPermission)
    If rsPermission Is Nothing OrElse rsPermission.Rows.Count = 0 Then
      If booDisplayMsg Then MsgBox("You do not have permission to access this function!")
      Cursor.Current = Cursors.WaitCursor
      Return bOK
    End If
    bOK = True
    Return bOK

  End Function

  Private Sub OnTimerTick(ByVal sender As Object, ByVal e As EventArgs)
    ' Shows the text gathered for the hovered cell, then stops the timer, so each hover produces
    ' one tooltip.
    tooltip.SetToolTip(Me.UltraGrid1, msg)
    'This Tooltip should not refresh Until the mouse exits the cell or the grid.
    timer.[Stop]()

  End Sub

  Private Sub UltraGrid1_MouseEnterElement(ByVal sender As Object, ByVal e As Infragistics.Win.UIElementEventArgs) Handles UltraGrid1.MouseEnterElement
    ' Only cell elements count; headers and other grid parts leave the tooltip alone.
    If Not e.Element.GetType().Equals(GetType(Infragistics.Win.UltraWinGrid.CellUIElement)) Then Return

    Dim cell As UltraGridCell = CType(e.Element.GetContext(GetType(UltraGridCell)), UltraGridCell)

    If cell IsNot Nothing Then
      CreateToolTipMessage(cell)
      'This Tooltip should not refresh Until the mouse exits the cell or the grid.
      timer.[Stop]()
      timer.Start()
    End If
  End Sub


  Private Sub UltraGrid1_MouseLeaveElement(ByVal sender As Object, ByVal e As Infragistics.Win.UIElementEventArgs) Handles UltraGrid1.MouseLeaveElement
    If Not e.Element.GetType().Equals(GetType(Infragistics.Win.UltraWinGrid.CellUIElement)) Then Return
    ' Leaving a cell cancels a pending tooltip and clears the text being shown.
    timer.[Stop]()
    If tooltip IsNot Nothing Then tooltip.SetToolTip(Me.UltraGrid1, String.Empty)
  End Sub

  Private Sub CreateToolTipMessage(ByVal cell As UltraGridCell)
    On Error Resume Next
    ' msg becomes the cell's value as text, or stays empty for DBNull. A conversion that fails is
    ' skipped and leaves msg empty.
    msg = String.Empty

    If cell.Band.Index = 0 Then

      Dim uChildRow As UltraGridRow
      Dim counter As Integer = 0

      uChildRow = cell.Row.GetChild(ChildRow.First)

      While uChildRow IsNot Nothing
        counter += 1
        uChildRow = uChildRow.GetSibling(SiblingRow.Next)
      End While

      If (IsDBNull(cell.Value) = False) Then
        msg = CType(cell.Value, String)
      End If
    Else

      If (IsDBNull(cell.Value) = False) Then
        msg = CType(cell.Value, String)
      End If
    End If
  End Sub

  Private Sub UltraGrid1_AfterRowActivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraGrid1.AfterRowActivate
    On Error Resume Next
    ' Every newly active row is selected and painted with MenuHighlight and white text, both on
    ' the row and through the active-row override.
    Me.UltraGrid1.ActiveRow.Selected = True
    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.BackColor = System.Drawing.SystemColors.MenuHighlight


    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.ForeColor = System.Drawing.Color.White


    Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = System.Drawing.SystemColors.MenuHighlight

    Me.UltraGrid1.ActiveRow.Appearance.ForeColor = System.Drawing.Color.White
    Me.UltraGrid1.ActiveRow.Appearance.BackColor = System.Drawing.SystemColors.MenuHighlight

    ' Records the band of the activated row; the double-click path reads the band again itself.
    lngBandIndex = Me.UltraGrid1.ActiveRow.Band.Index

  End Sub


  Private Sub cmdAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAction.Click
    ' Clears every filter condition in every band, resets the header colours, sends the new count,
    ' empties the stored filter and saves the layout, so the cleared state persists.
    On Error Resume Next

    Cursor.Current = Cursors.WaitCursor

    REM CLEAR ALL THE FILTERS ========================
    With Me.UltraGrid1
      REM ' indentify the filter row
      Debug.Print(.Rows.FilterRow.ToString())

      REM ' look all forClumnsFilter options at the band level
      For Each band As Infragistics.Win.UltraWinGrid.UltraGridBand In Me.UltraGrid1.DisplayLayout.Bands
        For Each colfilter As Infragistics.Win.UltraWinGrid.ColumnFilter In band.ColumnFilters
          colfilter.ClearFilterConditions()
          colfilter.Column.Header.Appearance.BackColor = Drawing.Color.Empty

        Next
      Next
    End With

    intRecordCount = UltraGrid1.Rows.FilteredInRowCount
    RaiseEvent SendRecordCount(intRecordCount)

    CompletefilterString = ""

    Cursor.Current = Cursors.Default

    '##########################################################################
    'save the ugd file 
    Me.UltraGrid1.DisplayLayout.Save(strFilesPath & "\" & strGridCaption & lngCurrentSQL & ".ugd")

  End Sub

  Private Sub InteropUserControl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    On Error Resume Next
    ' Places the button the same way as InitializeLayout whenever the control is resized.
    cmdAction.Top = Me.Top - 17
    cmdAction.Left = Me.Width - cmdAction.Width - 10

  End Sub

  Private Sub UltraGrid1_BeforeRowFilterChanged(ByVal sender As Object, ByVal e As Infragistics.Win.UltraWinGrid.BeforeRowFilterChangedEventArgs) Handles UltraGrid1.BeforeRowFilterChanged
    REM ' When Clear all filters is clicked, the filter rows is automatically cleared, 
    REM ' Then here the RowFilter change resets the header colors.

    On Error Resume Next

    ' Runs before each filter change and removes the highlight from headers that currently have
    ' conditions. AfterRowFilterChanged then paints only the columns still filtered, so a cleared
    ' column ends uncoloured.
    With Me.UltraGrid1
      REM ' indentify the filter row
      Debug.Print(.Rows.FilterRow.ToString())


      For Each band As Infragistics.Win.UltraWinGrid.UltraGridBand In Me.UltraGrid1.DisplayLayout.Bands
        For Each colfilter As Infragistics.Win.UltraWinGrid.ColumnFilter In band.ColumnFilters
          For Each filtercondition As Infragistics.Win.UltraWinGrid.FilterCondition In colfilter.FilterConditions
            colfilter.Column.Header.Appearance.BackColor = Drawing.Color.Empty

          Next
        Next
      Next
    End With

  End Sub

  Private Sub UltraGrid1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UltraGrid1.Click
    ' With no active row, for example after a click on an empty grid, the handler shows the error
    ' number and description.
    On Error GoTo Proc_Error
    Me.UltraGrid1.ActiveRow.Selected = True

    ' change color on gridclick
    Me.UltraGrid1.ActiveRow.Appearance.ForeColor = Drawing.Color.Empty
    ' A grid click keeps the MenuHighlight background but resets the text colour to the default,
    ' unlike the white text set on activation.
    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.BackColor = System.Drawing.SystemColors.MenuHighlight
    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance.ForeColor = System.Drawing.Color.Empty


    Me.UltraGrid1.ActiveRow.RowSelectorAppearance.BackColor = System.Drawing.SystemColors.MenuHighlight

    Exit Sub
Proc_Error:
    MsgBox(Err.Number & " ' " & Err.Description)

  End Sub
End Class
