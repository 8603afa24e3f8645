Imports System.Globalization
Imports System.Windows.Data

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Binds a radio button to an enum property: checked while the property holds the value named in
''' ConverterParameter; checking it stores that value, unchecking stores nothing.
''' </summary>
Public Class EnumBooleanConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value IsNot Nothing AndAlso value.ToString = parameter.ToString
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If CBool(value) Then Return [Enum].Parse(targetType, parameter.ToString)
        Return Binding.DoNothing
    End Function
End Class
End Namespace
