Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Maplex
Imports System
Imports System.Runtime.InteropServices
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports System.Text
Imports ESRI.ArcGIS

Namespace Helpers
''' <summary>Helper methods that work directly with the ESRI ArcObjects API</summary>
''' <remarks></remarks>
Public NotInheritable Class AOHelpers

#Region "constructors"

    ''' <summary>
    ''' All members are Shared, and the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
        'Disallow instantiations of this class
    End Sub

#End Region

#Region "public methods"

    ''' <summary>
    ''' If the Desktop runtime cannot be bound, or binding throws, 9.3 is returned as the assumed
    ''' version.
    ''' </summary>
    Public Shared Function GetArcGISVersion() As System.Version
        Dim hookVersion As New System.Version("9.3")
        Try
            If RuntimeManager.Bind(ProductCode.Desktop) Then
                Dim runtime As RuntimeInfo = RuntimeManager.ActiveRuntime
                hookVersion = New System.Version(runtime.Version)
            End If
            Return hookVersion
        Catch ex As Exception

        End Try
        Return hookVersion
    End Function
    ''' <summary>Returns a list of basemaps restricted to what ArcGIS 9 supports</summary>
    ''' <param name="isActive">Determines if groups shall be active by default. ArcGIS 9 allows only one active basemap</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBaseMapsForArcGIS9(ByVal isActive As Boolean) As List(Of MVLayer)
        Dim mapList As List(Of MVLayer) = New List(Of MVLayer)

        Dim lyr As MVMapTileServer

        lyr = New MVMapTileServer("OpenStreetMap", isActive)
        ' Only OpenStreetMap uses rotating subdomains for its tile requests. Every entry shares
        ' the same isActive value.
        lyr.Subdomains = "a,b,c"
        mapList.Add(lyr)

        'Bing Aerial
        lyr = New MVMapTileServer("Bing Maps Aerial", isActive)
        mapList.Add(lyr)

        'Bing Road
        lyr = New MVMapTileServer("Bing Maps Road", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Bing Maps Hybrid", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("USA Topo Maps", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Basemap", isActive)
        mapList.Add(lyr)
        'Aerial
        lyr = New MVMapTileServer("World Imagery", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Light Gray Canvas Base", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Dark Gray Canvas Base", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Physical Map", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Shaded Relief", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Street Map", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Terrain Base", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Topographic Info", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Ocean_Basemap", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("Soil Survey Geographic", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("World Navigation Charts", isActive)
        mapList.Add(lyr)

        lyr = New MVMapTileServer("National Geographic", isActive)
        mapList.Add(lyr)

        Return mapList
    End Function
    ''' <summary>Returns the credits for ESRI basemaps</summary>
    ''' <param name="basemapName">The name of the basemap</param>
    ''' <param name="copyrightOnly">Determines if only a copyright notice shall be returned. Otherwise the return string contains HTML in order to link web pages as well</param>
    ''' <returns>A String containing all copyright information and licenses, hopefully</returns>
    ''' <remarks>One need to keep an eye on changes by ESRI, which has its website about Basemaps and contributors <see href="http://www.arcgis.com/home/item.html?id=30e5fe3149c34df1ba922e6f5bbf808f">here</see></remarks>
    Public Shared Function GetBasemapCredits(ByVal basemapName As String, ByVal copyrightOnly As Boolean) As String

        'World_Topo_Map : "Copyright:© 2013 National Geographic Society, i-cubed",
        ' World_Imagery: "Source: Esri, DigitalGlobe, GeoEye, i-cubed, Earthstar Geographics, CNES/Airbus DS, USDA, USGS, AEX, Getmapping, Aerogrid, IGN, IGP, swisstopo, and the GIS User Community",
        ' World_Street_Map IS the World_Soil_Map_NoLabels: "Sources: Esri, HERE, DeLorme, USGS, Intermap, increment P Corp., NRCAN, Esri Japan, METI, Esri China (Hong Kong), Esri (Thailand), TomTom, MapmyIndia, © OpenStreetMap contributors, and the GIS User Community"
        ' Nat_World_Map: "Sources: National Geographic, Esri, DeLorme, HERE, UNEP-WCMC, USGS, NASA, ESA, METI, NRCAN, GEBCO, NOAA, increment P Corp.",


        Const baseURL As String = "https://services.arcgisonline.com/ArcGIS/rest/services/{0}/MapServer"
        Const PageURL As String = "https://developers.arcgis.com/en/terms/"

        Const licenceUrl As String = "http://creativecommons.org/licenses/by-nc-sa/3.0/us/"
        Const copyrightString As String = " (Copyright:{0})"
        Const licenceString As String = " under <a href=""" & licenceUrl & """ target=""_blank"">CC-by-sa License</a>"

        'Esri : "Copyright:© 2014 Esri, DeLorme, HERE, TomTom",
        ' World_Light_Gray_Base: "Copyright: Esri, HERE, DeLorme, MapmyIndia, © OpenStreetMap contributors, and the GIS user community"

        'https://services.arcgisonline.com/ArcGIS/rest/services/World_Street_Map/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/Reference/World_Boundaries_and_Places/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/World_Terrain_Base/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/World_Shaded_Relief/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/Reference/World_Transportation/MapServer
        'https://services.arcgisonline.com/arcgis/rest/services/Specialty/DeLorme_World_Base_Map/MapServer
        'https://services.arcgisonline.com/arcgis/rest/services/Canvas/World_Light_Gray_Base/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/Ocean_Basemap/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/NatGeo_World_Map/MapServer
        'https://services.arcgisonline.com/arcgis/rest/services/Specialty/World_Navigation_Charts/MapServer [Copyright:© 2013 East View Cartographic]
        'https://services.arcgisonline.com/arcgis/rest/services/World_Physical_Map/MapServer
        'https://services.arcgisonline.com/arcgis/rest/services/Reference/World_Reference_Overlay/MapServer
        'https://services.arcgisonline.com/arcgis/rest/services/World_Imagery/MapServer
        'https://services.arcgisonline.com/ArcGIS/rest/services/World_Topo_Map/MapServer

        Dim shortName As String
        Dim fullName As String = basemapName
        ' Without a "/" IndexOf gives -1, so the whole name is kept.
        ' "Canvas/World_Light_Gray_Base" becomes "World_Light_Gray_Base".
        shortName = basemapName.Substring(basemapName.IndexOf("/") + 1)

        ' Display names with spaces are normalised, and the service path is looked up. "World
        ' Imagery" gives shortName "world_imagery" and fullName "World_Imagery". Names without
        ' spaces are used verbatim in the service link.
        If basemapName.Contains(" ") Then
            shortName = basemapName.ToLower().Replace(" ", "_")
            If shortName.Contains("/") Then shortName = shortName.Substring(shortName.IndexOf("/") + 1)
            fullName = GetBasemapURLFragment(shortName)
        End If

        Dim urlBuilder As StringBuilder = New StringBuilder()
        'Add ESRI vendor string with link
        urlBuilder.Append(String.Format("<a href=""{0}"" target=""_blank"">", PageURL) & "ESRI " & "</a>")
        'Add link to service and name
        urlBuilder.Append(String.Format("<a href=""{0}"" target=""_blank"">", String.Format(baseURL, fullName)) & basemapName & "</a>")

        ' Both sides are lowercased, so the match ignores case. Each Case lists every alias under
        ' which the same service can arrive.
        Select Case shortName.ToLower()
            Case "NatGeo_World_Map".ToLower(), "National_Geographic".ToLower(), "National_Geographic_World_Map".ToLower()
                urlBuilder.Append(" (Sources: National Geographic, Esri, DeLorme, HERE, UNEP-WCMC, USGS, NASA, ESA, METI, NRCAN, GEBCO, NOAA, increment P Corp.)")

            Case "Ocean_Basemap".ToLower(), "World_Ocean_Base".ToLower(), "Ocean".ToLower(), "World_Ocean_Reference".ToLower()
                urlBuilder.Append(" ( Sources: Esri, GEBCO, NOAA, National Geographic, DeLorme, HERE, Geonames.org, and other contributors)")

            Case "Soil_Survey_Geographic".ToLower()
                urlBuilder.Append(" ( Source: USDA Natural Resources Conservation Service)")

            Case "World_Topo_Map".ToLower(), "Topographic_Info".ToLower(), "Topographic".ToLower(), "World_Topographic_Map".ToLower()
                urlBuilder.Append(" ( Sources: Esri, HERE, DeLorme, TomTom, Intermap, increment P Corp., GEBCO, USGS, FAO, NPS, NRCAN, GeoBase, IGN, Kadaster NL, Ordnance Survey, Esri Japan, METI, Esri China (Hong Kong), swisstopo, MapmyIndia, © OpenStreetMap contributors, and the GIS User Community)")

            Case "Citations".ToLower()
                urlBuilder.Append(" ( Sources: Esri, HERE, DeLorme, TomTom, Intermap, increment P Corp., GEBCO, USGS, FAO, NPS, NRCAN, GeoBase, IGN, Kadaster NL, Ordnance Survey, Esri Japan, METI, Esri China (Hong Kong), swisstopo, MapmyIndia, © OpenStreetMap contributors, and the GIS User Community)")

            Case "USA_Topo_Maps".ToLower()
                urlBuilder.Append(" (Copyright:© 2013 National Geographic Society, i-cubed )")

            Case "World_Basemap".ToLower()
                urlBuilder.Append(" (Copyright: ©2010 DeLorme)")

            Case "World_Boundaries_and_Places".ToLower(), "Boundaries_and_Places".ToLower()
                urlBuilder.Append(" (Copyright:© 2014 Esri, DeLorme, HERE, TomTom)")

            Case "World_Imagery".ToLower(), "Imagery".ToLower()
                urlBuilder.Append(" (Source: Esri, DigitalGlobe, GeoEye, i-cubed, Earthstar Geographics, CNES/Airbus DS, USDA, USGS, AEX, Getmapping, Aerogrid, IGN, IGP, swisstopo, and the GIS User Community)")

            Case "World_Light_Gray_Base".ToLower(), "Light_Gray_Canvas".ToLower(), "Light_Gray_Canvas_Base".ToLower(), "World_Light_Gray_Reference".ToLower(), "World_Light_Gray_Canvas_Base".ToLower()
                urlBuilder.Append(" (Copyright: Esri, HERE, DeLorme, MapmyIndia, © OpenStreetMap contributors, and the GIS user community)")

            Case "World_Dark_Gray_Base".ToLower(), "Dark_Gray_Canvas".ToLower(), "Dark_Gray_Canvas_Base".ToLower(), "World_Dark_Gray_Reference".ToLower(), "World_Dark_Gray_Canvas_Base".ToLower()
                urlBuilder.Append(" (Copyright: Esri, HERE, DeLorme, MapmyIndia, © OpenStreetMap contributors, and the GIS user community)")

            Case "World_Navigation_Charts".ToLower()
                urlBuilder.Append(" (Copyright:© 2013 East View Cartographic)")

            Case "World_Physical_Map".ToLower(), "Physical".ToLower()
                urlBuilder.Append(" (Source: US National Park Service )")

            Case "World_Reference_Overlay".ToLower(), "Reference".ToLower()
                urlBuilder.Append(" ( Sources: Esri, DeLorme, USGS, NPS)")

            Case "World_Shaded_Relief".ToLower(), "Shaded_Relief".ToLower()
                urlBuilder.Append(" (Copyright:© 2014 Esri )")

            Case "World_Street_Map".ToLower(), "Streets".ToLower()
                urlBuilder.Append(" (Sources: Esri, HERE, DeLorme, USGS, Intermap, increment P Corp., NRCAN, Esri Japan, METI, Esri China (Hong Kong), Esri (Thailand), TomTom, MapmyIndia, © OpenStreetMap contributors, and the GIS User Community")

            Case "World_Terrain_Base".ToLower(), "Terrain".ToLower()
                urlBuilder.Append(" (Sources: Esri, USGS, NOAA)")

            Case "World_Transportation".ToLower(), "Transportation".ToLower()
                urlBuilder.Append(" (Copyright:© 2014 Esri, DeLorme, HERE, TomTom)")

            Case Else
                ' An unknown basemap returns an empty string and discards the two links already
                ' built, so callers can test for empty to mean "no credits known".
                Return String.Empty
        End Select

        If Not copyrightOnly Then
            urlBuilder.Append(licenceString)
        End If

        Return urlBuilder.ToString()
    End Function

    ''' <summary>Returns the URI template of an ArcGIS Web server providing tiles of the given Basemap</summary>
    ''' <param name="basemapName">The name of the requested basemap, such as "Light Gray Canvas"</param>
    ''' <returns>The resource URI that can be used to fetch image tiles</returns>
    ''' <remarks>For more information about Basemaps visit <see href="http://help.arcgis.com/en/arcgisonline/content/basemaps.html">this</see> page or <see href="http://www.arcgis.com/home/item.html?id=30e5fe3149c34df1ba922e6f5bbf808f">this</see></remarks>
    Public Shared Function GetBasemapURL(ByVal basemapName As String) As String
        Dim urlBuilder As StringBuilder = New StringBuilder()
        urlBuilder.Append("https://services.arcgisonline.com/ArcGIS/rest/services/")
        Dim url As String
        url = basemapName
        ' Names that have an underscore and no space are taken as the path fragment itself, e.g.
        ' "World_Imagery". Everything else goes through the lookup, e.g. "Light Gray Canvas"
        ' becomes "Canvas/World_Light_Gray_Base".
        If basemapName.Contains(" ") Or Not basemapName.Contains("_") Then
            url = GetBasemapURLFragment(basemapName)
        End If
        ' An unknown name gives an empty fragment, and then an empty URL instead of a template
        ' pointing at a missing service.
        If String.IsNullOrEmpty(url) Then Return String.Empty
        urlBuilder.Append(url)
        ' {z}, {y} and {x} are left as placeholders for the tile client. The row (y) comes before
        ' the column (x) in this path.
        urlBuilder.Append("/MapServer/tile/{z}/{y}/{x}/")
        Return urlBuilder.ToString
    End Function

    ''' <summary>Returns the last element of an ESRI URI to the required basemap, such as "Soil_Survey_Geographic"</summary>
    ''' <param name="basemapName">The name of the requested basemap, such as "Light Gray Canvas"</param>
    ''' <returns>The URI element used to fetch tiles</returns>
    ''' <remarks></remarks>
    Private Shared Function GetBasemapURLFragment(ByVal basemapName As String) As String
        ' Spaces become underscores and everything is lowercased, so "Light Gray Canvas" and
        ' "light_gray_canvas" hit the same Case. Returned fragments can carry a folder prefix such
        ' as "Canvas/" or "Specialty/".
        Dim longName = basemapName.Replace(" ", "_").ToLower()
        Select Case longName
            Case "Light_Gray_Canvas_Reference".ToLower(), "World_Light_Gray_Reference".ToLower()
                Return "Canvas/World_Light_Gray_Reference"
            Case "Light_Gray_Canvas".ToLower(), "Light_Gray_Canvas_Base".ToLower(), "World_Light_Gray_Base".ToLower(), "World_Light_Gray_Canvas_Base".ToLower()
                Return "Canvas/World_Light_Gray_Base"
            Case "Dark_Gray_Canvas".ToLower(), "Dark_Gray_Canvas_Base".ToLower(), "World_Dark_Gray_Base".ToLower(), "World_Dark_Gray_Canvas_Base".ToLower()
                Return "Canvas/World_Dark_Gray_Base"
            Case "National_Geographic".ToLower(), "NatGeo_World_Map".ToLower(), "National_Geographic_World_Map".ToLower()
                Return "NatGeo_World_Map"
            Case "Ocean_Basemap".ToLower(), "World_Ocean_Base".ToLower(), "Ocean".ToLower()
                Return "Ocean/World_Ocean_Base"
            Case "Soil_Survey_Geographic".ToLower(), "Soil_Survey_Map".ToLower()
                Return "Specialty/Soil_Survey_Map"
            Case "Topographic_Info".ToLower(), "Topographic".ToLower(), "World_Topo_Map".ToLower(), "World_Topographic_Map".ToLower()
                Return "World_Topo_Map"
            Case "Citations".ToLower()
                Return "World_Topo_Map"
            Case "USA_Topo_Maps".ToLower()
                Return "USA_Topo_Maps"
            Case "World_Basemap".ToLower()
                Return "Specialty/DeLorme_World_Base_Map"
            Case "World_Boundaries_and_Places".ToLower()
                Return "Reference/World_Boundaries_and_Places"
            Case "World_Imagery".ToLower(), "Imagery".ToLower()
                Return "World_Imagery"
            Case "World_Navigation_Charts".ToLower()
                Return "Specialty/World_Navigation_Charts"
            Case "World_Physical_Map".ToLower(), "Physical".ToLower()
                Return "World_Physical_Map"
            Case "World_Reference_Overlay".ToLower(), "World_Reference".ToLower()
                Return "Reference/World_Reference_Overlay"
            Case "World_Shaded_Relief".ToLower(), "Shaded_Relief".ToLower()
                Return "World_Shaded_Relief"
            Case "World_Street_Map".ToLower(), "Streets".ToLower()
                Return "World_Street_Map"
            Case "World_Terrain_Base".ToLower(), "Terrain".ToLower()
                Return "World_Terrain_Base"
            Case "World_Ocean_Reference".ToLower()
                Return "Ocean/World_Ocean_Reference"
            Case "World_Dark_Grey_Reference".ToLower()
                Return "Canvas/World_Dark_Gray_Reference"
            Case "World_Transportation".ToLower()
                Return "Reference/World_Transportation"
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>Determines if a given basemap has an additional sublayer such as labels or nuts' names</summary>
    ''' <param name="basemapName">The name of the requested basemap, such as "Light Gray Canvas"</param>
    ''' <returns>True if the identified basemap has another layer attached with labels etc. and vice-versa</returns>
    ''' <remarks>Use this method with care. It requires to be extended if new basemap layers become available</remarks>
    Public Shared Function IsKnownBasemapSublayer(ByVal basemapName As String) As Boolean
        ' Only Ocean_Basemap is recognised, in any case and with spaces taken as underscores.
        ' Every other name gives False.
        Select Case basemapName.Replace(" ", "_").ToLower()
            Case "Ocean_Basemap".ToLower()
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Shared Function GetField(ByVal layer As ILayer, ByVal fieldID As Integer) As IField
        Return GetField(layer, fieldID, True)
    End Function

    Public Shared Function GetField(ByVal layer As ILayer, ByVal fieldID As Integer, ByVal withJoins As Boolean) As IField
        ' -1 is what FindField returns for a missing field, and it yields Nothing. Indexes beyond
        ' the field count also give Nothing.
        If fieldID = -1 Then Return Nothing
        ' With joins the index refers to the display table fields, including joined ones. Without
        ' joins it refers to the layer fields. The index must come from the same collection.
        If withJoins Then
            Dim pDisplayTable As IDisplayTable = DirectCast(layer, IDisplayTable)
            If pDisplayTable.DisplayTable Is Nothing Then Return Nothing
            If pDisplayTable.DisplayTable.Fields.FieldCount > fieldID Then
                Return pDisplayTable.DisplayTable.Fields.Field(fieldID)
            End If
        Else
            Dim pFields As ILayerFields = DirectCast(layer, ILayerFields)
            If pFields.FieldCount > fieldID Then
                Return pFields.Field(fieldID)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>Returns IFieldInfo object containing Fields information from the given layer. Use this method to retrieve a field's number format.</summary>
    ''' <param name="layer">ILayer containing the layer to be inspected</param>
    ''' <param name="fieldID">Integer index of a field to be returned</param>
    ''' <returns>IFieldInfo of the given layer and field. IFieldInfo is null on error.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFieldInfo(ByVal layer As ILayer, ByVal fieldID As Integer) As IFieldInfo
        If fieldID = -1 Then Return Nothing
        Dim pFields As ILayerFields = DirectCast(layer, ILayerFields)
        If pFields.FieldCount > fieldID Then
            Return pFields.FieldInfo(fieldID)
        End If
        Return Nothing
    End Function

    Public Shared Function GetFieldType(ByVal featureLayer As IFeatureLayer, ByVal fieldID As Integer) As esriFieldType
        Dim fType As esriFieldType
        If fieldID = -1 Then Return esriFieldType.esriFieldTypeString

        'The code below gets the domain value or the subtype name
        Dim field As IField = GetField(featureLayer, fieldID)
        If field Is Nothing Then Return esriFieldType.esriFieldTypeString
        fType = field.Type

        Dim featureClass As IFeatureClass = featureLayer.FeatureClass
        Dim subtypes As ISubtypes = Nothing
        Dim subtypeFieldIndex As Integer = -1
        If Not featureClass Is Nothing Then
            subtypes = TryCast(featureClass, ISubtypes)
            If Not subtypes Is Nothing Then
                If subtypes.HasSubtype Then
                    subtypeFieldIndex = subtypes.SubtypeFieldIndex
                End If
            End If
        End If

        Dim cursor As ICursor = DirectCast(featureLayer, IDisplayTable).SearchDisplayTable(Nothing, True)
        Dim row As IRow = Nothing
        If Not cursor Is Nothing Then
            row = cursor.NextRow

            If Not row Is Nothing Then
                ' Only the first row of the display table is read to decide the type. On an empty
                ' table, or when that first value is DBNull, the raw field type is returned.
                Dim value = GetDomainValue(field, row.Value(fieldID))
                If Not IsDBNull(value) Then
                    ' A coded value domain replaces the stored code with its description, so the
                    ' value shown is text whatever the storage type.
                    If Not field.Domain Is Nothing Then
                        fType = esriFieldType.esriFieldTypeString
                    End If
                    ' For the subtype field the subtype name is shown instead of the code, so the
                    ' reported type is string.
                    If subtypeFieldIndex = fieldID Then
                        value = subtypes.SubtypeName(CInt(value))
                        fType = esriFieldType.esriFieldTypeString
                    End If
                End If
            End If
        End If
        ' ArcObjects cursors hold resources on the data source until released, so the cursor is
        ' freed right after its single read.
        If Marshal.IsComObject(cursor) Then Marshal.ReleaseComObject(cursor)
        cursor = Nothing
        Return fType
    End Function

    Public Shared Function GetRoundingFromField(ByVal fieldInfo As IFieldInfo) As Integer
        If Not (fieldInfo Is Nothing) Then
            Dim pNF As INumericFormat = TryCast(fieldInfo.NumberFormat, INumericFormat)
            ' Only a rounding by number of decimals gives a count. Significant-digit rounding
            ' gives -1, which callers read as "no fixed decimals".
            If pNF IsNot Nothing AndAlso pNF.RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals Then
                Return pNF.RoundingValue
            End If
        End If
        Return -1
    End Function

    Public Shared Function GetDomainValue(ByVal field As IField, ByVal inValue As Object) As Object
        Return GetDomainValue(field, inValue, False)
    End Function

    Public Shared Function GetDomainValue(ByVal field As IField, ByVal inValue As Object, ByVal quote As Boolean) As Object
        Dim pDomain As IDomain = field.Domain

        If Not pDomain Is Nothing Then
            ' Only coded value domains are translated. Range domains and fields without a domain
            ' pass the value through unchanged.
            If TypeOf pDomain Is ICodedValueDomain Then
                Dim pCVD As ICodedValueDomain = DirectCast(pDomain, ICodedValueDomain)
                For i = 0 To pCVD.CodeCount - 1
                    ' Codes are compared by their text form, so the number 1 matches the code "1".
                    ' The first matching code wins, and without a match the input value is
                    ' returned.
                    If inValue.ToString = CType(pCVD.Value(i), String) Then
                        inValue = pCVD.Name(i)
                        Exit For
                    End If
                Next
            End If
        End If

        If quote Then
            Return """" & inValue.ToString & """"
        Else
            Return inValue
        End If
    End Function

    ''' <summary>
    ''' Liefert den Titel eines Feldes/Attributes aus der FeldaliasNamen-Spalte der Layer-Tabelle in ArcMap zurück. Ist kein Alias vergeben, wird der Originalname des Feldes verwendet.
    ''' </summary>
    ''' <param name="objLayerFields"></param>
    ''' <param name="intFieldID"></param>
    ''' <returns>Titel des Feldes, der als Alias in ArcMap abgelegt ist, oder der Name des Feldes, wenn der Alias nicht ausgefüllt ist.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetFieldAliasName(ByVal objLayerFields As ILayerFields, ByVal intFieldID As Integer) As String
        If objLayerFields Is Nothing Then Return String.Empty
        If intFieldID = -1 Then Return String.Empty

        Dim objFieldInfo As IFieldInfo
        objFieldInfo = objLayerFields.FieldInfo(intFieldID)
        If objFieldInfo Is Nothing Then Return String.Empty
        Dim strFName As String
        ' The alias is trimmed, so an alias of only blanks counts as missing and the field name is
        ' used.
        strFName = objFieldInfo.Alias.Trim
        Return If(String.IsNullOrEmpty(strFName), objLayerFields.Field(intFieldID).Name, strFName)
    End Function

    ''' <summary>Returns the Project's Map Spatial Reference</summary>
    ''' <returns>A ISpatialReference object or NULL.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSpatialReferenceFromProject() As ISpatialReference
        Return ProjectFactory.GetProject().ArcGisHook.FocusMap.SpatialReference
    End Function

    Public Shared Function GetMapBackgroundColorAsHtml(ByVal project As MVProject, ByVal defaultColor As String) As String
        Dim backgroundColor As String = defaultColor
        ' Hooks that are not map documents have no page layout, so defaultColor is returned.
        Dim mapDocument = TryCast(project.ArcGisHook, IMapDocument)
        If mapDocument IsNot Nothing Then
            Try
                ' The background is read from the page layout frame of the focus map. Any failure,
                ' such as a background that is not a symbol background, falls back to
                ' defaultColor.
                Dim pFrameProps As IFrameProperties = DirectCast(DirectCast(mapDocument.PageLayout, IGraphicsContainer).FindFrame(project.ArcGisHook.FocusMap), IFrameProperties)
                If pFrameProps.Background IsNot Nothing Then backgroundColor = ConvertHelpers.Color2HTMLText(ConvertHelpers.GetColorFromRGB(DirectCast(pFrameProps.Background, ISymbolBackground).FillSymbol.Color))
            Catch ex As Exception
                backgroundColor = defaultColor
            End Try
        End If
        Return backgroundColor
    End Function

    Public Shared Function GetSourceFromLayer(ByVal layer As ILayer) As String
        If layer Is Nothing Then Return String.Empty
        If Not TypeOf layer Is IDataset Then Return String.Empty
        If Not TypeOf layer Is IFeatureLayer Then Return String.Empty
        Dim pDataset As IDataset = DirectCast(layer, IDataset)
        Dim objDatasetName As IDatasetName2 = DirectCast(pDataset.FullName, IDatasetName2)
        ' The workspace path and browse name are joined. Only shapefiles get ".shp" appended, so
        ' "C:\data" and "roads" give "C:\data\roads.shp". A geodatabase class gives the
        ' geodatabase path plus the class name.
        Dim strFilePath As String = Path.Combine(pDataset.Workspace.PathName, pDataset.BrowseName)
        If objDatasetName.Category.ToLower.Contains("shapefile") Then strFilePath &= ".shp"
        Return strFilePath
    End Function

    Public Shared Function ConvertTextFormat(ByVal strText As String, ByRef isBold As Boolean, ByRef isItalic As Boolean, ByRef isUnderline As Boolean) As String
        Dim list As String() = New String() {"BOL", "ITA", "UND"}

        Dim i As String
        ' The method returns as soon as one of BOL, ITA or UND is found. Only that tag is removed
        ' and only its flag is set, and the tags in list2 are then left untouched. Example:
        ' "<BOL>Name</BOL>" gives "Name" with isBold set.
        For Each i In list

            If strText.Contains(String.Format("<{0}>", i)) Then
                ' The flags are passed ByRef and ORed, so a flag that is already True stays True.
                isBold = isBold Or i = "BOL"
                isItalic = isItalic Or i = "ITA"
                isUnderline = isUnderline Or i = "UND"
                strText = strText.Replace(String.Format("</{0}>", i), String.Empty)
                strText = strText.Replace(String.Format("<{0}>", i), String.Empty)
                Return strText
            ElseIf strText.Contains(String.Format("<_{0}>", i)) Then
                isBold = isBold Or i = "BOL"
                isItalic = isItalic Or i = "ITA"
                isUnderline = isUnderline Or i = "UND"
                strText = strText.Replace(String.Format("</_{0}>", i), String.Empty)
                strText = strText.Replace(String.Format("<_{0}>", i), String.Empty)
                Return strText
            End If

        Next

        ' These formatting tags carry no flag. Both the opening and closing forms are removed and
        ' their text is kept.
        Dim list2 As String() = New String() {"FNT", "CLR", "ACP", "SCP", "SUP", "SUB", "CHR", "WRD", "LIN", "_SUP", "_SUB"}

        For Each i In list2

            strText = strText.Replace(String.Format("</{0}>", i), String.Empty)
            strText = strText.Replace(String.Format("<{0}>", i), String.Empty)

        Next

        Return strText
    End Function

    Public Shared Function GetOidsFromSelection(ByVal table As ITable, ByVal oidFieldIndex As Integer) As String
        ' Only tables that are also feature selections, such as feature layers, have a selection
        ' here. Anything else gives an empty string.
        Dim pSelection As IFeatureSelection = TryCast(table, IFeatureSelection)
        If pSelection Is Nothing Then Return String.Empty

        'Loop through selection set and add OID values to string
        Dim sb As New System.Text.StringBuilder
        Dim pEnumIDs As IEnumIDs = pSelection.SelectionSet.IDs
        pEnumIDs.Reset()
        Dim countId As Integer = pEnumIDs.Next
        While countId <> -1
            ' The selection set yields object IDs. Each row is then fetched to read the value at
            ' oidFieldIndex, one fetch per selected row. The result looks like "3,7,12".
            sb.Append("," & table.GetRow(countId).Value(oidFieldIndex).ToString())
            countId = pEnumIDs.Next
        End While
        If sb.Length > 0 Then
            ' Every value is written with a leading comma, and the first one is dropped here. An
            ' empty selection gives an empty string.
            Return sb.ToString().Substring(1) 'Skip initial comma
        Else
            Return String.Empty
        End If

    End Function

    ''' <summary>Liefert die ObjectID des übergebenen Features</summary>
    ''' <param name="feature">IFeature-Objekt</param>
    ''' <returns>OID als Integer-Wert. Wenn ein Feature ohne OID übergeben wurde, wird versucht, die OID aus dem DataSet abzurufen. Wenn er nicht ermittelt werden kann, wird Int32.MaxValue zurückgegeben.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOidFromFeature(ByVal feature As IFeature) As Integer
        'http://resources.esri.com/help/9.3/arcgisengine/DotNET/com/esriGeodatabase_IRowClass.htm

        If feature Is Nothing Then Return Int32.MaxValue
        'OID Abfrage
        If feature.HasOID = True Then
            Return feature.OID
        Else
            ' Rows that report no OID are read through the table's OID field by name.
            ' Int32.MaxValue is the "no OID" result throughout.
            Dim pTable As ITable = feature.Table
            If pTable.HasOID Then
                Dim pOIDField As String = pTable.OIDFieldName
                Dim pFldIdx As Integer = feature.Fields.FindField(pOIDField)
                If pFldIdx = -1 Then
                    Return Int32.MaxValue
                Else
                    Return CType(feature.Value(pFldIdx), Integer)
                End If
            End If
        End If
        Return Int32.MaxValue
    End Function
    ''' <summary>Exports a ESRI raster layer to a local file.</summary>
    ''' <param name="inRaster">The raster to be exported</param>
    ''' <param name="spatialReference">The output projection or null, to specify the current one</param>
    ''' <param name="rasterSize">The output raster size or null, to specify the current one</param>
    ''' <param name="boundary">The output extent or null, to specify the current one</param>
    ''' <param name="exportFile">The exportFile, whose extension and path will be analyzed</param>
    ''' <remarks></remarks>
    Public Shared Function ExportRaster(ByVal inRaster As IRaster, ByVal spatialReference As ISpatialReference, ByVal rasterSize As Size, _
                                        ByVal boundary As IEnvelope, ByVal exportFile As String) As Boolean
        Dim inRasterLayer As IRasterLayer
        inRasterLayer = New RasterLayer
        ' The raster is wrapped in a fresh layer so it can go through the layer export path, which
        ' uses the layer's default renderer.
        inRasterLayer.CreateFromRaster(inRaster)
        If inRasterLayer Is Nothing Then Return False
        Return ExportRaster(inRasterLayer, spatialReference, rasterSize, boundary, exportFile)
    End Function
    ''' <summary>Exports a ESRI raster layer to a local file.</summary>
    ''' <param name="inRasterLayer">The raster layer to be exported</param>
    ''' <param name="spatialReference">The output projection or null, to specify the current one</param>
    ''' <param name="rasterSize">The output raster size or null, to specify the current one</param>
    ''' <param name="boundary">The output extent or null, to specify the current one</param>
    ''' <param name="exportFile">The exportFile, whose extension and path will be analyzed</param>
    ''' <remarks></remarks>
    Public Shared Function ExportRaster(ByVal inRasterLayer As IRasterLayer, ByVal spatialReference As ISpatialReference, ByVal rasterSize As Size, _
                                        ByVal boundary As IEnvelope, ByVal exportFile As String) As Boolean
        Try
            ' The extension without its dot is passed as the export format. "C:\tiles\t1.png"
            ' gives format "png", folder "C:\tiles" and name "t1.png". A path without an extension
            ' throws here and ends as False.
            Dim fileExtension As String = Path.GetExtension(exportFile).Substring(1)
            Dim tilePath As String = Path.GetDirectoryName(exportFile)

            Dim workspaceFactory As IWorkspaceFactory = New RasterWorkspaceFactory()
            Dim outWorkspace As IWorkspace = workspaceFactory.OpenFromFile(tilePath, 0)

            Dim rasterExport As IRasterLayerExport = New RasterLayerExport()

            rasterExport.RasterLayer = inRasterLayer
            If Not spatialReference Is Nothing Then
                rasterExport.SpatialReference = spatialReference
            End If
            ' Size is a structure and cannot be null. Size.Empty, or any zero or negative side,
            ' keeps the layer's own size.
            If rasterSize.Width > 0 And rasterSize.Height > 0 Then
                rasterExport.SetSize(rasterSize.Width, rasterSize.Height)
            End If
            If Not boundary Is Nothing Then
                rasterExport.Extent = boundary
            End If
            ' The output is rendered to RGB instead of the raw band values, so the file looks as
            ' the layer is drawn.
            rasterExport.Force2RGB = True
            rasterExport.Export(outWorkspace, Path.GetFileName(exportFile), fileExtension)

            'ESRI Freigabe
            If Marshal.IsComObject(rasterExport) Then Marshal.ReleaseComObject(rasterExport)
            rasterExport = Nothing
            ' Success is judged only by the target file existing afterwards, so a file left over
            ' from an earlier export also yields True.
            If File.Exists(exportFile) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function IsWebMercator(ByVal project As MVProject) As Boolean
        Return IsCoordinateSystem(project, CoordinateSytemEnum.WGS_1984_Web_Mercator)
    End Function

    Public Shared Function IsCoordinateSystem(ByVal project As MVProject, ByVal coordSystem As CoordinateSytemEnum) As Boolean
        ' A project of Nothing means the current project.
        If project Is Nothing Then project = ProjectFactory.GetProject
        Try
            Dim spatialReference As ISpatialReference = project.SpatialReference
            If spatialReference Is Nothing Then Return False
            ' An unknown coordinate system has no usable name, so it never matches.
            If Not TypeOf spatialReference Is IUnknownCoordinateSystem Then
                Dim mProjectionName As String = String.Empty, mLayerProjectionName As String = String.Empty

                Select Case coordSystem
                    Case CoordinateSytemEnum.WGS_1984_Web_Mercator
                        mProjectionName = "Web_Mercator"
                        mLayerProjectionName = "WebMercator"

                    Case CoordinateSytemEnum.CH1903_LV03
                        mProjectionName = "LV03"
                        mLayerProjectionName = "LV03"

                    Case CoordinateSytemEnum.WGS84
                        mProjectionName = "GCS_WGS_1984"
                        mLayerProjectionName = "GCS_WGS_1984"
                End Select
                If mProjectionName <> String.Empty And mLayerProjectionName <> String.Empty Then
                    ' The spatial reference name is matched by substring. For example
                    ' "WGS_1984_Web_Mercator_Auxiliary_Sphere" contains "Web_Mercator". Enum
                    ' values without a Case leave both names empty and give False.
                    If (spatialReference.Name.Contains(mProjectionName) Or spatialReference.Name.Contains(mLayerProjectionName)) Then
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Liefert den Umrechnungsfaktor von der Linienstärke, die in 1/72 Zoll angegeben wird, auf den übergebenen Wert für eine Einheit.</summary>
    ''' <param name="inUnit">esriUnits-Enumerationswert auszuwählen, z.B. esriUnits.esriInches.</param>
    ''' <returns>double-Wert des Umrechnungsfaktors.</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertToCm(ByVal inUnit As esriUnits) As Double
        Return ConvertUnits(inUnit, esriUnits.esriCentimeters)
    End Function

    ''' <summary>Liefert den Umrechnungsfaktor der übergebenen Werteinheiten.</summary>
    ''' <param name="fromUnit">esriUnits-Enumerationswert des Umrechnungsausgangswertes.</param>
    ''' <param name="ToUnit">esriUnits-Enumerationswert des Umrechnungsziels.</param>
    ''' <returns>double-Wert des Umrechnungsfaktors. Kann Double.NaN sein.</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertUnits(ByVal fromUnit As esriUnits, ByVal ToUnit As esriUnits) As Double
        ' The factor is built in two steps: fromUnit to metres, then metres to ToUnit. Example:
        ' feet to centimetres is 0.3048 × 100 = 30.48. An unlisted fromUnit keeps the factor 1, so
        ' it is treated as metres.
        Dim multFactor As Double = 1
        Select Case fromUnit
            Case esriUnits.esriCentimeters : multFactor = 1 / 100
            Case esriUnits.esriDecimeters : multFactor = 1 / 10
            Case esriUnits.esriFeet : multFactor = 0.3048
            Case esriUnits.esriInches : multFactor = 0.0254
            Case esriUnits.esriKilometers : multFactor = 1000
            Case esriUnits.esriMeters : multFactor = 1
            Case esriUnits.esriMiles : multFactor = 1609.344
            Case esriUnits.esriMillimeters : multFactor = 0.001
            Case esriUnits.esriNauticalMiles : multFactor = 1852
            Case esriUnits.esriYards : multFactor = 0.9144
            ' 111195 m per degree is the length of one degree along a great circle on a sphere of
            ' radius 6371 km (6371000 × π / 180).
            Case esriUnits.esriDecimalDegrees : multFactor = 111195 'approx equivalence 
        End Select

        ' Several reverse factors are rounded, so a round trip is not exactly 1. Nautical miles
        ' give 1852 × 0.00054 = 1.00008, and degrees give 111195 × 0.000008993 ≈ 0.99997.
        Select Case ToUnit
            Case esriUnits.esriCentimeters : Return multFactor * 100
            Case esriUnits.esriDecimeters : Return multFactor * 10
            Case esriUnits.esriFeet : Return multFactor * 3.280839895
            Case esriUnits.esriInches : Return multFactor * 39.37007874
            Case esriUnits.esriKilometers : Return multFactor * 0.001
            Case esriUnits.esriMeters : Return multFactor * 1
            Case esriUnits.esriMiles : Return multFactor * 0.0006213711922
            Case esriUnits.esriMillimeters : Return multFactor * 1000
            Case esriUnits.esriNauticalMiles : Return multFactor * 0.00054
            Case esriUnits.esriYards : Return multFactor * 1.093613298
            Case esriUnits.esriDecimalDegrees : Return multFactor * 0.000008993
            ' An unlisted target unit yields NaN rather than a factor, so callers must test the
            ' result with Double.IsNaN.
            Case Else : Return Double.NaN
        End Select
    End Function

    ''' <summary>Erzeugt eine RasterLayer aus einem Raster. Obwohl ESRI die Funktion im C#-Code verwendet, funktioniert Activator.CreateInstance in VB nicht.</summary>
    ''' <param name="inRasterDataset">IRasterDataset - Das zu visualisierende Raster als Objekt</param>
    ''' <param name="inRasterRenderer">IRasterRenderer - Renderer, der bei der Darstellung verwendet werden soll. Nothing/null akzeptabel, dann wird der Standard-Renderer verwendet.</param>
    ''' <returns>IRasterLayer</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateRasterLayer(ByVal inRasterDataset As IRasterDataset, ByVal inRasterRenderer As IRasterRenderer) As IRasterLayer
        If inRasterDataset Is Nothing Then Return Nothing
        Dim pNewLayer As IRasterLayer
        ' When no renderer is given, the one chosen by CreateFromDataset is kept.
        pNewLayer = New RasterLayerClass
        pNewLayer.CreateFromDataset(inRasterDataset)
        If Not inRasterRenderer Is Nothing Then pNewLayer.Renderer = inRasterRenderer
        Return pNewLayer
    End Function

    ''' <summary>Erzeugt eine neue File-Geodatabase am angegebenen Ort.</summary>
    ''' <param name="path">Verzeichnis, in dem die FGDB angelegt werden soll.</param>
    ''' <param name="name">Name der FGDB.</param>
    ''' <remarks></remarks>
    Public Shared Sub CreateFgdb(ByVal path As String, ByVal name As String)
        Dim wsFactory As IWorkspaceFactory = New FileGDBWorkspaceFactory

        ' Creation is skipped when a folder with exactly this name already exists, so name must be
        ' given as it appears on disk.
        If Not Directory.Exists(IO.Path.Combine(path, name)) Then wsFactory.Create(path, name, Nothing, 0)
    End Sub

    ''' <summary>Erzeugt eine Featureclass aus einer bestehenden Layerdatei.</summary>
    ''' <param name="layerPath">Ort der Datei.</param>
    ''' <returns>IFeatureClass oder Nothing, wenn die Datei nicht vorhanden ist.</returns>
    ''' <remarks></remarks>
    Public Shared Function CreateFeatureClassFromFgdb(ByVal layerPath As String) As IFeatureClass
        Dim folderPath As String = IO.Path.GetDirectoryName(layerPath)
        If Directory.Exists(folderPath) Then
            ' layerPath is the geodatabase folder plus the class name. "C:\data\work.gdb\roads"
            ' opens class "roads" in "C:\data\work.gdb". Anything after the last dot of the class
            ' name is dropped.
            Dim name As String = IO.Path.GetFileNameWithoutExtension(layerPath)
            Return DirectCast(DirectCast(New FileGDBWorkspaceFactory(), IWorkspaceFactory).OpenFromFile(folderPath, 0), IFeatureWorkspace).OpenFeatureClass(name)
        End If
        Return Nothing
    End Function

    ''' <summary>Objekt der aktuellen Karte eines Dokuments holen.</summary>
    ''' <param name="objApplication">Applikation, deren Datenquelle abgefragt wird.</param>
    ''' <returns>IMap des Dokumentes.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMap(ByVal objApplication As IApplication) As IMap
        Return GetMap(DirectCast(objApplication.Document, IMxDocument))
    End Function

    ''' <summary>Objekt der aktuellen Karte eines Dokuments holen.</summary>
    ''' <param name="objMxDocument">IMxDocument, dessen FocusMap abgefragt wird.</param>
    ''' <returns>IMap des Dokumentes.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMap(ByVal objMxDocument As IMxDocument) As IMap
        ' In layout view the active view is the page layout, and its FocusMap is the data frame
        ' that has the focus.
        Return objMxDocument.ActiveView.FocusMap
    End Function

    ''' <summary>Übergebene Geometrie auf ein Punktfeature reduzieren.</summary>
    ''' <param name="inGeometry">Muss Polygon (Area), Kurve (Curve) oder Punkt (Point) sein.</param>
    ''' <returns>Genau ein IPoint oder Nothing.</returns>
    ''' <remarks>Ist die Geometrie ein Polygon, wird der Centroid zurückgegeben. Liegt dieser nicht innerhalb des Polygons, wird der Labelpoint verwendet.<br></br>
    ''' Kurven werden in der Mitte platziert. Bei gegebenen Punkten wird dieser ohne Veränderung zurückgegeben. Alle anderen Geometrien werden ignoriert.</remarks>
    Public Shared Function GetPointFromGeometry(ByVal inGeometry As IGeometry) As IPoint
        Dim returnPoint As IPoint = Nothing
        Select Case inGeometry.GeometryType
            Case esriGeometryType.esriGeometryPolygon
                With DirectCast(inGeometry, IArea)
                    ' Multipoints, envelopes and every other geometry type fall through and give
                    ' Nothing.
                    returnPoint = .Centroid
                    ' A centroid can fall outside a concave polygon, for example a U shape.
                    ' LabelPoint always lies inside, so it is used instead.
                    If Not DirectCast(returnPoint, IRelationalOperator).Within(inGeometry) Then
                        returnPoint = .LabelPoint
                    End If
                End With
            Case esriGeometryType.esriGeometryPolyline
                With DirectCast(inGeometry, ICurve)
                    returnPoint = New PointClass
                    ' With asRatio True, 0.5 is half the curve length, which gives the midpoint
                    ' along the line and not the middle of its extent.
                    .QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, returnPoint)
                End With
            Case esriGeometryType.esriGeometryPoint
                ' The input point itself is returned, so changes to the result change the input
                ' geometry.
                returnPoint = DirectCast(inGeometry, IPoint)
        End Select
        Return returnPoint
    End Function

    ''' <summary>Füht ein Labeling auf dem angegebenen Map durch.</summary>
    ''' <param name="objMap">Map, auf der die Beschriftung vorgenommen werden soll.</param>
    ''' <param name="objAnnotateLayerPropertiesCollection">AnnotateLayerPropertyCollection, die abgefragt werden soll.</param>
    ''' <remarks>ArcGIS 9.2 SP 4 ist <b>erforderlich</b> (BugNumber: ArcObjects-16242).</remarks>
    Public Shared Sub DoLabeling(ByVal objMap As IMap, ByVal objAnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection)
        Dim objOverposterProperties As ESRI.ArcGIS.Carto.IOverposterProperties
        ' The map's own overposter properties are used, so labels follow the label engine
        ' configured for that map.
        objOverposterProperties = DirectCast(objMap, ESRI.ArcGIS.Carto.IMapOverposter).OverposterProperties
        Dim objAnnotateMap As IAnnotateMap2
        objAnnotateMap = DirectCast(objMap.AnnotationEngine, IAnnotateMap2)
        Dim objAnnotateMapProperties As IAnnotateMapProperties = New AnnotateMapPropertiesClass
        Dim objTrackCancel As ITrackCancel = New CancelTracker
        objAnnotateMapProperties.AnnotateLayerPropertiesCollection = objAnnotateLayerPropertiesCollection

        Try
            ' Labeling errors are only traced and not passed on, so the caller cannot tell whether
            ' labels were placed.
            objAnnotateMap.Label(objOverposterProperties, objAnnotateMapProperties, objMap, objTrackCancel)
        Catch ex As Exception
            TraceFunctions.TraceInformation("Error in AOHelpers.DoLabeling: " & ex.Message)
        End Try

    End Sub

    ''' <summary>Vergleicht zwei Extents auf strikte Gleichheit. Berücksichtigt dabei auch, wenn beide Parameter NULL sind. In diesem Fall wird TRUE zurückgegeben.</summary>
    ''' <param name="envelope1">IEnvelope1 object.</param>
    ''' <param name="envelope2">IEnvelope2 object.</param>
    ''' <returns>TRUE or FALSE</returns>
    ''' <remarks></remarks>
    Public Shared Function EnvelopeIsEqual(ByVal envelope1 As IEnvelope, ByVal envelope2 As IEnvelope) As Boolean
        If envelope1 Is Nothing And envelope2 Is Nothing Then Return True
        ' IClone.IsEqual compares the coordinates exactly, with no tolerance. When only one
        ' envelope is Nothing the result is False.
        If Not envelope1 Is Nothing And Not envelope2 Is Nothing Then Return CType(envelope1, IClone).IsEqual(CType(envelope2, IClone))
        Return False
    End Function

    Public Shared Function GetSpatialReference(ByVal layer As ILayer) As ISpatialReference
        Dim pGeoDataset As IGeoDataset = TryCast(layer, IGeoDataset)
        If pGeoDataset Is Nothing Then Return Nothing
        Return pGeoDataset.SpatialReference
    End Function

    Public Shared Function GetScreenDisplay(ByVal mxDocument As IMxDocument) As IScreenDisplay
        Return mxDocument.ActiveView.ScreenDisplay
    End Function

    ''' <summary>Gib die im Projekt eingestellte Maß-Einheit als Text nach Geodatabase zurück</summary>
    ''' <param name="conUnit">Die angegebene Einheit, um die zugehörige Kurzform als Text zurückzugeben.</param>
    ''' <returns>String, der die Kurzform der ESRI-konformen Einheit oder "" bei nicht unterstützen Angaben.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetUnitAsText(ByVal conUnit As esriUnits) As String
        Return GetUnitAsText(conUnit, False)
    End Function

    Public Shared Function GetUnitAsText(ByVal conUnit As esriUnits, ByVal asSquareUnits As Boolean) As String
        Select Case conUnit
            Case esriUnits.esriInches : Return IIf(asSquareUnits = False, "in", "sq in").ToString
            Case esriUnits.esriFeet : Return IIf(asSquareUnits = False, "ft", "sq ft").ToString
            Case esriUnits.esriYards : Return IIf(asSquareUnits = False, "yd", "sq yd").ToString
            Case esriUnits.esriMiles : Return IIf(asSquareUnits = False, "mi", "sq mi").ToString
            Case esriUnits.esriMillimeters : Return IIf(asSquareUnits = False, "mm", "mm²").ToString
            Case esriUnits.esriCentimeters : Return IIf(asSquareUnits = False, "cm", "cm²").ToString
            Case esriUnits.esriDecimeters : Return IIf(asSquareUnits = False, "dm", "dm²").ToString
            Case esriUnits.esriMeters : Return IIf(asSquareUnits = False, "m", "m²").ToString
            Case esriUnits.esriKilometers : Return IIf(asSquareUnits = False, "km", "km²").ToString
            Case esriUnits.esriNauticalMiles : Return IIf(asSquareUnits = False, "naut. mi", "sq naut. mi").ToString
            Case esriUnits.esriDecimalDegrees : Return "dd"    'Dies wird als Einheiten bei der Maßstabs-Einstellung eines Projektes verwendet!
            Case Else : Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' Ersetzt Feldnamen, die in <<...>> gesetzt sind, durch die Feldwerte.
    ''' </summary>
    ''' <param name="objRow"></param>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SubstituteText(ByVal objRow As IRow, ByVal strText As String) As String
        'strText bearbeiten.
        If strText.Contains("<<") And strText.Contains(">>") Then
            ' Each pass resolves the first <<...>> pair and replaces every occurrence of it. A
            ' field that is not found is replaced by an empty string. Example: "Road <<NAME>>
            ' (<<TYPE>>)" becomes "Road Main (Street)".
            While strText.Contains("<<") And strText.Contains(">>")
                Dim intStart As Integer, intEnd As Integer, intFieldID As Integer
                intStart = strText.IndexOf("<<")
                intEnd = strText.IndexOf(">>")
                ' A ">>" ahead of the first "<<" ends the loop, and the rest of the text is
                ' returned as is.
                If intStart > intEnd Then Exit While
                Dim strField As String
                Dim strValue As String
                strField = strText.Substring(intStart + 2, intEnd - intStart - 2)
                intFieldID = objRow.Fields.FindField(strField)
                strValue = String.Empty
                If intFieldID <> -1 Then
                    ' A DBNull value turns into an empty string through ToString.
                    strValue = objRow.Value(intFieldID).ToString.Trim
                End If
                strText = strText.Replace("<<" & strField & ">>", strValue)
            End While
        End If
        Return strText
    End Function

    ''' <summary>
    ''' Liefert den Text, der aus dem Datenbankfeld für einen Hyperlink entstehen soll. Referenzen auf Felder werden durch die Substitution aufgelöst.
    ''' </summary>
    ''' <param name="objRow"></param>
    ''' <param name="strHyperlinkBase"></param>
    ''' <param name="intHyperlinkFieldIndex"></param>
    ''' <returns>Text, der den Hyperlink-Text darstellt.</returns>
    ''' <remarks>Wenn der Text nicht mit http(s) beginnt und @ nicht enthalten ist, wird die HyperlinkBase als Prefix vorangestellt. Dies muss individuell angepasst werden.</remarks>
    Public Shared Function GetHyperlinkText(ByVal objRow As IRow, ByVal strHyperlinkBase As String, ByVal intHyperlinkFieldIndex As Integer) As String
        Dim strText As String
        strText = String.Empty
        If Not IsDBNull(objRow.Value(intHyperlinkFieldIndex)) Then strText = objRow.Value(intHyperlinkFieldIndex).ToString.Trim
        strText = SubstituteText(objRow, strText)
        If Not String.IsNullOrEmpty(strText) Then
            ' Only the part before the first ";" is used. Base "docs/" with "plan.pdf;old.pdf"
            ' gives "docs/plan.pdf".
            If strText.Contains(";") Then strText = strText.Substring(0, strText.IndexOf(";"))
            If Not String.IsNullOrEmpty(strHyperlinkBase) Then
                ' Values that already start with http, and mail addresses containing "@", are not
                ' prefixed with the base.
                If Not (strText.StartsWith("http") Or strText.StartsWith("https")) And Not strText.Contains("@") Then
                    strText = strHyperlinkBase & strText
                End If
            End If
        End If
        ' Backslashes become forward slashes only when the final text contains "http". Plain file
        ' paths keep their backslashes.
        If strText.ToLower.Contains("http") Then strText = Replace(strText, "\", "/")
        Return strText
    End Function

    ''' <summary>Liefert das ITable-Objekt des FeatureLayers auf sortierte Weise zurück.</summary>
    ''' <param name="featureLayer">IFeatureLayer, der bearbeitet und sortiert werden soll.</param>
    ''' <param name="sortField">Feld, nach dem sortiert wird.</param>
    ''' <returns>Sortiertes Tabellen-Objekt oder Nothing, wenn ein Fehler auftritt.</returns>
    ''' <remarks>Bei einer Kombination aus ITable-Interface über einen XYEvent-Layer kann das EventTable-Objekt <i>auf die OID sortiert</i> werden. <b>Hierbei muss bei deaktiviertem Featurelayer, welcher die Zoomfunktionalität verwendet, darauf geachtet werden, dass eine Kopie des EventTables verwendet wird.</b></remarks>
    Public Shared Function TableSort(ByVal featureLayer As IFeatureLayer, ByVal sortField As IField) As ICursor
        If String.IsNullOrEmpty(sortField.Name) Then Return Nothing
        If featureLayer Is Nothing Then Return Nothing
        Dim pDislpayTable As IDisplayTable = Nothing
        Dim pTable As ITable = Nothing

        ' For XY event layers the event table is sorted. It must have an OID and implement
        ' IDisplayTable, otherwise Nothing is returned.
        If TypeOf featureLayer.FeatureClass Is IXYEventSource Then
            pTable = DirectCast(featureLayer.FeatureClass, IXYEventSource).EventTable
            If pTable.HasOID Then
                If Not TypeOf pTable Is IDisplayTable Then Exit Function
                pDislpayTable = DirectCast(pTable, IDisplayTable)
            Else
                Return Nothing
            End If
        ElseIf TypeOf featureLayer Is ITable Then
            pDislpayTable = DirectCast(featureLayer, IDisplayTable)
            pTable = DirectCast(featureLayer, ITable)
        End If

        ' A Nothing filter selects every row of the display table, including joined fields, so all
        ' rows are sorted.
        Dim pSeTab As ISelectionSet = pDislpayTable.SelectDisplayTable(Nothing, _
                                            esriSelectionType.esriSelectionTypeHybrid, _
                                            esriSelectionOption.esriSelectionOptionNormal, Nothing)
        Dim pTabSort As ITableSort = New TableSort
        ' A cursor is returned only when the layer itself implements ITable, which also applies to
        ' XY event layers.
        If TypeOf featureLayer Is ITable Then
            If pSeTab Is Nothing Then
                pTabSort.Table = pTable
            Else
                pTabSort.SelectionSet = pSeTab
            End If

            ' An empty table is not sorted, and its empty rows cursor is returned as is.
            If pTable.RowCount(Nothing) > 0 Then
                pTabSort.Fields = sortField.Name
                pTabSort.Ascending(sortField.Name) = True
                ' A failing sort is ignored, and the rows come back in their stored order.
                Try
                    pTabSort.Sort(Nothing)
                Catch ex As Exception
                    'Diverse Verwendungen oder Warnungen werden ignoriert
                End Try
            End If
            Return pTabSort.Rows
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
End Namespace
