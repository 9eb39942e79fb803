''' <summary>
''' Displays fixed version and release-date text, set once during construction.
''' </summary>
Public Class AboutPage
    Inherits Page

    Public Sub New()
        InitializeComponent()
        ' Must follow InitializeComponent, which creates the text blocks.
        LoadAppInfo()
    End Sub

    Private Sub LoadAppInfo()
        VersionTextBlock.Text = "1.5"
        ReleaseDateTextBlock.Text = "10-04-2026"
    End Sub

End Class
