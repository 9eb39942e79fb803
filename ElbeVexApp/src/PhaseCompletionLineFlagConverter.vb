' Reports as a Boolean whether a bound text line contains the marker "| ✓ ", compared ordinally.
' Null, non-string or blank input gives False. It pairs with the text converter that strips the
' same marker.
Imports System.Globalization
Imports System.Windows.Data

Public Class PhaseCompletionLineFlagConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim text As String = TryCast(value, String)
        Return Not String.IsNullOrWhiteSpace(text) AndAlso text.Contains("| ✓ ", StringComparison.Ordinal)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
