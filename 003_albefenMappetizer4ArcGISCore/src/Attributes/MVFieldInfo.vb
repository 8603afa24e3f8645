Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports ESRI.ArcGIS.Geodatabase

Namespace Attributes

''' <summary>
''' MVFieldInfo Entity class
''' </summary>
Public Class MVFieldInfo

#Region "inner variables"
    Private _intValueType, _intDomainValueType As FieldValueTypeEnum
    Private _strAliasName, _strFormatString As String
    Private _ID As Integer
    Private _IsVisible, _IsDomain, _IsSubtype As Boolean
    Private _Length As Integer
    Private _Name As String
    Private _CombinationValueString As String

#End Region

    ''' <summary>
    ''' Creates a new instance of the <see cref="MVFieldInfo"/> class.
    ''' </summary>
    Public Sub New()
        ' Both value types start as unknown until a SetValueType call runs, and every field starts
        ' out visible.
        _intValueType = FieldValueTypeEnum.ValueTypeUnknown
        _intDomainValueType = FieldValueTypeEnum.ValueTypeUnknown
        _strAliasName = String.Empty
        _strFormatString = String.Empty
        Me.IsVisible = True
        Me.IsDomain = False
        Me.IsSubtype = False
        Me.Length = 0
    End Sub
#Region "Properties"
    Public ReadOnly Property DomainValueType() As FieldValueTypeEnum
        Get
            Return _intDomainValueType
        End Get
    End Property

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Friend Property IsVisible() As Boolean
        Get
            Return _IsVisible
        End Get
        Set(ByVal value As Boolean)
            _IsVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether [is domain].
    ''' </summary>
    ''' <value><c>true</c> if [is domain]; otherwise, <c>false</c>.</value>
    Public Property IsDomain() As Boolean
        Get
            Return _IsDomain
        End Get
        Set(ByVal value As Boolean)
            _IsDomain = value
        End Set
    End Property

    Public Property IsSubtype() As Boolean
        Get
            Return _IsSubtype
        End Get
        Set(ByVal value As Boolean)
            _IsSubtype = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the length.
    ''' </summary>
    ''' <value>The length.</value>
    Public Property Length() As Integer
        Get
            Return _Length
        End Get
        Set(ByVal value As Integer)
            _Length = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name of the alias.
    ''' </summary>
    ''' <value>The name of the alias.</value>
    Public Property AliasName() As String
        Get
            ' Falls back to Name when no alias is set. If Name was never set either, this returns
            ' Nothing.
            If String.IsNullOrEmpty(_strAliasName) Then
                Return Me.Name
            Else
                Return _strAliasName
            End If
        End Get
        Set(ByVal value As String)
            _strAliasName = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name.
    ''' </summary>
    ''' <value>The name.</value>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the combination value string.
    ''' </summary>
    ''' <value>The combination value string.</value>
    Friend Property CombinationValueString() As String
        Get
            Return _CombinationValueString
        End Get
        Set(ByVal value As String)
            _CombinationValueString = value
        End Set
    End Property

    Public ReadOnly Property ValueType() As FieldValueTypeEnum
        Get
            Return _intValueType
        End Get
    End Property

    Public ReadOnly Property FormatString() As String
        Get
            Return _strFormatString
        End Get
    End Property

#End Region

