Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Xunit
Imports Zenrilin.WPF.Controls.UpDownControls

''' <summary>
''' Each test hosts one DatePickerUpDown in a shown window through InWindow, so its template and
''' PART_DatePicker exist before the checks run.
''' </summary>
Public Class DatePickerUpDownTests

    <Fact>
    Public Sub DatePickerUpDown_StepsByItsIncrementTypeWithinTheDisplayDates()
        ' The initializer sets the date bounds and step unit together, before the template is
        ' applied; the allowed span runs from 2024-01-01 to 2025-12-31.
        InWindow(Function() New DatePickerUpDown With {.SelectedDate = New Date(2024, 1, 31), .DisplayDateStart = New Date(2024, 1, 1),
                                                       .DisplayDateEnd = New Date(2025, 12, 31), .IncrementType = DatePickerUpDown.IncrementTypeEnum.Months},
                 Sub(box)
                     ' A Up key released over the picker part steps one month from January 31.
                     ' February 2024 has no 31st, so the result is the month's last day, February
                     ' 29.
                     PressKey(Part(Of DatePicker)(box, "PART_DatePicker"), Key.Up)
                     Assert.Equal(New Date(2024, 2, 29), box.SelectedDate.Value)

                     ' Changing IncrementType takes effect on the next step without reselecting
                     ' the date: 2024-02-29 plus one day is 2024-03-01.
                     box.IncrementType = DatePickerUpDown.IncrementTypeEnum.Days
                     DatePickerUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 1), box.SelectedDate.Value)

                     box.IncrementType = DatePickerUpDown.IncrementTypeEnum.Years
                     ' Stepping one year from 2024-03-01 gives 2025-03-01, which is still before
                     ' DisplayDateEnd.
                     DatePickerUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(New Date(2025, 3, 1), box.SelectedDate.Value)
                     ' Another year would reach 2026-03-01, past DisplayDateEnd 2025-12-31, so the
                     ' up command reports it cannot run.
                     Assert.False(DatePickerUpDown.cmdUp.CanExecute(Nothing, box))
                     DatePickerUpDown.cmdDown.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 1), box.SelectedDate.Value)
                     ' One more year down would give 2023-03-01, before DisplayDateStart
                     ' 2024-01-01, so the down command is disabled.
                     Assert.False(DatePickerUpDown.cmdDown.CanExecute(Nothing, box))

                     ' With no selected date there is nothing to step from, so both commands are
                     ' disabled.
                     box.SelectedDate = Nothing
                     Assert.False(DatePickerUpDown.cmdUp.CanExecute(Nothing, box))
                     Assert.False(DatePickerUpDown.cmdDown.CanExecute(Nothing, box))
                 End Sub)
    End Sub

    <Fact>
    Public Sub BlackoutDates_AreSkippedByStepsAndFailTheRangeRule()
        InWindow(Function() New DatePickerUpDown With {.SelectedDate = New Date(2024, 3, 1)},
                 Sub(box)
                     ' The range 2024-03-02 to 2024-03-03 is inclusive at both ends. The same list
                     ' object is later passed to RemoveBlackoutDates.
                     Dim blackout As New List(Of CalendarDateRange) From {New CalendarDateRange(New Date(2024, 3, 2), New Date(2024, 3, 3))}
                     box.AddBlackoutDates(blackout)
                     ' From March 1 a one-day step (the default here) lands on March 2, which is
                     ' blacked out, so it moves on to March 4. The down step skips back the same
                     ' way.
                     DatePickerUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 4), box.SelectedDate.Value)
                     DatePickerUpDown.cmdDown.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 1), box.SelectedDate.Value)

                     ' The rule is given the picker's own BlackoutDates collection, so a date
                     ' inside a range fails and the first date after it passes.
                     Dim rule As New DateTimeRangeValidationRule With {.BlackoutDates = Part(Of DatePicker)(box, "PART_DatePicker").BlackoutDates}
                     Assert.False(rule.Validate(New Date(2024, 3, 3), CultureInfo.InvariantCulture).IsValid)
                     Assert.True(rule.Validate(New Date(2024, 3, 4), CultureInfo.InvariantCulture).IsValid)

                     ' Once the range is removed, the step from March 1 lands on March 2 again.
                     box.RemoveBlackoutDates(blackout)
                     DatePickerUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 2), box.SelectedDate.Value)

                     DatePickerUpDown.cmdDown.Execute(Nothing, box)
                     box.AddBlackoutDates(blackout)
                     ' The range is added back and then ClearBlackoutDays empties the collection,
                     ' so the step reaches March 2 once more.
                     box.ClearBlackoutDays()
                     DatePickerUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(New Date(2024, 3, 2), box.SelectedDate.Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub SelectedDateChanged_BubblesWithOldAndNewDates()
        InWindow(Function() New DatePickerUpDown With {.SelectedDate = New Date(2024, 3, 1)},
                 Sub(box)
                     Dim seen As RoutedPropertyChangedEventArgs(Of Date?) = Nothing
                     ' The handler is attached to the host window, not the control, so it runs
                     ' only because SelectedDateChanged bubbles up the tree.
                     Window.GetWindow(box).AddHandler(DatePickerUpDown.SelectedDateChangedEvent, New RoutedPropertyChangedEventHandler(Of Date?)(Sub(sender, e) seen = e))

                     DatePickerUpDown.cmdUp.Execute(Nothing, box)

                     Assert.Equal(New Date(2024, 3, 1), seen.OldValue.Value)
                     Assert.Equal(New Date(2024, 3, 2), seen.NewValue.Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub WatermarkAndErrorTemplate_SetBeforeTheTemplate_ReachThePicker()
        ' The watermark and error template are set in the initializer, before the template exists,
        ' so the control must pass them to the picker once its parts are created.
        InWindow(Function() New DatePickerUpDown With {.DatePickerWatermark = "Pick a day", .ErrorTemplate = New ControlTemplate()},
                 Sub(box)
                     Dim picker As DatePicker = Part(Of DatePicker)(box, "PART_DatePicker")
                     Assert.Same(box.ErrorTemplate, Validation.GetErrorTemplate(picker))

                     ' The watermark is read from the PART_Watermark content control inside the
                     ' picker's PART_TextBox, which is where the picker shows it.
                     Dim pickerText As DatePickerTextBox = Part(Of DatePickerTextBox)(picker, "PART_TextBox")
                     Assert.Equal("Pick a day", Part(Of ContentControl)(pickerText, "PART_Watermark").Content)
                 End Sub)
    End Sub

End Class
