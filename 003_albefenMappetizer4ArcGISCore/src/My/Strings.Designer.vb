Option Strict On
Option Explicit On


Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Strings

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("albefen.Mappetizer4ArcGIS.Core.Strings", GetType(Strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property Err_SourceCanNotCopy() As String
            Get
                Return ResourceManager.GetString("Err_SourceCanNotCopy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SourceCanNotCreate() As String
            Get
                Return ResourceManager.GetString("Err_SourceCanNotCreate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseFails() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseFails", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseMissing() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseMissing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseNotCopied() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseNotCopied", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseNullOwner() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseNullOwner", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseRestart() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseRestart", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LicenseHelper_LicenseSuccess() As String
            Get
                Return ResourceManager.GetString("LicenseHelper_LicenseSuccess", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_CatalogEmpty() As String
            Get
                Return ResourceManager.GetString("MVLayer_CatalogEmpty", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_CharacterMarkerSymbol() As String
            Get
                Return ResourceManager.GetString("MVLayer_CharacterMarkerSymbol", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_DoDissolve() As String
            Get
                Return ResourceManager.GetString("MVLayer_DoDissolve", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_Field() As String
            Get
                Return ResourceManager.GetString("MVLayer_Field", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_Label() As String
            Get
                Return ResourceManager.GetString("MVLayer_Label", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_MixedSymbol() As String
            Get
                Return ResourceManager.GetString("MVLayer_MixedSymbol", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_NoFeatures() As String
            Get
                Return ResourceManager.GetString("MVLayer_NoFeatures", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_NotValid() As String
            Get
                Return ResourceManager.GetString("MVLayer_NotValid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_SimpleMarkerSymbol() As String
            Get
                Return ResourceManager.GetString("MVLayer_SimpleMarkerSymbol", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_SupportText() As String
            Get
                Return ResourceManager.GetString("MVLayer_SupportText", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_Twice() As String
            Get
                Return ResourceManager.GetString("MVLayer_Twice", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_WmsWrongSpatialReference() As String
            Get
                Return ResourceManager.GetString("MVLayer_WmsWrongSpatialReference", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_WrongPath() As String
            Get
                Return ResourceManager.GetString("MVLayer_WrongPath", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_WrongShapeType() As String
            Get
                Return ResourceManager.GetString("MVLayer_WrongShapeType", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVLayer_WrongSpatialReference() As String
            Get
                Return ResourceManager.GetString("MVLayer_WrongSpatialReference", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVProject_ExportPathNotFound() As String
            Get
                Return ResourceManager.GetString("MVProject_ExportPathNotFound", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVProject_NoValidMapUnits() As String
            Get
                Return ResourceManager.GetString("MVProject_NoValidMapUnits", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MVProject_URI() As String
            Get
                Return ResourceManager.GetString("MVProject_URI", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MV_Layer_ArcGISOnline() As String
            Get
                Return ResourceManager.GetString("MV_Layer_ArcGISOnline", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MV_Layer_BingMap() As String
            Get
                Return ResourceManager.GetString("MV_Layer_BingMap", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
