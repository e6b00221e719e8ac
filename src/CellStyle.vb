Imports System.Windows

''' <summary>
''' شامل استایل های مشترک و مهم هر خانه در جدول
''' </summary>
Public Class CellStyle
	''' <summary>
	''' These defaults are what AddCell uses when no style is passed.
	''' </summary>
	Public Sub New()
		Me.Padding = New Thickness(3)
		Me.Margin = New Thickness(0)
		Me.ColumnSpan = 1
	End Sub

	Public Property Padding As Thickness
	Public Property Margin As Thickness
	''' <summary>
	''' Nothing here means AddCell leaves this setting untouched.
	''' </summary>
	Public Property TextAlignment As TextAlignment?
	Public Property FontSize As Double?
	Public Property FontWeight As FontWeight?
	Public Property Background As System.Windows.Media.Brush
	Public Property BorderBrush As System.Windows.Media.Brush
	Public Property BorderThickness As Thickness?
	Public Property ColumnSpan As Int32
End Class
