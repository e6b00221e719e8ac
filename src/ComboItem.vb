''' <summary>
''' Plain holder pairing display text with a value and a tag object.
''' </summary>
Public Class ComboItem
    Public Property Text As String
    Public Property Value As Object
    Public Property Tag As Object
End Class
