<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InteropUserControl
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim Appearance8 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance16 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance17 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance5 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance6 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance19 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance9 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance10 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance13 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance14 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance18 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance3 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance4 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance7 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance15 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Dim Appearance20 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance()
    Me.UltraGrid1 = New Infragistics.Win.UltraWinGrid.UltraGrid()
    Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.UltraGridExcelExporter1 = New Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter(Me.components)
    Me.cmdAction = New System.Windows.Forms.Button()
    CType(Me.UltraGrid1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'UltraGrid1
    '
    Me.UltraGrid1.ContextMenuStrip = Me.ContextMenuStrip1
    Appearance8.BackColor = System.Drawing.SystemColors.Window
    Appearance8.BorderColor = System.Drawing.SystemColors.InactiveCaption
    Me.UltraGrid1.DisplayLayout.Appearance = Appearance8
    Me.UltraGrid1.DisplayLayout.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
    Me.UltraGrid1.DisplayLayout.CaptionVisible = Infragistics.Win.DefaultableBoolean.False
    Appearance12.BackColor = System.Drawing.SystemColors.ActiveBorder
    Appearance12.BackColor2 = System.Drawing.SystemColors.ControlDark
    Appearance12.BackGradientStyle = Infragistics.Win.GradientStyle.Vertical
    Appearance12.BorderColor = System.Drawing.SystemColors.Window
    Me.UltraGrid1.DisplayLayout.GroupByBox.Appearance = Appearance12
    Appearance16.ForeColor = System.Drawing.SystemColors.GrayText
    Me.UltraGrid1.DisplayLayout.GroupByBox.BandLabelAppearance = Appearance16
    Me.UltraGrid1.DisplayLayout.GroupByBox.BorderStyle = Infragistics.Win.UIElementBorderStyle.Solid
    Appearance17.BackColor = System.Drawing.SystemColors.ControlLightLight
    Appearance17.BackColor2 = System.Drawing.SystemColors.Control
    Appearance17.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
    Appearance17.ForeColor = System.Drawing.SystemColors.GrayText
    Me.UltraGrid1.DisplayLayout.GroupByBox.PromptAppearance = Appearance17
    Me.UltraGrid1.DisplayLayout.MaxColScrollRegions = 1
    Me.UltraGrid1.DisplayLayout.MaxRowScrollRegions = 1
    Appearance5.BackColor = System.Drawing.SystemColors.Window
    Appearance5.ForeColor = System.Drawing.SystemColors.ControlText
    Me.UltraGrid1.DisplayLayout.Override.ActiveCellAppearance = Appearance5
    Appearance6.BackColor = System.Drawing.SystemColors.Highlight
    Appearance6.ForeColor = System.Drawing.SystemColors.HighlightText
    Me.UltraGrid1.DisplayLayout.Override.ActiveRowAppearance = Appearance6
    Me.UltraGrid1.DisplayLayout.Override.BorderStyleCell = Infragistics.Win.UIElementBorderStyle.Dotted
    Me.UltraGrid1.DisplayLayout.Override.BorderStyleRow = Infragistics.Win.UIElementBorderStyle.Dotted
    Appearance19.BackColor = System.Drawing.SystemColors.Window
    Me.UltraGrid1.DisplayLayout.Override.CardAreaAppearance = Appearance19
    Appearance9.BorderColor = System.Drawing.Color.Silver
    Appearance9.TextTrimming = Infragistics.Win.TextTrimming.EllipsisCharacter
    Me.UltraGrid1.DisplayLayout.Override.CellAppearance = Appearance9
    Me.UltraGrid1.DisplayLayout.Override.CellClickAction = Infragistics.Win.UltraWinGrid.CellClickAction.EditAndSelectText
    Me.UltraGrid1.DisplayLayout.Override.CellPadding = 0
    Appearance10.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterCellAppearance = Appearance10
    Appearance11.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterCellAppearanceActive = Appearance11
    Appearance13.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterClearButtonAppearance = Appearance13
    Appearance14.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterOperatorAppearance = Appearance14
    Appearance18.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterRowAppearance = Appearance18
    Appearance2.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterRowAppearanceActive = Appearance2
    Appearance3.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterRowPromptAppearance = Appearance3
    Appearance4.BackColor = System.Drawing.SystemColors.Control
    Me.UltraGrid1.DisplayLayout.Override.FilterRowSelectorAppearance = Appearance4
    Appearance7.BackColor = System.Drawing.SystemColors.Control
    Appearance7.BackColor2 = System.Drawing.SystemColors.ControlDark
    Appearance7.BackGradientAlignment = Infragistics.Win.GradientAlignment.Element
    Appearance7.BackGradientStyle = Infragistics.Win.GradientStyle.Horizontal
    Appearance7.BorderColor = System.Drawing.SystemColors.Window
    Me.UltraGrid1.DisplayLayout.Override.GroupByRowAppearance = Appearance7
    Appearance1.TextHAlignAsString = "Left"
    Me.UltraGrid1.DisplayLayout.Override.HeaderAppearance = Appearance1
    Me.UltraGrid1.DisplayLayout.Override.HeaderClickAction = Infragistics.Win.UltraWinGrid.HeaderClickAction.SortSingle
    Me.UltraGrid1.DisplayLayout.Override.HeaderStyle = Infragistics.Win.HeaderStyle.WindowsXPCommand
    Appearance15.BackColor = System.Drawing.SystemColors.Window
    Appearance15.BorderColor = System.Drawing.Color.Silver
    Me.UltraGrid1.DisplayLayout.Override.RowAppearance = Appearance15
    Me.UltraGrid1.DisplayLayout.Override.RowSelectors = Infragistics.Win.DefaultableBoolean.False
    Appearance20.BackColor = System.Drawing.SystemColors.ControlLight
    Me.UltraGrid1.DisplayLayout.Override.TemplateAddRowAppearance = Appearance20
    Me.UltraGrid1.DisplayLayout.Override.WrapHeaderText = Infragistics.Win.DefaultableBoolean.False
    Me.UltraGrid1.DisplayLayout.ScrollBounds = Infragistics.Win.UltraWinGrid.ScrollBounds.ScrollToFill
    Me.UltraGrid1.DisplayLayout.ScrollStyle = Infragistics.Win.UltraWinGrid.ScrollStyle.Immediate
    Me.UltraGrid1.DisplayLayout.ViewStyleBand = Infragistics.Win.UltraWinGrid.ViewStyleBand.OutlookGroupBy
    Me.UltraGrid1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.UltraGrid1.Location = New System.Drawing.Point(0, 0)
    Me.UltraGrid1.Name = "UltraGrid1"
    Me.UltraGrid1.Size = New System.Drawing.Size(741, 561)
    Me.UltraGrid1.TabIndex = 0
    Me.UltraGrid1.Text = "UltraGrid1"
    Me.UltraGrid1.UpdateMode = Infragistics.Win.UltraWinGrid.UpdateMode.OnCellChangeOrLostFocus
    '
    'ContextMenuStrip1
    '
    Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
    Me.ContextMenuStrip1.Size = New System.Drawing.Size(61, 4)
    '
    'cmdAction
    '
    Me.cmdAction.BackColor = System.Drawing.SystemColors.ControlLight
    Me.cmdAction.FlatAppearance.BorderSize = 0
    Me.cmdAction.FlatStyle = System.Windows.Forms.FlatStyle.Flat
    Me.cmdAction.ForeColor = System.Drawing.SystemColors.ControlDark
    Me.cmdAction.Location = New System.Drawing.Point(650, 7)
    Me.cmdAction.Name = "cmdAction"
    Me.cmdAction.Size = New System.Drawing.Size(81, 22)
    Me.cmdAction.TabIndex = 1
    Me.cmdAction.Text = "Clear Filters"
    Me.cmdAction.UseVisualStyleBackColor = False
    '
    'InteropUserControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.cmdAction)
    Me.Controls.Add(Me.UltraGrid1)
    Me.Name = "InteropUserControl"
    Me.Size = New System.Drawing.Size(741, 561)
    CType(Me.UltraGrid1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents UltraGrid1 As Infragistics.Win.UltraWinGrid.UltraGrid
  Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
  Friend WithEvents UltraGridExcelExporter1 As Infragistics.Win.UltraWinGrid.ExcelExport.UltraGridExcelExporter
  Friend WithEvents cmdAction As System.Windows.Forms.Button

End Class
