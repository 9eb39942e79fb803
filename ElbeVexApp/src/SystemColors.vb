''' <summary>
''' The Windows colours MultiFolderPickerWindow.xaml binds to through x:Static local:SystemColors.Current.
''' </summary>
Public Class SystemColors
    ''' <summary>
    ''' One shared instance, so every x:Static binding reads the same values.
    ''' </summary>
    Public Shared ReadOnly Property Current As New SystemColors()

    ''' <summary>
    ''' Each initializer reads System.Windows.SystemColors once, when Current is built.
    ''' </summary>
    Public ReadOnly Property SystemAccentColorBrush As Brush = System.Windows.SystemColors.HighlightBrush
    Public ReadOnly Property TextFillColorPrimaryBrush As Brush = System.Windows.SystemColors.ControlTextBrush
    Public ReadOnly Property AccentTextFillColorPrimaryBrush As Brush = System.Windows.SystemColors.HotTrackBrush
    Public ReadOnly Property ForegroundColor As Color = System.Windows.SystemColors.GrayTextColor
End Class
