Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Converts DateTime? values to a user-friendly date and time display.
''' Shows "N/A" for null or DBNull values, rather than requiring null checks in XAML.
''' </summary>
Public Class DateDisplayConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Handle null or DBNull
        If value Is Nothing OrElse IsDBNull(value) Then
            Return "N/A"
        End If

        ' Handle DateTime values (including nullable DateTime?)
        If TypeOf value Is DateTime Then
            Dim dtValue As DateTime = CType(value, DateTime)
            ' DateTime.MinValue is treated as an unset date.
            If dtValue = DateTime.MinValue Then
                Return "N/A"
            End If

            ' Return full date and time in format dd-MM-yyyy HH:mm
            Return dtValue.ToString("dd-MM-yyyy HH:mm")
        End If

        ' Any value that is not a DateTime, such as a string, also shows "N/A".
        Return "N/A"
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
