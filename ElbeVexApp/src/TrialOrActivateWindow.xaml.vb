' A modal dialog that stores the user's pick in Selection and closes. Either choice button sets
' DialogResult True, and Close sets it False while leaving Selection at None.
Imports System.Windows
Imports System.Windows.Controls

Public Class TrialOrActivateWindow
    Inherits Window

    Public Enum UserChoice
        None
        Evaluate
        Activate
    End Enum

    Public Property Selection As UserChoice = UserChoice.None

    Private Sub BtnEvaluate_Click(sender As Object, e As RoutedEventArgs)
        Selection = UserChoice.Evaluate
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnActivate_Click(sender As Object, e As RoutedEventArgs)
        Selection = UserChoice.Activate
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        ' Setting DialogResult throws unless the window was opened with ShowDialog.
        Me.DialogResult = False
        Me.Close()
    End Sub
End Class
