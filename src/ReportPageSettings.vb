' Holds page width, height and margin values for a report layout.
Imports System.Windows

Public Class ReportPageSettings
    Public Property PageWidth As Double
    Public Property PageHeight As Double
    Public Property Margin As Thickness
End Class
