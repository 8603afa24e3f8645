Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class Strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("albefen.Mappetizer4ArcGIS.Strings", GetType(Strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property ArcMapCommand_Caption() As String
            Get
                Return ResourceManager.GetString("ArcMapCommand_Caption", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArcMapCommand_Tooltip() As String
            Get
                Return ResourceManager.GetString("ArcMapCommand_Tooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapAliasName() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapAliasName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapCoordOrdering() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapCoordOrdering", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapCredits() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapCredits", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapMapKey() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapMapKey", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapSource() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapSource", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_BasemapSubdomains() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_BasemapSubdomains", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_ServerSettings() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_ServerSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasemapPageView_TileServerData() As String
            Get
                Return ResourceManager.GetString("BasemapPageView_TileServerData", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddLogo() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddLogo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressDistrict() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressDistrict", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressFields() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressFromLeft() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressFromLeft", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressFromRight() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressFromRight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressHousenumber() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressHousenumber", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressIdentify() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressIdentify", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressLanguage() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressLanguage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressStreetname() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressStreetname", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressToLeft() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressToLeft", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressToRight() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressToRight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressZoomToSegment() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressZoomToSegment", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_AddressZoomToStreet() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_AddressZoomToStreet", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Author() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Author", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Bookmarks() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Bookmarks", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Comment() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Comment", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Components() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Components", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Coordinates() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Coordinates", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseAccessDsn() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseAccessDsn", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseAccessOptions() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseAccessOptions", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseAccessPwd() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseAccessPwd", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseAccessUser() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseAccessUser", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseInformation() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DatabaseRasterInformation() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DatabaseRasterInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Date() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Date", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DBBrowserURL() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DBBrowserURL", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoCopy() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoCopy", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoLocal() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoLocal", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoLocalPath() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoLocalPath", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoNewest() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoNewest", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoNoValidPath() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoNoValidPath", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_DojoReference() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_DojoReference", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Email() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Email", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ExcelExport() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ExcelExport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ExportLanguage() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ExportLanguage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ExportPath() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ExportPath", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Gazetteer() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Gazetteer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_General() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_General", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Help() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Help", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Legend() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Legend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendText() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendTextGroup() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendTextGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendTextInput() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendTextInput", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendTextPosition() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendTextPosition", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendTextPositionAbove() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendTextPositionAbove", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LegendTextPositionBelow() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LegendTextPositionBelow", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_LogoFileName() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_LogoFileName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Map() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Map", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_MapMaxScale() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_MapMaxScale", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_MapMinScale() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_MapMinScale", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Measure() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Measure", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_MetaInformation() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_MetaInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_MoreComponents() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_MoreComponents", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_OfflineUsage() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_OfflineUsage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelCity() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelCity", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelDistrict() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelDistrict", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelFields() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelName() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelName", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelNo() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelNo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ParcelSearch() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ParcelSearch", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Position() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Position", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_PreviousNext() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_PreviousNext", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Print() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Print", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_PrintingMeta() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_PrintingMeta", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_RasterInformation() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_RasterInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_RemoveLogo() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_RemoveLogo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Scale() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Scale", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Scalebar() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Scalebar", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ScaleRange() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ScaleRange", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ScaleRangeNone() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ScaleRangeNone", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Search() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Search", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Share() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Share", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_SharedForceOneGeometry() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_SharedForceOneGeometry", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_ShowInformations() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_ShowInformations", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_SliderComboOneGeometry() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_SliderComboOneGeometry", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_StoreExtent() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_StoreExtent", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DocumentPageView_Toolbar() As String
            Get
                Return ResourceManager.GetString("DocumentPageView_Toolbar", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_BottomAxis() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_BottomAxis", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_Cancel() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_Cancel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_ChartType() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_ChartType", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_Fields() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_Fields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_LeftAxis() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_LeftAxis", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_OK() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_OK", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IdentifyChartView_Title() As String
            Get
                Return ResourceManager.GetString("IdentifyChartView_Title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_AttributeData() As String
            Get
                Return ResourceManager.GetString("LayerPageView_AttributeData", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_CanZoomToFields() As String
            Get
                Return ResourceManager.GetString("LayerPageView_CanZoomToFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ChartData() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ChartData", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ChartsMaptip() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ChartsMaptip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ChartsScaleFactor() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ChartsScaleFactor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ComboboxAutoField() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ComboboxAutoField", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ComboboxGroupHeader() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ComboboxGroupHeader", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ContextAddDefQuery() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ContextAddDefQuery", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ContextDeleteDefQuery() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ContextDeleteDefQuery", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_CustomLayerActive() As String
            Get
                Return ResourceManager.GetString("LayerPageView_CustomLayerActive", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessAttributes() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessAttributes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessDatabase() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessDatabase", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessGeometries() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessGeometries", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessJoins() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessJoins", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessLegend() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessLegend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessMapRendering() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessMapRendering", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessMode() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DataAccessTable() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DataAccessTable", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Display() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Display", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DisplayFieldIndex() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DisplayFieldIndex", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DisplayLegend() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DisplayLegend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DisplayMap() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DisplayMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Dissolve() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Dissolve", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DoCharacter2Picture() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DoCharacter2Picture", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DoPointClustering() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DoPointClustering", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DoScaleSymbol() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DoScaleSymbol", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_DoZoomToFields() As String
            Get
                Return ResourceManager.GetString("LayerPageView_DoZoomToFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Generalisation() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Generalisation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplification() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplification", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplification_Length() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplification_Length", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplificationGeneralize() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplificationGeneralize", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplificationNone() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplificationNone", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplificationSmooth() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplificationSmooth", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_GeoSimplificationTypes() As String
            Get
                Return ResourceManager.GetString("LayerPageView_GeoSimplificationTypes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Hotlink() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Hotlink", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Identify() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Identify", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Identify_TableRelate() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Identify_TableRelate", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IdentifyAsChart() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IdentifyAsChart", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IdentifyAsTable() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IdentifyAsTable", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IsLayerPartOfLegend() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IsLayerPartOfLegend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IsLegendExpanded() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IsLegendExpanded", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IsTurnable() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IsTurnable", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IsTurnableNot() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IsTurnableNot", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_IsTurnedOn() As String
            Get
                Return ResourceManager.GetString("LayerPageView_IsTurnedOn", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LayerInOverview() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LayerInOverview", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Legend() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Legend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendComboboxAuto() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendComboboxAuto", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendHandlingExpanded() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendHandlingExpanded", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendHandlingNotExpanded() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendHandlingNotExpanded", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendRadioButton() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendRadioButton", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendSharedSettings() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendSharedSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendSlider() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendSlider", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendStandard() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendStandard", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_LegendViewSettings() As String
            Get
                Return ResourceManager.GetString("LayerPageView_LegendViewSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ObjectInformation() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ObjectInformation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_OidFieldIndex() As String
            Get
                Return ResourceManager.GetString("LayerPageView_OidFieldIndex", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Query() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Query", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterData() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterData", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterDataCompression() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterDataCompression", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterDataFormat() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterDataFormat", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterDataLevelCount() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterDataLevelCount", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterDataLevels() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterDataLevels", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterDataTileSize() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterDataTileSize", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterTilingMode() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterTilingMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterTilingPath() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterTilingPath", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_RasterUseTransparency() As String
            Get
                Return ResourceManager.GetString("LayerPageView_RasterUseTransparency", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SharedTypeCombobox() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SharedTypeCombobox", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SharedTypeComboboxAuto() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SharedTypeComboboxAuto", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SharedTypeLegend() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SharedTypeLegend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SharedTypeSlider() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SharedTypeSlider", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SharedTypeStandard() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SharedTypeStandard", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SliderFields() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SliderFields", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_SliderForLayerOpacity() As String
            Get
                Return ResourceManager.GetString("LayerPageView_SliderForLayerOpacity", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_Table() As String
            Get
                Return ResourceManager.GetString("LayerPageView_Table", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TableSortField() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TableSortField", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TilingAuto() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TilingAuto", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TilingMode() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TilingMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TilingNone() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TilingNone", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TilingRaster() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TilingRaster", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_TilingYes() As String
            Get
                Return ResourceManager.GetString("LayerPageView_TilingYes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_UseReferenceScale() As String
            Get
                Return ResourceManager.GetString("LayerPageView_UseReferenceScale", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ZoomToObject() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ZoomToObject", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ZoomToObject_Hilight() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ZoomToObject_Hilight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ZoomToObject_Zoom() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ZoomToObject_Zoom", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayerPageView_ZoomToObject_ZoomAndHilight() As String
            Get
                Return ResourceManager.GetString("LayerPageView_ZoomToObject_ZoomAndHilight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayersView_BaseMapGroup() As String
            Get
                Return ResourceManager.GetString("LayersView_BaseMapGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayersView_WebServiceGroup() As String
            Get
                Return ResourceManager.GetString("LayersView_WebServiceGroup", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_AccordionContainer() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_AccordionContainer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_AddChange() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_AddChange", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Advanced() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Advanced", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_ChartShadow() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_ChartShadow", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_ColorScheme() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_ColorScheme", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Container() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Container", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_ContainerThemes() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_ContainerThemes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_ContainerWidthPixel() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_ContainerWidthPixel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_CssUrl() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_CssUrl", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_DatagraphsAlwaysVisible() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_DatagraphsAlwaysVisible", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_DatagraphSelectionIsVisible() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_DatagraphSelectionIsVisible", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Design() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Design", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_DojoThemes() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_DojoThemes", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Font() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Font", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_General() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_General", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Graph() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Graph", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_GraphExtent() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_GraphExtent", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Height() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Height", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_HighlightColor() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_HighlightColor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Identify() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Identify", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_LayerIcon() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_LayerIcon", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Legend() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Legend", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_LegendHandlingAsArcMap() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_LegendHandlingAsArcMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_LegendHandlingAuto() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_LegendHandlingAuto", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_LegendHandlingSettings() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_LegendHandlingSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_LegendSettings() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_LegendSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Map() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Map", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Overview() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Overview", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Pangram() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Pangram", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_PictureResizeOnMouseOver() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_PictureResizeOnMouseOver", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_PictureResizeScaleFactor() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_PictureResizeScaleFactor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Preloader() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Preloader", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_PrintPage() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_PrintPage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Slider() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Slider", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_SliderAnimation() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_SliderAnimation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_SliderInOwnTab() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_SliderInOwnTab", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_SliderStartButton() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_SliderStartButton", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabAlignment() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabAlignment", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabAlignmentLeft() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabAlignmentLeft", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabAlignmentRight() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabAlignmentRight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabCollapsed() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabCollapsed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabContainer() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabContainer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabControl() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabControl", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabMinimumWidthWarning() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabMinimumWidthWarning", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TabWidthPixel() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TabWidthPixel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleAdvanced() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleAdvanced", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleImageAdd() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleImageAdd", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleImageRemove() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleImageRemove", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitlePane() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitlePane", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitlePaneNotVisible() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitlePaneNotVisible", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitlePaneVisible() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitlePaneVisible", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitlePaneVisibleInFullscreen() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitlePaneVisibleInFullscreen", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleSettings() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleSubtext() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleSubtext", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleTemplateUrl() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleTemplateUrl", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_TitleText() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_TitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Toolbar() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Toolbar", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_Width() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_Width", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LayoutPageView_WidthPixel() As String
            Get
                Return ResourceManager.GetString("LayoutPageView_WidthPixel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MappetizerWizard_Title() As String
            Get
                Return ResourceManager.GetString("MappetizerWizard_Title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_DecimalPlaces() As String
            Get
                Return ResourceManager.GetString("SettingsView_DecimalPlaces", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_DojoCDN() As String
            Get
                Return ResourceManager.GetString("SettingsView_DojoCDN", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_DojoInstall() As String
            Get
                Return ResourceManager.GetString("SettingsView_DojoInstall", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_DojoLoading() As String
            Get
                Return ResourceManager.GetString("SettingsView_DojoLoading", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_DojoSource() As String
            Get
                Return ResourceManager.GetString("SettingsView_DojoSource", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_Htaccess() As String
            Get
                Return ResourceManager.GetString("SettingsView_Htaccess", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_MapNormalisation() As String
            Get
                Return ResourceManager.GetString("SettingsView_MapNormalisation", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_MapPrecision() As String
            Get
                Return ResourceManager.GetString("SettingsView_MapPrecision", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_PrecisionReset() As String
            Get
                Return ResourceManager.GetString("SettingsView_PrecisionReset", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsView_Title() As String
            Get
                Return ResourceManager.GetString("SettingsView_Title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SliderSettingsView_FromField() As String
            Get
                Return ResourceManager.GetString("SliderSettingsView_FromField", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SliderSettingsView_Title() As String
            Get
                Return ResourceManager.GetString("SliderSettingsView_Title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SliderSettingsView_ToField() As String
            Get
                Return ResourceManager.GetString("SliderSettingsView_ToField", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SplashScreen_Message() As String
            Get
                Return ResourceManager.GetString("SplashScreen_Message", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SplashScreen_Message1() As String
            Get
                Return ResourceManager.GetString("SplashScreen_Message1", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdateView_Information() As String
            Get
                Return ResourceManager.GetString("UpdateView_Information", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdateView_UpdateAvailable() As String
            Get
                Return ResourceManager.GetString("UpdateView_UpdateAvailable", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdateView_UpdatePath() As String
            Get
                Return ResourceManager.GetString("UpdateView_UpdatePath", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_Double() As String
            Get
                Return ResourceManager.GetString("Validation_Double", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_Integer() As String
            Get
                Return ResourceManager.GetString("Validation_Integer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_Link() As String
            Get
                Return ResourceManager.GetString("Validation_Link", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_Long() As String
            Get
                Return ResourceManager.GetString("Validation_Long", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_MinMax() As String
            Get
                Return ResourceManager.GetString("Validation_MinMax", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property Validation_Null() As String
            Get
                Return ResourceManager.GetString("Validation_Null", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_Copyright() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_Copyright", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_DemoMode() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_DemoMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_LicensedFor() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_LicensedFor", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_Maintanance() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_Maintanance", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_MaintananceWarning() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_MaintananceWarning", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_Owner() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_Owner", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_SVGTechnology() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_SVGTechnology", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WelcomePageView_UpdateNotAllowed() As String
            Get
                Return ResourceManager.GetString("WelcomePageView_UpdateNotAllowed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Basemaps() As String
            Get
                Return ResourceManager.GetString("WizardView_Basemaps", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_BrowserChrome() As String
            Get
                Return ResourceManager.GetString("WizardView_BrowserChrome", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_BrowserIE() As String
            Get
                Return ResourceManager.GetString("WizardView_BrowserIE", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_BrowserOpera() As String
            Get
                Return ResourceManager.GetString("WizardView_BrowserOpera", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_BrowserSafari() As String
            Get
                Return ResourceManager.GetString("WizardView_BrowserSafari", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ContextAddBasemap() As String
            Get
                Return ResourceManager.GetString("WizardView_ContextAddBasemap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ContextDeleteBasemap() As String
            Get
                Return ResourceManager.GetString("WizardView_ContextDeleteBasemap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_DeleteProject() As String
            Get
                Return ResourceManager.GetString("WizardView_DeleteProject", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_DeleteProjectFails() As String
            Get
                Return ResourceManager.GetString("WizardView_DeleteProjectFails", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_DeleteProjectSuccess() As String
            Get
                Return ResourceManager.GetString("WizardView_DeleteProjectSuccess", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Document() As String
            Get
                Return ResourceManager.GetString("WizardView_Document", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ErrorProject() As String
            Get
                Return ResourceManager.GetString("WizardView_ErrorProject", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ExportFailed() As String
            Get
                Return ResourceManager.GetString("WizardView_ExportFailed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ExportFolderExists() As String
            Get
                Return ResourceManager.GetString("WizardView_ExportFolderExists", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ExportFolderNotAllowed() As String
            Get
                Return ResourceManager.GetString("WizardView_ExportFolderNotAllowed", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_ExportSuccessful() As String
            Get
                Return ResourceManager.GetString("WizardView_ExportSuccessful", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Files() As String
            Get
                Return ResourceManager.GetString("WizardView_Files", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_GestureOpen() As String
            Get
                Return ResourceManager.GetString("WizardView_GestureOpen", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_GestureSave() As String
            Get
                Return ResourceManager.GetString("WizardView_GestureSave", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_GestureShowExportedMap() As String
            Get
                Return ResourceManager.GetString("WizardView_GestureShowExportedMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_GestureSVGExport() As String
            Get
                Return ResourceManager.GetString("WizardView_GestureSVGExport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_GestureSVGExportMobile() As String
            Get
                Return ResourceManager.GetString("WizardView_GestureSVGExportMobile", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Graphs() As String
            Get
                Return ResourceManager.GetString("WizardView_Graphs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_InstallSVGMime() As String
            Get
                Return ResourceManager.GetString("WizardView_InstallSVGMime", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_LastOpenedFiles() As String
            Get
                Return ResourceManager.GetString("WizardView_LastOpenedFiles", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Layer() As String
            Get
                Return ResourceManager.GetString("WizardView_Layer", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Layout() As String
            Get
                Return ResourceManager.GetString("WizardView_Layout", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuClose() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuClose", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuDiagnosticMode() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuDiagnosticMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuExpertMode() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuExpertMode", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuExport() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuExport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuFile() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuFile", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuHelp() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuHelp", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuInfo() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuInfo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuLanguage() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuLanguage", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuLanguageDe() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuLanguageDe", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuLanguageEn() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuLanguageEn", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuLicense() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuLicense", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuManual() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuManual", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuNew() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuNew", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuOpen() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuOpen", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuOpen_Err() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuOpen_Err", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSave() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSave", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSave_Err() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSave_Err", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSaveAs() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSaveAs", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSaveExists() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSaveExists", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSettings() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSettings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSettingsGeneral() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSettingsGeneral", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuShowDatabaseTool() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuShowDatabaseTool", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuShowExportedMap() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuShowExportedMap", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuShowProgInformations() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuShowProgInformations", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuShowSlider() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuShowSlider", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuSVGExport() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuSVGExport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuWizardBrowserInfo() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuWizardBrowserInfo", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_MenuWizardHelp() As String
            Get
                Return ResourceManager.GetString("WizardView_MenuWizardHelp", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_SaveProject() As String
            Get
                Return ResourceManager.GetString("WizardView_SaveProject", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_StartExport() As String
            Get
                Return ResourceManager.GetString("WizardView_StartExport", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_Title() As String
            Get
                Return ResourceManager.GetString("WizardView_Title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WizardView_WebServices() As String
            Get
                Return ResourceManager.GetString("WizardView_WebServices", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
