' Stand-in for ArcObjects (part of the host ArcMap), not the real library: esriSystem's plain helpers (clone, arrays, property sets, number formats, units).
Imports System.Globalization

Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriUnits
        esriUnknownUnits = 0
        esriInches = 1
        esriPoints = 2
        esriFeet = 3
        esriYards = 4
        esriMiles = 5
        esriNauticalMiles = 6
        esriMillimeters = 7
        esriCentimeters = 8
        esriMeters = 9
        esriKilometers = 10
        esriDecimalDegrees = 11
        esriDecimeters = 12
    End Enum

    Public Enum esriJobStatus
        esriJobSucceeded = 4
        esriJobFailed = 5
    End Enum

    Public Enum esriRoundingOptionEnum
        esriRoundNumberOfDecimals = 0
        esriRoundNumberOfSignificantDigits = 1
    End Enum

    Public Interface IClone
        Function Clone() As IClone
        Function IsEqual(other As IClone) As Boolean
    End Interface

    ''' <summary>
    ''' ITrackCancel is empty in this stub, unlike ArcObjects, where it offers Cancel, Continue and
    ''' Reset, so nothing here can cancel a job or report progress.
    ''' </summary>
    Public Interface ITrackCancel
    End Interface

    Public Class CancelTrackerClass
        Implements ITrackCancel
    End Class

    Public Class CancelTracker
        Inherits CancelTrackerClass
    End Class

    ''' <summary>
    ''' UID has no members in this stub, unlike ArcObjects, where its Value names a class or
    ''' interface.
    ''' </summary>
    Public Class UID
    End Class

    ''' <summary>
    ''' IArray here lacks the Count, Insert, Remove and RemoveAll members of the ArcObjects
    ''' interface, so callers can only add items and read them by index.
    ''' </summary>
    Public Interface IArray
        ReadOnly Property Element(index As Integer) As Object
        Sub Add(unk As Object)
    End Interface

    Public Interface IVariantArray
        Sub Add(element As Object)
    End Interface

    Public Class ArrayClass
        Implements IArray, IVariantArray
        Private ReadOnly _items As New List(Of Object)

        Public ReadOnly Property Element(index As Integer) As Object Implements IArray.Element
            Get
                Return _items(index)
            End Get
        End Property

        Public Sub Add(item As Object) Implements IArray.Add, IVariantArray.Add
            _items.Add(item)
        End Sub
    End Class

    Public Class VarArrayClass
        Inherits ArrayClass
    End Class

    Public Interface IPropertySet
        Sub SetProperty(name As String, value As Object)
        Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
    End Interface

    Public Class PropertySetClass
        Implements IPropertySet
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _values As New List(Of Object)

        ''' <summary>Names are matched without case; setting a name again replaces its value.</summary>
        Public Sub SetProperty(name As String, value As Object) Implements IPropertySet.SetProperty
            Dim index As Integer = _names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then _names.Add(name) : _values.Add(value) Else _values(index) = value
        End Sub

        ''' <summary>Hands back a String() of names and an Object() of values.</summary>
        Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
            names = _names.ToArray()
            values = _values.ToArray()
        End Sub
    End Class

    Public Interface INumberFormat
        Function ValueToString(value As Double) As String
        Function StringToValue(str As String) As Double
    End Interface

    Public Interface INumericFormat
        Property RoundingOption As esriRoundingOptionEnum
        Property RoundingValue As Integer
    End Interface

    ''' <summary>Rounds to RoundingValue decimals or significant digits; text is in the invariant culture.</summary>
    Public Class NumericFormatClass
        Implements INumberFormat, INumericFormat
        Public Property RoundingOption As esriRoundingOptionEnum Implements INumericFormat.RoundingOption
        Public Property RoundingValue As Integer = 6 Implements INumericFormat.RoundingValue

        Public Function ValueToString(value As Double) As String Implements INumberFormat.ValueToString
            Dim digits As Integer = Math.Max(0, Math.Min(15, RoundingValue))
            If RoundingOption = esriRoundingOptionEnum.esriRoundNumberOfDecimals Then Return Math.Round(value, digits).ToString(CultureInfo.InvariantCulture)
            Return value.ToString("G" & Math.Max(1, digits), CultureInfo.InvariantCulture)
        End Function

        Public Function StringToValue(str As String) As Double Implements INumberFormat.StringToValue
            Return Double.Parse(str, CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
