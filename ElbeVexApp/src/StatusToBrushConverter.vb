' Turns a job status string into the brush for one part of a status display, so one status value
' can color both an accent bar and a badge in WPF bindings. Each converter instance is set to a
' Role, typically in XAML, and Convert picks a color first by the exact status text, then by that
' role. Three statuses take their strong color from application resources, so those brush keys
' must be present in Application.Current.Resources before any binding runs. Conversion only runs
' one way.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Globalization

''' <summary>
''' The same status yields a different shade for each role: a strong color for the accent bar, a
''' pale fill and a slightly darker border for the badge, and a strong text color.
''' </summary>
Public Enum StatusBrushRole
    AccentBar = 0
    BadgeBackground = 1
    BadgeBorder = 2
    BadgeText = 3
End Enum

Public Class StatusToBrushConverter
    Implements IValueConverter

    ''' <summary>
    ''' When it is never set, the role is AccentBar, because that member is zero.
    ''' </summary>
    Public Property Role As StatusBrushRole

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null or non-string value becomes an empty string, so it falls through to the neutral
        ' gray colors in the final Case Else.
        Dim status = TryCast(value, String)
        If status Is Nothing Then status = ""

        ' Statuses must match this text exactly; for example "Running..." needs its three trailing
        ' dots.
        Select Case status
            Case "Failed"
                Select Case Role
                    Case StatusBrushRole.AccentBar
                        Return CType(System.Windows.Application.Current.Resources("MutedRedBrush"), Brush)
                    Case StatusBrushRole.BadgeBackground
                        ' Each call creates a new brush here, unlike the shared resource brushes.
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(253, 236, 234))
                    Case StatusBrushRole.BadgeBorder
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(245, 198, 192))
                    ' Only BadgeText is left at this point, so it gets the dark red.
                    Case Else
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(180, 35, 24))
                End Select

            ' Cancelled uses the same grays as an unrecognized status.
            Case "Cancelled"
                Select Case Role
                    ' BadgeBackground goes to Case Else and gets the pale gray fill.
                    Case StatusBrushRole.AccentBar, StatusBrushRole.BadgeText
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(138, 138, 138))
                    Case StatusBrushRole.BadgeBorder
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(218, 223, 227))
                    Case Else
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(241, 243, 244))
                End Select

            Case "Running..."
                Select Case Role
                    Case StatusBrushRole.AccentBar, StatusBrushRole.BadgeText
                        Return CType(System.Windows.Application.Current.Resources("BrandOrangeBrush"), Brush)
                    Case StatusBrushRole.BadgeBorder
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 221, 176))
                    Case Else
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 244, 230))
                End Select

            Case "Success"
                Select Case Role
                    Case StatusBrushRole.AccentBar
                        Return CType(System.Windows.Application.Current.Resources("BrandGreenBrush"), Brush)
                    Case StatusBrushRole.BadgeBackground
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(232, 245, 233))
                    Case StatusBrushRole.BadgeBorder
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(207, 232, 211))
                    Case Else
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(31, 122, 53))
                End Select

            Case Else
                Select Case Role
                    Case StatusBrushRole.AccentBar, StatusBrushRole.BadgeText
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(138, 138, 138))
                    Case StatusBrushRole.BadgeBorder
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(218, 223, 227))
                    Case Else
                        Return New SolidColorBrush(System.Windows.Media.Color.FromRgb(241, 243, 244))
                End Select
        End Select
    End Function

    ''' <summary>
    ''' This always throws, so the converter works only in OneWay or OneTime bindings.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
