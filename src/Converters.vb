Imports System.Globalization

Namespace Converters

    ''' <summary>
    ''' True gives Visible, anything else Collapsed.
    ''' </summary>
    Public Class BooleanToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' AndAlso stops before CBool when value is not a Boolean, so Nothing or a string such
            ' as "True" gives Collapsed rather than being converted.
            Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Visible, Visibility.Collapsed)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' Binding.DoNothing leaves the source untouched, so a TwoWay binding through this
            ' converter never writes back.
            Return Binding.DoNothing
        End Function
    End Class

    ''' <summary>
    ''' True gives Collapsed, anything else Visible.
    ''' </summary>
    Public Class NegateBooleanToVisibilityConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Same test as BooleanToVisibilityConverter with the results swapped, so Nothing or a
            ' non-Boolean gives Visible here.
            Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return Binding.DoNothing
        End Function
    End Class

End Namespace

''' <summary>
''' Shows a slider's value as a whole percent, e.g. 125.4 gives "125%".
''' </summary>
Public Class SliderToPercentConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Math.Round(System.Convert.ToDouble(value)).ToString() & "%"
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
