' Holds an on/off activation flag shared by export tools and round-trips it through XML as one
' element named after the concrete tool type, so output from Serialize is read back by DeSerialize
' from the parent element.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Xml
Imports System.Xml.Serialization


#End Region ' Imports

Namespace Tools
    Public MustInherit Class BaseTool
#Region "Class Memebers"
        Public Sub New()
            IsActivated = False
            CanActivated = True
        End Sub
        <XmlIgnore()> _
        Overridable Property CanActivated As Boolean
        ''' <summary>
        ''' Returns False whenever CanActivated is False, even if True was stored; the stored value
        ''' shows again once activation is allowed.
        ''' </summary>
        Overridable Property IsActivated As Boolean
            Get
                If CanActivated Then Return _blnIsActivated
                Return False
            End Get
            Set(value As Boolean)
                _blnIsActivated = value
            End Set
        End Property
        Private _blnIsActivated As Boolean
        Friend Overridable Sub DeSerialize(rootEle As XElement)
            ' A missing element, or text that Boolean.TryParse rejects, leaves IsActivated
            ' unchanged.
            Dim eleTool As XElement = rootEle.Element(Me.GetType().Name)
            Dim blnActive As Boolean
            If eleTool IsNot Nothing AndAlso Boolean.TryParse(eleTool.Value, blnActive) Then
                Me.IsActivated = blnActive
            End If
        End Sub
        Friend Overridable Sub Serialize(xmlWriter As System.Xml.XmlWriter)
            xmlWriter.WriteElementString(Me.[GetType]().Name, Me.IsActivated.ToString())
            xmlWriter.Flush()
        End Sub
#End Region ' Class Memebers
    End Class
End Namespace
