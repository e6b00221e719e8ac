Imports System.Windows.Documents

''' <summary>
''' یک جدول گزارش را شامل می شود.
''' </summary>
Public Class ReportTable
	''' <summary>
	''' جدول
	''' </summary>
	Friend Property Table As Table

	''' <summary>
	''' گروه شامل ردیفهای جدول
	''' </summary>
	Friend Property Group As TableRowGroup
End Class
