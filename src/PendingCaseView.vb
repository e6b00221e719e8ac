' TEMPORARY: stands for the CaseView screen until its pieces compile; deleted by the CaseView work.
Public Class CaseView
    Inherits UserControl
    Public Sub New(Optional caseId As Integer? = Nothing)
    End Sub
End Class
