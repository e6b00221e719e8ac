' Builds WPF flow-document tables for reports. CreateTable adds a Table with a single
' TableRowGroup to the document and returns both in a ReportTable. AddColumn and AddRow work on
' that wrapper. AddCell fills a row with a cell holding one paragraph, styled from a CellStyle.
' The SetTextAlignment overloads change alignment afterwards. Call CreateTable first, then add
' columns and rows, then cells.
Imports System.Windows
Imports System.Windows.Documents

''' <summary>
''' ابزاری برای تولید جدول و محتوای گزارش در سلسله مراتبی جداول و سلول ها
''' </summary>
Public NotInheritable Class ReportBuilder
	''' <summary>
	''' The private constructor stops instances from being created, since every member is Shared.
	''' </summary>
	Private Sub New()
	End Sub

	''' <summary>
	''' ایجاد فضای جدول در یک محتوا
	''' </summary>
	Public Shared Function CreateTable(ByVal doc As FlowDocument) As ReportTable
		Dim table As New Table
		table.CellSpacing = 0
		table.Margin = New Thickness(0)

		' Every row goes into this one group, because AddRow adds rows only through
		' ReportTable.Group.
		Dim g As New TableRowGroup
		table.RowGroups.Add(g)

		doc.Blocks.Add(table)

		Return New ReportTable() With {
			.Table = table,
			.Group = g
		}
	End Function

	''' <summary>
	''' افزودن ستون به جدول گزارش
	''' </summary>
	Public Shared Sub AddColumn(ByVal table As ReportTable, ByVal width As Double, Optional ByVal unit As GridUnitType = System.Windows.GridUnitType.Star)
		table.Table.Columns.Add(New TableColumn() With {.Width = New System.Windows.GridLength(width, unit)})
	End Sub

	''' <summary>
	''' افزودن ردیف به جدول گزارش 
	''' </summary>
	Public Shared Function AddRow(ByVal table As ReportTable) As TableRow
		Dim row As New TableRow()
		table.Group.Rows.Add(row)

		Return row
	End Function

	''' <summary>
	''' افزودن سلول به ردیف.
	''' </summary>
	Public Shared Function AddCell(ByVal row As TableRow, ByVal text As String, Optional ByVal style As CellStyle = Nothing) As TableCell
		' A missing style falls back to the CellStyle defaults: padding 3, margin 0 and column
		' span 1.
		If style Is Nothing Then
			style = New CellStyle()
		End If

		Dim p As New Paragraph(New Run(text))
		p.Margin = style.Margin
		' Nullable options left empty are skipped, so the paragraph keeps the values it inherits
		' from the table or document.
		If style.TextAlignment.HasValue Then
			p.TextAlignment = style.TextAlignment.Value
		End If
		If style.FontSize.HasValue Then
			p.FontSize = style.FontSize.Value
		End If
		If style.FontWeight.HasValue Then
			p.FontWeight = style.FontWeight.Value
		End If

		Dim cell As New TableCell(p)
		cell.Padding = style.Padding
		cell.ColumnSpan = style.ColumnSpan

		If style.Background IsNot Nothing Then
			cell.Background = style.Background
		End If
		If style.BorderBrush IsNot Nothing Then
			cell.BorderBrush = style.BorderBrush
		End If
		If style.BorderThickness.HasValue Then
			cell.BorderThickness = style.BorderThickness.Value
		End If

		row.Cells.Add(cell)

		Return cell
	End Function

	Public Shared Sub SetTextAlignment(ByVal row As TableRow, ByVal alignment As TextAlignment)
		For Each cell As TableCell In row.Cells
			' Only the first block is checked. AddCell puts its paragraph first, so cells created
			' by AddCell are always affected.
			Dim p As Paragraph = TryCast(cell.Blocks.FirstBlock, Paragraph)

			If p IsNot Nothing Then
				p.TextAlignment = alignment
			End If
		Next
	End Sub

	Public Shared Sub SetTextAlignment(ByVal cell As TableCell, ByVal alignment As TextAlignment)
		Dim p As Paragraph = TryCast(cell.Blocks.FirstBlock, Paragraph)

		If p IsNot Nothing Then
			p.TextAlignment = alignment
		End If
	End Sub
End Class
