' Holds one installed browser for a bindable, checkable list: its name, executable path and a
' checked flag. The icon is looked up by name through WizardViewModel, and equality considers only
' the path.
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace albefen.Mappetizer4ArcGIS
Public Class InstalledBrowsersEntry
    Private _BrowserName As String
    Public Property BrowserName() As String
        Get
            Return _BrowserName
        End Get
        Set(ByVal value As String)
            _BrowserName = value
        End Set
    End Property

    Private _Path As String
    Public Property Path() As String
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    Private _Checked As Boolean
    Public Property Checked() As Boolean
        Get
            Return _Checked
        End Get
        Set(ByVal value As Boolean)
            _Checked = value
        End Set
    End Property

    Public ReadOnly Property Icon() As Image
        Get
            ' Each read builds a new Image element, so every binding gets its own instance.
            ' Stretch.None shows the icon at its native size.
            Return New Image() With {.Stretch = Stretch.None, .Source = WizardViewModel.GetBrowserIcon(BrowserName)}
        End Get
    End Property

    ''' <summary>
    ''' Entries with the same Path count as equal even if their names or Checked flags differ.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As InstalledBrowsersEntry = TryCast(obj, InstalledBrowsersEntry)
        Return other IsNot Nothing AndAlso other.Path = Me.Path
    End Function
End Class
End Namespace
