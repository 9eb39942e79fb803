Imports System.Windows.Data
Imports System.Globalization
Imports ElbeVex.Core

''' <summary>
''' Converts a numeric byte value to a formatted size string for display in DataGrid columns.
''' </summary>
Public Class ByteToSizeConverter
    Implements IValueConverter

    ''' <summary>
    ''' Converts bytes value to formatted size string (e.g., "1.5 GB").
    ''' </summary>
    Public Function Convert(value As System.Object, targetType As System.Type, parameter As System.Object, culture As System.Globalization.CultureInfo) As System.Object Implements IValueConverter.Convert
        ' A missing value shows as zero bytes rather than blank.
        If value Is Nothing Then Return "0.00 B"

        Dim bytes As Long
        ' The value is parsed from its ToString form, so integers of any type work. Fractional or
        ' out-of-range values fail to parse and show "0.00 B".
        If Long.TryParse(value.ToString(), bytes) Then
            Return LoggingProvider.FormatSize(bytes)
        End If

        Return "0.00 B"
    End Function

    ''' <summary>
    ''' Conversion back is not supported.
    ''' </summary>
    Public Function ConvertBack(value As System.Object, targetType As System.Type, parameter As System.Object, culture As System.Globalization.CultureInfo) As System.Object Implements IValueConverter.ConvertBack
        Return System.Windows.Data.Binding.DoNothing
    End Function
End Class
