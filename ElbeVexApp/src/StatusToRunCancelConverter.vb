' Picks the run/cancel button label from a job's status text. The status is lower-cased, and if it
' contains any in-progress fragment the result is "Cancel". Matching is by substring, so
' "Initializing" or "Preparing" also match. Any other text, null or a non-string gives "Run Now".
Imports System.Windows.Data
Imports System.Globalization

''' <summary>
''' Converts backup status to display run/cancel button text.
''' </summary>
Public Class StatusToRunCancelConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim status As String = If(TryCast(value, String), "").ToLower()
        If status.Contains("running") OrElse status.Contains("snapshot") OrElse status.Contains("initializ") OrElse status.Contains("prep") OrElse status.Contains("staging") OrElse status.Contains("compress") OrElse status.Contains("uploading") Then Return "Cancel"
        Return "Run Now"
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
