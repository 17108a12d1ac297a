Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports Xunit
Imports Zenrilin.WPF.Controls.UpDownControls

Public Class RuleTests

    <Fact>
    Public Sub NumericValidationRule_PassesParsableTextAndFailsTheRestWithItsMessage()
        ' The rule is set to check that text parses as a Byte, and its ErrorMessage is supplied.
        Dim rule As New NumericValidationRule With {.NumericType = NumericValidationRule.NumericTypes.ByteType, .ErrorMessage = "Not a byte"}

        Assert.True(rule.Validate("42", CultureInfo.InvariantCulture).IsValid)
        ' Empty, blank and missing text fail along with non-numbers. "256" parses as a number but
        ' is out of the Byte range. Each failure carries the configured message.
        For Each candidate As String In New String() {"abc", "", "   ", "256", Nothing}
            Dim result As ValidationResult = rule.Validate(candidate, CultureInfo.InvariantCulture)
            ' The candidate string is passed as the assertion's message, so a failure names the
            ' input that slipped through.
            Assert.False(result.IsValid, candidate)
            Assert.Equal("Not a byte", result.ErrorContent)
        Next
    End Sub

    <Fact>
    Public Sub NumericRangeValidationRule_IncludesBothBoundsAndFailsUnparsableText()
        Dim rule As New NumericRangeValidationRule With {.NumericType = NumericRangeValidationRule.NumericTypes.IntegerType, .MinimumValue = 0, .MaximumValue = 100}

        ' Both MinimumValue and MaximumValue are inclusive, so 0 and 100 pass while -1 and 101
        ' fail.
        Assert.True(rule.Validate("0", CultureInfo.InvariantCulture).IsValid)
        Assert.True(rule.Validate("100", CultureInfo.InvariantCulture).IsValid)
        Assert.False(rule.Validate("-1", CultureInfo.InvariantCulture).IsValid)
        Assert.False(rule.Validate("101", CultureInfo.InvariantCulture).IsValid)
        ' Text that does not parse fails with the rule's ErrorMessage, whatever value that message
        ' has by default.
        Dim result As ValidationResult = rule.Validate("ten", CultureInfo.InvariantCulture)
        Assert.False(result.IsValid)
        Assert.Equal(rule.ErrorMessage, result.ErrorContent)
    End Sub

    <Fact>
    Public Sub DateTimeRangeValidationRule_ChecksOnlyTheBoundsThatAreSet()
        ' Only DateTimeStart is set, so the rule checks the lower bound alone.
        Dim rule As New DateTimeRangeValidationRule With {.DateTimeStart = New Date(2024, 3, 1), .ErrorMessage = "Out of range"}

        ' A missing date passes, and so does a date far in the future, because no end bound is set
        ' yet.
        Assert.True(rule.Validate(Nothing, CultureInfo.InvariantCulture).IsValid)
        Assert.True(rule.Validate(New Date(9000, 1, 1), CultureInfo.InvariantCulture).IsValid)
        ' 2024-02-29 is one day before the start, so it fails and carries the configured message.
        Dim early As ValidationResult = rule.Validate(New Date(2024, 2, 29), CultureInfo.InvariantCulture)
        Assert.False(early.IsValid)
        Assert.Equal("Out of range", early.ErrorContent)

        ' Once an end bound is set it is inclusive: March 31 passes and April 1 fails.
        rule.DateTimeEnd = New Date(2024, 3, 31)
        Assert.True(rule.Validate(New Date(2024, 3, 31), CultureInfo.InvariantCulture).IsValid)
        Assert.False(rule.Validate(New Date(2024, 4, 1), CultureInfo.InvariantCulture).IsValid)
    End Sub

    <Fact>
    Public Sub DoubleToGridLengthConverter_GivesPixelsAndFallsBackToTen()
        Dim converter As New DoubleToGridLengthConverter()

        ' A Double becomes a pixel GridLength of the same size. Input that is not a Double gets a
        ' 10-pixel fallback, and ConvertBack returns the GridLength's Value.
        Assert.Equal(New GridLength(25, GridUnitType.Pixel), converter.Convert(25.0, GetType(GridLength), Nothing, CultureInfo.InvariantCulture))
        Assert.Equal(New GridLength(10, GridUnitType.Pixel), converter.Convert("wide", GetType(GridLength), Nothing, CultureInfo.InvariantCulture))
        Assert.Equal(40.0, converter.ConvertBack(New GridLength(40), GetType(Double), Nothing, CultureInfo.InvariantCulture))
    End Sub

End Class
