' Simple holder for a string ID and Name pair, with plain get/set properties and no validation or
' change notification.
Namespace albefen.Mappetizer4ArcGIS
    Public Class SearchLayer

#Region "Properties"
        Private _ID As String
        Private _Name As String
        Public Property ID As String
            Get
                Return _ID
            End Get
            Set(ByVal value As String)
                _ID = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property

#End Region


    End Class
End Namespace
