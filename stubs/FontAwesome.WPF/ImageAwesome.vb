' Stand-in for the FontAwesome.WPF icon library. The icon font is art that the project lacks, so
' ImageAwesome is a blank placeholder of its size.
Imports System.Windows
Imports System.Windows.Media

<Assembly: Markup.XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")>

Namespace FontAwesome.WPF
    Public Enum FontAwesomeIcon
        Eye
        ArrowRight
        ArrowLeft
    End Enum

    Public Class ImageAwesome : Inherits FrameworkElement
        Public Property Icon As FontAwesomeIcon
        Public Property Foreground As Brush
    End Class
End Namespace
