' Stand-in for ArcObjects (part of the host ArcMap), not the real library: in-memory tables, feature classes, cursors, filters, workspaces, rasters.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger
        esriFieldTypeInteger
        esriFieldTypeSingle
        esriFieldTypeDouble
        esriFieldTypeString
        esriFieldTypeDate
        esriFieldTypeOID
        esriFieldTypeGeometry
        esriFieldTypeBlob
        esriFieldTypeRaster
        esriFieldTypeGUID
        esriFieldTypeGlobalID
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeHybrid = 1
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
    End Enum

    Public Enum esriJoinType
        esriLeftInnerJoin
        esriLeftOuterJoin
    End Enum

    Public Enum esriRelRole
        esriRelRoleOrigin = 2
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Enum esriRasterCompressionType
        esriRasterCompressionUncompressed
        esriRasterCompressionJPEG
    End Enum

    Public Enum rstResamplingTypes
        RSP_NearestNeighbor
        RSP_BilinearInterpolation
        RSP_CubicConvolution
        RSP_Majority
    End Enum

    Public Interface IDomain
        ReadOnly Property FieldType As esriFieldType
    End Interface

    Public Interface ICodedValueDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Value(index As Integer) As Object
        ReadOnly Property Name(index As Integer) As String
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Domain As IDomain
    End Interface

    Public Interface IFieldInfo
        Property [Alias] As String
        Property NumberFormat As INumberFormat
        Property Visible As Boolean
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(index As Integer) As IField
        Function FindField(name As String) As Integer
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        Function FindField(name As String) As Integer
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OIDFieldName As String
        ReadOnly Property Extension As Object
        ReadOnly Property CLSID As UID
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface ITable
        Inherits IClass
        Function RowCount(queryFilter As IQueryFilter) As Integer
        Function Search(queryFilter As IQueryFilter, recycling As Boolean) As ICursor
        Function [Select](queryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet
        Function GetRow(oid As Integer) As IRow
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        Function FeatureCount(queryFilter As IQueryFilter) As Integer
        Function Search(queryFilter As IQueryFilter, recycling As Boolean) As IFeatureCursor
        ReadOnly Property RelationshipClasses(role As esriRelRole) As IEnumRelationshipClass
    End Interface

    Public Interface IRow
        Property Value(index As Integer) As Object
        ReadOnly Property Fields As IFields
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OID As Integer
        ReadOnly Property Table As ITable
        Sub Store()
    End Interface

    Public Interface IObject
        Inherits IRow
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
        Property OutputSpatialReference(fieldName As String) As ISpatialReference
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Interface IEnumIDs
        Sub Reset()
        Function [Next]() As Integer
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property IDs As IEnumIDs
    End Interface

    Public Interface ITableSort
        Property Table As ITable
        Property SelectionSet As ISelectionSet
        Property QueryFilter As IQueryFilter
        Property Fields As String
        Property Ascending(field As String) As Boolean
        Property CaseSensitive(field As String) As Boolean
        Sub Sort(trackCancel As ITrackCancel)
        ReadOnly Property Rows As ICursor
    End Interface

    Public Interface IStatisticsResults
        ReadOnly Property Sum As Double
    End Interface

    Public Interface ISubtypes
        ReadOnly Property HasSubtype As Boolean
        ReadOnly Property SubtypeFieldIndex As Integer
        ReadOnly Property SubtypeName(subtypeCode As Integer) As String
    End Interface

    Public Interface IXYEventSource
        ReadOnly Property EventTable As ITable
    End Interface

    Public Interface IRelationshipClass
        ReadOnly Property DestinationClass As IObjectClass
        ReadOnly Property OriginPrimaryKey As String
        ReadOnly Property OriginForeignKey As String
    End Interface

    Public Interface IEnumRelationshipClass
        Sub Reset()
        Function [Next]() As IRelationshipClass
    End Interface

    Public Interface IRelQueryTable
        ReadOnly Property RelationshipClass As IRelationshipClass
        ReadOnly Property SourceTable As ITable
        ReadOnly Property DestinationTable As ITable
    End Interface

    Public Interface IDatasetName2
        ReadOnly Property Category As String
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property BrowseName As String
        ReadOnly Property FullName As IDatasetName2
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Public Interface IRemoteDatabaseWorkspace
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
        Function Create(workspaceDirectory As String, name As String, connectionProperties As IPropertySet, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName As String
        ReadOnly Property Format As String
    End Interface

    Public Interface IRasterCatalogItem
        ReadOnly Property RasterDataset As IRasterDataset
    End Interface

    Public Interface IRasterStorageDef
        Property CompressionType As esriRasterCompressionType
        Property CompressionQuality As Integer
    End Interface

    Public Interface IRasterStorageDef2
        Inherits IRasterStorageDef
    End Interface

    ''' <summary>A field of a table; add it with Table.AddField.</summary>
    Public Class Field
        Implements IField
        Public Property Name As String Implements IField.Name
        Public Property AliasName As String Implements IField.AliasName
        Public Property Type As esriFieldType Implements IField.Type
        Public Property Length As Integer Implements IField.Length
        Public Property Domain As IDomain Implements IField.Domain
    End Class

    Friend Class Fields
        Implements IFields
        Friend ReadOnly List As New List(Of IField)
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return List.Count
            End Get
        End Property
        Public ReadOnly Property Field(index As Integer) As IField Implements IFields.Field
            Get
                Return List(index)
            End Get
        End Property
        Public Function FindField(name As String) As Integer Implements IFields.FindField
            Return List.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function
    End Class

    ''' <summary>An in-memory table with an OBJECTID field; rows come from CreateRow and are added by Store.</summary>
    Public Class Table
        Implements ITable, IObjectClass, IDataset, IDatasetName2, ISubtypes
        Private ReadOnly _fields As New Fields
        Friend ReadOnly Rows As New List(Of IRow)
        Private _lastOID As Integer

        Public Sub New(name As String)
            Me.Name = name
            AliasName = name
            AddField(New Field With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
        End Sub

        Public Sub AddField(field As IField)
            _fields.List.Add(field)
        End Sub

        Public Function CreateRow() As IRow
            _lastOID += 1
            Return New Feature(Me, _lastOID)
        End Function

        Public ReadOnly Property Relationships As New List(Of IRelationshipClass)
        Public Property Name As String Implements IDataset.Name
        Public Property AliasName As String Implements IObjectClass.AliasName
        Public Property Category As String = String.Empty Implements IDatasetName2.Category
        Public Property Workspace As IWorkspace = New Workspace(String.Empty) Implements IDataset.Workspace

        Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property
        Public ReadOnly Property FullName As IDatasetName2 Implements IDataset.FullName
            Get
                Return Me
            End Get
        End Property
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return _fields
            End Get
        End Property
        Public Function FindField(name As String) As Integer Implements IClass.FindField
            Return _fields.FindField(name)
        End Function
        Public ReadOnly Property HasOID As Boolean = True Implements IClass.HasOID
        Public ReadOnly Property OIDFieldName As String = "OBJECTID" Implements IClass.OIDFieldName
        Public ReadOnly Property Extension As Object Implements IClass.Extension
        Public ReadOnly Property CLSID As New UID Implements IClass.CLSID
        Public ReadOnly Property HasSubtype As Boolean Implements ISubtypes.HasSubtype
        Public ReadOnly Property SubtypeFieldIndex As Integer = -1 Implements ISubtypes.SubtypeFieldIndex
        ''' <summary>
        ''' Always an empty string, and HasSubtype is always False, so no table here ever has
        ''' subtypes. In ArcObjects, a subtyped table reports its subtype field and the name for
        ''' each code.
        ''' </summary>
        Public ReadOnly Property SubtypeName(subtypeCode As Integer) As String Implements ISubtypes.SubtypeName
            Get
                Return String.Empty
            End Get
        End Property

        Friend Function Query(queryFilter As IQueryFilter) As List(Of IRow)
            Return Rows.Where(Function(r) SqlWhere.Passes(queryFilter, r)).ToList()
        End Function
        Public Function RowCount(queryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return Query(queryFilter).Count
        End Function
        ''' <summary>
        ''' The recycling argument is ignored. Each row is its own object, and the cursor walks a
        ''' list taken when Search is called, so rows stored afterwards never appear in it. With
        ''' recycling True, ArcObjects hands back one reused row object on every fetch.
        ''' </summary>
        Public Function Search(queryFilter As IQueryFilter, recycling As Boolean) As ICursor Implements ITable.Search
            Return New Cursor(Query(queryFilter))
        End Function
        Public Function [Select](queryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select
            Return New SelectionSet(Me, Query(queryFilter).Select(Function(r) r.OID))
        End Function
        Public Function GetRow(oid As Integer) As IRow Implements ITable.GetRow
            ' An OID with no stored row makes First throw InvalidOperationException here, where
            ' ArcObjects raises a COMException for a row it cannot find.
            Return Rows.First(Function(r) r.OID = oid)
        End Function
    End Class

    ''' <summary>An in-memory feature class: New FeatureClass(name, shapeType) has OBJECTID and Shape fields; CreateFeature, set Shape and Value(i), Store.</summary>
    Public Class FeatureClass
        Inherits Table
        Implements IFeatureClass, IGeoDataset

        Public Sub New(name As String, shapeType As esriGeometryType)
            MyBase.New(name)
            Me.ShapeType = shapeType
            AddField(New Field With {.Name = ShapeFieldName, .Type = esriFieldType.esriFieldTypeGeometry})
        End Sub

        Public Function CreateFeature() As IFeature
            Return DirectCast(CreateRow(), IFeature)
        End Function

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
        Public ReadOnly Property ShapeFieldName As String = "Shape" Implements IFeatureClass.ShapeFieldName
        Public Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Public Function FeatureCount(queryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return RowCount(queryFilter)
        End Function
        Public Function SearchFeatures(queryFilter As IQueryFilter, recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New Cursor(Query(queryFilter))
        End Function
        Public ReadOnly Property RelationshipClasses(role As esriRelRole) As IEnumRelationshipClass Implements IFeatureClass.RelationshipClasses
            Get
                ' The role argument is ignored, and every entry in Relationships comes back
                ' whatever role was asked for. ArcObjects returns only the relationship classes in
                ' which this class plays the given role.
                Return New EnumRelationshipClass(Relationships)
            End Get
        End Property
    End Class

    ''' <summary>A row or feature of a Table; null values read as DBNull.</summary>
    Friend Class Feature
        Implements IFeature
        Private ReadOnly _owner As Table
        Private ReadOnly _values As New Dictionary(Of Integer, Object)

        Friend Sub New(owner As Table, oid As Integer)
            _owner = owner
            Me.OID = oid
        End Sub

        Public ReadOnly Property OID As Integer Implements IRow.OID
        Public ReadOnly Property HasOID As Boolean = True Implements IRow.HasOID
        Public Property Shape As IGeometry Implements IFeature.Shape
        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return _owner
            End Get
        End Property
        Public ReadOnly Property Fields As IFields Implements IRow.Fields
            Get
                Return _owner.Fields
            End Get
        End Property
        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Dim clone As IClone = TryCast(Shape, IClone)
                ' When the shape does not implement IClone, the same object is returned, so
                ' changing it changes the feature. ArcObjects' ShapeCopy always gives a separate
                ' copy.
                Return If(clone Is Nothing, Shape, DirectCast(clone.Clone(), IGeometry))
            End Get
        End Property
        Public Property Value(index As Integer) As Object Implements IRow.Value
            Get
                Select Case Fields.Field(index).Type
                    Case esriFieldType.esriFieldTypeOID : Return OID
                    Case esriFieldType.esriFieldTypeGeometry : Return Shape
                End Select
                Dim result As Object = Nothing
                Return If(_values.TryGetValue(index, result), result, DBNull.Value)
            End Get
            Set(value As Object)
                If Fields.Field(index).Type = esriFieldType.esriFieldTypeGeometry Then Shape = DirectCast(value, IGeometry)
                _values(index) = If(value, DBNull.Value)
            End Set
        End Property
        Public Sub Store() Implements IRow.Store
            If Not _owner.Rows.Contains(Me) Then _owner.Rows.Add(Me)
        End Sub
    End Class

    Friend Class Cursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly _rows As IEnumerator(Of IRow)
        Friend Sub New(rows As IEnumerable(Of IRow))
            _rows = rows.ToList().GetEnumerator()
        End Sub
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return If(_rows.MoveNext(), _rows.Current, Nothing)
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return DirectCast(NextRow(), IFeature)
        End Function
    End Class

    Friend Class SelectionSet
        Implements ISelectionSet, IEnumIDs
        Friend ReadOnly Target As ITable
        Friend ReadOnly OIDs As List(Of Integer)
        Private _position As Integer
        Friend Sub New(target As ITable, oids As IEnumerable(Of Integer))
            Me.Target = target
            Me.OIDs = oids.ToList()
        End Sub
        Public ReadOnly Property IDs As IEnumIDs Implements ISelectionSet.IDs
            Get
                Return New SelectionSet(Target, OIDs)
            End Get
        End Property
        Public Sub Reset() Implements IEnumIDs.Reset
            _position = 0
        End Sub
        Public Function [Next]() As Integer Implements IEnumIDs.Next
            _position += 1
            Return If(_position > OIDs.Count, -1, OIDs(_position - 1))
        End Function
    End Class

    Public Class EnumRelationshipClass
        Implements IEnumRelationshipClass
        Private ReadOnly _items As List(Of IRelationshipClass)
        Private _position As Integer
        Public Sub New(items As IEnumerable(Of IRelationshipClass))
            _items = items.ToList()
        End Sub
        Public Sub Reset() Implements IEnumRelationshipClass.Reset
            _position = 0
        End Sub
        Public Function [Next]() As IRelationshipClass Implements IEnumRelationshipClass.Next
            _position += 1
            Return If(_position > _items.Count, Nothing, _items(_position - 1))
        End Function
    End Class

    ''' <summary>A join of a source table to a destination table, as a layer's display table holds it.</summary>
    Public Class RelQueryTable
        Inherits Table
        Implements IRelQueryTable
        Public Sub New(sourceTable As ITable, destinationTable As ITable, relationshipClass As IRelationshipClass)
            MyBase.New(CType(sourceTable, IDataset).Name)
            Me.SourceTable = sourceTable
            Me.DestinationTable = destinationTable
            Me.RelationshipClass = relationshipClass
        End Sub
        Public ReadOnly Property RelationshipClass As IRelationshipClass Implements IRelQueryTable.RelationshipClass
        Public ReadOnly Property SourceTable As ITable Implements IRelQueryTable.SourceTable
        Public ReadOnly Property DestinationTable As ITable Implements IRelQueryTable.DestinationTable
    End Class

    ''' <summary>A relate from an origin class (add it to Table.Relationships) to a destination table.</summary>
    Public Class RelationshipClass
        Implements IRelationshipClass, IDataset
        Public Property Name As String Implements IDataset.Name
        Public Property DestinationClass As IObjectClass Implements IRelationshipClass.DestinationClass
        Public Property OriginPrimaryKey As String Implements IRelationshipClass.OriginPrimaryKey
        Public Property OriginForeignKey As String Implements IRelationshipClass.OriginForeignKey
        Public Property Workspace As IWorkspace Implements IDataset.Workspace
        Public ReadOnly Property FullName As IDatasetName2 Implements IDataset.FullName
        Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return Name
            End Get
        End Property
    End Class

    Public Class QueryFilterClass
        Implements IQueryFilter
        Protected OutputSpatialReferences As New Dictionary(Of String, ISpatialReference)
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
        ''' <summary>
        ''' Values set here are only stored and never read by Search, so shapes come back in their
        ''' own spatial reference. ArcObjects projects the output geometry of that field into the
        ''' reference set for it.
        ''' </summary>
        Public Property OutputSpatialReference(fieldName As String) As ISpatialReference Implements IQueryFilter.OutputSpatialReference
            Get
                Dim result As ISpatialReference = Nothing
                OutputSpatialReferences.TryGetValue(fieldName, result)
                Return result
            End Get
            Set(value As ISpatialReference)
                OutputSpatialReferences(fieldName) = value
            End Set
        End Property
    End Class

    ''' <summary>Matches features whose shape envelope intersects the envelope of Geometry.</summary>
    Public Class SpatialFilter
        Inherits QueryFilterClass
        Implements ISpatialFilter, IClone
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As SpatialFilter = DirectCast(MemberwiseClone(), SpatialFilter)
            copy.OutputSpatialReferences = New Dictionary(Of String, ISpatialReference)(OutputSpatialReferences)
            Return copy
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim filter As SpatialFilter = TryCast(other, SpatialFilter)
            Return filter IsNot Nothing AndAlso filter.Geometry Is Geometry AndAlso filter.WhereClause = WhereClause AndAlso
                filter.GeometryField = GeometryField AndAlso filter.SpatialRel = SpatialRel
        End Function
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    ''' <summary>Evaluates where clauses: comparisons, IN lists, IS [NOT] NULL, AND/OR/NOT and parentheses.</summary>
    Friend Class SqlWhere
        Private ReadOnly _tokens As List(Of String)
        Private ReadOnly _row As IRow
        Private _position As Integer

        Private Sub New(clause As String, row As IRow)
            _tokens = Regex.Matches(clause, "'(?:[^']|'')*'|""[^""]*""|-?\d+(?:\.\d+)?|[\w.]+|<>|<=|>=|!=|\S").Cast(Of Match)().Select(Function(m) m.Value).ToList()
            _row = row
        End Sub

        Friend Shared Function Passes(queryFilter As IQueryFilter, row As IRow) As Boolean
            If queryFilter Is Nothing Then Return True
            Dim spatialFilter As ISpatialFilter = TryCast(queryFilter, ISpatialFilter)
            If spatialFilter IsNot Nothing AndAlso spatialFilter.Geometry IsNot Nothing Then
                Dim shape As IGeometry = TryCast(row, IFeature)?.Shape
                If shape Is Nothing Then Return False
                ' Only the two bounding envelopes are tested, and SpatialRel and GeometryField are
                ' never read. A shape whose box overlaps the filter's box therefore passes even if
                ' the outlines themselves do not touch, whereas ArcObjects tests the geometries
                ' under the requested relation.
                Dim a As IEnvelope = shape.Envelope, b As IEnvelope = spatialFilter.Geometry.Envelope
                If Not (a.XMin <= b.XMax AndAlso b.XMin <= a.XMax AndAlso a.YMin <= b.YMax AndAlso b.YMin <= a.YMax) Then Return False
            End If
            If String.IsNullOrWhiteSpace(queryFilter.WhereClause) Then Return True
            ' Only the forms in the class summary parse. LIKE, BETWEEN, arithmetic and function
            ' calls all end in an ArgumentException (unsupported operator or unknown field), and
            ' any bad clause raises ArgumentException rather than the COMException ArcObjects
            ' gives.
            Dim parser As New SqlWhere(queryFilter.WhereClause, row)
            Dim result As Boolean = parser.OrExpression()
            If parser._position < parser._tokens.Count Then Throw New ArgumentException("Invalid where clause: " & queryFilter.WhereClause)
            Return result
        End Function

        Friend Shared Function IsNull(value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value)
        End Function

        ''' <summary>Orders values: nulls first, then text, dates or numbers.</summary>
        Friend Shared Function Compare(a As Object, b As Object, caseSensitive As Boolean) As Integer
            If IsNull(a) OrElse IsNull(b) Then Return If(IsNull(a), 0, 1) - If(IsNull(b), 0, 1)
            If TypeOf a Is String OrElse TypeOf b Is String Then
                Return String.Compare(Convert.ToString(a, CultureInfo.InvariantCulture), Convert.ToString(b, CultureInfo.InvariantCulture),
                                      If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase))
            End If
            If TypeOf a Is Date OrElse TypeOf b Is Date Then Return Date.Compare(CDate(a), CDate(b))
            Return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b))
        End Function

        Private Function Take(word As String) As Boolean
            If _position >= _tokens.Count OrElse Not String.Equals(_tokens(_position), word, StringComparison.OrdinalIgnoreCase) Then Return False
            _position += 1
            Return True
        End Function

        Private Function NextToken() As String
            If _position >= _tokens.Count Then Throw New ArgumentException("Incomplete where clause")
            _position += 1
            Return _tokens(_position - 1)
        End Function

        Private Function OrExpression() As Boolean
            Dim result As Boolean = AndExpression()
            While Take("OR")
                result = AndExpression() Or result
            End While
            Return result
        End Function

        Private Function AndExpression() As Boolean
            Dim result As Boolean = NotExpression()
            While Take("AND")
                result = NotExpression() And result
            End While
            Return result
        End Function

        Private Function NotExpression() As Boolean
            If Take("NOT") Then Return Not NotExpression()
            If Not Take("(") Then Return Predicate()
            Dim result As Boolean = OrExpression()
            If Not Take(")") Then Throw New ArgumentException("Missing ) in where clause")
            Return result
        End Function

        Private Function Predicate() As Boolean
            Dim left As Object = Operand()
            If Take("IS") Then
                Dim negate As Boolean = Take("NOT")
                If Not Take("NULL") Then Throw New ArgumentException("Expected NULL in where clause")
                Return IsNull(left) Xor negate
            End If
            Dim notIn As Boolean = Take("NOT")
            If Take("IN") Then
                If Not Take("(") Then Throw New ArgumentException("Expected ( in where clause")
                Dim found As Boolean = False
                Do
                    Dim item As Object = Operand()
                    found = found Or (Not IsNull(left) AndAlso Not IsNull(item) AndAlso Compare(left, item, True) = 0)
                Loop While Take(",")
                If Not Take(")") Then Throw New ArgumentException("Missing ) in where clause")
                Return Not IsNull(left) AndAlso (found Xor notIn)
            End If
            Dim op As String = NextToken()
            Dim right As Object = Operand()
            If IsNull(left) OrElse IsNull(right) Then Return False
            Dim c As Integer = Compare(left, right, True)
            Select Case op
                Case "=" : Return c = 0
                Case "<>", "!=" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case ">=" : Return c >= 0
            End Select
            Throw New ArgumentException("Unsupported operator in where clause: " & op)
        End Function

        Private Function Operand() As Object
            Dim token As String = NextToken()
            If token.StartsWith("'") Then Return token.Substring(1, token.Length - 2).Replace("''", "'")
            Dim number As Double
            If Double.TryParse(token, NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Return number
            Dim index As Integer = _row.Fields.FindField(token.Trim(""""c))
            If index < 0 Then Throw New ArgumentException("Unknown field in where clause: " & token)
            Return _row.Value(index)
        End Function
    End Class

    ''' <summary>Sorts the rows of SelectionSet (or of Table) that pass QueryFilter by the comma-separated Fields.</summary>
    Public Class TableSort
        Implements ITableSort
        Private ReadOnly _ascending As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _caseSensitive As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        Private _sorted As List(Of IRow)

        Public Property Table As ITable Implements ITableSort.Table
        Public Property SelectionSet As ISelectionSet Implements ITableSort.SelectionSet
        Public Property QueryFilter As IQueryFilter Implements ITableSort.QueryFilter
        Public Property Fields As String Implements ITableSort.Fields
        Public Property Ascending(field As String) As Boolean Implements ITableSort.Ascending
            Get
                Return Not _ascending.ContainsKey(field) OrElse _ascending(field)
            End Get
            Set(value As Boolean)
                _ascending(field) = value
            End Set
        End Property
        Public Property CaseSensitive(field As String) As Boolean Implements ITableSort.CaseSensitive
            Get
                Return _caseSensitive.ContainsKey(field) AndAlso _caseSensitive(field)
            End Get
            Set(value As Boolean)
                _caseSensitive(field) = value
            End Set
        End Property

        Private Function SourceRows() As List(Of IRow)
            Dim selection As SelectionSet = TryCast(SelectionSet, SelectionSet)
            If selection IsNot Nothing Then
                Return selection.OIDs.Select(Function(oid) selection.Target.GetRow(oid)).Where(Function(r) SqlWhere.Passes(QueryFilter, r)).ToList()
            End If
            Dim result As New List(Of IRow)
            Dim rows As ICursor = Table.Search(QueryFilter, False)
            Dim row As IRow = rows.NextRow()
            While row IsNot Nothing
                result.Add(row)
                row = rows.NextRow()
            End While
            Return result
        End Function

        Public Sub Sort(trackCancel As ITrackCancel) Implements ITableSort.Sort
            Dim names As String() = (If(Fields, String.Empty)).Split(","c).Select(Function(n) n.Trim()).Where(Function(n) n.Length > 0).ToArray()
            _sorted = SourceRows().OrderBy(Function(r) r, Comparer(Of IRow).Create(
                Function(a, b)
                    For Each name As String In names
                        Dim c As Integer = SqlWhere.Compare(a.Value(a.Fields.FindField(name)), b.Value(b.Fields.FindField(name)), CaseSensitive(name))
                        If c <> 0 Then Return If(Ascending(name), c, -c)
                    Next
                    Return 0
                End Function)).ToList()
        End Sub

        Public ReadOnly Property Rows As ICursor Implements ITableSort.Rows
            Get
                Return New Cursor(If(_sorted, SourceRows()))
            End Get
        End Property
    End Class

    Friend Class StatisticsResults
        Implements IStatisticsResults
        Public Property Sum As Double Implements IStatisticsResults.Sum
    End Class

    ''' <summary>Reads the non-null values of Field from Cursor once; gives unique values and statistics.</summary>
    Public Class DataStatisticsClass
        Private _values As List(Of Object)
        Public Property Field As String
        Public Property Cursor As ICursor

        Private Function Values() As List(Of Object)
            If _values Is Nothing Then
                _values = New List(Of Object)
                Dim row As IRow = Cursor.NextRow()
                While row IsNot Nothing
                    Dim value As Object = row.Value(row.Fields.FindField(Field))
                    If Not SqlWhere.IsNull(value) Then _values.Add(value)
                    row = Cursor.NextRow()
                End While
            End If
            Return _values
        End Function

        Public ReadOnly Property UniqueValues As System.Collections.IEnumerator
            Get
                Return Values().Distinct().OrderBy(Function(v) v, Comparer(Of Object).Create(Function(a, b) SqlWhere.Compare(a, b, True))).ToArray().GetEnumerator()
            End Get
        End Property
        Public ReadOnly Property UniqueValueCount As Integer
            Get
                Return Values().Distinct().Count()
            End Get
        End Property
        Public ReadOnly Property Statistics As IStatisticsResults
            Get
                Return New StatisticsResults With {.Sum = Values().Sum(Function(v) Convert.ToDouble(v))}
            End Get
        End Property
    End Class

    ''' <summary>A workspace at PathName; OpenFeatureClass hands out the classes put into FeatureClasses.</summary>
    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace
        Public Sub New(pathName As String)
            Me.PathName = pathName
        End Sub
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
        Public ReadOnly Property FeatureClasses As New Dictionary(Of String, IFeatureClass)(StringComparer.OrdinalIgnoreCase)
        Public Function OpenFeatureClass(name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            ' A name that was never added makes the dictionary throw KeyNotFoundException, where
            ' ArcObjects raises a COMException for a feature class that does not exist.
            Return FeatureClasses(name)
        End Function
    End Class

    Public Class RasterDataset
        Implements IRasterDataset, IDataset
        Public Property CompleteName As String Implements IRasterDataset.CompleteName
        Public Property Format As String Implements IRasterDataset.Format
        ''' <summary>What a raster layer made from this dataset (CreateFromDataset) gets.</summary>
        Public Property Raster As IRaster
        Public Property Extent As IEnvelope
        Public Property SpatialReference As ISpatialReference
        Public Property Workspace As IWorkspace Implements IDataset.Workspace
        Public ReadOnly Property FullName As IDatasetName2 Implements IDataset.FullName
        Public ReadOnly Property Name As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return IO.Path.GetFileName(CompleteName)
            End Get
        End Property
    End Class

    Public Class RasterStorageDefClass
        Implements IRasterStorageDef2
        Public Property CompressionType As esriRasterCompressionType Implements IRasterStorageDef.CompressionType
        Public Property CompressionQuality As Integer Implements IRasterStorageDef.CompressionQuality
    End Class

End Namespace
