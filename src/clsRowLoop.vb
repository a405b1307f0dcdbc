Imports Infragistics.Win.UltraWinGrid

''' <summary>
''' Walks grid rows and reports each one through Shared events; RowFound handlers can set Cancel to
''' stop the walk, and EndOfRows fires only when a walk finishes without being cancelled.
''' </summary>
Public Class clsRowLoop

    ''' <summary>
    ''' Because the event is Shared, handlers on every instance receive every row, and SentFrom lets
    ''' them tell walks apart.
    ''' </summary>
    Public Shared Event RowFound(ByVal Row As UltraGridRow, ByRef EventData As Object, ByRef Cancel As Boolean, ByVal SentFrom As String)
    Public Shared Event EndOfRows(ByVal StartingRow As UltraGridRow, ByRef EventData As Object)

    Public Sub LoopThroughRows(ByVal grid As UltraGrid, ByVal StartingRow As UltraGridRow, ByVal SentFrom As String, Optional ByVal IncludeChildren As Boolean = True, Optional ByVal SpanBands As Boolean = True, Optional ByVal IgnoreHidden As Boolean = False, Optional ByVal IgnoreChildrenIfCollapsed As Boolean = False, Optional ByVal EventData As Object = Nothing)

        Dim rowCurrent As UltraGridRow

        ' Any error ends the walk silently, without raising EndOfRows.
        On Error GoTo LocalError
        
        If grid Is Nothing Then
            Exit Sub
        End If
        
        ' With no start row, the walk begins at the grid's first row; a grid with no rows gives no walk.
        If StartingRow Is Nothing Then
            rowCurrent = grid.GetRow(ChildRow.First)
        Else
            rowCurrent = StartingRow
        End If
        If rowCurrent Is Nothing Then
            Exit Sub
        End If

        Err.Clear()
        ' IterateRows returns True only when a handler cancelled.
        If Not IterateRows(rowCurrent, IgnoreHidden, IncludeChildren, SpanBands, IgnoreChildrenIfCollapsed, EventData, SentFrom) Then
            RaiseEvent EndOfRows(rowCurrent, EventData)
        End If

        Exit Sub

LocalError:
        Err.Clear()
    End Sub

    

    ''' <summary>
    ''' Visits Row and its following siblings, walking each row's children before moving on when
    ''' requested, and returns True as soon as any handler cancels, even at a nested level.
    ''' </summary>
    Private Function IterateRows(ByVal Row As UltraGridRow, ByVal IgnoreHidden As Boolean, ByVal GetChildren As Boolean, ByVal SpanBands As Boolean, ByVal IgnoreChildrenIfCollapsed As Boolean, ByVal EventData As Object, ByVal SentFrom As String) As Boolean

        Dim rowCurrent As UltraGridRow
        Dim blnCancel As Boolean
        Dim blnReturn As Boolean

        On Error Resume Next
        rowCurrent = Row
        Do
            ' Hidden rows are skipped only when IgnoreHidden is set; a skipped row's children are
            ' skipped too, but the walk still moves on to its next sibling.
            If Not (IgnoreHidden And rowCurrent.Hidden) Then

                RaiseEvent RowFound(rowCurrent, EventData, blnCancel, SentFrom)
                If blnCancel Then
                    blnReturn = blnCancel
                    Exit Do
                End If

                If rowCurrent.HasChild And GetChildren Then
                    If IgnoreChildrenIfCollapsed And (Not rowCurrent.Expanded) Then
                    Else
                        ' Child levels are always walked with SpanBands True, whatever the caller
                        ' passed.
                        blnReturn = IterateRows(rowCurrent.GetChild(ChildRow.First), IgnoreHidden, GetChildren, True, IgnoreChildrenIfCollapsed, EventData, SentFrom)
                        If blnReturn Then
                            Return blnReturn
                        End If
                    End If
                End If
            End If

            If rowCurrent.HasNextSibling(SpanBands) Then
                Err.Clear()
                rowCurrent = rowCurrent.GetSibling(SiblingRow.Next, SpanBands)
                ' Errors are resumed, so a failed move to the next sibling is detected here and
                ' ends this level.
                If Err.Number <> 0 Then
                    Err.Clear()
                    Exit Do
                End If
            Else
                Exit Do
            End If
        Loop

        Return blnReturn

    End Function
End Class
