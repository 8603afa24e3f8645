' A wizard page view model for one tile-server basemap layer: it switches the layer on or off,
' chooses whether it shows in the overview map, and edits its URL, subdomains, credits, key and
' display name. The constructor casts the given layer to MVMapTileServer and loads basemap entries
' from two XML files, filtered by the project's coordinate system. Setters write straight into the
' layer and raise PropertyChanged for the dependent properties, so bound controls re-evaluate.
' Renaming a custom layer, or giving it its first URL, raises RefreshTreeview through a reentrancy
' guard, and Update asks for a full refresh.
Imports System.Windows
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers

Namespace albefen.Mappetizer4ArcGIS
Public Class BasemapPageViewModel
	Inherits WizardViewModelBase

	''' <summary>
	''' Set only while RefreshTreeview is being raised, so a handler that calls back into
	''' DoRefreshTreeview does not raise the event again.
	''' </summary>
	Private _blnIsWorking As Boolean = False
	''' <summary>
	''' Nothing when the layer passed in is not an MVMapTileServer, and every member checks for that
	''' and falls back to False, an empty string or Nothing.
	''' </summary>
	Private _objLayer As MVMapTileServer
	Private _lstCustomBasemaps As List(Of CustomBasemap)

	Public Event RefreshTreeview(ByVal fullRefresh As Boolean)

	Public Sub New(ByVal newProject As Core.MVProject, ByVal layer As Core.Layers.MVLayer)
		MyBase.New(newProject)

		_objLayer = TryCast(layer, MVMapTileServer)

		' Entries from the file for False come first, then those for True, both read under the
		' same coordinate-system node, and duplicates are kept.
		_lstCustomBasemaps = CreateBasemapList(newProject, IOHelpers.BasemapsFilePath(False))
		_lstCustomBasemaps.AddRange(CreateBasemapList(newProject, IOHelpers.BasemapsFilePath(True)))
	End Sub

	Public ReadOnly Property IsCustom() As Boolean
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.IsCustom
			Else
				Return False
			End If
		End Get
	End Property

	Public Overrides ReadOnly Property IsValid() As Boolean
		Get
			Return _objLayer IsNot Nothing AndAlso _objLayer.Valid
		End Get
	End Property

	Public ReadOnly Property CanChangeBasemapSettings() As Boolean
		Get
			Return _objLayer IsNot Nothing AndAlso _objLayer.IsActive
		End Get
	End Property

	Public Property DoLayerActive() As Boolean
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.IsActive
			Else
				Return False
			End If
		End Get
		Set(ByVal blnValue As Boolean)
			If _objLayer IsNot Nothing Then
				With _objLayer
					.SetIsActive(blnValue)
					' SetIsActive changes what these getters return, so the bound controls are
					' told to read them again.
					OnPropertyChanged("CanChangeBasemapSettings")
					OnPropertyChanged("IsOverViewAllowed")
					OnPropertyChanged("DoLayerInOverview")
				End With
			End If
		End Set
	End Property

	Public Property DoLayerInOverview() As Boolean
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.DoLayerInOverview
			Else
				Return False
			End If
		End Get
		Set(ByVal value As Boolean)
			If _objLayer IsNot Nothing Then
				_objLayer.DoLayerInOverview = value
			End If
		End Set
	End Property

	Public ReadOnly Property IsOverViewAllowed() As Boolean
		Get
			If _objLayer Is Nothing Then Return False
			' Bing and grouped layers never go in the overview. Other layers are allowed unless
			' they are custom and inactive: a custom inactive layer gives False, while a standard
			' inactive layer gives True.
			Select Case _objLayer.LayerType
				Case Core.LayerTypeEnum.LayerTypeBingMap
					Return False
				Case Core.LayerTypeEnum.LayerTypeGroupedBasemaps
					Return False
				Case Else
					If IsCustom And Not DoLayerActive Then
						Return False
					Else
						Return True
					End If
			End Select
		End Get
	End Property

