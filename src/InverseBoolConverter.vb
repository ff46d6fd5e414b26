Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Negates a Boolean: the Free button of the card index is enabled for slots that are not free.
''' </summary>
Public Class InverseBoolConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return Not CBool(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Not CBool(value)
    End Function
End Class
