Namespace Coretools
    ''' <summary> 
    ''' relationship between two layers
    ''' </summary>
    Friend Class MVRelationship


#Region " Private member variables "
        ''' <summary>
        ''' class validation state
        ''' </summary>
        ''' <remarks></remarks>
        Private _blnIsValid As Boolean
        ''' <summary>
        ''' primary key field index
        ''' </summary>
        ''' <remarks></remarks>
        Private _intPrimaryKeyIndex As Integer

        ''' <summary>
        ''' foreign key field index
        ''' </summary>
        ''' <remarks></remarks>
        Private _intForeignKeyIndex As Integer

        ''' <summary>
        ''' link table object
        ''' </summary>
        ''' <remarks></remarks>
        Private _objTable As ESRI.ArcGIS.Geodatabase.ITable


        ''' <summary>
        ''' name in form of GDBOwner.TableName
        ''' </summary>
        ''' <remarks></remarks>
        Private _strTitle As String

#End Region

#Region " Constructor(s) "

        ''' <summary>
        ''' default constructor
        ''' </summary>
        ''' <param name="exportProject"></param>
        ''' <param name="featureLayer"></param>
        ''' <param name="relationshipClass"></param>
        ''' <remarks></remarks>
        Friend Sub New(ByVal exportProject As MVProject, ByVal featureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal relationshipClass As ESRI.ArcGIS.Geodatabase.IRelationshipClass, ByVal isInGDB As Boolean)

            'set default values
            Me._blnIsValid = False
            ' An invalid instance keeps these defaults: indices of -1, no table and an empty
            ' title.
            Me._intPrimaryKeyIndex = -1
            Me._intForeignKeyIndex = -1
            Me._objTable = Nothing
            Me._strTitle = String.Empty


            'check if relationship is not null
            If relationshipClass Is Nothing Then Return
            'is only valid if the destination of the relationshipclass is a table
            If relationshipClass.DestinationClass Is Nothing Then Return
            'set validity flag
            Me._blnIsValid = True

            'get the index of the primary key
            Me._intPrimaryKeyIndex = DirectCast(featureLayer, ESRI.ArcGIS.Geodatabase.ITable).Fields.FindField(relationshipClass.OriginPrimaryKey)

            'get the link table
            Me._objTable = DirectCast(relationshipClass.DestinationClass, ESRI.ArcGIS.Geodatabase.ITable)
            'get the index of the foreign key
            Me._intForeignKeyIndex = Me._objTable.Fields.FindField(relationshipClass.OriginForeignKey)

            ' Outside a geodatabase, a standalone table in the project with the same browse name
            ' is used instead, so rows come from the table as loaded in the map; the destination
            ' table is kept when none is found.
            If Not isInGDB Then
                Dim objTmpTable As ESRI.ArcGIS.Geodatabase.ITable = exportProject.FindStandaloneTable(DirectCast(Me._objTable, ESRI.ArcGIS.Geodatabase.IDataset).BrowseName)
                If objTmpTable IsNot Nothing Then
                    Me._objTable = objTmpTable
                End If
            End If


            ' Reading Name may throw; the error is swallowed and the title falls back to the
            ' alias, then to "LinkTable".
            Try
                Me._strTitle = DirectCast(Me._objTable, ESRI.ArcGIS.Geodatabase.IDataset).Name
            Catch exp As Exception
                'does not exist
            End Try

            'no table name found, use its alias
            If String.IsNullOrEmpty(Me._strTitle) Then
                Me._strTitle = relationshipClass.DestinationClass.AliasName
                If String.IsNullOrEmpty(Me._strTitle) Then Me._strTitle = "LinkTable"
            End If

        End Sub

#End Region

#Region " Properties "

        Friend ReadOnly Property IsValid() As Boolean
            Get
                Return Me._blnIsValid
            End Get
        End Property

        Friend ReadOnly Property Title() As String
            Get
                Return Me._strTitle
            End Get
        End Property

        ''' <summary>
        ''' returns the link table
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property Table() As ESRI.ArcGIS.Geodatabase.ITable
            Get
                Return Me._objTable
            End Get
        End Property

#End Region


        ''' <summary>
        ''' get the primary key index
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property PrimaryKeyIndex() As Integer
            Get
                Return Me._intPrimaryKeyIndex
            End Get
        End Property

        ''' <summary>
        ''' get the foreign key index
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property ForeignKeyIndex() As Integer
            Get
                Return Me._intForeignKeyIndex
            End Get
        End Property

    End Class
End Namespace
