' Stand-in for Telerik UI for WPF, which no registry here serves: the controls and palette that
' BootStuff 6 uses, over WPF's own DataGrid and ComboBox.
<Assembly: Markup.XmlnsDefinition("http://schemas.telerik.com/2008/xaml/presentation", "Telerik.Windows.Controls")>

''' <summary>A grid of items: WPF's DataGrid, with the group panel setting that XAML sets.</summary>
Public Class RadGridView
    Inherits DataGrid

    ''' <summary>Kept for the XAML that sets it; this grid has no group panel to show.</summary>
    Public Property ShowGroupPanel As Boolean
End Class

''' <summary>A drop-down list: WPF's ComboBox.</summary>
Public Class RadComboBox
    Inherits ComboBox
End Class

''' <summary>The colours of the Office 2019 theme in use (the light variant).</summary>
Public Class Office2019Palette
    Public Shared ReadOnly Property Palette As New Office2019Palette

    Public Property MainBackgroundColor As Color = Colors.White
    Public Property MainForegroundColor As Color = Colors.Black
End Class
