' Factory methods that each return new page settings in WPF device-independent units, at 96 per
' inch. For example, 793 by 1122 is about 210 by 297 mm. Landscape swaps the A4 sides and uses a
' wider margin.
Imports System.Windows

''' <summary>
''' نمونه موجود صفحات سازگار با چاپ گزارش
''' </summary>
Public NotInheritable Class ReportPages
	Public Shared Function A4Portrait() As ReportPageSettings
		Return New ReportPageSettings() With {
			.PageWidth = 793,
			.PageHeight = 1122,
			.Margin = New Thickness(20)
		}
	End Function

	Public Shared Function A4Landscape() As ReportPageSettings
		Return New ReportPageSettings() With {
			.PageWidth = 1122,
			.PageHeight = 793,
			.Margin = New Thickness(40)
		}
	End Function

	Public Shared Function A5Portrait() As ReportPageSettings
		Return New ReportPageSettings() With {
			.PageWidth = 559,
			.PageHeight = 793,
			.Margin = New Thickness(30)
		}
	End Function
End Class
