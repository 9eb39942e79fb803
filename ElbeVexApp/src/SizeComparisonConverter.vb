' Formats two bound byte counts as "source → destination" text for a multi-binding, using
' LoggingProvider.FormatSize for each side. Missing, unset or unconvertible inputs give an empty
' string rather than an error. A source of zero shows only the destination size.
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization
Imports ElbeVex.Core

''' <summary>
''' Converts two byte values (source size and destination size) to a formatted string "Source → Dest".
''' </summary>
Public Class SizeComparisonConverter
    Implements IMultiValueConverter

    Public Function Convert(values As System.Object(), targetType As System.Type, parameter As System.Object, culture As System.Globalization.CultureInfo) As System.Object Implements IMultiValueConverter.Convert
        ' Fewer than two values cannot form a pair, so the result is blank.
        If values Is Nothing OrElse values.Length < 2 Then
            Return ""
        End If

        Try
            ' Handle unset bindings
            If values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue Then
                Return ""
            End If

            ' Convert.ToInt64 turns a null value into 0, so a null source falls into the
            ' destination-only branch. Non-numeric text throws and is caught below.
            Dim sourceSize As Long = System.Convert.ToInt64(values(0))
            Dim destSize As Long = System.Convert.ToInt64(values(1))

            ' If source size is 0, only show destination size
            If sourceSize = 0 Then
                Return LoggingProvider.FormatSize(destSize)
            End If

            Dim sourceFormatted As String = LoggingProvider.FormatSize(sourceSize)
            Dim destFormatted As String = LoggingProvider.FormatSize(destSize)

            Return $"{sourceFormatted} → {destFormatted}"
        Catch
            Return ""
        End Try
    End Function

    Public Function ConvertBack(value As System.Object, targetTypes As System.Type(), parameter As System.Object, culture As System.Globalization.CultureInfo) As System.Object() Implements IMultiValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
