' Hosts a supplied FlowDocument in the view's document viewer.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Class ReportView

    Public Sub New(document As FlowDocument)
        InitializeComponent()
        docViewer.Document = document
    End Sub

End Class
