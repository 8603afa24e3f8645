' Holds the display settings for a point cluster symbol, with R derived as half of Width.
Namespace Tools
Friend Structure PointCluster
    
    Friend Property Color As String
    Friend Property Min As Integer
    Friend Property Max As Integer
    Friend Property Width As Integer
    Friend Property Height As Integer
    Friend Property ClickEvent As String
    Friend Property Source As String
    Friend Property Style As String
    Friend Property Type As String

    ReadOnly Property R As Integer
        Get
            ' CInt rounds halves to even, so Width 5 gives R 2 and Width 7 gives R 4.
            R = CInt(Width / 2)
        End Get
    End Property

End Structure
End Namespace