#Region " Standard only "
	Public Property BasemapKey() As String
		Get
			If _objLayer IsNot Nothing Then
				' The Bing key is read from and written to application settings rather than the
				' layer.
				If _objLayer.LayerType = Core.LayerTypeEnum.LayerTypeBingMap Then
					Return My.Settings.BingMapKey
				Else
					Return _objLayer.Key
				End If
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			If value IsNot Nothing AndAlso _objLayer IsNot Nothing Then   'check for nothing apperantly needed

				' Key edits on standard layers other than Bing are ignored; only custom layers
				' store them.
				If _objLayer.LayerType = Core.LayerTypeEnum.LayerTypeBingMap Then
					My.Settings.BingMapKey = value
				ElseIf _objLayer.IsCustom Then
					_objLayer.Key = value
				End If

			End If
		End Set
	End Property

	''' <summary>
	''' Custom layers get the list loaded from the XML files; grouped layers get a new list built
	''' from their sublayers on each call; all other layers get Nothing.
	''' </summary>
	Public ReadOnly Property BasemapServers() As List(Of CustomBasemap)
		Get
			If _objLayer Is Nothing Then Return Nothing
			If _objLayer.IsCustom Then
				Return _lstCustomBasemaps

			ElseIf _objLayer.LayerType = Core.LayerTypeEnum.LayerTypeGroupedBasemaps Then

				Dim _lstWMTS As New List(Of CustomBasemap)
				' The typed loop variable casts each sublayer, so a sublayer of another type
				' throws InvalidCastException; Subdomains is not copied here.
				For Each wmtsLayer As MVMapTileServer In _objLayer.SubLayers
					Dim newCustom As New CustomBasemap
					newCustom.URL = wmtsLayer.ServerURL
					newCustom.Credits = wmtsLayer.Credits
					newCustom.Name = wmtsLayer.Name
					_lstWMTS.Add(newCustom)
				Next
				Return _lstWMTS
			Else
				Return Nothing
			End If
		End Get
	End Property

	Public Property BasemapServer() As CustomBasemap
		Get
			If _objLayer IsNot Nothing Then
				' Returns a new snapshot, so changing the returned object leaves the layer
				' untouched; changes go in through the setter.
				Return New CustomBasemap With {
					.Name = If(Not String.IsNullOrEmpty(_objLayer.AliasName), _objLayer.AliasName, _objLayer.Name),
					.URL = _objLayer.ServerURL,
					.Subdomains = _objLayer.Subdomains,
					.Credits = _objLayer.Credits
				}
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal value As CustomBasemap)
			If _objLayer IsNot Nothing AndAlso _objLayer.IsCustom AndAlso value IsNot Nothing Then
				_objLayer.SetServerURL(value.URL)
				_objLayer.Subdomains = value.Subdomains
				_objLayer.Credits = value.Credits
				' Goes through the BasemapServerName setter, so an empty name keeps the current
				' alias and a custom layer refreshes the tree.
				BasemapServerName = value.Name

				OnPropertyChanged("BasemapSource")
				OnPropertyChanged("BasemapSubdomains")
				OnPropertyChanged("BasemapKey")
				OnPropertyChanged("BasemapCredits")
			End If
		End Set
	End Property
