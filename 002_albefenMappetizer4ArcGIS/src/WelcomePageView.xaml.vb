' Code-behind for the welcome page, adding no members beyond its markup.
Namespace albefen.Mappetizer4ArcGIS
Public Class WelcomePageView
End Class
End Namespace
