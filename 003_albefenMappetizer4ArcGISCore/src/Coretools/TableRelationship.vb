Imports ESRI.ArcGIS.Geodatabase
Imports albefen.Mappetizer4ArcGIS.Core.Logging

Namespace Coretools

    ''' <summary>
    ''' Helper Class
    ''' </summary>
    Public Class TableRelationship

        Private _strName As String = String.Empty
        Private _objTableDestination As IClass = Nothing
        Private _strFieldPrefix As String = String.Empty
        Private _strFieldOrigin As String = String.Empty
        Private _strFieldDestination As String = String.Empty
        Private _DatabaseTableName As String

        Public Sub New(ByVal relQTab As IRelQueryTable)

            ' This read is outside any Try, so a failure here ends the constructor with that
            ' exception.
            Dim relClass As IRelationshipClass = relQTab.RelationshipClass

            Try
                Dim DataSet As IDataset

                ' A destination table that is not a dataset leaves the name empty.
                DataSet = TryCast(relQTab.DestinationTable, IDataset)

                If DataSet Is Nothing = False Then
                    If DataSet Is Nothing = False Then
                        ' A single leading dot is stripped, so ".parcels" becomes "parcels".
                        If DataSet.Name.StartsWith(".") Then
                            _strName = DataSet.Name.Substring(1)
                        Else
                            _strName = DataSet.Name
                        End If
                    End If
                End If
                ' The database table name starts out equal to Name but can be set on its own
                ' afterwards.
                Me.DatabaseTableName = _strName
            Catch ex As Exception
                ' Errors are only traced; the name stays as far as it got and construction goes
                ' on.
                TraceFunctions.TraceInformation(ex.Message)
            End Try

            Dim strFieldPrefix As String = String.Empty
            Try
                ' If the alias cannot be read, the prefix stays empty.
                strFieldPrefix = relClass.DestinationClass.AliasName
            Catch ex As Exception
                TraceFunctions.TraceInformation(ex.Message)
            End Try

            _objTableDestination = relQTab.DestinationTable
            ' FieldDestination takes the origin primary key and FieldOrigin takes the origin
            ' foreign key.
            _strFieldDestination = relClass.OriginPrimaryKey
            _strFieldPrefix = strFieldPrefix
            _strFieldOrigin = relClass.OriginForeignKey

        End Sub

        ''' <summary>
        ''' Gets the name of the table
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property Name() As String
            Get
                Return _strName
            End Get
        End Property

        ''' <summary>
        ''' Gets the name of the table
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property DatabaseTableName() As String
            Get
                Return _DatabaseTableName
            End Get
            Set(ByVal value As String)
                _DatabaseTableName = value
            End Set
        End Property

        ''' <summary>
        ''' Gets whether to use a prefix for the fields in table; otherwise it is an empty string.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FieldPrefix() As String
            Get
                Return _strFieldPrefix
            End Get
        End Property

        ''' <summary>
        ''' Gets the field in the table whose values relate to the destination field
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FieldOrigin() As String
            Get
                Return _strFieldOrigin
            End Get
        End Property

        ''' <summary>
        ''' Gets the field in another table whose values relate to the origin field
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property FieldDestination() As String
            Get
                Return _strFieldDestination
            End Get
        End Property

        ''' <summary>
        ''' Gets the Class Handle for the destination table of a relationship
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TableDestination() As IClass
            Get
                Return _objTableDestination
            End Get
        End Property

    End Class
End Namespace
