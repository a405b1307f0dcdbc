' Stand-in for the Infragistics WinForms grid (UltraGrid), which is not to be had here: only the members
' that WinGridInterop calls, built on a WinForms DataGridView that does the drawing.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.IO

Namespace Infragistics.Win
  Public Enum DefaultableBoolean
    [Default]
    [True]
    [False]
  End Enum
  Public Enum UIElementBorderStyle
    [Default]
    Solid
    Dotted
  End Enum
  Public Enum GradientStyle
    [Default]
    Vertical
    Horizontal
  End Enum
  Public Enum GradientAlignment
    [Default]
    Element
  End Enum
  Public Enum TextTrimming
    [Default]
    EllipsisCharacter
    CharacterWithLineLimit
  End Enum
  Public Enum HeaderStyle
    [Default]
    WindowsXPCommand
  End Enum

  Public Class FontData
    Public Property SizeInPoints As Single
  End Class

  Public Class Appearance
    ' Grids draw again when a colour changes.
    Friend Shared Event Changed()
    Private m_BackColor As Color
    Public Property BackColor As Color
      Get
        Return m_BackColor
      End Get
      Set(ByVal value As Color)
        m_BackColor = value
        ' Only BackColor raises Changed, and the event is shared, so setting any Appearance's
        ' BackColor invalidates every grid, while ForeColor and the rest redraw nothing. Row
        ' colours are copied into the view only by ShowRows, so a row's new colour appears once
        ' the rows are shown again, whereas UltraGrid redraws on any appearance change.
        RaiseEvent Changed()
      End Set
    End Property
    Public Property BackColor2 As Color
    Public Property BorderColor As Color
    Public Property ForeColor As Color
    Public Property BackGradientStyle As GradientStyle
    Public Property BackGradientAlignment As GradientAlignment
    Public Property TextTrimming As TextTrimming
    Public Property TextHAlignAsString As String
    Public ReadOnly Property FontData As New FontData
  End Class

  Public Class UIElement
    Private ReadOnly m_Context As Object
    Public Sub New(ByVal context As Object)
      m_Context = context
    End Sub
    Public Function GetContext(ByVal type As Type) As Object
      ' The context is returned only when it is itself of the asked type, so a cell element asked
      ' for an UltraGridRow gives Nothing here; UltraGrid's GetContext also searches the element's
      ' parents and can find the row.
      If m_Context IsNot Nothing AndAlso type.IsInstanceOfType(m_Context) Then Return m_Context
      Return Nothing
    End Function
  End Class

  Public Class UIElementEventArgs
    Inherits EventArgs
    Public ReadOnly Property Element As UIElement
    Public Sub New(ByVal element As UIElement)
      Me.Element = element
    End Sub
  End Class
End Namespace

Namespace Infragistics.Win.UltraWinMaskedEdit
  Public Enum MaskMode
    Raw
    IncludeLiteralsWithPadding
  End Enum
End Namespace

