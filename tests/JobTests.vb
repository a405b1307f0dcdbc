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
End Class
