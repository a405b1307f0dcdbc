' Stand-in for the Infragistics grid's Excel exporter, which is not to be had here: it writes the grid's
' visible columns and filtered-in rows to a real .xls workbook through NPOI.
Imports System.ComponentModel
Imports System.IO
Imports NPOI.HSSF.UserModel

Namespace Infragistics.Win.UltraWinGrid.ExcelExport
  Public Class Worksheet
    Private ReadOnly m_Book As HSSFWorkbook
    Private ReadOnly m_Index As Integer
    Public Sub New(ByVal book As HSSFWorkbook, ByVal index As Integer)
      m_Book = book
      m_Index = index
    End Sub
    Public Property Name As String
      Get
        Return m_Book.GetSheetName(m_Index)
      End Get
      Set(ByVal value As String)
        m_Book.SetSheetName(m_Index, value)
      End Set
    End Property
  End Class

  Public Class Workbook
    Friend ReadOnly Book As New HSSFWorkbook
    Public ReadOnly Property Worksheets(ByVal name As String) As Worksheet
      Get
        Return New Worksheet(Book, Book.GetSheetIndex(name))
      End Get
    End Property
  End Class

  Public Class BeginExportEventArgs
    Inherits EventArgs
    Public ReadOnly Property Workbook As Workbook
    Public Sub New(ByVal workbook As Workbook)
      Me.Workbook = workbook
    End Sub
  End Class

  Public Class UltraGridExcelExporter
    Inherits Component
    Public Event BeginExport As EventHandler(Of BeginExportEventArgs)

    Public Sub New(ByVal container As IContainer)
      container.Add(Me)
    End Sub

    Public Sub Export(ByVal grid As UltraGrid, ByVal path As String)
      Dim workbook As New Workbook
      Dim sheet = workbook.Book.CreateSheet("Sheet1")
      RaiseEvent BeginExport(Me, New BeginExportEventArgs(workbook))
      ' Only band 0 is written here, while the real exporter also writes the rows of child bands
      ' under their parents.
      If grid.DisplayLayout.Bands.Count > 0 Then
        Dim cols = grid.DisplayLayout.Bands(0).Columns.Where(Function(c) Not c.Hidden).OrderBy(Function(c) c.Position).ToList()
        Dim header = sheet.CreateRow(0)
        For i = 0 To cols.Count - 1
          header.CreateCell(i).SetCellValue(cols(i).Header.Caption)
        Next
        Dim r = 1
        For Each row In grid.Rows.GetFilteredInNonGroupByRows()
          Dim line = sheet.CreateRow(r)
          For i = 0 To cols.Count - 1
            Dim v = row.Cells(cols(i).Key).Value
            If TypeOf v Is Decimal OrElse TypeOf v Is Double OrElse TypeOf v Is Integer OrElse TypeOf v Is Long Then
              line.CreateCell(i).SetCellValue(CDbl(v))
            Else
              line.CreateCell(i).SetCellValue(row.Cells(cols(i).Key).GetText(UltraWinMaskedEdit.MaskMode.Raw))
            End If
          Next
          r += 1
        Next
      End If
      Using stream As New FileStream(path, FileMode.Create)
        workbook.Book.Write(stream)
      End Using
    End Sub
  End Class
End Namespace
