Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' A notice in the dispatch board's list: a click runs the first action, a double-click the
''' second.
''' </summary>
Public Class Notification
    Private first As Action
    Private second As Action

    Public Sub New(text As String, colour As Color, first As Action, second As Action)
        InitializeComponent()
        Me.LBL_text.Text = text
        Me.BRD_back.Background = New SolidColorBrush(colour)
        Me.first = first
        Me.second = second
    End Sub

    Private Sub Notification_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonDown
        If e.ClickCount = 2 Then second() Else first()
    End Sub
End Class
