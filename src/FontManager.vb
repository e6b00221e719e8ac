' Sets app-wide font resources: the family under "Font.Default" and five sizes. New values replace
' entries in Application.Current.Resources, so a running WPF Application is required.
Imports System.Windows
Imports System.Windows.Media

Public Class FontManager

#Region "Font Change"
    Public Shared Sub ApplyFont(ByVal fontName As String)
        Application.Current.Resources("Font.Default") = New FontFamily(fontName)
    End Sub
    ''' <summary>
    ''' Each base size is multiplied by scale without rounding. For example, 1.25 gives 15, 17.5,
    ''' 20, 22.5 and 30.
    ''' </summary>
    Public Shared Sub ApplyFontScale(scale As Double)
        Application.Current.Resources("Font.Size.Small") = 12 * scale
        Application.Current.Resources("Font.Size.Normal") = 14 * scale
        Application.Current.Resources("Font.Size.Large") = 16 * scale
        Application.Current.Resources("Font.Size.XLarge") = 18 * scale
        Application.Current.Resources("Font.Size.XXLarge") = 24 * scale
    End Sub

#End Region

End Class
