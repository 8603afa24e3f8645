' Turns map spatial bookmarks into a Dojo drop-down menu of zoom entries in the exported HTML. The
' constructor walks the bookmark enumeration, keeps area-of-interest bookmarks as name/envelope
' pairs projected into the export spatial reference, and sets the activation flags. Save later
' shifts each stored envelope by the project's map offset and writes one menu item per bookmark,
' so entries appear only for bookmarks Add kept before Save runs.
#Region "Imports"

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

#End Region 'Imports

Namespace Tools
    Public Class BookmarkTool
        Inherits BaseTool
#Region "Class Memebers"

        ''' <summary>
        ''' Reset rewinds the enumerator so the loop starts at the first bookmark. CanActivated
        ''' depends only on whether any bookmark exists, while IsActivated becomes True only if Add
        ''' keeps at least one; a set holding only non-AOI bookmarks gives CanActivated True but
        ''' IsActivated stays False from the base constructor.
        ''' </summary>
        Public Sub New(spatialBookmarks As IEnumSpatialBookmark, spatialReference As ISpatialReference)
            spatialBookmarks.Reset()

            Dim spatialBookmark As ISpatialBookmark = spatialBookmarks.Next()

            If spatialBookmark Is Nothing Then
                MyBase.CanActivated = False
            Else
                MyBase.CanActivated = True
            End If

            _lstBookmarks = New List(Of Bookmark)()

            Do While spatialBookmark IsNot Nothing
                Add(spatialBookmark, spatialReference)
                spatialBookmark = spatialBookmarks.[Next]()
            Loop

            If _lstBookmarks.Count > 0 Then
                IsActivated = True
            End If
        End Sub

        ''' <summary>
        ''' Name and envelope of one kept bookmark; being a structure it is copied by value, but
        ''' Envelope still refers to the same geometry object.
        ''' </summary>
        Friend Structure Bookmark
            Friend Property Name As String
                Get
                    Return _Name
                End Get
                Set
                    _Name = Value
                End Set
            End Property
            Private _Name As String
            Friend Property Envelope As IEnvelope
                Get
                    Return _Envelope
                End Get
                Set
                    _Envelope = Value
                End Set
            End Property
            Private _Envelope As IEnvelope
        End Structure

        Private _lstBookmarks As List(Of Bookmark)
        Private Const MaxWidth As Integer = 300
        Friend Property Width As Integer
            Get
                Return _Width
            End Get
            Set
                _Width = Value
            End Set
        End Property
        Private _Width As Integer

        ''' <summary>
        ''' Bookmarks that are not IAOIBookmark, or whose Location is Nothing, are skipped without
        ''' error. Project is called on the returned envelope so stored coordinates are in the
        ''' export spatial reference before any offset shift in Save.
        ''' </summary>
        Friend Sub Add(spatialBookMark As ISpatialBookmark, spatialReference As ISpatialReference)
            If TypeOf spatialBookMark Is IAOIBookmark Then
                Dim aoiBookmark As IAOIBookmark = DirectCast(spatialBookMark, IAOIBookmark)

                Dim overviewEnvelope As IEnvelope = aoiBookmark.Location

                If overviewEnvelope IsNot Nothing Then
                    overviewEnvelope.Project(spatialReference)
                    Dim addBookmark As New Bookmark() With {.Name = aoiBookmark.Name, .Envelope = overviewEnvelope}
                    _lstBookmarks.Add(addBookmark)
                End If
            End If
        End Sub

        Friend Sub Save(objWrite As StreamWriter, exportProject As MVProject)
            ' With no stored bookmarks nothing is written, so the page gets no bookmark button at
            ' all.
            If _lstBookmarks.Count = 0 Then
                Return
            End If

            With objWrite
                Dim intWidth As Integer = Math.Min(Width, MaxWidth)
                Dim strWidth As String = intWidth.ToString()
                strWidth = "110"
                ' The button's own click toggles the drop-down; strmethod is then reused for each
                ' menu item's handler inside the loop.
                Dim strmethod As String = "function() { this.toggleDropDown(); }"
                Dim strStyle As String = "style:'width:" & strWidth & "px; overflow:hidden'"
                Dim strClass As String = [String].Empty
                Dim strBookmark As String = StringHelpers.GetLanguageText(exportProject.Language, "Bookmark/Title")
                strClass = "class=""MVtbButton"""
                ' Dojo Combo Button
                .WriteLine("<div " & strClass & " data-dojo-type=""dijit/form/ComboButton"" data-dojo-props=""iconClass:'fa fa-binoculars fa-lg', showLabel:false, optionsTitle:'" & strBookmark & "', onClick:" & strmethod & """ id=""MVlistBookmarks"">")
                .WriteLine("<span>" & strBookmark & "</span>")
                .WriteLine("<div data-dojo-type=""dijit/Menu"">")
                ' Each item's onClick calls mv_zoomBookmark with a comma-separated string of the
                ' shifted extent in the order xmin, xmax, ymax, ymin, each formatted by
                ' ToXmlString; the bookmark name is HTML-encoded because it is placed inside
                ' markup.
                For Each objBM As Bookmark In _lstBookmarks
                    ' Shift
                    Dim doubleXmin As Double = MVParser.ShiftXPoint(exportProject.MapOffset.Width, exportProject.Precision, objBM.Envelope.XMin)
                    Dim doubleXmax As Double = MVParser.ShiftXPoint(exportProject.MapOffset.Width, exportProject.Precision, objBM.Envelope.XMax)
                    Dim doubleYmin As Double = MVParser.ShiftyPoint(exportProject.MapOffset.Height, exportProject.Precision, objBM.Envelope.YMin)
                    Dim doubleYmax As Double = MVParser.ShiftyPoint(exportProject.MapOffset.Height, exportProject.Precision, objBM.Envelope.YMax)
                    ' mapbookmark
                    Dim sbEnvelope As New StringBuilder()
                    sbEnvelope.Append(doubleXmin.ToXmlString() & ",")
                    sbEnvelope.Append(doubleXmax.ToXmlString() & ",")
                    sbEnvelope.Append(doubleYmax.ToXmlString() & ",")
                    sbEnvelope.Append(doubleYmin.ToXmlString())
                    strmethod = "function() { mv_zoomBookmark('" & sbEnvelope.ToString() & "'); }"
                    .WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""onClick:" & strmethod & """>" & System.Net.WebUtility.HtmlEncode(objBM.Name) & "</div>")
                Next
                ' Menu - End
                .WriteLine("</div>")
                ' Dojo Combo Button - End
                .WriteLine("</div>")
            End With
        End Sub

#End Region ' Class Memebers
    End Class
End Namespace
