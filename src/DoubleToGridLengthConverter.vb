' Converts a number to a pixel GridLength for layout binding, and back from a GridLength to its
' numeric size.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Double), GetType(GridLength))>
Public Class DoubleToGridLengthConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' CDbl accepts numbers and numeric strings; for example, 250 or "250" gives a
            ' 250-pixel length.
            Return New GridLength(CDbl(value), GridUnitType.Pixel)
        Catch ex As Exception
            ' A value that cannot convert, such as "abc", gives a fixed 10-pixel length instead of
            ' an error.
            Return New GridLength(10, GridUnitType.Pixel)
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            ' Returns only the numeric part, so a star length of 2* comes back as 2. A value that
            ' is not a GridLength makes the conversion throw.
            Return CType(value, GridLength).Value
        Catch ex As Exception
            Throw New Exception("Cannot Convert Back to Double")
        End Try
    End Function
End Class
