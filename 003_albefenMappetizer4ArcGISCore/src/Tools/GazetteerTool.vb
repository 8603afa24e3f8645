' Holds the address-search (gazetteer) settings for one feature layer and turns them into the
' exported web page's script, HTML form and XML template. SetSearchLayer records the layer ID and
' then guesses the street, house-number, district and address-range fields from the field alias
' names; DeSerialize restores the layer from a template and lets IOHelpers fill in the remaining
' properties. A field index of -1 means "not set", and IsActivated reads these indices to decide
' whether the tool is usable. GetJSSettings and Save produce the client-side parts, which only
' work when both are written into the same page.
Imports ESRI.ArcGIS.Geometry
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Linq
Imports System.Collections.Generic
Imports System.Xml.Linq

Namespace Tools

    ''' <summary>
    ''' Represents the gazetteer tool
    ''' </summary>
    Public Class GazetteerTool
        Inherits BaseTool

        ''' <summary>
        ''' Empty means no search layer. It is filled by SetSearchLayer, or by DeSerialize once a
        ''' matching active and valid layer is found.
        ''' </summary>
        Private _strSearchLayerID As String = String.Empty
        Public ReadOnly Property SearchLayerID As String
            Get
                Return _strSearchLayerID
            End Get
        End Property
        ''' <summary>
        ''' The four range indices (from/to, left/right) describe address ranges on street lines.
        ''' Like every field index here, -1 means unassigned.
        ''' </summary>
        Private _FromLeftFieldIndex As Integer = -1
        Public Property FromLeftFieldIndex As Integer
            Get
                Return _FromLeftFieldIndex
            End Get
            Set(ByVal value As Integer)
                _FromLeftFieldIndex = value
            End Set
        End Property
        Private _ToLeftFieldIndex As Integer = -1
        Public Property ToLeftFieldIndex As Integer
            Get
                Return _ToLeftFieldIndex
            End Get
            Set(ByVal value As Integer)
                _ToLeftFieldIndex = value
            End Set
        End Property
        Private _FromRightFieldIndex As Integer = -1
        Public Property FromRightFieldIndex As Integer
            Get
                Return _FromRightFieldIndex
            End Get
            Set(ByVal value As Integer)
                _FromRightFieldIndex = value
            End Set
        End Property
        Private _ToRightFieldIndex As Integer = -1
        Public Property ToRightFieldIndex As Integer
            Get
                Return _ToRightFieldIndex
            End Get
            Set(ByVal value As Integer)
                _ToRightFieldIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Required: IsActivated is false while this is -1, whatever the other fields hold.
        ''' </summary>
        Private _StreetnameFieldIndex As Integer = -1
        Public Property StreetnameFieldIndex As Integer
            Get
                Return _StreetnameFieldIndex
            End Get
            Set(ByVal value As Integer)
                _StreetnameFieldIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Used for point or polygon layers as the alternative to the four address-range fields.
        ''' </summary>
        Private _HouseNumberFieldIndex As Integer = -1
        Public Property HouseNumberFieldIndex As Integer
            Get
                Return _HouseNumberFieldIndex
            End Get
            Set(ByVal value As Integer)
                _HouseNumberFieldIndex = value
            End Set
        End Property
        ''' <summary>
        ''' Optional. GetJSSettings emits a DistrictField line only when this is set.
        ''' </summary>
        Private _DistrictFieldIndex As Integer = -1
        Public Property DistrictFieldIndex As Integer
            Get
                Return _DistrictFieldIndex
            End Get
            Set(ByVal value As Integer)
                _DistrictFieldIndex = value
            End Set
        End Property

        ''' <summary>
        ''' Passed unchanged as the last argument of the client-side MV.Gazetteer constructor.
        ''' </summary>
        Private _MatchingLanguage As String = String.Empty
        Public Property MatchingLanguage As String
            Get
                Return _MatchingLanguage
            End Get
            Set(ByVal value As String)
                _MatchingLanguage = value
            End Set
        End Property

        Private _ShowAttributes As Boolean
        Public Property ShowAttributes As Boolean
            Get
                Return _ShowAttributes
            End Get
            Set(ByVal value As Boolean)
                _ShowAttributes = value
            End Set
        End Property
        ''' <summary>
        ''' Written to the script inverted. The default True is emitted as false in the
        ''' constructor's third argument.
        ''' </summary>
        Private _ZoomToFullStreet As Boolean = True
        Public Property ZoomToFullStreet As Boolean
            Get
                Return _ZoomToFullStreet
            End Get
            Set(ByVal value As Boolean)
                _ZoomToFullStreet = value
            End Set
        End Property
        Private _HighlightResults As Boolean = True
        Public Property HighlightResults As Boolean
            Get
                Return _HighlightResults
            End Get
            Set(ByVal value As Boolean)
                _HighlightResults = value
            End Set
        End Property

#Region "Base class members"

        ''' <summary>
        ''' Needs a search layer and a street field, plus either a house-number field or all four
        ''' range fields. For example, a street at 2 and a house number at 5 is enough; a street
        ''' plus only FromLeft and ToLeft is not. The setter ignores its value.
        ''' </summary>
        Public Overrides Property IsActivated() As Boolean
            Get
                Return Not String.IsNullOrEmpty(SearchLayerID) And Not StreetnameFieldIndex = -1 AndAlso (
                Not HouseNumberFieldIndex = -1 OrElse
                      (Not FromLeftFieldIndex = -1 And Not ToLeftFieldIndex = -1 And
                       Not FromRightFieldIndex = -1 And
                       Not ToRightFieldIndex = -1))
            End Get

            Set(ByVal value As Boolean)
                ' nothing to do
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Sets the layer being searched
        ''' </summary>
        ''' <param name="searchLayer">Layer to search in</param>
        ''' <remarks>The parameter can be nothing to reset the search layer</remarks>
        Public Sub SetSearchLayer(ByVal searchLayer As MVFeatureLayer)
            ' Nothing clears the ID, which switches the tool off through IsActivated.
            If searchLayer Is Nothing Then
                _strSearchLayerID = String.Empty
            Else
                _strSearchLayerID = searchLayer.ID
            End If
            ' Always runs, even for Nothing, so changing or clearing the layer discards every
            ' previously assigned field index.
            SetSearchFields(searchLayer)
        End Sub

        ''' <summary>
        ''' Returns the javascript needed setup the web part tool
        ''' </summary>
        ''' <returns></returns>
        Friend Function GetJSSettings(ByVal objProject As MVProject) As String
            ' With no search layer, no script is produced, so the page gets no mv_Gazetteer
            ' object.
            If String.IsNullOrEmpty(SearchLayerID) Then
                Return String.Empty
            End If

            Dim lstFields As IList(Of MVFieldInfo)
            ' Assumes the project still holds this ID as a feature layer. The direct CType has no
            ' Nothing fallback here, unlike the TryCast calls elsewhere.
            Dim objSearchLayer = CType(objProject.GetLayerById(SearchLayerID), MVFeatureLayer)

            lstFields = objSearchLayer.Fields()

            Dim stringBuilder = New System.Text.StringBuilder
            stringBuilder.AppendLine("  mv_declareClassGazetteer();")
            stringBuilder.Append("  mv_Gazetteer = new MV.Gazetteer(")
            stringBuilder.Append("""" & SearchLayerID & """")
            ' Field indices are turned into the numbering used in the exported XML data, based on
            ' the layer's field list.
            stringBuilder.Append(",""" & XMLExport.GetXmlFieldNumber(lstFields, StreetnameFieldIndex) & """")
            ' Booleans are lowercased so they become the JavaScript literals true and false.
            stringBuilder.Append("," & (Not ZoomToFullStreet).ToString.ToLower)
            stringBuilder.Append("," & HighlightResults.ToString.ToLower)

            ' Range mode is chosen only from FromLeftFieldIndex. When it is set, the four range
            ' fields are emitted and HouseField is not; otherwise only HouseField is written, and
            ' it may be -1 when ranges are partial.
            Dim blnUseHouseNumber As Boolean = (Not (FromLeftFieldIndex = -1))
            stringBuilder.Append("," & blnUseHouseNumber.ToString.ToLower)

            stringBuilder.Append(",""" & MatchingLanguage & """")
            stringBuilder.Append(");")
            stringBuilder.AppendLine()

            If blnUseHouseNumber Then
                stringBuilder.AppendLine("  mv_Gazetteer.FLeftField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, FromLeftFieldIndex) & """;")
                stringBuilder.AppendLine("  mv_Gazetteer.TLeftField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, ToLeftFieldIndex) & """;")
                stringBuilder.AppendLine("  mv_Gazetteer.FRightField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, FromRightFieldIndex) & """;")
                stringBuilder.AppendLine("  mv_Gazetteer.TRightField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, ToRightFieldIndex) & """;")
            Else
                stringBuilder.AppendLine("  mv_Gazetteer.HouseField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, HouseNumberFieldIndex) & """;")
            End If

            ' Omitted entirely when no district field is set, rather than emitted as -1.
            If Not DistrictFieldIndex = -1 Then
                stringBuilder.AppendLine("  mv_Gazetteer.DistrictField = """ &
                                         XMLExport.GetXmlFieldNumber(lstFields, DistrictFieldIndex) & """;")
            End If

            ' The no-match message comes from the project's language table, so it follows the
            ' export language, not MatchingLanguage.
            stringBuilder.AppendLine("  mv_Gazetteer.AddressMsg = """ &
                                     StringHelpers.GetLanguageText(objProject.Language, "Gazetteer/AddressNoMatch") &
                                     """;")

            Return stringBuilder.ToString()
        End Function


        ''' <summary>
        ''' Writes the visible search form into the page. Its field names and mv_findAddress call
        ''' must match the script that GetJSSettings sets up.
        ''' </summary>
        Friend Sub Save(ByVal objWrite As IO.StreamWriter, ByVal exportProject As MVProject)
            Dim objWriter As IO.StreamWriter

            objWrite.WriteLine("<div id=""MVaddressObject"">")
            objWriter = objWrite
            ' Returning the result of mv_findAddress lets the client script decide whether the
            ' form really submits. ShowAttributes is passed as a lowercase JavaScript boolean.
            objWrite.WriteLine(
                "<form name=""MVformAddress"" onSubmit=""return mv_findAddress(this," & ShowAttributes.ToString.ToLower &
                ");"">")

            objWriter.WriteLine("<table>")

            objWriter.WriteLine("<tr>")
            ' The input names MVaddressStreet and MVaddressNum are what the client script reads.
            ' The labels are localized using the project language.
            objWriter.WriteLine(
                "<td class=""normal"">" & StringHelpers.GetLanguageText(exportProject.Language, "Gazetteer/AddressStreet") &
                ":<br /><input type=""text"" class=""formElem"" name=""MVaddressStreet"" size=""20""></td>")
            objWriter.WriteLine("<td class=""normal"">&nbsp;</td>")
            objWriter.WriteLine(
                "<td class=""normal"">" &
                StringHelpers.GetLanguageText(exportProject.Language, "Gazetteer/AddressHouseNumber") &
                ":<br /><input type=""text"" class=""formElem"" name=""MVaddressNum"" size=""3""></td>")
            objWriter.WriteLine("<td class=""normal"">&nbsp;</td>")
            objWriter.WriteLine(
                "<td class=""normal"">&nbsp;<br /><input type=""submit"" value=""OK"" class=""formElem""></td>")
            objWriter.WriteLine("</tr>")

            objWriter.WriteLine("</table>")

            objWriter.WriteLine("</form>")

            objWriter.WriteLine("</div>")
            ' Empty container placed after the form, where the client can put candidate addresses.
            objWriter.WriteLine("<div id=""MVaddressChoice""></div>")
        End Sub

        ''' <summary>
        ''' Resets every index to -1 first, so fields from an earlier layer never carry over. It
        ''' then matches lowercased alias names, so "Name", "NAME" and "name" all count as the
        ''' street field.
        ''' </summary>
        Private Sub SetSearchFields(ByVal objMvLayer As MVFeatureLayer)
            StreetnameFieldIndex = -1
            HouseNumberFieldIndex = -1
            DistrictFieldIndex = -1
            FromLeftFieldIndex = -1
            ToLeftFieldIndex = -1
            FromRightFieldIndex = -1
            ToRightFieldIndex = -1

            If objMvLayer Is Nothing Then Return

            ' Each matching field overwrites the index. If two fields both have the alias "name"
            ' or "straat", the later one in the field list wins.
            For Each field In objMvLayer.Fields()
                If (field.AliasName.ToLower = "name" Or field.AliasName.ToLower = "straat") Then
                    StreetnameFieldIndex = field.ID

                End If


                ' Which fields are searched for depends on the geometry. Points and polygons get
                ' house-number and district fields; polylines get the four range fields. Other
                ' geometries get only the street field.
                Select Case objMvLayer.ShapeType
                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                        If (field.AliasName.ToLower = "huisnr") Then

                            HouseNumberFieldIndex = field.ID

                        End If


                        If (field.AliasName.ToLower = "woonplboc") Then
                            DistrictFieldIndex = field.ID
                        End If


                    Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline

                        ' Two naming schemes are accepted for each range end, e.g. "fromleft" or
                        ' "l_f_add".
                        If field.AliasName.ToLower = "fromleft" Or field.AliasName.ToLower = "L_F_ADD".ToLower Then

                            FromLeftFieldIndex = field.ID

                        End If
                        If field.AliasName.ToLower = "toleft" Or field.AliasName.ToLower = "L_T_ADD".ToLower Then

                            ToLeftFieldIndex = field.ID

                        End If
                        If field.AliasName.ToLower = "fromright" Or field.AliasName.ToLower = "R_F_ADD".ToLower Then

                            FromRightFieldIndex = field.ID

                        End If
                        If field.AliasName.ToLower = "toright" Or field.AliasName.ToLower = "R_T_ADD".ToLower Then

                            ToRightFieldIndex = field.ID

                        End If

                End Select

            Next
        End Sub

        ''' <summary>
        ''' Accepts the current element name or the older lowercase "gazetteer". If the layer cannot
        ''' be resolved to an active and valid feature layer, it returns before the other properties
        ''' are applied.
        ''' </summary>
        Friend Sub DeSerialize(ByVal rootEle As System.Xml.Linq.XElement, ByVal project As MVProject)
            Dim toolEle = rootEle.Element("GazetteerTool")

            If toolEle Is Nothing Then
                toolEle = rootEle.Element("gazetteer")
            End If

            'If no gazetteer is defined in the template then return
            If (toolEle Is Nothing) Then Return
            Dim eleSearchLayerName As System.Xml.Linq.XElement = Nothing

            Try


                'Collect the ID of the search layer
                eleSearchLayerName = toolEle.Element("SearchLayerName")
                If Not eleSearchLayerName Is Nothing Then
                    ' SearchLayerName is stored by Serialize as "<ID>_<Name>". Everything after
                    ' the first underscore is joined back together as the name, so
                    ' "L12_main_streets" gives the ID "L12" and the name "main_streets".
                    Dim parts = eleSearchLayerName.Value.Split("_"c)
                    Dim layerName As String = String.Join("_", parts, 1, parts.Count - 1)
                    ' The name is looked up first, in lowercase, so a layer that got a new ID in
                    ' the project can still be found by name.
                    Dim objLayer = CType(project.GetLayerByName(layerName.ToLower, LayerTypeEnum.LayerTypeFeature), MVFeatureLayer)

                    If objLayer IsNot Nothing AndAlso objLayer.IsActiveAndValid Then
                        _strSearchLayerID = objLayer.ID
                    Else
                        ' Falls back to the ID prefix when no active and valid layer has that
                        ' name.
                        objLayer = TryCast(project.GetLayerById(parts(0)), MVFeatureLayer)
                        If objLayer IsNot Nothing AndAlso objLayer.IsActiveAndValid Then
                            _strSearchLayerID = objLayer.ID
                        Else
                            Return
                        End If
                    End If
                Else

                    ' Templates without SearchLayerName are resolved through a separate
                    ' SearchLayerID element instead.
                    If Not GetLayerWithID(toolEle, project) Then
                        Return
                    End If

                End If

            Catch ex As Exception
                ' Any failure while parsing or looking up the name falls back to the SearchLayerID
                ' element.
                If Not GetLayerWithID(toolEle, project) Then
                    Return
                End If

            End Try

            ' Reached only with a resolved layer. Field indices and flags come from the template
            ' here; SetSearchFields is not rerun.
            IOHelpers.DoDeSerialize(Me, toolEle)


        End Sub

        ''' <summary>
        ''' Returns True only after setting the search layer from a SearchLayerID element that names
        ''' an active and valid feature layer. Exceptions are swallowed and reported as False.
        ''' </summary>
        Private Function GetLayerWithID(ByVal objTemplateEle As XElement, ByVal objProject As MVProject) As Boolean

            Try
                Dim eleSearchLayerId As System.Xml.Linq.XElement = Nothing

                eleSearchLayerId = objTemplateEle.Element("SearchLayerID")
                If Not eleSearchLayerId Is Nothing Then
                    Dim objLayer = TryCast(objProject.GetLayerById(eleSearchLayerId.Value), MVFeatureLayer)
                    If objLayer IsNot Nothing AndAlso objLayer.IsActiveAndValid Then
                        _strSearchLayerID = objLayer.ID
                        Return True
                    End If
                End If
            Catch ex As Exception

            End Try
            Return False
        End Function

        Friend Sub Serialize(ByVal xmlWriter As XmlWriter, ByVal project As MVProject)
            With xmlWriter
                .WriteStartElement("GazetteerTool")
                Dim objLayer As MVFeatureLayer = TryCast(project.GetLayerById(SearchLayerID), MVFeatureLayer)
                If objLayer IsNot Nothing Then
                    ' SearchLayerName is written only when the ID still resolves to a feature
                    ' layer, so DeSerialize can find the layer by ID or by name.
                    .WriteElementString("SearchLayerName", SearchLayerID & "_" & objLayer.Name)

                End If
                IOHelpers.DoSerialize(Me, xmlWriter)
                .WriteEndElement()
            End With
            ' Flushes after the end element so the tool's XML reaches the writer's target before
            ' the caller continues.
            xmlWriter.Flush()
        End Sub

    End Class
    
End Namespace
