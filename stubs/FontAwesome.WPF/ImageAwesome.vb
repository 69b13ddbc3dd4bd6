' Stand-in for the FontAwesome.WPF package, which NuGet does not serve here: only what DFEAFIP's
' windows use, an ImageAwesome element whose Icon draws an eye.
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media

<Assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")>

Public Enum FontAwesomeIcon
    Eye
End Enum

Public Class ImageAwesome
    Inherits Image

    ' Outline of the eye with the pupil cut out of it.
    Private Shared ReadOnly ojo As Geometry = Geometry.Parse("F0 M0,8 C4,1 16,1 20,8 C16,15 4,15 0,8 Z M7,8 A3,3 0 1 0 13,8 A3,3 0 1 0 7,8 Z")

    Public Shared ReadOnly IconProperty As DependencyProperty =
        DependencyProperty.Register("Icon", GetType(FontAwesomeIcon), GetType(ImageAwesome),
                                    New PropertyMetadata(FontAwesomeIcon.Eye))

    ' Eye is the only icon, and the default: setting Icon="Eye" raises no change, so it is drawn here.
    Public Sub New()
        Source = New DrawingImage(New GeometryDrawing(Brushes.Black, Nothing, ojo))
    End Sub

    Public Property Icon As FontAwesomeIcon
        Get
            Return GetValue(IconProperty)
        End Get
        Set(value As FontAwesomeIcon)
            SetValue(IconProperty, value)
        End Set
    End Property

End Class
