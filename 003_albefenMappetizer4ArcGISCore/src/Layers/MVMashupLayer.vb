Imports System.Text
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto

Namespace Layers

    ''' <summary>
    ''' Represents a shareable (native) Mashuplayer.
    ''' The information is defined in the db xml file
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class MVMashupLayer
        Inherits MVLayer

        ''' <summary>
        ''' The service type decides the name, svg, css, script settings and identify handler. Types
        ''' other than Wikipedia, Panoramio and Routing give an empty list or empty string
        ''' everywhere.
        ''' </summary>
        Private _intWebServiceType As WebServiceTypeEnum

        ''' <summary>
        ''' Constructor
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub New(ID As String, webServiceType As WebServiceTypeEnum)
            ' No map layer stands behind a mashup layer, so Nothing is passed and the given ID
            ' identifies it.
            MyBase.New(Nothing, LayerTypeEnum.LayerTypeMashup, ID)
            MyBase.Valid = True
            _intWebServiceType = webServiceType
            ' These start values drive the script settings. A layer outside the legend emits
            ' InLegend:false, and a hidden layer emits Visible:false.
            MyBase.IsLayerPartOfLegend = False
            Me.IsLayerVisible = False
            MyBase.CanTile = False
        End Sub

        ''' <summary>
        ''' In case of a mashuplayer the predefined name will be used as name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property Name As String
            Get
                Return GetLayerNameForWebServiceType(_intWebServiceType)
            End Get
        End Property

        ''' <summary>
        ''' Mashuplayer will be active by default
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>Returns always true</remarks>
        Public Overrides ReadOnly Property IsActive As Boolean
            Get
                'Mashuplayers are always active
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Returns the name for the given webservice type
        ''' </summary>
        ''' <param name="webServiceType"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetLayerNameForWebServiceType(webServiceType As WebServiceTypeEnum) As String
            ' Example: WebServiceTypeRouting gives "RoutingLayer". Name and the script Layertype
            ' value both come from here, so renaming an enum member changes the emitted text.
            Return webServiceType.ToString.Replace("WebServiceType", String.Empty) & "Layer"
        End Function

        ''' <summary>
        ''' Renders the svg file
        ''' </summary>
        ''' <param name="mvProject" />
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetSvgCode(mvProject As MVProject) As List(Of XElement)
            'Svg layers for the different mashuplayer
            Select Case _intWebServiceType
                Case WebServiceTypeEnum.WebServiceTypeWikipedia
                    Return GetSvgCodeWikipedia(mvProject)
                ' Panoramio uses the same svg path as Wikipedia. Only its identify key differs.
                Case WebServiceTypeEnum.WebServiceTypePanoramio
                    Return GetSvgCodeWikipedia(mvProject)
                Case WebServiceTypeEnum.WebServiceTypeRouting
                    Return GetSvgCodeRouting(mvProject)
                Case Else
                    Return New List(Of XElement)
            End Select
        End Function

        ''' <summary>
        ''' Creates the shareable css setting for the given layer
        ''' </summary>        
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetCSSSettings(highlightColor As String) As String
            ' These selectors only match if the svg document contains the ids WikiLayer, PrLayer
            ' and thro and a filter with id imgHover.
            Dim strTransitionSettings As String = "-ms-transition: all 1s ease; -webkit-transition: all 1s ease; -moz-transition: all 1s ease;"
            Select Case _intWebServiceType
                Case WebServiceTypeEnum.WebServiceTypeWikipedia
                    Return "#WikiLayer *:hover" & "{ filter:url(#imgHover); " & strTransitionSettings & "}"
                Case WebServiceTypeEnum.WebServiceTypePanoramio
                    Return "#PrLayer *:hover" & "{ filter:url(#imgHover); " & strTransitionSettings & "}"
                Case WebServiceTypeEnum.WebServiceTypeRouting
                    ' highlightColor is inserted unchanged into the stroke value, so it must
                    ' already be a valid CSS colour.
                    Return "#thro" & " *:hover{ stroke:" & highlightColor & "; " & strTransitionSettings & "}"
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Returns the Js settings
        ''' </summary>
        ''' <returns>Js code for the layer as string</returns>
        ''' <remarks></remarks>
        Protected Overrides Function GetJSSettingsAsList() As String
            Select Case _intWebServiceType
                Case WebServiceTypeEnum.WebServiceTypeWikipedia
                    Return GetJSSettingsWikipediaAsList()
                Case WebServiceTypeEnum.WebServiceTypePanoramio
                    Return GetJSSettingsWikipediaAsList()
                Case WebServiceTypeEnum.WebServiceTypeRouting
                    Return GetJSSettingsRoutingAsList()
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Creates the additional js settings for the mashup layer
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function GetAdditionalJSSettings() As String
            Select Case _intWebServiceType
                Case WebServiceTypeEnum.WebServiceTypePanoramio
                    Return "  //l.imgCount = 50;" ' this might be used in the future to set the amount of images to request from Panoramio
                Case Else
                    Return String.Empty
            End Select
        End Function

        Public Overrides Function ToString() As String
            Return Me.Name
        End Function

        ''' <summary>
        ''' Returns the Wikipedialayer in Js. The extra image layer will be shared in svg. Thus
        ''' no import of any images is neccessary
        ''' </summary>
        ''' <returns>Wikipedialayer string in js</returns>
        ''' <remarks></remarks>
        Private Function GetJSSettingsWikipediaAsList() As String
            Dim objValueList As New StringBuilder
            ' Every entry starts with a comma, and Substring(1) cuts the first one. For example
            ' ",TurnedOn:false,Layertype:""WikipediaLayer""" becomes
            ' "TurnedOn:false,Layertype:""WikipediaLayer""". TurnedOn is always appended, so the
            ' result is never empty.
            If Not Me.IsLayerPartOfLegend Then objValueList.Append(",InLegend:false")
            objValueList.Append(",TurnedOn:false")
            If Not Me.IsLayerVisible Then objValueList.Append(",Visible:false")
            objValueList.Append(",Layertype:""" & GetLayerNameForWebServiceType(_intWebServiceType) & """")
            If objValueList.Length > 0 Then Return objValueList.ToString.Substring(1)
            Return String.Empty
        End Function

        ''' <summary>
        ''' Creates the Svg render code for the wikipedia layer
        ''' </summary>
        ''' <param name="objMVProject"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSvgCodeWikipedia(objMVProject As MVProject) As List(Of XElement)

            'first export the settings as you would for a normal layer
            Dim lstElements As List(Of XElement) = MyBase.GetSvgCode(objMVProject)

            'replace group with a hyperlink group
            Dim objOldGElement As XElement = lstElements(1)
            ' The base output must hold at least two elements, with the layer group at index 1.
            ' Wikipedia marks image and fill here, while routing marks path,image and stroke.
            objOldGElement.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", "image"))
            objOldGElement.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", "fill"))
            AddIdentifyAttributes(objOldGElement)
            AddMouseOverAttributes(objOldGElement)

            'create the hyperlink
            Dim aEle As XElement = <a focusHighlight="none" xmlns="http://www.w3.org/2000/svg">
                                       <%= objOldGElement %>
                                   </a>

            '...add the group inside the link..
            '...add the link to the result..
            '...remove the group..
            lstElements.Remove(objOldGElement)
            ' The group now sits inside the link, so it is taken out of the list and the link is
            ' appended. The wrapped group therefore ends up last in the result.
            lstElements.Add(aEle)

            'done
            Return lstElements

        End Function

        ''' <summary>
        ''' Returns the Routing layer in Js. The routing layer is svg only.
        ''' </summary>
        ''' <returns>Routing layer string in js</returns>
        ''' <remarks></remarks>
        Private Function GetJSSettingsRoutingAsList() As String
            Dim objValueList As New StringBuilder
            ' Routing entries have no leading comma to trim. When the layer is part of the legend,
            ' the result is empty.
            If Not Me.IsLayerPartOfLegend Then objValueList.Append("InLegend:false")
            Return objValueList.ToString
        End Function

        ''' <summary>
        ''' Creates the Svg render code for the routing layer
        ''' </summary>
        ''' <param name="objMVProject"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSvgCodeRouting(objMVProject As MVProject) As List(Of XElement)
            'first export the settings as you would for a normal layer
            Dim lstElements As List(Of XElement) = MyBase.GetSvgCode(objMVProject)

            'add relevant settings to group
            Dim objOldGElement As XElement = lstElements(1)
            objOldGElement.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", "path,image"))
            objOldGElement.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", "stroke"))
            'add svg identify attributes
            AddIdentifyAttributes(objOldGElement)


            'add mouse over and mouse over style
            AddMouseOverAttributes(objOldGElement)

            'create the hyperlink
            Dim aEle As XElement = <a focusHighlight="none" xmlns="http://www.w3.org/2000/svg">
                                       <%= objOldGElement %>
                                   </a>

            '...add the group inside the link..
            '...add the link to the result..
            '...remove the group..
            lstElements.Remove(objOldGElement)
            lstElements.Add(aEle)

            Return lstElements
        End Function


        ''' <summary>
        ''' Adds the identify attributes to the Svg
        ''' </summary>
        ''' <param name="objGEle"></param>
        ''' <remarks></remarks>
        Private Sub AddIdentifyAttributes(objGEle As XElement)
            ' focusHighlight="none" is set on the group as well as on the surrounding link.
            objGEle.Add(New XAttribute("focusHighlight", "none"))
            'set the onmouseup event for identify
            'identify is supported for wiki, panoramio and routing service
            Select Case _intWebServiceType
                Case WebServiceTypeEnum.WebServiceTypeWikipedia
                    ' Each type passes its own key to parent.mv_identify. Other types get no
                    ' onmouseup, but they still get the pointer cursor.
                    objGEle.Add(New XAttribute("onmouseup", "parent.mv_identify(evt,'wiki');"))
                Case WebServiceTypeEnum.WebServiceTypePanoramio
                    objGEle.Add(New XAttribute("onmouseup", "parent.mv_identify(evt,'pano');"))
                Case WebServiceTypeEnum.WebServiceTypeRouting
                    objGEle.Add(New XAttribute("onmouseup", "parent.mv_identify(evt,'route');"))
            End Select
            objGEle.Add(New XAttribute("cursor", "pointer"))
        End Sub


        ''' <summary>
        ''' Adds mouse over and mouse over style attributes for the svg elements
        ''' </summary>
        ''' <param name="objGEle"></param>
        ''' <remarks></remarks>
        Private Sub AddMouseOverAttributes(objGEle As XElement)
            'set the onmouseover and onmouseout event for identify
            'identify is currently only supported for routing service
            Dim strOnmouseOver As New StringBuilder
            objGEle.Add(New XAttribute("onmouseover", strOnmouseOver.ToString))

            strOnmouseOver = New StringBuilder
            ' Leaving a shape always calls parent.mv_mapTipOut, whatever the service type.
            strOnmouseOver.Append("parent.mv_mapTipOut();")
            objGEle.Add(New XAttribute("onmouseout", strOnmouseOver.ToString))
        End Sub


    End Class
End Namespace
