' Checks that a bound Date lies inside optional inclusive start and end limits and outside any
' blackout range, and returns ErrorMessage when it does not.
Imports System.Windows.Controls
Imports System.Globalization

Public Class DateTimeRangeValidationRule
    Inherits ValidationRule

    Public Property DateTimeStart As Date? = Nothing

    Public Property DateTimeEnd As Date? = Nothing

    Public Property BlackoutDates As CalendarBlackoutDatesCollection = Nothing

    Public Property ErrorMessage As String = "The selected date is out of range"

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult

        Dim isvalid As Boolean = True

        If value Is Nothing Then
            Return New ValidationResult(True, Nothing) 'in order to display the error template set the first parameter to false
        Else
            ' A value that is not a Date makes this cast throw, so such input raises an exception
            ' instead of returning a failed result.
            Dim _date As Date? = CType(value, Date)
            If _date IsNot Nothing Then

                ' Each limit is inclusive and is checked only when set. For example, with
                ' DateTimeStart and DateTimeEnd both set to the same day, that day passes and the
                ' days on either side fail.
                If DateTimeStart IsNot Nothing Then
                    If _date < DateTimeStart Then
                        isvalid = False
                    End If
                End If

                If DateTimeEnd IsNot Nothing Then
                    If _date > DateTimeEnd Then
                        isvalid = False
                    End If
                End If

                If BlackoutDates IsNot Nothing Then
                    ' Contains with a single Date is true when the date falls inside any range of
                    ' the collection.
                    If BlackoutDates.Contains(_date.Value) Then
                        isvalid = False
                    End If
                End If

            End If

            If isvalid Then
                Return New ValidationResult(True, Nothing)
            Else
                Return New ValidationResult(False, ErrorMessage)
            End If
        End If

    End Function
End Class
