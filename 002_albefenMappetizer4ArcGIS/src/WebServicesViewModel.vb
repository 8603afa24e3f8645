Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Tools
Imports System.ComponentModel

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Wraps one web service type of a project for a toggle in the UI, and activation is kept as
''' membership of that type in the project's WebServices collection.
''' </summary>
Public Class WebServicesViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "variables"
    Private _intWebserviceType As WebServiceTypeEnum
    Private _objMVProject As MVProject
#End Region

#Region "construction"
    Public Sub New(ByVal project As MVProject, ByVal webserviceType As WebServiceTypeEnum)
        _objMVProject = project

        _intWebserviceType = webserviceType
    End Sub
#End Region

#Region "properties"
    Public ReadOnly Property Name() As String
        Get
            Return WebServiceTool.GetNameFromServiceType(_intWebserviceType)
        End Get
    End Property

    ''' <summary>
    ''' The attribute editor can be switched on only while the main template's tab container is
    ''' visible, and every other type is available once a project exists.
    ''' </summary>
    Public ReadOnly Property CanActivated() As Boolean
        Get
            If _objMVProject Is Nothing Then
                Return False
            End If

            If _intWebserviceType = WebServiceTypeEnum.Attributeditor Then
                Return _objMVProject.MainTemplate.TabContainerIsVisible
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter reports the attribute editor as off while the tab container is hidden, even if
    ''' the type is still in WebServices. The setter does not check visibility, so such an entry
    ''' shows as on again once the container becomes visible.
    ''' </summary>
    Public Property IsActivated() As Boolean
        Get
            If _objMVProject Is Nothing Then
                Return False
            End If

            If _intWebserviceType = WebServiceTypeEnum.Attributeditor AndAlso _objMVProject.MainTemplate.TabContainerIsVisible = False Then
                Return False
            End If

            Return _objMVProject.WebServices.Contains(_intWebserviceType)
        End Get
        Set(ByVal value As Boolean)
            If _objMVProject Is Nothing Then
                Exit Property
            End If

            ' Turning the attribute editor on sets the tab container's minimum width to the
            ' service width, and turning it off hands the same constant to
            ' ResetTabContainerMinimumWidth.
            If value = True Then
                _objMVProject.WebServices.Add(_intWebserviceType)
                If _intWebserviceType = WebServiceTypeEnum.Attributeditor Then
                    _objMVProject.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithWebserviceWidth
                End If
            Else
                _objMVProject.WebServices.Remove(_intWebserviceType)
                If _intWebserviceType = WebServiceTypeEnum.Attributeditor Then
                    _objMVProject.MainTemplate.ResetTabContainerMinimumWidth(Constants.TabContainerWithWebserviceWidth)
                End If
            End If

        End Set
    End Property
#End Region

#Region "methods"
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(strPropertyName))
    End Sub

    ''' <summary>
    ''' The setter raises no notifications, so callers use Update after the tab container visibility
    ''' or the service list changes elsewhere, which refreshes both bound values.
    ''' </summary>
    Public Sub Update()
        OnPropertyChanged("CanActivated")
        OnPropertyChanged("IsActivated")
    End Sub
#End Region
End Class
End Namespace
