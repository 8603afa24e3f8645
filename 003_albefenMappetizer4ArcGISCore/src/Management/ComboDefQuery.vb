' Models one selectable definition query, a display name plus an SQL equality clause, as a WPF
' dependency object. CreateDefQueries builds one such object per unique value of a layer field and
' wires the caller's add and delete handlers to each through CreateDefQuery. The two commands only
' raise AddDefQuery or DeleteDefQuery with the object as sender, so the real work is done by
' whichever handlers were attached. Serialize and DeSerialize pass the object to IOHelpers to
' write or read it as a DefQuery XML element.
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Xml.Linq
Imports System.Windows.Input
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports ESRI.ArcGIS.Geodatabase

Namespace Management
    Public Class ComboDefQuery
        Inherits DependencyObject
        ''' <summary>
        ''' Name and Sql are stored as dependency properties, so bound WPF controls see changes made
        ''' through SetValue; both default to Nothing.
        ''' </summary>
        Public Shared ReadOnly NameProperty As DependencyProperty = DependencyProperty.Register("Name", GetType(String), GetType(ComboDefQuery), New PropertyMetadata(Nothing))
        Public Shared ReadOnly SqlProperty As DependencyProperty = DependencyProperty.Register("Sql", GetType(String), GetType(ComboDefQuery), New PropertyMetadata(Nothing))

        Private _cmdItemAddDefQueryCommand As ICommand
        Private _cmdItemDeleteDefQueryCommand As ICommand

        Public Event AddDefQuery As EventHandler
        Public Event DeleteDefQuery As EventHandler


        Private _LayerId As String
        ''' <summary>
        ''' Creates collection of combo def queries
        ''' </summary>
        ''' <param name="featureLayer"></param>
        ''' <param name="fieldID">Field to create comboDefQuerygefunden</param>
        ''' <param name="addressOfAdd"></param>
        ''' <param name="addressOfDelete"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CreateDefQueries(ByVal featureLayer As MVFeatureLayer, ByVal fieldID As Integer, ByVal addressOfAdd As EventHandler, ByVal addressOfDelete As EventHandler) As List(Of ComboDefQuery)
            ' A fieldID of -1 or lower skips the loop, so the caller gets an empty list rather
            ' than Nothing.
            Dim combos As List(Of ComboDefQuery) = New List(Of ComboDefQuery)
            ' finde Feld
            If fieldID > -1 Then
                ' hole alle uniquen Werte aus Table
                Dim fType As esriFieldType = esriFieldType.esriFieldTypeSmallInteger
                Dim lFieldName As String = featureLayer.GetField(fieldID).Name.Trim()
                Dim i As Integer = 0
                ' fType starts as small integer and is passed to GetUniqueValues; only if it
                ' equals the string type afterwards are values quoted below.
                For Each v As String In featureLayer.GetUniqueValues(fieldID, fType)
                    ' Only the text after the last "#" is kept, so "x#y" becomes "y" and is used
                    ' for both the name and the clause.
                    If v.Contains("#") Then
                        ' Field value should be remove to [#k1#]SCHEMA_NAME.TABLE_NAME.FIELD_NAME format.
                        v = v.Substring(v.LastIndexOf("#") + 1)
                    End If
                    Dim sSql As String = String.Empty
                    If fType = esriFieldType.esriFieldTypeString Then ' Text?
                        ' The field name goes in double quotes and single quotes in the value are
                        ' doubled, so field NAME with value O'Neil gives "NAME" = 'O''Neil'.
                        sSql = """" & lFieldName & """ = '" & v.Trim.Replace("'", "''") & "'"
                    Else
                        ' Non-text values are inserted unquoted after trimming, so field POP with
                        ' value " 42" gives "POP" = 42.
                        sSql = """" & lFieldName & """ = " & v.Trim
                    End If
                    ' The ID joins the layer ID, "d" and the running index, so the third value of
                    ' layer L1 gets "L1d2"; the index counts only values in this call. Name keeps
                    ' the untrimmed value while the clause uses the trimmed one.
                    Dim combo As ComboDefQuery = CreateDefQuery(featureLayer.ID & "d" & CStr(i), v, sSql, addressOfAdd, addressOfDelete)
                    combos.Add(combo)
                    i += 1
                Next
            End If
            Return combos
        End Function

        ''' <summary>
        ''' Creates a filed defquery for the given field
        ''' </summary>
        ''' <param name="ID"></param>
        ''' <param name="Name"></param>
        ''' <param name="Sql"></param>
        ''' <param name="addressOfAdd"></param>
        ''' <param name="addressOfDelete"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function CreateDefQuery(ByVal ID As String, ByVal Name As String, ByVal Sql As String, ByVal addressOfAdd As EventHandler, ByVal addressOfDelete As EventHandler) As ComboDefQuery
            Dim combo As ComboDefQuery = New ComboDefQuery() With {.LayerId = ID, .Name = Name, .Sql = Sql}
            ' Handlers are attached per object, so every combo from one call reports to the same
            ' add and delete handlers.
            AddHandler combo.AddDefQuery, addressOfAdd
            AddHandler combo.DeleteDefQuery, addressOfDelete
            Return combo
        End Function

        ''' <summary>
        ''' ID des Layers
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <XmlIgnore()> _
        Public Property LayerId() As String
            Get
                Return _LayerId
            End Get
            Set(ByVal value As String)
                _LayerId = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return DirectCast(GetValue(NameProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(NameProperty, value)
            End Set
        End Property

        Public Property Sql() As String
            Get
                Return DirectCast(GetValue(SqlProperty), String)
            End Get
            Set(ByVal value As String)
                SetValue(SqlProperty, value)
            End Set
        End Property

        Public ReadOnly Property ItemAddDefQueryCommand() As ICommand
            Get
                If _cmdItemAddDefQueryCommand Is Nothing Then
                    ' The command is built on first access and cached, so bindings that read the
                    ' property again share one instance.
                    _cmdItemAddDefQueryCommand = New RelayCommand(New System.Action(Of Object)(AddressOf ExecuteAddDefQuery))
                End If
                Return _cmdItemAddDefQueryCommand
            End Get
        End Property


        Private Sub ExecuteAddDefQuery(ByVal param As Object)
            ' The command parameter is ignored; handlers identify the query only through the
            ' sender and get Nothing as event args.
            RaiseEvent AddDefQuery(Me, Nothing)
        End Sub

        Public ReadOnly Property ItemDeleteDefQueryCommand() As ICommand
            Get
                If _cmdItemDeleteDefQueryCommand Is Nothing Then
                    _cmdItemDeleteDefQueryCommand = New RelayCommand(New System.Action(Of Object)(AddressOf ExecuteDeleteDefQuery))
                End If
                Return _cmdItemDeleteDefQueryCommand
            End Get
        End Property


        Private Sub ExecuteDeleteDefQuery(ByVal param As Object)
            RaiseEvent DeleteDefQuery(Me, Nothing)
        End Sub


        Friend Sub DeSerialize(ByVal rootEle As XElement)
            IOHelpers.DoDeSerialize(Me, rootEle)
        End Sub

        Friend Sub Serialize(ByVal xmlWriter As System.Xml.XmlWriter)
            ' The DefQuery element must be opened before IOHelpers writes the content and closed
            ' afterwards, or the content would land in the parent element.
            xmlWriter.WriteStartElement("DefQuery")
            IOHelpers.DoSerialize(Me, xmlWriter)
            xmlWriter.WriteEndElement()
        End Sub
    End Class
End Namespace
