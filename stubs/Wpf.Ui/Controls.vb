' Stand-in for the WPF-UI library (XAML namespace http://schemas.lepo.co/wpfui/2022/xaml), which no
' registry here serves. It holds only what LorraVex uses, each control a plain WPF control.
Imports System.Windows.Markup

<Assembly: XmlnsDefinition("http://schemas.lepo.co/wpfui/2022/xaml", "Wpf.Ui.Controls")>

Namespace Wpf.Ui.Controls
    Public Class ToggleSwitch
        Inherits System.Windows.Controls.Primitives.ToggleButton
    End Class

    Public Class TextBlock
        Inherits System.Windows.Controls.TextBlock
    End Class

    Public Class HyperlinkButton
        Inherits System.Windows.Controls.Button
    End Class

    Public Class Card
        Inherits System.Windows.Controls.ContentControl
    End Class

    Public Class Button
        Inherits System.Windows.Controls.Button
    End Class

    Public Class TextBox
        Inherits System.Windows.Controls.TextBox
    End Class
End Namespace

Namespace Wpf.Ui.Appearance
    Public Enum ApplicationTheme
        Light
    End Enum
End Namespace