Namespace Infragistics.Win.UltraWinGrid
  Public Enum CellClickAction
    [Default]
    EditAndSelectText
    RowSelect
  End Enum
  Public Enum HeaderClickAction
    [Default]
    SortSingle
  End Enum
  Public Enum ScrollBounds
    [Default]
    ScrollToFill
  End Enum
  Public Enum ScrollStyle
    [Default]
    Immediate
  End Enum
  Public Enum ViewStyleBand
    [Default]
    OutlookGroupBy
  End Enum
  Public Enum UpdateMode
    [Default]
    OnCellChangeOrLostFocus
  End Enum
  ''' <summary>
  ''' Only First is defined here, so GetRow and GetChild never look at their argument; UltraGrid's
  ''' ChildRow also has Last.
  ''' </summary>
  Public Enum ChildRow
    First
  End Enum
  Public Enum SiblingRow
    First
    [Next]
  End Enum
  Public Enum TipStyle
    [Default]
    Hide
  End Enum
  Public Enum ShowExpansionIndicator
    [Default]
    CheckOnExpand
  End Enum
  Public Enum RowFilterMode
    [Default]
    AllRowsInBand
  End Enum
  Public Enum FilterComparisonType
    [Default]
  End Enum
  Public Enum FilterOperandStyle
    [Default]
    DropDownList
  End Enum
  Public Enum AllowColSizing
    [Default]
    Free
  End Enum

  Public Class GroupByBox
    Public Property Appearance As New Appearance
    Public Property BandLabelAppearance As New Appearance
    Public Property PromptAppearance As New Appearance
    Public Property BorderStyle As UIElementBorderStyle
  End Class

  ''' <summary>
  ''' Of these settings only ActiveRowAppearance is read here, for the active row's selection
  ''' colours. The rest are kept but change nothing in what the grid draws or how clicking, editing,
  ''' filtering and sizing work, whereas UltraGrid applies each of them.
  ''' </summary>
  Public Class UltraGridOverride
    Public Property ActiveCellAppearance As New Appearance
    Public Property ActiveRowAppearance As New Appearance
    Public Property CardAreaAppearance As New Appearance
    Public Property CellAppearance As New Appearance
    Public Property FilterCellAppearance As New Appearance
    Public Property FilterCellAppearanceActive As New Appearance
    Public Property FilterClearButtonAppearance As New Appearance
    Public Property FilterOperatorAppearance As New Appearance
    Public Property FilterRowAppearance As New Appearance
    Public Property FilterRowAppearanceActive As New Appearance
    Public Property FilterRowPromptAppearance As New Appearance
    Public Property FilterRowSelectorAppearance As New Appearance
    Public Property GroupByRowAppearance As New Appearance
    Public Property GroupByColumnHeaderAppearance As New Appearance
    Public Property HeaderAppearance As New Appearance
    Public Property RowAppearance As New Appearance
    Public Property TemplateAddRowAppearance As New Appearance
    Public Property BorderStyleCell As UIElementBorderStyle
    Public Property BorderStyleRow As UIElementBorderStyle
    Public Property CellClickAction As CellClickAction
    Public Property CellPadding As Integer
    Public Property HeaderClickAction As HeaderClickAction
    Public Property HeaderStyle As HeaderStyle
    Public Property RowSelectors As DefaultableBoolean
    Public Property WrapHeaderText As DefaultableBoolean
    Public Property AllowDelete As DefaultableBoolean
    Public Property AllowUpdate As DefaultableBoolean
    Public Property AllowRowFiltering As DefaultableBoolean
    Public Property TipStyleCell As TipStyle
    Public Property ExpansionIndicator As ShowExpansionIndicator
    Public Property RowFilterMode As RowFilterMode
    Public Property FilterComparisonType As FilterComparisonType
    Public Property FilterOperandStyle As FilterOperandStyle
    Public Property AllowColSizing As AllowColSizing
  End Class

  Public Class UltraGridLayout
    Public ReadOnly Property Grid As UltraGrid
    Public ReadOnly Property Bands As New List(Of UltraGridBand)
    ''' <summary>
    ''' Appearance, GroupByBox, BorderStyle, CaptionVisible, the scroll settings and ViewStyleBand
    ''' are stored but unused here; UltraGrid honours them, and OutlookGroupBy there shows a box
    ''' into which headers are dragged to group rows.
    ''' </summary>
    Public Property Appearance As New Appearance
    Public Property Override As New UltraGridOverride
    Public Property GroupByBox As New GroupByBox
    Public Property BorderStyle As UIElementBorderStyle
    Public Property CaptionVisible As DefaultableBoolean
    Public Property MaxColScrollRegions As Integer
    Public Property MaxRowScrollRegions As Integer
    Public Property ScrollBounds As ScrollBounds
    Public Property ScrollStyle As ScrollStyle
    Public Property ViewStyleBand As ViewStyleBand

    Public Sub New(ByVal grid As UltraGrid)
      Me.Grid = grid
    End Sub

    ' One line a column: band index, key, position, hidden, sort (A, D or -), filter values joined by a tab.
    Public Sub Save(ByVal path As String)
      ' Each column's position, hidden flag, sort direction and filter values are written as one
      ' text line, such as 0|Name|2|False|A|Smith. UltraGrid's Save instead writes the whole
      ' layout, appearances and overrides included, in its own binary form.
      Dim lines As New List(Of String)
      For Each band In Bands
        For Each col In band.Columns
          Dim sort = If(band.SortedColumns.Contains(col), If(col.SortDescending, "D", "A"), "-")
          Dim values = band.ColumnFilters(col.Key).FilterConditions.Select(Function(c) CStr(c.CompareValue))
          lines.Add(String.Join("|", band.Index, col.Key, col.Position, col.Hidden, sort, String.Join(vbTab, values)))
        Next
      Next
      File.WriteAllLines(path, lines)
    End Sub

    Public Sub Load(ByVal path As String)
      For Each line In File.ReadAllLines(path)
        Dim parts = line.Split("|"c)
        If parts.Length < 6 OrElse CInt(parts(0)) >= Bands.Count Then Continue For
        Dim band = Bands(CInt(parts(0)))
        Dim col = band.Columns.FirstOrDefault(Function(c) c.Key = parts(1))
        If col Is Nothing Then Continue For
        col.Position = CInt(parts(2))
        col.Hidden = CBool(parts(3))
        If parts(4) <> "-" Then
          col.SortDescending = parts(4) = "D"
          band.SortedColumns.Add(col)
        End If
        Dim filter = band.ColumnFilters(col.Key)
        filter.FilterConditions.Clear()
        If parts(5) <> "" Then
          For Each value In parts(5).Split(CChar(vbTab))
            filter.FilterConditions.Add(New FilterCondition(col, value))
          Next
        End If
      Next
      Grid.ApplyView()
    End Sub
  End Class

  Public Class ColumnHeader
    Public Property Caption As String
    Public Property Appearance As New Appearance
  End Class

  Public Class UltraGridColumn
    Public ReadOnly Property Band As UltraGridBand
    Public ReadOnly Property Key As String
    Public ReadOnly Property DataType As Type
    Public ReadOnly Property Header As New ColumnHeader
    Public Property Index As Integer
    Public Property Position As Integer
    Public Property Format As String
    Public Property CellMultiLine As DefaultableBoolean
    Public Property MaskDisplayMode As UltraWinMaskedEdit.MaskMode
    Public Property SortDescending As Boolean
    Private m_Hidden As Boolean

    Public Sub New(ByVal band As UltraGridBand, ByVal column As DataColumn)
      Me.Band = band
      Key = column.ColumnName
      DataType = column.DataType
      Header.Caption = column.Caption
    End Sub

    Public Property Hidden As Boolean
      Get
        Return m_Hidden
      End Get
      Set(ByVal value As Boolean)
        m_Hidden = value
        Band.Layout.Grid.ApplyColumns()
      End Set
    End Property
  End Class

  Public Class FilterCondition
    Public ReadOnly Property Column As UltraGridColumn
    Public ReadOnly Property CompareValue As Object
    Public Sub New(ByVal column As UltraGridColumn, ByVal compareValue As Object)
      Me.Column = column
      Me.CompareValue = compareValue
    End Sub
    ' A row meets the condition when its cell shows the compared text.
    Public Function MeetsCriteria(ByVal row As UltraGridRow) As Boolean
      ' A condition here only tests that the cell's shown text equals the value; UltraGrid's
      ' filter conditions carry a comparison operator such as less than, contains or starts with.
      Return row.Cells(Column.Key).GetText(UltraWinMaskedEdit.MaskMode.Raw) = CStr(CompareValue)
    End Function
  End Class

  Public Class ColumnFilter
    Public ReadOnly Property Column As UltraGridColumn
    Public ReadOnly Property FilterConditions As New List(Of FilterCondition)
    Public Sub New(ByVal column As UltraGridColumn)
      Me.Column = column
    End Sub
    Public Sub ClearFilterConditions()
      FilterConditions.Clear()
      Column.Band.Layout.Grid.ApplyView()
    End Sub
  End Class

  Public Class ColumnFiltersCollection
    Inherits KeyedCollection(Of String, ColumnFilter)
    Protected Overrides Function GetKeyForItem(ByVal item As ColumnFilter) As String
      Return item.Column.Key
    End Function
  End Class

  Public Class UltraGridBand
    Public ReadOnly Property Layout As UltraGridLayout
    Public ReadOnly Property Index As Integer
    Public ReadOnly Property Table As DataTable
    Public ReadOnly Property Columns As New List(Of UltraGridColumn)
    Public ReadOnly Property SortedColumns As New List(Of UltraGridColumn)
    Public ReadOnly Property ColumnFilters As New ColumnFiltersCollection

    Public Sub New(ByVal layout As UltraGridLayout, ByVal table As DataTable)
      Me.Layout = layout
      Me.Table = table
      Index = layout.Bands.Count
      layout.Bands.Add(Me)
      For Each dc As DataColumn In table.Columns
        Dim col As New UltraGridColumn(Me, dc) With {.Index = Columns.Count, .Position = Columns.Count}
        Columns.Add(col)
        ColumnFilters.Add(New ColumnFilter(col))
      Next
    End Sub

    ' Rows of this band under one parent row (all the table's rows for band 0), sorted, with the filter's verdict.
    Friend Function MakeRows(ByVal dataRows As IEnumerable(Of DataRow)) As RowsCollection
      Dim rows As New RowsCollection
      For Each dr In dataRows
        rows.All_.Add(New UltraGridRow(Me, dr, rows))
      Next
      rows.Sort()
      Return rows
    End Function

    Friend Function PassesFilters(ByVal row As UltraGridRow) As Boolean
      Return ColumnFilters.All(Function(f) f.FilterConditions.All(Function(c) c.MeetsCriteria(row)))
    End Function
  End Class

  Public Class RowsCollection
    Friend ReadOnly All_ As New List(Of UltraGridRow)

    Public ReadOnly Property All As UltraGridRow()
      Get
        Return All_.ToArray()
      End Get
    End Property

    Friend ReadOnly Property Visible As List(Of UltraGridRow)
      Get
        Return All_.Where(Function(r) Not r.Hidden AndAlso r.Band.PassesFilters(r)).ToList()
      End Get
    End Property

    Public ReadOnly Property FilteredInRowCount As Integer
      Get
        Return All_.Where(Function(r) r.Band.PassesFilters(r)).Count()
      End Get
    End Property

    Public Function GetFilteredInNonGroupByRows() As UltraGridRow()
      Return All_.Where(Function(r) r.Band.PassesFilters(r)).ToArray()
    End Function

    ' The stand-in has no group-by rows and no filter row: filters are chosen from a header's menu.
    Public ReadOnly Property IsGroupByRows As Boolean
      Get
        Return False
      End Get
    End Property
    Public ReadOnly Property FilterRow As UltraGridRow
      Get
        Return Nothing
      End Get
    End Property

    Friend Sub Sort()
      If All_.Count = 0 Then Return
      Dim band = All_(0).Band
      If band.SortedColumns.Count = 0 Then Return
      Dim col = band.SortedColumns(0)
      ' Only the first sorted column is used here, so a second sort key never breaks ties, whereas
      ' UltraGrid sorts by every column in SortedColumns in turn. With CompareValues, DBNull comes
      ' first: for a = DBNull and b = 5, False.CompareTo(True) gives -1. Descending order reverses
      ' the whole list, so nulls then come last.
      Dim ordered = All_.OrderBy(Function(r) r.Cells(col.Key).Value, Comparer(Of Object).Create(AddressOf CompareValues)).ToList()
      If col.SortDescending Then ordered.Reverse()
      All_.Clear()
      All_.AddRange(ordered)
    End Sub

    Private Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
      If IsDBNull(a) OrElse IsDBNull(b) Then Return IsDBNull(b).CompareTo(IsDBNull(a))
      Return Comparer.Default.Compare(a, b)
    End Function
  End Class

  Public Class UltraGridCell
    Public ReadOnly Property Row As UltraGridRow
    Public ReadOnly Property Column As UltraGridColumn
    Public Sub New(ByVal row As UltraGridRow, ByVal column As UltraGridColumn)
      Me.Row = row
      Me.Column = column
    End Sub
    Public ReadOnly Property Band As UltraGridBand
      Get
        Return Column.Band
      End Get
    End Property
    Public Property Value As Object
      Get
        Return Row.DataRow(Column.Key)
      End Get
      Set(ByVal v As Object)
        Row.DataRow(Column.Key) = v
      End Set
    End Property
    ' The value as the grid shows it, under the column's Format.
    Public Function GetText(ByVal mode As UltraWinMaskedEdit.MaskMode) As String
      ' The mode is ignored here, and so is the column's MaskDisplayMode; in UltraGrid the mode
      ' decides whether a masked cell's text keeps its literals and padding.
      Dim v = Value
      If IsDBNull(v) OrElse v Is Nothing Then Return ""
      If Not String.IsNullOrEmpty(Column.Format) AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Column.Format, Nothing)
      Return CStr(v)
    End Function
  End Class

  Public Class CellsCollection
    Implements IEnumerable(Of UltraGridCell)
    Private ReadOnly m_Row As UltraGridRow
    Public Sub New(ByVal row As UltraGridRow)
      m_Row = row
    End Sub
    Default Public ReadOnly Property Item(ByVal key As Object) As UltraGridCell
      Get
        Dim cols = m_Row.Band.Columns
        If TypeOf key Is Integer Then Return New UltraGridCell(m_Row, cols(CInt(key)))
        Dim col = cols.FirstOrDefault(Function(c) String.Equals(c.Key, CStr(key), StringComparison.OrdinalIgnoreCase))
        If col Is Nothing Then Throw New ArgumentException("Key not found: " & CStr(key), "key")
        Return New UltraGridCell(m_Row, col)
      End Get
    End Property
    Public Function GetEnumerator() As IEnumerator(Of UltraGridCell) Implements IEnumerable(Of UltraGridCell).GetEnumerator
      Return m_Row.Band.Columns.Select(Function(c) New UltraGridCell(m_Row, c)).GetEnumerator()
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
  End Class

  Public Class UltraGridRow
    Public ReadOnly Property Band As UltraGridBand
    Public ReadOnly Property DataRow As DataRow
    Public ReadOnly Property Cells As CellsCollection
    Public ReadOnly Property Appearance As New Appearance
    Public ReadOnly Property RowSelectorAppearance As New Appearance
    Public Property Hidden As Boolean
    Public Property Expanded As Boolean
    Private ReadOnly m_Siblings As RowsCollection
    Private m_Children As RowsCollection

    Public Sub New(ByVal band As UltraGridBand, ByVal dataRow As DataRow, ByVal siblings As RowsCollection)
      Me.Band = band
      Me.DataRow = dataRow
      m_Siblings = siblings
      Cells = New CellsCollection(Me)
    End Sub

    Public ReadOnly Property IsGroupByRow As Boolean
      Get
        Return False
      End Get
    End Property

    Public Property Selected As Boolean
      Get
        Return Band.Layout.Grid.Selected.Rows.Contains(Me)
      End Get
      Set(ByVal value As Boolean)
        Dim rows = Band.Layout.Grid.Selected.Rows
        If value And Not rows.Contains(Me) Then rows.Add(Me)
        If Not value Then rows.Remove(Me)
      End Set
    End Property

    ' Rows of the first child band: the DataRow's children through the table's first relation.
    Friend ReadOnly Property Children As RowsCollection
      Get
        If m_Children Is Nothing Then
          Dim rel = If(Band.Table.ChildRelations.Count > 0, Band.Table.ChildRelations(0), Nothing)
          Dim childBand = If(rel Is Nothing, Nothing, Band.Layout.Bands.FirstOrDefault(Function(b) b.Table Is rel.ChildTable))
          m_Children = If(childBand Is Nothing, New RowsCollection, childBand.MakeRows(DataRow.GetChildRows(rel)))
        End If
        Return m_Children
      End Get
    End Property

    Public ReadOnly Property HasChild As Boolean
      Get
        Return Children.FilteredInRowCount > 0
      End Get
    End Property

    Public Function GetChild(ByVal which As ChildRow) As UltraGridRow
      Return Children.GetFilteredInNonGroupByRows().FirstOrDefault()
    End Function

    ' Siblings are the rows under the same parent that pass the filters, hidden ones included; the stand-in
    ' has one band a level, so spanning bands finds no more rows.
    Public Function HasNextSibling(Optional ByVal spanBands As Boolean = False) As Boolean
      Return GetSibling(SiblingRow.Next, spanBands) IsNot Nothing
    End Function

    Public Function GetSibling(ByVal which As SiblingRow, Optional ByVal spanBands As Boolean = False) As UltraGridRow
      Dim start = If(which = SiblingRow.First, 0, m_Siblings.All_.IndexOf(Me) + 1)
      Return m_Siblings.All_.Skip(start).FirstOrDefault(Function(r) r.Band.PassesFilters(r))
    End Function
  End Class

  ' Raises Changed whenever rows are added or removed, so that the grid shows them selected.
  Public Class SelectedRowsCollection
    Inherits ObjectModel.Collection(Of UltraGridRow)
    Friend Event Changed As MethodInvoker

    Public Sub AddRange(ByVal rows As UltraGridRow())
      For Each r In rows
        If Not Contains(r) Then Items.Add(r)
      Next
      RaiseEvent Changed()
    End Sub

    ' Holds exactly the given rows, with one Changed.
    Friend Sub SetRows(ByVal rows As UltraGridRow())
      Items.Clear()
      AddRange(rows)
    End Sub

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As UltraGridRow)
      MyBase.InsertItem(index, item)
      RaiseEvent Changed()
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
      MyBase.RemoveItem(index)
      RaiseEvent Changed()
    End Sub

    Protected Overrides Sub ClearItems()
      MyBase.ClearItems()
      RaiseEvent Changed()
    End Sub
  End Class

  Public Class Selected
    Public ReadOnly Property Rows As New SelectedRowsCollection
  End Class

  Public Class CellUIElement
    Inherits UIElement
    Public Sub New(ByVal cell As UltraGridCell)
      MyBase.New(cell)
    End Sub
  End Class

  Public Class InitializeLayoutEventArgs
    Inherits EventArgs
    Public ReadOnly Property Layout As UltraGridLayout
    Public Sub New(ByVal layout As UltraGridLayout)
      Me.Layout = layout
    End Sub
  End Class
  Public Class DoubleClickRowEventArgs
    Inherits EventArgs
    Public ReadOnly Property Row As UltraGridRow
    Public Sub New(ByVal row As UltraGridRow)
      Me.Row = row
    End Sub
  End Class
  Public Class BandEventArgs
    Inherits EventArgs
    Public ReadOnly Property Band As UltraGridBand
    Public Sub New(ByVal band As UltraGridBand)
      Me.Band = band
    End Sub
  End Class
  Public Class AfterColPosChangedEventArgs
    Inherits EventArgs
  End Class
  Public Class BeforeRowFilterChangedEventArgs
    Inherits CancelEventArgs
    Public ReadOnly Property NewColumnFilter As ColumnFilter
    Public Sub New(ByVal filter As ColumnFilter)
      NewColumnFilter = filter
    End Sub
  End Class
  Public Class AfterRowFilterChangedEventArgs
    Inherits EventArgs
    Public ReadOnly Property NewColumnFilter As ColumnFilter
    Public Sub New(ByVal filter As ColumnFilter)
      NewColumnFilter = filter
    End Sub
  End Class

  Public Class UltraGrid
    Inherits Control
    Implements ISupportInitialize

    Public ReadOnly Property DisplayLayout As UltraGridLayout
    Public ReadOnly Property Selected As New Selected
    Public Property UpdateMode As UpdateMode
    Private m_Rows As New RowsCollection
    Private m_DataSource As Object
    Private m_ActiveRow As UltraGridRow
    Private m_Showing As Boolean
    Private ReadOnly m_View As New GridView
    Private ReadOnly m_Filter As New ContextMenuStrip

    Public Event InitializeLayout As EventHandler(Of InitializeLayoutEventArgs)
    Public Event AfterRowActivate As EventHandler
    Public Event BeforeRowDeactivate As CancelEventHandler
    Public Event DoubleClickRow As EventHandler(Of DoubleClickRowEventArgs)
    Public Event MouseEnterElement As EventHandler(Of UIElementEventArgs)
    Public Event MouseLeaveElement As EventHandler(Of UIElementEventArgs)
    Public Event AfterColPosChanged As EventHandler(Of AfterColPosChangedEventArgs)
    Public Event AfterSortChange As EventHandler(Of BandEventArgs)
    Public Event BeforeRowFilterChanged As EventHandler(Of BeforeRowFilterChangedEventArgs)
    Public Event AfterRowFilterChanged As EventHandler(Of AfterRowFilterChangedEventArgs)

    Public Sub New()
      DisplayLayout = New UltraGridLayout(Me)
      With m_View
        .Dock = DockStyle.Fill
        ' Cells cannot be edited here, whatever AllowUpdate, CellClickAction and UpdateMode say,
        ' whereas UltraGrid lets the user edit cells unless AllowUpdate is False.
        .ReadOnly = True
        .AllowUserToAddRows = False
        .AllowUserToDeleteRows = False
        .AllowUserToOrderColumns = True
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect
        .EnableHeadersVisualStyles = False
      End With
      Controls.Add(m_View)
      AddHandler m_View.CurrentCellChanged, AddressOf View_CurrentCellChanged
      AddHandler m_View.CellMouseDown, AddressOf View_CurrentCellChanged
      AddHandler m_View.SelectionChanged, AddressOf View_SelectionChanged
      AddHandler Selected.Rows.Changed, AddressOf ShowSelection
      AddHandler m_View.CellDoubleClick, AddressOf View_CellDoubleClick
      AddHandler m_View.CellPainting, AddressOf View_CellPainting
      AddHandler Appearance.Changed, AddressOf m_View.Invalidate
      AddHandler m_View.KeyDown, Sub(s, e) OnKeyDown(e)
      AddHandler m_View.KeyPress, Sub(s, e) OnKeyPress(e)
      AddHandler m_View.MouseUp, Sub(s, e) OnMouseUp(e)
      AddHandler m_View.Click, Sub(s, e) OnClick(e)
      ' MouseEnterElement and MouseLeaveElement fire only for data cells here, carrying a
      ' CellUIElement whose context is the cell; UltraGrid raises them for every element under the
      ' mouse, headers and row selectors included.
      AddHandler m_View.CellMouseEnter, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseEvent MouseEnterElement(Me, New UIElementEventArgs(CellElement(e)))
      AddHandler m_View.CellMouseLeave, Sub(s, e) If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then RaiseEvent MouseLeaveElement(Me, New UIElementEventArgs(CellElement(e)))
      AddHandler m_View.ColumnDisplayIndexChanged, AddressOf View_ColumnDisplayIndexChanged
      AddHandler m_View.ColumnHeaderMouseClick, AddressOf View_ColumnHeaderMouseClick
    End Sub

    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
    End Sub
    Public Sub EndInit() Implements ISupportInitialize.EndInit
    End Sub

    Public Overrides Property ContextMenuStrip As ContextMenuStrip
      Get
        Return MyBase.ContextMenuStrip
      End Get
      Set(ByVal value As ContextMenuStrip)
        MyBase.ContextMenuStrip = value
        m_View.ContextMenuStrip = value
      End Set
    End Property

    Public ReadOnly Property Rows As RowsCollection
      Get
        Return m_Rows
      End Get
    End Property

    ' A BindingSource over a DataSet: band 0 is its first table, and each relation adds the child table's band.
    Public Property DataSource As Object
      Get
        Return m_DataSource
      End Get
      Set(ByVal value As Object)
        m_DataSource = value
        DisplayLayout.Bands.Clear()
        Selected.Rows.Clear()
        m_ActiveRow = Nothing
        Dim source = If(TypeOf value Is BindingSource, DirectCast(value, BindingSource).DataSource, value)
        ' A BindingSource's DataMember is not looked at here, so band 0 is always the DataSet's
        ' first table, whereas UltraGrid binds to the list that the BindingSource exposes.
        Dim table = If(TypeOf source Is DataSet, DirectCast(source, DataSet).Tables.Cast(Of DataTable).FirstOrDefault(), TryCast(source, DataTable))
        If table Is Nothing Then
          m_Rows = New RowsCollection
          ApplyView()
          Return
        End If
        AddBand(table)
        ' Rows are built from the table once, when DataSource is set. Rows later added to or
        ' removed from the DataTable do not appear until DataSource is set again, whereas
        ' UltraGrid follows the bound list's changes.
        m_Rows = DisplayLayout.Bands(0).MakeRows(table.Rows.Cast(Of DataRow))
        ApplyView()
        RaiseEvent InitializeLayout(Me, New InitializeLayoutEventArgs(DisplayLayout))
        ApplyView()
      End Set
    End Property

    Private Sub AddBand(ByVal table As DataTable)
      Dim band As New UltraGridBand(DisplayLayout, table)
      For Each rel As DataRelation In table.ChildRelations
        If Not DisplayLayout.Bands.Any(Function(b) b.Table Is rel.ChildTable) Then AddBand(rel.ChildTable)
      Next
    End Sub

    Public Function GetRow(ByVal which As ChildRow) As UltraGridRow
      Return m_Rows.Visible.FirstOrDefault()
    End Function

    Public Property ActiveRow As UltraGridRow
      Get
        Return m_ActiveRow
      End Get
      Set(ByVal value As UltraGridRow)
        If value Is m_ActiveRow Then Return
        If m_ActiveRow IsNot Nothing Then
          Dim e As New CancelEventArgs
          RaiseEvent BeforeRowDeactivate(Me, e)
          If e.Cancel Then Return
        End If
        m_ActiveRow = value
        If value IsNot Nothing Then RaiseEvent AfterRowActivate(Me, EventArgs.Empty)
        ShowRows()
      End Set
    End Property

    Public Overrides Sub Refresh()
      ShowRows()
      MyBase.Refresh()
    End Sub

    ' Re-sorts the rows and draws columns and rows again.
    Friend Sub ApplyView()
      m_Rows.Sort()
      ApplyColumns()
    End Sub

    Friend Sub ApplyColumns()
      If DisplayLayout.Bands.Count = 0 Then
        m_View.Columns.Clear()
        ShowRows()
        Return
      End If
      ' Only band 0 is drawn here, and Expanded is never read. Child rows exist for HasChild and
      ' GetChild but are never shown, whereas UltraGrid draws them under expandable parent rows.
      Dim band = DisplayLayout.Bands(0)
      m_Showing = True
      If m_View.Columns.Count <> band.Columns.Count OrElse Enumerable.Range(0, band.Columns.Count).Any(Function(i) m_View.Columns(i).Name <> band.Columns(i).Key) Then
        m_View.Rows.Clear()
        m_View.Columns.Clear()
        For Each col In band.Columns
          m_View.Columns(m_View.Columns.Add(col.Key, col.Header.Caption)).SortMode = DataGridViewColumnSortMode.Programmatic
        Next
      End If
      For Each col In band.Columns.OrderBy(Function(c) c.Position)
        Dim vc = m_View.Columns(col.Index)
        vc.HeaderText = col.Header.Caption
        vc.Visible = Not col.Hidden
        vc.DisplayIndex = Math.Min(col.Position, m_View.Columns.Count - 1)
        vc.HeaderCell.SortGlyphDirection = If(band.SortedColumns.Contains(col), If(col.SortDescending, SortOrder.Descending, SortOrder.Ascending), SortOrder.None)
      Next
      m_Showing = False
      ShowRows()
    End Sub

    ' Shows the filtered-in rows of band 0 with their texts, selection and colours.
    Private Sub ShowRows()
      If DisplayLayout.Bands.Count = 0 Then
        m_View.Rows.Clear()
        Return
      End If
      m_Showing = True
      Dim band = DisplayLayout.Bands(0)
      Dim rows = m_Rows.Visible
      If m_View.Rows.Count <> rows.Count Then
        m_View.Rows.Clear()
        If rows.Count > 0 Then m_View.Rows.Add(rows.Count)
      End If
      Dim active = DisplayLayout.Override.ActiveRowAppearance
      For i = 0 To rows.Count - 1
        Dim vr = m_View.Rows(i)
        vr.Tag = rows(i)
        For Each col In band.Columns
          vr.Cells(col.Index).Value = rows(i).Cells(col.Index).GetText(UltraWinMaskedEdit.MaskMode.Raw)
        Next
        vr.DefaultCellStyle.BackColor = rows(i).Appearance.BackColor
        vr.DefaultCellStyle.ForeColor = rows(i).Appearance.ForeColor
        vr.DefaultCellStyle.SelectionBackColor = If(rows(i) Is m_ActiveRow AndAlso Not active.BackColor.IsEmpty, active.BackColor, SystemColors.Highlight)
        vr.DefaultCellStyle.SelectionForeColor = If(rows(i) Is m_ActiveRow AndAlso Not active.ForeColor.IsEmpty, active.ForeColor, SystemColors.HighlightText)
      Next
      Dim index = rows.IndexOf(m_ActiveRow)
      Dim firstCol = band.Columns.Where(Function(c) Not c.Hidden).OrderBy(Function(c) c.Position).FirstOrDefault()
      If index >= 0 AndAlso firstCol IsNot Nothing Then m_View.CurrentCell = m_View.Rows(index).Cells(firstCol.Index)
      m_Showing = False
      ShowSelection()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      RemoveHandler Appearance.Changed, AddressOf m_View.Invalidate
      MyBase.Dispose(disposing)
    End Sub

    ' The user's clicks and keys select rows in the view: a plain click leaves one row, Ctrl and Shift add.
    Private Sub View_SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
      If m_Showing Then Return
      m_Showing = True
      Selected.Rows.SetRows(m_View.SelectedRows.Cast(Of DataGridViewRow).OrderBy(Function(r) r.Index).Select(Function(r) DirectCast(r.Tag, UltraGridRow)).ToArray())
      m_Showing = False
    End Sub

    ' The user moved to or clicked a row: it becomes the active row, and the rows the user selected stay selected.
    Private Sub View_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
      If m_Showing OrElse m_View.CurrentRow Is Nothing Then Return
      Dim picked = Selected.Rows.ToArray()
      ActiveRow = RowAt(m_View.CurrentRow.Index)
      Selected.Rows.SetRows(picked)
    End Sub

    ' Shows Selected.Rows in the view.
    Private Sub ShowSelection()
      If m_Showing Then Return
      m_Showing = True
      Dim picked As New HashSet(Of UltraGridRow)(Selected.Rows)
      For Each vr As DataGridViewRow In m_View.Rows
        vr.Selected = picked.Contains(DirectCast(vr.Tag, UltraGridRow))
      Next
      m_Showing = False
    End Sub

    ' A double click activates the row under the mouse, then reports it.
    Private Sub View_CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
      If e.RowIndex < 0 Then Return
      ActiveRow = RowAt(e.RowIndex)
      RaiseEvent DoubleClickRow(Me, New DoubleClickRowEventArgs(RowAt(e.RowIndex)))
    End Sub

    Private Sub View_CellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
      If e.RowIndex <> -1 OrElse e.ColumnIndex < 0 OrElse DisplayLayout.Bands.Count = 0 Then Return
      ' Of a header's Appearance, only BackColor is painted here, and nothing of the Override's
      ' HeaderAppearance; UltraGrid also applies fore colour, font and alignment to headers.
      Dim back = DisplayLayout.Bands(0).Columns(e.ColumnIndex).Header.Appearance.BackColor
      If Not back.IsEmpty Then e.CellStyle.BackColor = back
    End Sub

    Private Function RowAt(ByVal index As Integer) As UltraGridRow
      Return DirectCast(m_View.Rows(index).Tag, UltraGridRow)
    End Function

    Private Function CellElement(ByVal e As DataGridViewCellEventArgs) As CellUIElement
      Return New CellUIElement(RowAt(e.RowIndex).Cells(e.ColumnIndex))
    End Function

    Private Sub View_ColumnDisplayIndexChanged(ByVal sender As Object, ByVal e As DataGridViewColumnEventArgs)
      If m_Showing Then Return
      For Each col In DisplayLayout.Bands(0).Columns
        col.Position = m_View.Columns(col.Index).DisplayIndex
      Next
      RaiseEvent AfterColPosChanged(Me, New AfterColPosChangedEventArgs)
    End Sub

    ' A left click on a header sorts by that column (again: the other way); a right click offers its filter values.
    Private Sub View_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As DataGridViewCellMouseEventArgs)
      Dim band = DisplayLayout.Bands(0)
      Dim col = band.Columns(e.ColumnIndex)
      If e.Button = MouseButtons.Right Then
        m_Filter.Items.Clear()
        m_Filter.Items.Add("(All)").Tag = Nothing
        For Each shown In m_Rows.All_.Select(Function(r) r.Cells(col.Index).GetText(UltraWinMaskedEdit.MaskMode.Raw)).Distinct().OrderBy(Function(t) t)
          m_Filter.Items.Add(shown).Tag = shown
        Next
        RemoveHandler m_Filter.ItemClicked, AddressOf Filter_ItemClicked
        AddHandler m_Filter.ItemClicked, AddressOf Filter_ItemClicked
        m_Filter.Tag = col
        m_Filter.Show(m_View, m_View.PointToClient(Cursor.Position))
        Return
      End If
      col.SortDescending = band.SortedColumns.Contains(col) AndAlso Not col.SortDescending
      band.SortedColumns.Clear()
      band.SortedColumns.Add(col)
      ApplyView()
      RaiseEvent AfterSortChange(Me, New BandEventArgs(band))
    End Sub

    Private Sub Filter_ItemClicked(ByVal sender As Object, ByVal e As ToolStripItemClickedEventArgs)
      Dim col = DirectCast(m_Filter.Tag, UltraGridColumn)
      Dim filter = col.Band.ColumnFilters(col.Key)
      Dim before As New BeforeRowFilterChangedEventArgs(filter)
      RaiseEvent BeforeRowFilterChanged(Me, before)
      If before.Cancel Then Return
      filter.FilterConditions.Clear()
      If e.ClickedItem.Tag IsNot Nothing Then filter.FilterConditions.Add(New FilterCondition(col, e.ClickedItem.Tag))
      If m_ActiveRow IsNot Nothing AndAlso Not col.Band.PassesFilters(m_ActiveRow) Then ActiveRow = Nothing
      ApplyView()
      RaiseEvent AfterRowFilterChanged(Me, New AfterRowFilterChangedEventArgs(filter))
    End Sub

    ' Mono's DataGridView moves the current row and the selection on a right click, and opens its menu over the
    ' headers too; the grid keeps both on a right click, and a header's right click offers its filter list alone.
    Private Class GridView
      Inherits DataGridView
      Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.Button <> MouseButtons.Right Then MyBase.OnMouseDown(e)
      End Sub

      Protected Overrides Sub WndProc(ByRef m As Message)
        Const WM_CONTEXTMENU = &H7B
        If m.Msg = WM_CONTEXTMENU Then
          Dim at = PointToClient(New Point(m.LParam.ToInt32() And &HFFFF, m.LParam.ToInt32() >> 16))
          If HitTest(at.X, at.Y).Type = DataGridViewHitTestType.ColumnHeader Then Return
        End If
        MyBase.WndProc(m)
      End Sub
    End Class
  End Class
End Namespace
