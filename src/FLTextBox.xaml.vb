' Wraps an inner text box with a floating label: while the box holds text or has focus, the label
' slides up and shrinks, and otherwise it returns to its resting placeholder spot. Text and focus
' changes on the inner box all route through UpdateFloatingLabel. Focus changes also swap the
' border brush, and focus given to the control itself is passed on to the inner box.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation

Public Class FLTextBox
    Inherits UserControl

    ''' <summary>
    ''' A plain CLR property over the inner box, so it cannot be a binding target.
    ''' </summary>
    Public Property Text As String
        Get
            Return InnerTextBox.Text
        End Get
        Set(value As String)
            InnerTextBox.Text = value
            UpdateFloatingLabel()
        End Set
    End Property

    Public Property Label As String
        Get
            Return FloatingLabel.Text
        End Get
        Set(value As String)
            FloatingLabel.Text = value
        End Set
    End Property

    Public Event TextChanged As TextChangedEventHandler

    Public Sub New()
        InitializeComponent()
        AddHandler InnerTextBox.TextChanged, AddressOf InnerTextBox_TextChanged
        AddHandler InnerTextBox.GotFocus, AddressOf InnerTextBox_GotFocus
        AddHandler InnerTextBox.LostFocus, AddressOf InnerTextBox_LostFocus
    End Sub

    ''' <summary>
    ''' No From value is set, so each animation starts from the property's current animated value,
    ''' and reversing mid-flight continues smoothly; BeginAnimation replaces any animation already
    ''' running on that property.
    ''' </summary>
    Private Sub AnimateDouble(target As Animatable, dp As DependencyProperty, toValue As Double, durationMs As Integer)
        Dim anim As New DoubleAnimation With {
            .To = toValue,
            .Duration = TimeSpan.FromMilliseconds(durationMs),
            .AccelerationRatio = 0.1,
            .DecelerationRatio = 0.9
        }
        target.BeginAnimation(dp, anim)
    End Sub

    Private Sub UpdateFloatingLabel()
        ' The label rises when there is text or focus, so an empty but focused box still lifts it.
        ' The lift is half the control's height: a 40-unit-high control moves the label 20 units
        ' up.
        If Not String.IsNullOrEmpty(InnerTextBox.Text) OrElse InnerTextBox.IsFocused Then
            ' --- حالت بالا ---
            AnimateDouble(LabelTransform, TranslateTransform.YProperty, -ActualHeight / 2, 180)
            AnimateDouble(LabelScale, ScaleTransform.ScaleXProperty, 0.93, 180)
            AnimateDouble(LabelScale, ScaleTransform.ScaleYProperty, 0.93, 180)
            FloatingLabel.Background = TryFindResource("Color.Surface.Elevated")
            FloatingLabel.Foreground = TryFindResource("Color.Text.Floating")
        Else
            ' --- حالت پایین (placeholder) ---
            AnimateDouble(LabelTransform, TranslateTransform.YProperty, 0, 180)
            AnimateDouble(LabelScale, ScaleTransform.ScaleXProperty, 1.0, 180)
            AnimateDouble(LabelScale, ScaleTransform.ScaleYProperty, 1.0, 180)
            FloatingLabel.Foreground = TryFindResource("Color.Text.Disabled")
        End If
    End Sub

    Private Sub InnerTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        UpdateFloatingLabel()
        ' Re-raises the event with this control as sender but passes the inner box's event args
        ' unchanged.
        RaiseEvent TextChanged(Me, e) ' با raise کردن خود کنترل
    End Sub
    Private Sub InnerTextBox_GotFocus(sender As Object, e As Windows.RoutedEventArgs)
        UpdateFloatingLabel()
        MainBorder.BorderBrush = TryFindResource("Color.Border.Focus")
    End Sub
    Private Sub InnerTextBox_LostFocus(sender As Object, e As Windows.RoutedEventArgs)
        UpdateFloatingLabel()
        MainBorder.BorderBrush = TryFindResource("Color.Border.Floating")
    End Sub

    Protected Overrides Sub OnGotFocus(e As RoutedEventArgs)
        MyBase.OnGotFocus(e)
        InnerTextBox.Focus()
    End Sub
End Class