#End Region

	Public Property BasemapServerName() As String
		Get
			If _objLayer IsNot Nothing Then
				Return If(Not String.IsNullOrEmpty(_objLayer.AliasName), _objLayer.AliasName, _objLayer.Name)
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			' Skipping empty or unchanged names avoids redundant notifications and tree refreshes.
			If Not String.IsNullOrEmpty(value) AndAlso _objLayer IsNot Nothing AndAlso _objLayer.AliasName <> value Then
				_objLayer.AliasName = value
				If _objLayer.IsCustom Then
					DoRefreshTreeview(False)
				End If
				OnPropertyChanged("BasemapServerName")
			End If
		End Set
	End Property

	Public Property BasemapSource() As String
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.ServerURL
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			If value IsNot Nothing AndAlso _objLayer IsNot Nothing Then
				' Read before SetServerURL, so the tree is refreshed only when a custom layer gets
				' a URL for the first time, not on each later edit.
				Dim blnWasEmpty As Boolean = String.IsNullOrEmpty(_objLayer.ServerURL)
				_objLayer.SetServerURL(value)
				If _objLayer.IsCustom And blnWasEmpty Then
					DoRefreshTreeview(False)
				End If

				' The placeholders in the URL decide whether the key and subdomain fields are
				' shown.
				OnPropertyChanged("VisibilityNeedsMapKey")
				OnPropertyChanged("VisibilityNeedsSubdomain")
			End If
		End Set
	End Property

	Public Property BasemapCredits() As String
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.Credits
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			If value IsNot Nothing AndAlso _objLayer IsNot Nothing AndAlso _objLayer.IsCustom Then
				_objLayer.Credits = value
			End If
		End Set
	End Property

	Public Property BasemapSubdomains() As String
		Get
			If _objLayer IsNot Nothing Then
				Return _objLayer.Subdomains
			Else
				Return String.Empty
			End If
		End Get
		Set(ByVal value As String)
			If value IsNot Nothing AndAlso _objLayer IsNot Nothing AndAlso _objLayer.IsCustom Then
				_objLayer.Subdomains = value
			End If
		End Set
	End Property

	Public ReadOnly Property VisibilityNameOnly() As Visibility
		Get
			If _objLayer IsNot Nothing AndAlso _objLayer.LayerType = Core.LayerTypeEnum.LayerTypeGroupedBasemaps Then
				Return Visibility.Collapsed
			Else
				Return Visibility.Visible
			End If
		End Get
	End Property

	Public ReadOnly Property VisibilityNeedsMapKey() As Visibility
		Get
			' ToLower makes "{KEY}" match as well as "{key}".
			If _objLayer IsNot Nothing AndAlso (_objLayer.ServerURL.ToLower.Contains("{key}") Or _objLayer.LayerType = Core.LayerTypeEnum.LayerTypeBingMap) Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property

	Public ReadOnly Property VisibilityNeedsSubdomain() As Visibility
		Get
			If _objLayer IsNot Nothing AndAlso _objLayer.ServerURL.ToLower.Contains("{subdomain}") Then
				Return Visibility.Visible
			Else
				Return Visibility.Collapsed
			End If
		End Get
	End Property

	Friend Overrides Sub Update()
		MyBase.Update()

		' A full refresh follows the base update.
		DoRefreshTreeview(True)
	End Sub

	Private Sub DoRefreshTreeview(ByVal blnFullRefresh As Boolean)
		If Not _blnIsWorking Then
			_blnIsWorking = True
			RaiseEvent RefreshTreeview(blnFullRefresh)
			_blnIsWorking = False
		End If
	End Sub

	Private Function CreateBasemapList(ByVal objProject As Core.MVProject, ByVal strFileName As String) As List(Of CustomBasemap)
		Dim _lstCustomBasemaps As New List(Of CustomBasemap)
		' A missing file gives an empty list rather than an error.
		If Not IO.File.Exists(strFileName) Then
			Return _lstCustomBasemaps
		End If
		' When the projection is neither Web Mercator nor LV03, the XPath becomes
		' "Basemaps//Basemap", which matches Basemap elements at any depth under the root.
		Dim strNodeBasemap As String = String.Empty
		If AOHelpers.IsWebMercator(objProject) Then
			strNodeBasemap = "WebMercator"
		ElseIf AOHelpers.IsCoordinateSystem(objProject, Core.CoordinateSytemEnum.CH1903_LV03) Then
			strNodeBasemap = "LV03"
		End If


		Dim _objXmlDoc As New XmlDocument
		' With no resolver, external resources such as DTDs are not fetched while loading.
		_objXmlDoc.XmlResolver = Nothing

		Dim _objXmlNodes As XmlNodeList = Nothing
		' Load sits outside the Try, so a malformed file throws out to the constructor.
		_objXmlDoc.Load(strFileName)

		Try
			' Any exception from SelectNodes is swallowed, leaving Nothing, which the next line
			' turns into an empty list.
			_objXmlNodes = _objXmlDoc.SelectNodes("Basemaps/" & strNodeBasemap & "/Basemap")
		Catch objEx As Exception
		End Try

		If _objXmlNodes Is Nothing Then Return _lstCustomBasemaps

		For Each objXmlNode As XmlNode In _objXmlNodes

			Dim newCustom As New CustomBasemap
			newCustom.Name = GetValueFromNode(objXmlNode, "Name")
			newCustom.Subdomains = GetValueFromNode(objXmlNode, "Subdomains")
			newCustom.URL = GetValueFromNode(objXmlNode, "URL")
			newCustom.Credits = GetValueFromNode(objXmlNode, "Credits")
			_lstCustomBasemaps.Add(newCustom)
		Next

		Return _lstCustomBasemaps
	End Function

	Private Function GetValueFromNode(ByVal objXmlNode As XmlNode, ByVal strName As String) As String
		' Looks only for a direct child element of that name; a missing element gives
		' String.Empty, so the fields of loaded entries are never Nothing.
		Dim objXmlElement As XmlNode = objXmlNode.SelectSingleNode(strName)
		If objXmlElement IsNot Nothing Then
			Return objXmlElement.InnerText
		Else
			Return String.Empty
		End If
	End Function

End Class
End Namespace
