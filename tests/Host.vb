' Test helpers: a host form holding the control as a host program sets it up, user actions on the
' grid's drawing surface, and answers to the modal dialogs the control opens.
Public Class Host
  Public Const Db As String = "Server=127.0.0.1;Database=wingrid_test;User ID=wingrid;Password=wingrid"
  Public ReadOnly Form As New Form With {.Width = 800, .Height = 600}
  Public ReadOnly Ctl As New WinGridInterop.InteropUserControl With {.Dock = DockStyle.Fill}
  Public ReadOnly Events As New List(Of String)
  Public ReadOnly Counts As New List(Of Integer)
  Public Shared ReadOnly Files As String = IO.Path.Combine(IO.Path.GetTempPath(), "wingrid-tests")

  Public Sub New(Optional ByVal gridName As String = "Agencies", Optional ByVal menu As String = "mnuAgency",
                 Optional ByVal user As String = "manager", Optional ByVal sql As String = "SELECT AgencyID, AgencyName, Balance, JoinDate, Selected, ExtraColumn FROM tblAgency ORDER BY AgencyID",
                 Optional ByVal bak As Boolean = False)
    IO.Directory.CreateDirectory(Files)
    SaveSetting("TALNORELDataServer", "Settings", "SYSDBPath", Db)
    With Ctl
      .passConnectionString = Db
      .passConnectSYS = Db
      .passUserName = user
      .passGridName = gridName
      .passGridCaption = gridName
      .passNameMenu = menu
      .passFilesPath = Files
      .passCurrentSQL = 1
      .passColumnID = "AgencyID"
    End With
    AddHandler Ctl.SendIGridID, Sub(id, grid, cur, band) Events.Add($"SendIGridID {id} {grid} {cur} {band}")
    AddHandler Ctl.RClickMenu, Sub(tag, id) Events.Add($"RClickMenu {tag} {id}")
    AddHandler Ctl.RClickReport, Sub(filter, report) Events.Add($"RClickReport {filter}|{report}")
    AddHandler Ctl.ApplySpecialFee, Sub(filter) Events.Add($"ApplySpecialFee {filter}")
    AddHandler Ctl.SendRecordCount, Sub(n) Counts.Add(n)
    Form.Controls.Add(Ctl)
    Form.Show()
    Ctl.InitServers()
    If bak Then Ctl.InitializeDataGridViewBak(sql) Else Ctl.InitializeDataGridView(sql)
    Application.DoEvents()
  End Sub

  Public ReadOnly Property Grid As Infragistics.Win.UltraWinGrid.UltraGrid
    Get
      Return Ctl.Controls.OfType(Of Infragistics.Win.UltraWinGrid.UltraGrid).First()
    End Get
  End Property

  Public ReadOnly Property View As DataGridView
    Get
      Return Grid.Controls.OfType(Of DataGridView).First()
    End Get
  End Property

  Public ReadOnly Property Menu As ContextMenuStrip
    Get
      Return Grid.ContextMenuStrip
    End Get
  End Property

  ' Calls a protected On... method, as the window system does for a user's action.
  Public Shared Sub Fire(ByVal target As Object, ByVal method As String, ParamArray args As Object())
    target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
      First(Function(m) m.Name = method AndAlso m.GetParameters().Length = args.Length AndAlso
        m.GetParameters().Zip(args, Function(p, a) p.ParameterType.IsInstanceOfType(a)).All(Function(ok) ok)).Invoke(target, args)
  End Sub

  Public Sub Key(ByVal keys As Keys, Optional ByVal ch As Char = Nothing)
    Fire(View, "OnKeyDown", New KeyEventArgs(keys))
    If ch <> Nothing Then Fire(View, "OnKeyPress", New KeyPressEventArgs(ch))
  End Sub

  ' Opens the right-click menu and clicks the item whose tag is given.
  Public Function Items() As List(Of ToolStripItem)
    Fire(Menu, "OnOpening", New ComponentModel.CancelEventArgs())
    Return Menu.Items.Cast(Of ToolStripItem).ToList()
  End Function

  Public Sub ClickItem(ByVal tag As String)
    Dim item = Items().First(Function(i) CStr(i.Tag) = tag)
    Fire(Menu, "OnItemClicked", New ToolStripItemClickedEventArgs(item))
  End Sub

  Public Sub HeaderClick(ByVal column As String, Optional ByVal button As MouseButtons = MouseButtons.Left)
    Press(View.GetCellDisplayRectangle(View.Columns(column).Index, -1, False), Keys.None, button)
  End Sub

  Public Sub Click(ByVal row As Integer, Optional ByVal held As Keys = Keys.None, Optional ByVal button As MouseButtons = MouseButtons.Left)
    Press(View.GetCellDisplayRectangle(1, row, False), held, button)
  End Sub

  ' Presses and releases a mouse button in the middle of a place on the view, through the window messages the
  ' window system sends, holding ControlKey or ShiftKey where given; Mono reads them from its X11 keyboard state.
  Private Sub Press(ByVal place As Rectangle, ByVal held As Keys, ByVal button As MouseButtons)
    Dim keyboard = Type.GetType("System.Windows.Forms.XplatUIX11, System.Windows.Forms").GetFields(BindingFlags.Static Or BindingFlags.NonPublic).First(Function(f) f.FieldType.Name = "X11Keyboard").GetValue(Nothing)
    Dim state = DirectCast(keyboard.GetType().GetField("key_state_table", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(keyboard), Byte())
    Dim send = Type.GetType("System.Windows.Forms.XplatUI, System.Windows.Forms").GetMethod("SendMessage", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, {GetType(Message).MakeByRefType()}, Nothing)
    Dim down = If(button = MouseButtons.Right, &H204, &H201) ' WM_RBUTTONDOWN (MK_RBUTTON 2) or WM_LBUTTONDOWN (MK_LBUTTON 1); up is the next
    Dim at = New IntPtr((place.Y + place.Height \ 2) << 16 Or (place.X + place.Width \ 2))
    state(held) = &H80
    Try
      send.Invoke(Nothing, {Message.Create(View.Handle, down, New IntPtr(If(down = &H204, 2, 1)), at)})
      send.Invoke(Nothing, {Message.Create(View.Handle, down + 1, IntPtr.Zero, at)})
    Finally
      state(held) = 0
    End Try
  End Sub

  Public Function RowNames() As List(Of String)
    Return Grid.Rows.GetFilteredInNonGroupByRows().Select(Function(r) CStr(r.Cells("AgencyName").Value)).ToList()
  End Function

  Public Sub Close()
    Form.Close()
    Form.Dispose()
  End Sub
End Class

' Answers the next modal dialogs: each answer is a DialogResult for a message box, or text typed into
' an input box before OK; the dialogs' texts are kept in Seen.
Public Class Dialogs
  Implements IDisposable
  Public ReadOnly Seen As New List(Of String)
  Private ReadOnly m_Answers As Queue(Of Object)
  Private WithEvents m_Timer As New Timer With {.Interval = 50}

  Public Sub New(ParamArray answers As Object())
    m_Answers = New Queue(Of Object)(answers)
    m_Timer.Start()
  End Sub

  Private Sub Tick() Handles m_Timer.Tick
    For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToList()
      Dim text = f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
      Seen.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
      Dim answer = If(m_Answers.Count > 0, m_Answers.Dequeue(), DialogResult.OK)
      If TypeOf answer Is String Then
        f.Controls.OfType(Of TextBox).First().Text = answer
        answer = DialogResult.OK
      End If
      f.DialogResult = CType(answer, DialogResult)
    Next
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    m_Timer.Dispose()
  End Sub
End Class
