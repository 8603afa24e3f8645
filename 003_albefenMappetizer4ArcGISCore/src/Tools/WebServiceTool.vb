' Tracks which web services are selected for an export and writes their credit text and toolbar
' markup. WebService pairs a service type with a display name, taken from
' WebServiceTool.GetNameFromServiceType, and a fixed HTML credit line. WebServiceTool keeps the
' selected services in a list in which Add allows each type only once. It reports itself activated
' only when CanActivated holds and the list is non-empty, and it joins the credit lines for the
' site information. Save writes markup only for routing, an address search and routing panel
' driven by client-side mv_OSMNominatim calls; serialization writes one child element per service,
' and deserialization rebuilds the list from the child values.
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Util
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports System.IO
Imports System.Xml

Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports System.Xml.Linq
Imports System.Text


Namespace Tools
    ''' <summary>
    ''' One selected service. Its name is computed once, in the constructor, from the type.
    ''' </summary>
    Friend Class WebService
        Private _intWebServiceType As WebServiceTypeEnum

        Private _strName As String = String.Empty


        Friend Sub New(ByVal webServiceType As WebServiceTypeEnum)
            _intWebServiceType = webServiceType
            _strName = WebServiceTool.GetNameFromServiceType(webServiceType)
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _strName
            End Get
        End Property

        ''' <summary>
        ''' Fixed HTML credit for the weather, routing and Wikipedia types. Every other type returns
        ''' an empty string.
        ''' </summary>
        Friend ReadOnly Property Credits As String
            Get
                Select Case _intWebServiceType
                    Case WebServiceTypeEnum.WebServiceTypeRouting
                        Return "<a href=""http://www.openstreetmap.org/"" target=""_blank"">OpenStreetMap</a> under <a href=""http://creativecommons.org/licenses/by-sa/2.0/"" target=""_blank"">CC-BY-SA License</a>"
                    Case WebServiceTypeEnum.WebServiceTypeWeather
                        Return "<a href=""http://www.geonames.org/"" target=""_blank"">GeoNames</a> under <a href=""http://creativecommons.org/licenses/by/3.0/"" target=""_blank"">CC-License</a>"
                    Case WebServiceTypeEnum.WebServiceTypeWikipedia
                        Return "<a href=""http://www.wikipedia.org/"" target=""_blank"">Wikipedia</a>. All texts under the GNU Free Documentation License."
                End Select

                Return String.Empty
            End Get
        End Property

        Property Type As WebServiceTypeEnum
            Get
                Return _intWebServiceType
            End Get
            Set(value As WebServiceTypeEnum)
            End Set
        End Property
    End Class


    Public Class WebServiceTool
        Inherits BaseTool


        Const MaxWidth As Integer = 300

        Private _lstWebServices As New List(Of WebService)

        ''' <summary>
        ''' Panel width in pixels. WriteRouting uses it to size the address inputs.
        ''' </summary>
        Friend Property Width As Integer

        ''' <summary>
        ''' Activation cannot be assigned. It follows CanActivated and whether at least one service
        ''' is selected.
        ''' </summary>
        Overrides Property IsActivated As Boolean
            Get
                If CanActivated Then
                    Return _lstWebServices.Count > 0
                Else
                    Return False
                End If
            End Get
            Set(value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Appends each selected service's credit followed by &lt;br&gt;, in list order. Returns
        ''' empty when the tool is not activated.
        ''' </summary>
        Public ReadOnly Property Credits() As String
            Get
                If Not IsActivated Then
                    Return String.Empty
                End If

                If _lstWebServices.Count = 0 Then
                    Return String.Empty
                End If

                Dim strBuilder As StringBuilder
                strBuilder = New Text.StringBuilder

                For Each webService As WebService In _lstWebServices
                    strBuilder.Append(webService.Credits & "<br>")
                Next

                Return strBuilder.ToString
            End Get
        End Property


        ''' <summary>
        ''' Weather and routing have fixed names. Every other type is the enum name without its
        ''' "WebServiceType" prefix, for example WebServiceTypeWikipedia gives "Wikipedia".
        ''' </summary>
        Public Shared Function GetNameFromServiceType(ByVal webServiceType As WebServiceTypeEnum) As String
            Select Case webServiceType
                Case WebServiceTypeEnum.WebServiceTypeWeather
                    Return "WeatherService" 'GeoNames 
                Case WebServiceTypeEnum.WebServiceTypeRouting
                    Return "LocationSearch / RoutingService (OpenStreetMap)"
                Case Else
                    Return webServiceType.ToString.Replace("WebServiceType", String.Empty)
            End Select
        End Function


        'FOR THE OLD WEBSERVICES in Views -> now hardcoded
        Public Sub Add(ByVal webServiceType As WebServiceTypeEnum)
            ' The Contains check keeps at most one entry per type, so repeated calls for the same
            ' type change nothing.
            If Not Me.Contains(webServiceType) Then
                _lstWebServices.Add(New WebService(webServiceType))
            End If
        End Sub

        ''' <summary>
        ''' Finds the first entry of the given type and removes it after the loop. Removing inside
        ''' the For Each would modify the list while it is being enumerated.
        ''' </summary>
        Public Sub Remove(ByVal webServiceType As WebServiceTypeEnum)
            If _lstWebServices.Count = 0 Then
                Return
            End If

            Dim webService As WebService = Nothing

            For Each serv As WebService In _lstWebServices
                If serv.Type = webServiceType Then
                    webService = serv
                    Exit For
                End If
            Next

            If Not webService Is Nothing Then
                _lstWebServices.Remove(webService)
            End If
        End Sub


        Public Function Contains(ByVal webServiceType As WebServiceTypeEnum) As Boolean
            If _lstWebServices.Count = 0 Then
                Return False
            End If

            ' True when any entry's Type equals the requested type.
            Return _lstWebServices.Exists(Function(lyr As WebService) lyr.Type = webServiceType)
        End Function


        ''' <summary>
        ''' Only routing writes markup. Wikipedia, Panoramio and weather write nothing here, and a
        ''' type that is not selected writes nothing at all.
        ''' </summary>
        Friend Sub Save(ByVal objWrite As System.IO.StreamWriter, ByVal exportProject As MVProject, ByVal webServiceType As WebServiceTypeEnum)
            If Contains(webServiceType) Then

                Select Case webServiceType

                    Case WebServiceTypeEnum.WebServiceTypeWikipedia, WebServiceTypeEnum.WebServiceTypePanoramio, WebServiceTypeEnum.WebServiceTypeWeather
                        ' No Button in Toolbar

                    Case WebServiceTypeEnum.WebServiceTypeRouting
                        WriteRouting(objWrite, exportProject)

                End Select
            End If
        End Sub


        Private Sub WriteRouting(ByVal objWrite As System.IO.StreamWriter, ByVal objMVProject As MVProject)
            ' The text inputs are 90 px narrower than the panel, for example Width 300 gives
            ' 210px. The 17 px marker icon and the clear button share the input's line.
            Dim width As String = (Me.Width - 90).ToString()

            ' First address block. The form's onSubmit returns the result of
            ' mv_OSMNominatim.doNominatim for this input, and that return value decides whether
            ' the browser goes on to submit the form.
            objWrite.WriteLine("<div>")
            objWrite.WriteLine(GetLanguageText(objMVProject.Language, "Routing/Address") & ":<br />")
            objWrite.WriteLine("<form id=""MVaddress1Form"" onSubmit=""return mv_OSMNominatim.doNominatim(this.MVaddress);"">")
            objWrite.WriteLine("<img src=""symbols/MVaddress1.png"" width=""17"" height=""17"" style=""vertical-align: middle;""/>")
            objWrite.WriteLine("<input id=""MVaddress1"" type=""text"" class=""formElem"" name=""MVaddress"" style=""width:" & width & "px; vertical-align: middle;"" />")
            objWrite.WriteLine("<button id=""MVaddress1Clear"" data-dojo-type=""dijit/form/Button"" type=""button"" style=""position:relative;right:0px;"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false, onClick:function() { mv_OSMNominatim.clearNominatim(this); }"">" & GetLanguageText(objMVProject.Language, "QueryBuilderResult/ClearSelection") & "</button>")
            objWrite.WriteLine("</form>")
            objWrite.WriteLine("<div id=""MVaddress1Alert"" style=""margin:7px 0px;height:35px"">&nbsp;</div>")
            objWrite.WriteLine("</div>")

            ' Second address block, using the same structure with MVaddress2 ids. It adds four
            ' travel-mode radio buttons sharing the name MVRoute, with "fastest" preselected, and
            ' a button that clears the route.
            objWrite.WriteLine("<div id=""MVrouting"" style=""margin-top:5px;height:20px"">")
            objWrite.WriteLine(GetLanguageText(objMVProject.Language, "Routing/Address") & ":<br />")
            objWrite.WriteLine("<form id=""MVaddress2Form"" onSubmit=""return mv_OSMNominatim.doNominatim(this.MVaddress);"">")
            objWrite.WriteLine("<img src=""symbols/MVaddress2.png"" width=""17"" height=""17"" style=""vertical-align: middle;""/> <input id=""MVaddress2"" type=""text"" class=""formElem"" name=""MVaddress"" style=""width:" & width & "px; vertical-align: middle;"">")
            objWrite.WriteLine("<button id=""MVaddress2Clear"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false, onClick:function() { mv_OSMNominatim.clearNominatim(this); }"">" & GetLanguageText(objMVProject.Language, "QueryBuilderResult/ClearSelection") & "</button>")
            objWrite.WriteLine("</form>")
            objWrite.WriteLine("<div id=""MVaddress2Alert"" style=""margin:7px 0px;height:35px"">&nbsp;</div>")
            objWrite.WriteLine("<div>")
            objWrite.WriteLine("<input type=""radio"" data-dojo-type=""dijit/form/RadioButton"" name=""MVRoute"" id=""MVRoutefastest"" value=""fastest"" checked/><img src=""pictures/fastest.png"" width=""26"" height=""26"" style=""vertical-align: middle;"" title=""" & GetLanguageText(objMVProject.Language, "Routing/Fastest") & """ />")
            objWrite.WriteLine("<input type=""radio"" data-dojo-type=""dijit/form/RadioButton"" name=""MVRoute"" id=""MVRouteshortest"" value=""shortest""/><img src=""pictures/shortest.png"" width=""26"" height=""26"" style=""vertical-align: middle;"" title=""" & GetLanguageText(objMVProject.Language, "Routing/Shortest") & """ />")
            objWrite.WriteLine("<input type=""radio"" data-dojo-type=""dijit/form/RadioButton"" name=""MVRoute"" id=""MVRoutepedestrian"" value=""pedestrian""/><img src=""pictures/pedestrian.png"" width=""26"" height=""26"" style=""vertical-align: middle;"" title=""" & GetLanguageText(objMVProject.Language, "Routing/Pedestrian") & """ />")
            objWrite.WriteLine("<input type=""radio"" data-dojo-type=""dijit/form/RadioButton"" name=""MVRoute"" id=""MVRoutebicycle"" value=""bicycle""/><img src=""pictures/bicycle.png"" width=""26"" height=""26"" style=""vertical-align: middle;"" title=""" & GetLanguageText(objMVProject.Language, "Routing/Bicycle") & """ />")
            objWrite.WriteLine("<button data-dojo-type=""dijit/form/Button"" style=""position:relative;left:119px;""  data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false, onClick:function() { mv_OSMNominatim.clearRouting(this); }"">" & GetLanguageText(objMVProject.Language, "Routing/Clear") & "</button>")
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")

            ' Starts routing on click. The two empty containers receive the address choices and
            ' the route result on the client side.
            objWrite.WriteLine("<span class=""routeDo""><button data-dojo-type=""dijit/form/Button"" onClick=""mv_OSMNominatim.doRouting()"">" & GetLanguageText(objMVProject.Language, "Routing/Routing") & "</button></span>")
            objWrite.WriteLine("<div id=""MVaddressChoice""></div>")
            objWrite.WriteLine("<div id=""MVidentifyRoute"" style=""margin-top:15px""></div>")

        End Sub




        ''' <summary>
        ''' Deserialize selected webservices 
        ''' </summary>
        ''' <param name="rootEle"></param>
        ''' <remarks>Added in v13</remarks>
        Friend Overrides Sub DeSerialize(rootEle As XElement)
            ' The current element name is tried first, then the older "webservices". The list is
            ' cleared only when one of them is found; otherwise the current selection stays as it
            ' is.
            Dim ele As XElement = rootEle.Element("WebserviceTool")

            If ele Is Nothing Then
                ele = rootEle.Element("webservices")
            End If

            If Not ele Is Nothing Then
                _lstWebServices.Clear()
                If Not ele Is Nothing Then
                    Dim webServiceType As WebServiceTypeEnum
                    Dim webService As WebService

                    ' Each child's text is read as an enum member name. The older value
                    ' "WebServiceTypeLocationSearch" is matched case-insensitively and mapped to
                    ' routing. Other values go to Enum.Parse, which is case-sensitive and throws
                    ' ArgumentException for unknown names.
                    For Each webserv As XElement In ele.Elements
                        'bis v14.0 : "WebServiceTypeLocationSearch"
                        If webserv.Value.ToLower = "WebServiceTypeLocationSearch".ToLower Then
                            webService = New WebService(WebServiceTypeEnum.WebServiceTypeRouting)
                            _lstWebServices.Add(webService)
                        Else
                            webServiceType = [Enum].Parse(GetType(WebServiceTypeEnum), webserv.Value)

                            webService = New WebService(webServiceType)
                            _lstWebServices.Add(webService)
                        End If

                    Next

                End If

            End If
        End Sub


        ''' <summary>
        ''' Writes the WebserviceTool element with one serialized child per selected service.
        ''' DeSerialize expects each child's text to be a service type name.
        ''' </summary>
        Friend Overrides Sub Serialize(xmlWriter As XmlWriter)
            xmlWriter.WriteStartElement("WebserviceTool")

            For Each webserv As WebService In _lstWebServices
                Helpers.IOHelpers.DoSerialize(webserv, xmlWriter)

            Next

            xmlWriter.WriteEndElement()
            xmlWriter.Flush()

        End Sub

    End Class
End Namespace
