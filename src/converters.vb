Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Turns a Boolean into a width: TrueValue or FalseValue, negated when IsNegative.
''' </summary>
Public Class BooleanToParentWidthConverter
    Implements IValueConverter

    ''' <summary>
    ''' These are set where the converter is declared. For example, TrueValue 200 with IsNegative
    ''' True turns True into -200.
    ''' </summary>
    Public Property TrueValue As Double
    Public Property FalseValue As Double
    Public Property IsNegative As Boolean

    ''' <summary>
    ''' CBool treats Nothing as False, so an unset binding gets FalseValue.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim dblWidth As Double = If(CBool(value), TrueValue, FalseValue)
        Return If(IsNegative, -dblWidth, dblWidth)
    End Function

    ''' <summary>
    ''' Conversion runs one way only, so bindings using this converter cannot write back to their
    ''' source.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class

''' <summary>
''' Turns a Boolean into a margin: TrueValue or FalseValue.
''' </summary>
Public Class BooleanToSpaceConverter
    Implements IValueConverter

    ''' <summary>
    ''' Whole Thickness values are swapped, with no per-side mixing.
    ''' </summary>
    Public Property TrueValue As Thickness
    Public Property FalseValue As Thickness

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(CBool(value), TrueValue, FalseValue)
    End Function

    ''' <summary>
    ''' As with the width converter, the binding must be one-way.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException()
    End Function
End Class
