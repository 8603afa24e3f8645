' Turns an ArcGIS symbol into one or more CSSStyle entries stored under string keys, then hands
' back their CSS text for every key that contains a given ID. AddStyle is the entry point: it
' picks an analysis routine by the symbol's interface. Each routine breaks multi-layer and chart
' symbols into visible layers or sub-symbols, deriving child keys from the base ID by appending a
' layer index, a letter or a chart slot number. All routines go through AddToList into the one
' dictionary, so a key that reaches it twice raises the dictionary's duplicate-key exception.
' GetCSSStyles reads whatever AddStyle has stored so far.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto

Namespace Symbols
    Friend Class CSSStyles

        ''' <summary>
        ''' Keyed by the symbol ID or an ID with a suffix; entries are added only through AddToList.
        ''' </summary>
        Private _lstStyles As New Dictionary(Of String, CSSStyle)

        Friend Sub AddStyle(ByVal ID As String, ByVal symbol As ISymbol)

            ' A Nothing symbol adds nothing and raises no error.
            If symbol IsNot Nothing Then

                'bei MultiLayerSymbols wird die Klasse je nach ihrem zugrunde liegenden Element-Typ aufgerufen
                If TypeOf symbol Is IMultiLayerFillSymbol Then

                    AnalyseMultiLayerFillSymbol(ID, symbol)

                ElseIf TypeOf symbol Is IMultiLayerLineSymbol Then

                    AnalyseMultiLayerLineSymbol(ID, symbol)

                ElseIf TypeOf symbol Is IMultiLayerMarkerSymbol Then

                    AnalyseMultiLayerMarkerSymbol(ID, symbol)

                    'Behandlung der (transformierten) Diagramm-Symbole
                ElseIf TypeOf symbol Is IBarChartSymbol Then

                    AnalyseBarChartSymbol(ID, symbol)

                ElseIf TypeOf symbol Is IPieChartSymbol Then

                    AnalysePieChartSymbol(ID, symbol)

                ElseIf TypeOf symbol Is IStackedChartSymbol Then

                    AnalyseStackedChartSymbol(ID, symbol)

                Else

                    ' Single-layer symbols and any other symbol types become one entry under the
                    ' unchanged ID.
                    AddToList(ID, New CSSStyle(symbol))

                End If

            End If

        End Sub

        ''' <summary>
        ''' Matches keys by substring, not equality, so ID "p1" returns "p1", "p1a" and "p12" alike,
        ''' which is how layer and chart children come back with their parent. The key, not the ID,
        ''' is passed to GetCSSStyle, so each child is styled under its own name. Order follows the
        ''' dictionary's enumeration, and no match gives an empty list.
        ''' </summary>
        Friend Function GetCSSStyles(ByVal ID As String, ByVal forLegend As Boolean) As List(Of String)

            Dim lstResult As New List(Of String)

            For Each key As String In _lstStyles.Keys

                If key.Contains(ID) Then

                    Dim o As CSSStyle = _lstStyles.Item(key)

                    lstResult.Add(o.GetCSSStyle(key, forLegend))


                End If

            Next

            Return lstResult

        End Function

        ''' <summary>
        ''' A Nothing style is dropped silently; Dictionary.Add throws ArgumentException when the
        ''' key already exists.
        ''' </summary>
        Private Sub AddToList(ByVal strID As String, ByVal objCssStyle As CSSStyle)

            If objCssStyle IsNot Nothing Then

                'Füge die Eigenschaften zur Symbolbeschreibung
                _lstStyles.Add(strID, objCssStyle)

            End If

        End Sub

        ''' <summary>
        ''' Layers are combined into a hatched style only when layer 0 is a line fill; otherwise the
        ''' first visible layer alone represents the symbol and the rest are ignored.
        ''' </summary>
        Private Sub AnalyseMultiLayerFillSymbol(ByVal strID As String, ByVal objMultiLayerFillSymbol As IMultiLayerFillSymbol)
            Dim objLayerVisible As ILayerVisible = objMultiLayerFillSymbol

            If TypeOf objMultiLayerFillSymbol.Layer(0) Is ILineFillSymbol Then

                Dim objPatterns As Patterns = Nothing
                Dim intSimpleFills As Integer = 0
                For i As Integer = 0 To objMultiLayerFillSymbol.LayerCount - 1
                    If objLayerVisible.LayerVisible(i) Then
                        If TypeOf objMultiLayerFillSymbol.Layer(i) Is ISimpleFillSymbol Then
                            ' The first visible simple fill keeps the bare ID and later ones get
                            ' their layer index appended, e.g. visible simple fills at layers 1
                            ' and 3 give "ID" and "ID3". Each is handed the Patterns object that
                            ' exists at that moment, which is Nothing if no line fill with a line
                            ' symbol has been reached yet.
                            AddToList(If(intSimpleFills = 0, strID, String.Concat(strID, i.ToString)), New CSSStyle(objMultiLayerFillSymbol.Layer(i), objPatterns))
                            intSimpleFills += 1
                        ElseIf TypeOf objMultiLayerFillSymbol.Layer(i) Is ILineFillSymbol Then
                            Dim lineFillSymbol As ILineFillSymbol = objMultiLayerFillSymbol.Layer(i)
                            If lineFillSymbol.LineSymbol IsNot Nothing Then
                                ' Offset and Rotation come only from the first line fill that has
                                ' a line symbol; every such line fill, the first included, then
                                ' calls SetHeight and SetWidth with its separation.
                                If objPatterns Is Nothing Then
                                    'Nur bisher nicht vorhandene Patterns hinzufügen
                                    objPatterns = New Patterns()
                                    objPatterns.Offset = lineFillSymbol.LineSymbol.Width
                                    objPatterns.Rotation = lineFillSymbol.Angle
                                End If
                                objPatterns.SetHeight(lineFillSymbol.Separation, True)
                                objPatterns.SetWidth(lineFillSymbol.Separation, True)
                            End If
                        End If
                    End If
                Next

            Else

                For i As Integer = 0 To objMultiLayerFillSymbol.LayerCount - 1
                    If objLayerVisible.LayerVisible(i) Then

                        AddToList(strID, New CSSStyle(objMultiLayerFillSymbol.Layer(i)))

                        ' Stops after the first visible layer, so later visible layers are not
                        ' listed.
                        Exit For
                    End If
                Next
            End If


        End Sub

        ''' <summary>
        ''' A single layer keeps the bare ID. With several, each visible layer gets a letter suffix
        ''' counted from the last layer, so with three layers layer 2 becomes "IDa", layer 1 "IDb"
        ''' and layer 0 "IDc". A hidden layer leaves its letter unused instead of shifting the
        ''' others.
        ''' </summary>
        Private Sub AnalyseMultiLayerLineSymbol(ByVal strID As String, objMultiLayerLineSymbol As IMultiLayerLineSymbol)

            Dim lstCssStyles As New List(Of CSSStyle)
            Dim objLayerVisible As ILayerVisible = objMultiLayerLineSymbol
            'Jeder Layer muss einzeln behandelt werden (dh. einzeln aufgelistet werden)

            If objMultiLayerLineSymbol.LayerCount = 1 Then

                If objLayerVisible.LayerVisible(0) Then
                    AddToList(strID, New CSSStyle(objMultiLayerLineSymbol.Layer(0)))
                End If
            Else
                Dim strID_child As String = String.Empty
                Dim intI As Integer = objMultiLayerLineSymbol.LayerCount - 1
                For i As Integer = intI To 0 Step -1
                    If objLayerVisible.LayerVisible(i) Then
                        ' intI + 97 - i is the character code of 'a' plus the distance from the
                        ' last layer.
                        strID_child = String.Concat(strID, Convert.ToChar(intI + 97 - i))
                        AddToList(strID_child, New CSSStyle(objMultiLayerLineSymbol.Layer(i)))
                    End If

                Next
            End If
        End Sub


        Private Sub AnalyseMultiLayerMarkerSymbol(ByVal strID As String, objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol)

            Dim objLayerVisible As ILayerVisible = objMultiLayerMarkerSymbol

            ' With one layer only its visibility matters. With several layers and a character
            ' marker in layer 0, every visible character-marker layer is listed, walking from the
            ' last index down. The first one listed keeps the bare ID and the rest get their layer
            ' index, e.g. visible character layers 2 and 0 give "ID" and "ID0". Layers of other
            ' marker types are skipped in that walk.
            If objMultiLayerMarkerSymbol.LayerCount = 1 Then

                'Nur das erste sichtbare auflisten 
                If objLayerVisible.LayerVisible(0) Then

                    AddToList(strID, New CSSStyle(objMultiLayerMarkerSymbol.Layer(0)))
                End If

            Else

                If TypeOf objMultiLayerMarkerSymbol.Layer(0) Is ICharacterMarkerSymbol Then
                    'Alle Layer eigenständig auflisten, wobei bei der Ausgabe immer die Gesamtgröße der Markers (höchster Font-Size-Wert) ausgegeben wird
                    'Aufzählung zunächst von unten nach oben
                    Dim intCharMarkers As Integer = 0
                    For i As Integer = objMultiLayerMarkerSymbol.LayerCount - 1 To 0 Step -1

                        If objLayerVisible.LayerVisible(i) Then
                            If TypeOf objMultiLayerMarkerSymbol.Layer(i) Is ICharacterMarkerSymbol Then
                                AddToList(If(intCharMarkers = 0, strID, String.Concat(strID, i.ToString)), New CSSStyle(objMultiLayerMarkerSymbol.Layer(i)))
                                intCharMarkers += 1
                            End If
                        End If
                    Next

                Else
                    ' Otherwise only the first visible layer in index order is kept.
                    For i As Integer = 0 To objMultiLayerMarkerSymbol.LayerCount - 1
                        If objLayerVisible.LayerVisible(i) Then
                            AddToList(strID, New CSSStyle(objMultiLayerMarkerSymbol.Layer(i)))
                            Exit For
                        End If
                    Next

                End If

            End If

        End Sub


#Region "Kartographische Diagramme"

        ''' <summary>
        ''' Each bar in the symbol array becomes an entry keyed ID plus its array index, e.g. "ID0"
        ''' and "ID1"; an empty array adds nothing.
        ''' </summary>
        Private Sub AnalyseBarChartSymbol(ByVal strID As String, ByVal objBarChartSymbol As IBarChartSymbol)

            'Sonderbehandlung nötig wegen der darunter liegenden Layers
            Dim objSymbolArray As ISymbolArray = objBarChartSymbol

            'Abarbeitung der Balken
            For i As Integer = 0 To objSymbolArray.SymbolCount - 1

                'Als RenderLayer fest Bar eingetragen, für etwaige weitere Symbolbestandteile des Symbols ggf. neue Layer ansprechen (Wenn Achsen eingeschaltet werden...)

                AddChartSublayer(String.Concat(strID, i.ToString), objSymbolArray.Symbol(i), True)

            Next

        End Sub

        ''' <summary>
        ''' Slices are keyed like bars but stored with shape-rendering optimisation switched off.
        ''' </summary>
        Private Sub AnalysePieChartSymbol(ByVal strID As String, ByVal objPieChartSymbol As IPieChartSymbol)

            'Sonderbehandlung nötig wegen der darunter liegenden Layers
            Dim objMarkerSymbol As IMarkerSymbol = objPieChartSymbol
            Dim objSymbolArray As ISymbolArray = objPieChartSymbol

            'Abarbeitung der Tortenstücke
            For i As Integer = 0 To objSymbolArray.SymbolCount - 1

                AddChartSublayer(String.Concat(strID, i.ToString), objSymbolArray.Symbol(i), False)

            Next


        End Sub

        ''' <summary>
        ''' Stacked segments are keyed and flagged the same way as bars.
        ''' </summary>
        Private Sub AnalyseStackedChartSymbol(ByVal strID As String, ByVal objStackedChartSymbol As IStackedChartSymbol)

            Dim objSymbolArray As ISymbolArray = objStackedChartSymbol
            Dim objMarkerSymbol As IMarkerSymbol = objStackedChartSymbol

            'Abarbeitung der gestapelten Balken
            For i As Integer = 0 To objSymbolArray.SymbolCount - 1

                Dim objChartSymbol As IChartSymbol = objStackedChartSymbol

                AddChartSublayer(String.Concat(strID, i.ToString), objSymbolArray.Symbol(i), True)

            Next


        End Sub


        ''' <summary>
        ''' The flag is set after construction and before storing, so the stored entry carries it.
        ''' </summary>
        Private Sub AddChartSublayer(ByVal strID As String, ByVal objSymbol As ISymbol, ByVal blnShapeRendering As Boolean)

            Dim objCSSStyle As New CSSStyle(objSymbol)
            objCSSStyle.OptimizeShapeRendering = blnShapeRendering

            AddToList(strID, objCSSStyle)

        End Sub

#End Region


    End Class
End Namespace
