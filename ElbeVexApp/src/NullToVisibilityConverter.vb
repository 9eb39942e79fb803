' Maps a bound value to a Visibility. Null, or a string that is empty or only whitespace,
' collapses the element. Any other value, including a non-string object, leaves it visible.
' ConvertBack leaves the source untouched.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Converts null or empty string values to Visibility.Collapsed; otherwise Visibility.Visible.
''' </summary>
Public Class NullToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim str As String = TryCast(value, String)
        ' TryCast gives Nothing for non-strings, so a value such as the number 0 is shown as
        ' Visible.
        If value Is Nothing OrElse (str IsNot Nothing AndAlso String.IsNullOrWhiteSpace(str)) Then
            Return Visibility.Collapsed
        End If
        Return Visibility.Visible
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
