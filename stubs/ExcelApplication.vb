' Plain stand-in for the host program Excel (ProgId "Excel.Application"), which is not to be had here:
' Workbooks.Open remembers the file and Visible shows a window that names it.
Imports System.Runtime.InteropServices

Namespace ExcelStandIn
  Public Class Workbooks
    Public Property OpenedPath As String
    Public Sub Open(ByVal path As String)
      If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException(path)
      OpenedPath = path
    End Sub
  End Class

  <ProgId("Excel.Application")>
  Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks
    Public Shared Property LastShown As Form
    Public Property Visible As Boolean
      Get
        Return LastShown IsNot Nothing AndAlso LastShown.Visible
      End Get
      Set(ByVal value As Boolean)
        If Not value Then Return
        LastShown = New Form With {.Text = "Excel - " & Workbooks.OpenedPath, .Width = 500, .Height = 120}
        LastShown.Controls.Add(New Label With {.Text = Workbooks.OpenedPath, .Dock = DockStyle.Fill})
        LastShown.Show()
      End Set
    End Property
  End Class
End Namespace
