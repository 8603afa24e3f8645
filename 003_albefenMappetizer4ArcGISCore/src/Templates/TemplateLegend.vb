Imports System.Xml.Serialization

Namespace Templates
    ''' <summary>
    ''' Legend settings. Width and Height are worked out anew on every export and are not saved.
    ''' </summary>
    Public Class TemplateLegend
        Private _arrLayerActivatingIcons As String() = {"far fa-check-square", "far fa-square"}

        Public Sub New()
            IsActivated = True
            Handling = LegendHandlingEnum.LegHandlingAsArcMap
            LegendNewPageWidth = 250
        End Sub

        Public Property IsActivated As Boolean
        Public Property Handling As LegendHandlingEnum
        Friend Property Width As Integer
        Friend Property Height As Integer
        ''' <summary>
        ''' Legend width used when a layer's legend is a slider.
        ''' </summary>
        Friend Property LegendNewPageWidth As Integer

        ''' <summary>
        ''' Font Awesome classes for a layer turned on [0] and off [1]. A shorter array is padded
        ''' with empty entries, so both indexes can always be read.
        ''' </summary>
        <XmlIgnore()>
        Public Property LayerActivatingIcons As String()
            Get
                If _arrLayerActivatingIcons.Length >= 2 Then Return _arrLayerActivatingIcons
                Dim arrIcons As String() = {String.Empty, String.Empty}
                _arrLayerActivatingIcons.CopyTo(arrIcons, 0)
                Return arrIcons
            End Get
            Set(value As String())
                _arrLayerActivatingIcons = If(value, New String() {})
            End Set
        End Property

        Friend Sub DeSerialize(rootEle As XElement)
            Dim eleTemplate As XElement = rootEle.Element("LegendTemplate")
            If eleTemplate Is Nothing Then Return
            Helpers.IOHelpers.DoDeSerialize(Me, eleTemplate)
            If eleTemplate.Element("LayerActivatingIcons") IsNot Nothing Then LayerActivatingIcons = eleTemplate.Element("LayerActivatingIcons").Value.Split(","c)
        End Sub

        Friend Sub Serialize(xmlWriter As System.Xml.XmlWriter)
            xmlWriter.WriteStartElement("LegendTemplate")
            Helpers.IOHelpers.DoSerialize(Me, xmlWriter)
            xmlWriter.WriteElementString("LayerActivatingIcons", String.Join(",", _arrLayerActivatingIcons))
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub
    End Class
End Namespace
