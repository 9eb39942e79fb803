' Removes the check mark from a bound line by replacing every "| ✓ " with "| ", so "Copy | ✓ done"
' becomes "Copy | done". Null, non-string or blank input returns an empty string instead.
Imports System.Globalization
Imports System.Windows.Data

Public Class PhaseCompletionLineTextConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim text As String = TryCast(value, String)
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        Return text.Replace("| ✓ ", "| ", StringComparison.Ordinal)
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