#Region "public functions"
    ''' <summary>
    ''' Sets the type of the domain value.
    ''' </summary>
    ''' <param name="fieldType">Type of the field.</param>
    Public Sub SetDomainValueType(ByVal fieldType As esriFieldType)
        Me._intDomainValueType = GetValueTypeFromEsriFieldType(fieldType)
    End Sub

    ''' <summary>
    ''' Sets the type of the value.
    ''' </summary>
    ''' <param name="fieldType">Type of the field.</param>
    Public Sub SetValueType(ByVal fieldType As FieldValueTypeEnum)
        Me._intValueType = fieldType
    End Sub

    ''' <summary>
    ''' Sets the type of the value.
    ''' </summary>
    ''' <param name="fieldType">Type of the field.</param>
    ''' <param name="fieldInfo">The field info.</param>
    Public Sub SetValueType(ByVal fieldType As esriFieldType, ByVal fieldInfo As IFieldInfo)
        Me._intValueType = GetValueTypeFromEsriFieldType(fieldType)
        ' A format string is only set for double fields. Any other type keeps the format string it
        ' already had.
        If Me._intValueType = FieldValueTypeEnum.ValueTypeDouble Then
            Me._strFormatString = GetFormatString(fieldInfo)
        End If
    End Sub

    ''' <summary>
    ''' Gets the type of the value type from esri field.
    ''' </summary>
    ''' <param name="intEsriFieldType">Type of the int esri field.</param>
    Private Function GetValueTypeFromEsriFieldType(ByVal intEsriFieldType As esriFieldType) As FieldValueTypeEnum
        Select Case intEsriFieldType
            Case esriFieldType.esriFieldTypeDate
                Return FieldValueTypeEnum.ValueTypeDate
            ' The object ID type maps to integer, while GUID and GlobalID map to string.
            Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID
                Return FieldValueTypeEnum.ValueTypeInteger
            Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble
                Return FieldValueTypeEnum.ValueTypeDouble
            Case esriFieldType.esriFieldTypeString, esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID
                Return FieldValueTypeEnum.ValueTypeString
            Case esriFieldType.esriFieldTypeRaster
                Return FieldValueTypeEnum.ValueTypeRaster
            ' All remaining field types, such as geometry or blob, become unknown.
            Case Else
                Return FieldValueTypeEnum.ValueTypeUnknown
        End Select
    End Function

    Public Shared Function IsHyperlinkField(ByVal value As String) As Boolean
        ' The match is case-sensitive and may occur anywhere in the value. A Nothing value throws.
        Return value.Contains("url:")
    End Function

    ''' <summary>
    ''' Fills a template by replacing each %n% token with the text of field n of the feature. For
    ''' example, "%0% - %3%" with field 0 = "A" and field 3 = "B" gives "A - B".
    ''' </summary>
    Public Shared Function GetCombinationValue(ByVal feature As ESRI.ArcGIS.Geodatabase.IFeature, ByVal combinationValueString As String) As String
        Dim strValue As String = String.Empty

        Dim blnFieldIndexStart As Boolean = False
        Dim strFieldIndex As String = String.Empty
        Dim lstFieldIndexes As New List(Of Integer)
        Dim arrChar As Char() = combinationValueString.ToCharArray
        For Each tmp As Char In arrChar
            ' Each '%' toggles between inside and outside a token. Whatever text lies between a
            ' pair of '%' must convert to an integer, or CInt throws.
            If tmp = "%"c Then
                If blnFieldIndexStart AndAlso Not String.IsNullOrEmpty(strFieldIndex) Then
                    lstFieldIndexes.Add(CInt(strFieldIndex))
                    strFieldIndex = String.Empty
                End If
                blnFieldIndexStart = Not blnFieldIndexStart
            Else
                If blnFieldIndexStart Then
                    strFieldIndex = strFieldIndex & tmp
                ElseIf Not String.IsNullOrEmpty(strFieldIndex) Then
                    lstFieldIndexes.Add(CInt(strFieldIndex))
                    strFieldIndex = String.Empty
                End If
            End If
        Next
        ' Stores the last index when the template ends inside an unclosed token, because no later
        ' character triggers the store.
        If Not String.IsNullOrEmpty(strFieldIndex) Then
            lstFieldIndexes.Add(CInt(strFieldIndex))
        End If
        strValue = combinationValueString
        For Each tmp As Integer In lstFieldIndexes
            ' A DBNull field value becomes an empty string here.
            strFieldIndex = feature.Value(tmp).ToString
            ' Replace changes every occurrence, so a token that appears twice is filled in both
            ' places.
            strValue = strValue.Replace("%" & tmp & "%", strFieldIndex)
        Next

        Return strValue
    End Function

    Public Shared Function GetFormatString(ByVal fieldInfo As IFieldInfo) As String
        Dim strValue As String = String.Empty
        Dim intNumberDecimal = AOHelpers.GetRoundingFromField(fieldInfo)
        ' A rounding of -1 gives an empty format string. Otherwise a rounding of 2 gives "0.##",
        ' which shows at most two decimals and drops trailing zeros.
        If intNumberDecimal <> -1 Then
            strValue = "0." & New String("#"c, intNumberDecimal)
        End If
        Return strValue
    End Function
#End Region

End Class
End Namespace
