' Stand-in for the MahApps.Metro control library: only the controls that the client's XAML uses.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

<Assembly: Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace MahApps.Metro.Controls
    Public Class MetroAnimatedSingleRowTabControl : Inherits TabControl
    End Class

    Public Class MetroProgressBar : Inherits ProgressBar
    End Class

    ''' <summary>
    ''' A button that shows its Items in a drop-down when clicked; a click on a button in the
    ''' drop-down closes it again.
    ''' </summary>
    Public Class DropDownButton : Inherits Button
        Private ReadOnly list As New ItemsControl
        Private ReadOnly dropDown As New Popup With {.Child = New Border With {.Child = list, .Background = SystemColors.WindowBrush, .BorderBrush = SystemColors.ActiveBorderBrush, .BorderThickness = New Thickness(1)}, .StaysOpen = False, .Placement = PlacementMode.Bottom}

        Public ReadOnly Property Items As ItemCollection
            Get
                Return list.Items
            End Get
        End Property

        Sub New()
            dropDown.PlacementTarget = Me
            list.AddHandler(ButtonBase.ClickEvent, New RoutedEventHandler(Sub() dropDown.IsOpen = False))
        End Sub

        Protected Overrides Sub OnClick()
            MyBase.OnClick()
            dropDown.IsOpen = True
        End Sub
    End Class
End Namespace
