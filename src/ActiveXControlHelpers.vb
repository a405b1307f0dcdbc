''' <summary>
''' Focus and validation for a UserControl hosted in a COM container, which does not tell .NET
''' controls when the focus leaves them.
''' </summary>
Friend Module ActiveXControlHelpers

    ''' <summary>
    ''' Wires ctl and every child it has, or gains later, so that losing the focus calls handler.
    ''' </summary>
    Public Sub WireUpHandlers(ByVal ctl As Control, ByVal handler As EventHandler)
        If ctl Is Nothing Then Exit Sub
        AddHandler ctl.LostFocus, handler
        AddHandler ctl.ControlAdded, Sub(sender As Object, e As ControlEventArgs) WireUpHandlers(e.Control, handler)
        For Each child As Control In ctl.Controls
            WireUpHandlers(child, handler)
        Next
    End Sub

    ''' <summary>
    ''' When the focus has left the control for the container, its remembered child is let go, so
    ''' that coming back focuses a child again and raises Enter.
    ''' </summary>
    Public Sub HandleFocus(ByVal ctl As UserControl)
        If Not ctl.ContainsFocus AndAlso ctl.ActiveControl IsNot Nothing Then
            ctl.ActiveControl = Nothing
        End If
    End Sub

End Module
