' Swaps the application's theme resource dictionary and raises ThemeChanged so listeners can
' refresh.
Imports System.Windows

Public Class ThemeManager

    ' Raised when theme changes
    Public Shared Event ThemeChanged As EventHandler

    Public Shared Sub ApplyTheme(theme As String)

        ' Remove old theme
        Dim merged = Application.Current.Resources.MergedDictionaries
        ' Only the first dictionary whose source path contains /Themes/ is removed.
        Dim existing =
        merged.FirstOrDefault(Function(d) d.Source IsNot Nothing AndAlso
                                          d.Source.OriginalString.Contains("/Themes/"))

        If existing IsNot Nothing Then merged.Remove(existing)

        ' Add new theme
        Dim dict As New ResourceDictionary()

        If theme = "Dark" Then
            dict.Source = New Uri("Styles/Themes/Dark.xaml", UriKind.Relative)
        Else
            dict.Source = New Uri("Styles/Themes/Light.xaml", UriKind.Relative)
        End If

        ' Any value other than Dark loads Light; index 0 gives the theme the lowest merged
        ' priority, so later dictionaries override its keys.
        merged.Insert(0, dict)
        RaiseEvent ThemeChanged(Nothing, EventArgs.Empty)
    End Sub
End Class
