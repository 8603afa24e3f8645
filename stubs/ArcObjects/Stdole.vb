' Stand-in for stdole (the OLE types of ArcObjects in the host ArcMap), not the real library: fonts and pictures as plain values.
Namespace stdole

    Public Interface IFontDisp
        Property Name As String
        Property Size As Decimal
        Property Bold As Boolean
        Property Italic As Boolean
        Property Underline As Boolean
        Property Strikethrough As Boolean
    End Interface

    ''' <summary>Width and Height are in HIMETRIC (0.01 mm); Handle is the bitmap handle.</summary>
    Public Interface IPictureDisp
        ReadOnly Property Handle As Integer
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface

    Public Class StdFont
        Implements IFontDisp
        Public Property Name As String = "Arial" Implements IFontDisp.Name
        Public Property Size As Decimal = 8 Implements IFontDisp.Size
        Public Property Bold As Boolean Implements IFontDisp.Bold
        Public Property Italic As Boolean Implements IFontDisp.Italic
        Public Property Underline As Boolean Implements IFontDisp.Underline
        Public Property Strikethrough As Boolean Implements IFontDisp.Strikethrough
    End Class

End Namespace
