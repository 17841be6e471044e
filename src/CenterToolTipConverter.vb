' Computes a horizontal offset that centers a tooltip over an element, as a WPF multi-binding
' converter: half the element width minus half the tooltip width. Only one-way conversion is
' supported.
Imports System.Windows.Data
Imports System.Globalization

Public Class CenterToolTipConverter
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

        For Each var As Object In values
            ' If any bound value is not a Double, the converter returns NaN instead of throwing.
            If Not TypeOf var Is Double Then Return Double.NaN
        Next

        Dim actualWidth As Double = CType(values(0), Double) 'Edge being used to determine the location  
        Dim width As Double = CType(values(1), Double) 'ToolTip width  

        ' For example, widths 200 and 80 give 100 - 40 = 60.
        Return (actualWidth / 2 - width / 2)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotSupportedException

    End Function

End Class
