' Maps the two activation states to integers, zero meaning activated.
Namespace albefen.Mappetizer4ArcGIS
    Public Enum RadioButtonEnum As Integer
        IsActivated = 0
        IsNotActivated = 1
    End Enum
End Namespace
