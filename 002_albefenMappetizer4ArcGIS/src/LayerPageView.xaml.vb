' WPF user control whose layout and elements come from its XAML markup.
Imports System.Windows.Controls

Namespace albefen.Mappetizer4ArcGIS
Public Class LayerPageView
    Inherits UserControl
    ''' <summary>
    ''' InitializeComponent loads the XAML; named elements exist only after it runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
