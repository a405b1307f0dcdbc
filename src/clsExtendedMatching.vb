Imports Infragistics.Win

''' <summary>
''' Type-ahead matcher for one form: keystrokes build a search string, then a clsRowLoop walk raises
''' RowFound for each row, where the sort column's text is compared with that string and the first
''' match becomes the highlighted active row.
''' </summary>
Public Class clsExtendedMatching

    ''' <summary>
    ''' Name of the form this instance serves; clsRowLoop's events are Shared, so every instance
    ''' receives every walk's rows, and RowFound ignores rows whose SentFrom differs from this
    ''' value.
    ''' </summary>
    Private FromForm As String
    Public WithEvents RowLoop As clsRowLoop

    Private Const DEFAULT_MILLISECOND_THRESHOLD As Integer = 750

    Private m_CompareMethod As CompareMethod
    ''' <summary>
    ''' After the constructor runs, this holds performance-counter ticks per millisecond, not per
    ''' second.
    ''' </summary>
    Private m_curFrequency As Long
    ''' <summary>
    ''' Text typed so far; empty means the next keypress starts a new search, and RowFound never
    ''' matches an empty string.
    ''' </summary>
    Private m_strStringToFind As String
    ''' <summary>
    ''' RowFound sets this True on a match; it is reset before each walk and at end of rows, and
    ''' ProcessKeypress reads it to decide whether to wrap around.
    ''' </summary>
    Private m_bFound As Boolean
    ''' <summary>
    ''' Longest gap in milliseconds between keypresses that still extends the same search string.
    ''' </summary>
    Private m_lMillisecondThreshold As Long
    Private m_SearchStyle As ssSearchStyle

    Public Enum ssSearchStyle
        ssSearchStyleOutlookExpress
        ssSearchStyleOutlook
    End Enum

    Public Shared Function QueryPerformanceCounter(ByRef perfcount As Long) As Long
        perfcount = Stopwatch.GetTimestamp() : Return 1
    End Function
    Public Shared Function QueryPerformanceFrequency(ByRef freq As Long) As Long
        freq = Stopwatch.Frequency : Return 1
    End Function

    Public Sub New(ByVal strForm As String)
        FromForm = strForm
        m_CompareMethod = vbTextCompare
        m_SearchStyle = ssSearchStyle.ssSearchStyleOutlook
        RowLoop = New clsRowLoop
        ' Dividing the frequency by 1000 gives ticks per millisecond, so elapsed ticks divided by
        ' it are milliseconds; a frequency of 10,000,000 becomes 10,000.
        QueryPerformanceFrequency(m_curFrequency)
        m_curFrequency = m_curFrequency / 1000D
        m_lMillisecondThreshold = DEFAULT_MILLISECOND_THRESHOLD
        
        ' Errors are resumed, so a missing or non-numeric KeyDelay setting fails to convert and
        ' leaves the 750 default in place.
        On Error Resume Next

        m_lMillisecondThreshold = GetSetting(Application.ProductName, "Settings", "KeyDelay")
            
        
    End Sub

    Public Sub Terminate()
        RowLoop = Nothing
        Finalize()
    End Sub

    Public Sub RowLoop_EndOfRows(ByVal StartingRow As UltraWinGrid.UltraGridRow, ByRef EventData As Object) Handles RowLoop.EndOfRows
        m_bFound = False
    End Sub

    Public Sub RowLoop_RowFound(ByVal Row As UltraWinGrid.UltraGridRow, ByRef EventData As Object, ByRef Cancel As Boolean, ByVal SentFrom As String) Handles RowLoop.RowFound
        
        Dim strText As String

        ' Shared events reach every subscriber, so rows walked for another form are skipped
        ' without touching Cancel.
        If SentFrom <> FromForm Then
            Exit Sub
        End If
        
        On Error GoTo LocalError

        ' Whenever EventData is not a column there is nothing to compare, so Cancel stops the walk
        ' at its first row.
        If IsDBNull(EventData) Then
            'valid but nothing to evaluate
            Cancel = True
            Exit Sub
        End If
        If TypeName(EventData) <> "UltraGridColumn" Then
            'assume unique
            Cancel = True
            Exit Sub
        End If

        With Row.Cells.Item(EventData.Key)

            ' The cell is read as displayed under the column's mask, so the typed prefix is
            ' matched against what the user sees.
            strText = .GetText(.Column.MaskDisplayMode)

        End With

        ' Prefix test: with "ab" typed and cell "Abbot", Left gives "Ab", which equals "ab" under
        ' text comparison but not under binary comparison.
        If StrComp(Left$(strText, Len(m_strStringToFind)), m_strStringToFind, m_CompareMethod) = 0 And Len(m_strStringToFind) <> 0 Then
            m_bFound = True
            Row.Band.Layout.Grid.ActiveRow = Row
            Row.Band.Layout.Grid.ActiveRow.RowSelectorAppearance.BackColor = Color.Yellow
            Row.Band.Layout.Grid.ActiveRow.Appearance.BackColor = Color.Yellow
            Row.Band.Layout.Grid.ActiveRow.Appearance.ForeColor = Color.Black
            Row.Band.Layout.Grid.DisplayLayout.Override.ActiveRowAppearance.BackColor = Color.Yellow
            Row.Band.Layout.Grid.DisplayLayout.Override.ActiveRowAppearance.ForeColor = Color.Black
            ' Stops the walk at the first match, so the earliest matching row after the start row
            ' wins.
            Cancel = True
        End If
        Exit Sub

' Any error reading or comparing the cell ends the walk at this row and leaves m_bFound unchanged.
LocalError:
        'ignore conversion errors
        Cancel = True
    End Sub

    Public Sub ProcessKeycode(ByVal Keycode As Integer)
        ' Check Keycode
        Select Case Keycode
            ' These key codes clear the search string so the next typed character starts a fresh
            ' search; other codes leave it as it is.
            Case Keys.Back, Keys.Tab, Keys.Escape, Keys.PageUp, Keys.PageDown, Keys.Left To Keys.Down
                m_strStringToFind = ""
            Case Else
        End Select
    End Sub

    ' ******* Added - Start
    Public Sub ProcessKeypress(ByVal grid As UltraWinGrid.UltraGrid, ByVal KeyAscii As Char, ByVal SentFrom As String)

        Dim ultrarowCurrent As UltraWinGrid.UltraGridRow
        Dim blnSameString As Boolean
        Dim curTickCount As Decimal
        Static Lastkeypress As Decimal
        Dim ultraColSort As UltraWinGrid.UltraGridColumn
        
        On Error Resume Next
        
        QueryPerformanceCounter(curTickCount)
        ' Check Keycode
        Select Case KeyAscii
            ' These characters clear the search and return before any timing is recorded, so the
            ' next key starts a new string.
            Case ChrW(Keys.Back), ChrW(Keys.Escape)
                m_strStringToFind = ""
                Exit Sub
            Case Else
        End Select

        ' Checking last key press
        If Lastkeypress = 0 Or _
            ((curTickCount - Lastkeypress) / m_curFrequency > m_lMillisecondThreshold) Or _
            m_strStringToFind = "" Then

            ' A new string starts when there is no earlier key, the gap exceeds the threshold or
            ' nothing is held; at 10,000 ticks per millisecond a 5,000,000-tick gap is 500 ms,
            ' under 750, so the key is appended instead.
            blnSameString = False
        Else
            blnSameString = True
        End If
        ' The timestamp is taken after the comparison, so the next keypress measures its gap from
        ' this one.
        QueryPerformanceCounter(Lastkeypress)

        ' Implement search
        If m_strStringToFind = KeyAscii And _
            m_SearchStyle = ssSearchStyle.ssSearchStyleOutlookExpress Then

            ' Outlook Express style: pressing the same single character again keeps the string and
            ' starts from the row after the active one, wrapping to the first sibling, so repeated
            ' presses cycle through rows with that initial.
            If grid.ActiveRow Is Nothing Then
                ultrarowCurrent = grid.GetRow(UltraWinGrid.ChildRow.First)
            Else
                ultrarowCurrent = grid.ActiveRow
                If ultrarowCurrent.HasNextSibling Then
                    ultrarowCurrent = ultrarowCurrent.GetSibling(UltraWinGrid.SiblingRow.Next)
                Else

                    ultrarowCurrent = ultrarowCurrent.GetSibling(UltraWinGrid.SiblingRow.First)
                End If
            End If

        Else

            ' An extended string is searched again from the active row itself, so a row that still
            ' matches the longer prefix stays selected.
            If blnSameString = True Then
                If grid.ActiveRow Is Nothing Then
                    ultrarowCurrent = grid.GetRow(UltraWinGrid.ChildRow.First)
                Else
                    ultrarowCurrent = grid.ActiveRow
                End If
                m_strStringToFind = m_strStringToFind & KeyAscii
            Else
                ' A new string starts from the first row, except in Outlook Express style, where
                ' it starts after the active row.
                If grid.ActiveRow Is Nothing Then
                    ultrarowCurrent = grid.GetRow(UltraWinGrid.ChildRow.First)
                Else
                    If grid.ActiveRow.HasNextSibling And m_SearchStyle = ssSearchStyle.ssSearchStyleOutlookExpress Then
                        ultrarowCurrent = grid.ActiveRow.GetSibling(UltraWinGrid.SiblingRow.Next)
                    Else
                        ultrarowCurrent = grid.GetRow(UltraWinGrid.ChildRow.First)
                    End If
                End If
                m_strStringToFind = KeyAscii
            End If
        End If

        ' The compared column is the band's first sorted column, or its first column when the band
        ' is unsorted.
        If ultrarowCurrent.Band.SortedColumns.Count = 0 Then
            ultraColSort = ultrarowCurrent.Band.Columns(0)
        Else
            ultraColSort = ultrarowCurrent.Band.SortedColumns(0)
        End If

        m_bFound = False
        ' The walk covers only visible sibling rows in the current band and passes the column as
        ' EventData for RowFound.
        RowLoop.LoopThroughRows(grid, ultrarowCurrent, SentFrom, False, False, True, True, ultraColSort)
        ' In Outlook Express style, a one-character search that started mid-list and found nothing
        ' is retried from the first sibling, wrapping around.
        If Len(m_strStringToFind) = 1 And m_SearchStyle = ssSearchStyle.ssSearchStyleOutlookExpress Then
            If Not m_bFound Then
                ultrarowCurrent = ultrarowCurrent.GetSibling(UltraWinGrid.SiblingRow.First)
                RowLoop.LoopThroughRows(grid, ultrarowCurrent, SentFrom, False, False, True, True, ultraColSort)
            End If
        End If

    End Sub
    ' ******* Added - End

    Public Property CaseSensitive() As Boolean
        Get
            ' Text comparison counts as not case-sensitive.
            If m_CompareMethod = vbTextCompare Then
                CaseSensitive = False
            Else
                CaseSensitive = True
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' True selects binary comparison, which makes RowFound's prefix test case-sensitive.
            If Value Then
                m_CompareMethod = vbBinaryCompare
            Else
                m_CompareMethod = vbTextCompare
            End If
        End Set
    End Property

    Public Property Threshold() As Integer
        Get
            ' Reads and writes the same millisecond field that the constructor fills from the
            ' KeyDelay setting.
            Threshold = m_lMillisecondThreshold
        End Get
        Set(ByVal Value As Integer)
            m_lMillisecondThreshold = Value
        End Set
    End Property

Public Property SearchStyle() As ssSearchStyle
    Get
        SearchStyle = m_SearchStyle
    End Get
    Set(ByVal Value As ssSearchStyle)
        m_SearchStyle = Value
    End Set
End Property

End Class
