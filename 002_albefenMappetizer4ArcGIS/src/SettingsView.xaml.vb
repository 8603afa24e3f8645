' Declares a settings view class with no members or base type of its own.
Imports System.Windows
Imports System.Windows.Controls


Namespace albefen.Mappetizer4ArcGIS
Public Class SettingsView
End Class
End Namespace
