Imports System.Globalization

''' <summary>
''' Shows a Double as money in the current culture and reads the typed text back.
''' </summary>
Public Class MoneyConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return CDbl(value).ToString("C", CultureInfo.CurrentCulture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim Result As Double
        If Double.TryParse(CStr(value), NumberStyles.Currency, CultureInfo.CurrentCulture, Result) Then Return Result
        Return DependencyProperty.UnsetValue
    End Function

End Class

''' <summary>
''' Fills the ellipse beside a player: green while the player is Active, clear otherwise.
''' </summary>
Public Class MidiFillConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If CBool(value) Then Return Brushes.Green
        Return Brushes.Transparent
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
