Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports Xunit
Imports Zenrilin.WPF.Controls.UpDownControls

Public Class NumericUpDownTests

#Region " One test a control "

    ''' <summary>
    ''' Each numeric fact builds its control with the same bounds, a step of 4 and an error
    ''' template, and hands it to the shared check with that type's own commands.
    ''' </summary>
    <Fact>
    Public Sub ByteUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New ByteUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, ByteUpDown.cmdUp, ByteUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub ShortUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New ShortUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, ShortUpDown.cmdUp, ShortUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub IntegerUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New IntegerUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, IntegerUpDown.cmdUp, IntegerUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub LongUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New LongUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, LongUpDown.cmdUp, LongUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub SingleUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New SingleUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, SingleUpDown.cmdUp, SingleUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub DoubleUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New DoubleUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, DoubleUpDown.cmdUp, DoubleUpDown.cmdDown))
    End Sub

    <Fact>
    Public Sub DecimalUpDown_StepsWithinItsBoundsAndFlagsTypedErrors()
        InWindow(Function() New DecimalUpDown With {.Minimum = 0, .Maximum = 10, .Increment = 4, .ErrorTemplate = New ControlTemplate()},
                 Sub(box) CheckStepsAndTyping(box, DecimalUpDown.cmdUp, DecimalUpDown.cmdDown))
    End Sub

    ''' <summary>
    ''' With Minimum 0, Maximum 10 and Increment 4, steps up from 0 by arrow key and button
    ''' command, then down, and types into PART_Value. The ErrorTemplate set before the template
    ''' existed must reach PART_Value. The control is late bound, so the one check serves all
    ''' seven value types.
    ''' </summary>
    Private Shared Sub CheckStepsAndTyping(box As Object, up As RoutedCommand, down As RoutedCommand)
        Dim txt As TextBox = Part(Of TextBox)(box, "PART_Value")
        ' The control starts at 0, and 0 - 4 = -4 is below Minimum, so down is disabled from the
        ' start.
        Assert.Equal("0", txt.Text)
        ' The ErrorTemplate set in the initializer must be forwarded to PART_Value after the
        ' template is applied.
        Assert.Same(box.ErrorTemplate, Validation.GetErrorTemplate(txt))
        Assert.False(down.CanExecute(Nothing, box))

        ' Both paths add Increment. The Up key takes 0 to 4 and the command takes 4 to 8.
        PressKey(txt, Key.Up)
        up.Execute(Nothing, box)
        Assert.Equal(8D, CDec(box.Value))
        ' 8 + 4 = 12 exceeds Maximum 10, so the step is disabled rather than clamped to 10.
        ' Executing it anyway leaves the value at 8.
        Assert.False(up.CanExecute(Nothing, box))
        up.Execute(Nothing, box)
        Assert.Equal(8D, CDec(box.Value))

        ' The Integer 10 is assigned late bound and converted to the control's own value type.
        box.Value = 10
        Assert.False(up.CanExecute(Nothing, box))
        PressKey(txt, Key.Down)
        down.Execute(Nothing, box)
        ' 10 - 4 = 6 by key, then 6 - 4 = 2 by command, and the text follows the value.
        Assert.Equal(2D, CDec(box.Value))
        Assert.Equal("2", txt.Text)
        ' 2 - 4 = -2 is below Minimum 0 (and cannot be a Byte at all), so down is disabled and a
        ' forced run keeps 2.
        Assert.False(down.CanExecute(Nothing, box))
        down.Execute(Nothing, box)
        Assert.Equal(2D, CDec(box.Value))

        ' Text typed without a binding on Value is validated at once. "abc" fails the type check,
        ' "11" fails the range check and "7" clears HasError.
        txt.Text = "abc"
        Assert.True(CBool(box.HasError))
        txt.Text = "11"
        Assert.True(CBool(box.HasError))
        txt.Text = "7"
        Assert.False(CBool(box.HasError))
    End Sub

    ''' <summary>
    ''' With Value bound, typed text waits for lost focus; the arrow key commits it and must not
    ''' then step past the bound that the text already reached.
    ''' </summary>
    <Theory>
    <InlineData(GetType(ByteUpDown))>
    <InlineData(GetType(ShortUpDown))>
    <InlineData(GetType(IntegerUpDown))>
    <InlineData(GetType(LongUpDown))>
    <InlineData(GetType(SingleUpDown))>
    <InlineData(GetType(DoubleUpDown))>
    <InlineData(GetType(DecimalUpDown))>
    Public Sub BoundValue_ArrowKeyAfterTypingABoundStepsNoFurther(controlType As Type)
        ' The control type arrives as a Type, so the control is created and configured late bound.
        ' Minimum 3, Maximum 10 and Increment 2 make a bad step easy to see.
        InWindow(Function()
                     Dim box As Object = Activator.CreateInstance(controlType)
                     box.Minimum = 3
                     box.Maximum = 10
                     box.Increment = 2
                     box.Value = 6
                     ' ValueProperty is read as a shared field by reflection, because the concrete
                     ' class is only known at run time.
                     Dim valueProperty As DependencyProperty = controlType.GetField("ValueProperty").GetValue(Nothing)
                     ' Tag is set to the current value 6, so the TwoWay binding starts at that
                     ' value and does not replace it.
                     DirectCast(box, Control).SetBinding(valueProperty, New Binding("Tag") With {.Source = New FrameworkElement With {.Tag = box.Value}, .Mode = BindingMode.TwoWay})
                     Return DirectCast(box, Control)
                 End Function,
                 Sub(control)
                     Dim box As Object = control
                     Dim txt As TextBox = Part(Of TextBox)(control, "PART_Value")
                     ' The typed "10" is not committed yet. The Up key must commit it first, then
                     ' find 10 + 2 = 12 over Maximum and not step. Stepping from the stale 6 would
                     ' give 8 instead.
                     txt.Text = "10"
                     PressKey(txt, Key.Up)
                     Assert.Equal(10D, CDec(box.Value))
                     ' Likewise "3" is committed by Down, and 3 - 2 = 1 is below Minimum 3, so the
                     ' value stays 3.
                     txt.Text = "3"
                     PressKey(txt, Key.Down)
                     Assert.Equal(3D, CDec(box.Value))
                 End Sub)
    End Sub

#End Region

    <Fact>
    Public Sub NoLanguageSet_ShowsAndReadsNumbersInTheCurrentCulture()
        InWindow(Function()
                     ' The culture is set on the thread that InWindow creates for this test alone,
                     ' so it does not reach other tests. It is set before the control exists, so
                     ' the first formatting already uses it.
                     Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
                     Return New DoubleUpDown With {.Value = 1.5}
                 End Function,
                 Sub(box)
                     Dim txt As TextBox = Part(Of TextBox)(box, "PART_Value")
                     ' With no Language set, German formatting shows 1.5 with a comma.
                     Assert.Equal("1,5", txt.Text)
                     txt.Text = "2,25"
                     ' UpdateSource commits the typed text at once instead of waiting for the
                     ' binding's own trigger, and "2,25" is parsed in the same culture.
                     txt.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                     Assert.Equal(2.25, box.Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ValueChanged_BubblesWithOldAndNewValues()
        InWindow(Function() New ShortUpDown With {.Value = 5},
                 Sub(box)
                     Dim seen As RoutedPropertyChangedEventArgs(Of Short) = Nothing
                     ' The handler is on the window, so it fires only because ValueChanged
                     ' bubbles. The step from 5 to 6 shows a default increment of 1.
                     Window.GetWindow(box).AddHandler(ShortUpDown.ValueChangedEvent, New RoutedPropertyChangedEventHandler(Of Short)(Sub(sender, e) seen = e))

                     ShortUpDown.cmdUp.Execute(Nothing, box)

                     Assert.Equal(5S, seen.OldValue)
                     Assert.Equal(6S, seen.NewValue)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ButtonsWidth_RefusesBelowTenAndSizesTheButtonColumn()
        InWindow(Function() New IntegerUpDown(),
                 Sub(box)
                     ' A width below ten throws ArgumentException, and the rejected value leaves
                     ' the default of 15 in place.
                     Assert.Throws(Of ArgumentException)(Sub() box.ButtonsWidth = 5)
                     Assert.Equal(15.0, box.ButtonsWidth)

                     box.ButtonsWidth = 30
                     ' UpdateLayout runs a layout pass, so ActualWidth reflects the new 30 before
                     ' it is read.
                     box.UpdateLayout()

                     ' The button column is found through the Grid that holds PART_IncrementUp.
                     ' Column 1 of that grid takes the ButtonsWidth value.
                     Dim buttons As Grid = DirectCast(Part(Of RepeatButton)(box, "PART_IncrementUp").Parent, Grid)
                     Assert.Equal(30.0, buttons.ColumnDefinitions(1).ActualWidth)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ValueFormat_SetLaterReformatsTheShownText()
        ' Language is pinned to en-US so that "F2" gives "1.50" whatever the test machine's
        ' culture is.
        InWindow(Function() New DoubleUpDown With {.Value = 1.5, .Language = Markup.XmlLanguage.GetLanguage("en-US")},
                 Sub(box)
                     box.ValueFormat = "F2"
                     Assert.Equal("1.50", Part(Of TextBox)(box, "PART_Value").Text)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ByteUpDown_StepPast255IsDisabledNotWrapped()
        ' 250 + 10 = 260 does not fit in a Byte, whose largest value is 255, so up is disabled. A
        ' forced run keeps 250 instead of wrapping around to 4.
        InWindow(Function() New ByteUpDown With {.Value = 250, .Increment = 10},
                 Sub(box)
                     Assert.False(ByteUpDown.cmdUp.CanExecute(Nothing, box))
                     ByteUpDown.cmdUp.Execute(Nothing, box)
                     Assert.Equal(CByte(250), box.Value)
                 End Sub)
    End Sub

    <Fact>
    Public Sub ErrorTemplateAndMessages_ReachPartValueBeforeAndAfterTheTemplate()
        InWindow(Function() New LongUpDown With {.Maximum = 10, .ErrorTemplate = New ControlTemplate()},
                 Sub(box)
                     Dim txt As TextBox = Part(Of TextBox)(box, "PART_Value")
                     Assert.Same(box.ErrorTemplate, Validation.GetErrorTemplate(txt))
                     ' A template assigned after the control's template was applied must also
                     ' replace the one on PART_Value.
                     Dim later As New ControlTemplate()
                     box.ErrorTemplate = later
                     Assert.Same(later, Validation.GetErrorTemplate(txt))

                     ' Messages set after the template must still be used. The first validation
                     ' error on PART_Value carries the type message for "x" and the range message
                     ' for "11" against Maximum 10.
                     box.ErrorMessageOnIncorrectValueType = "Numbers only"
                     txt.Text = "x"
                     Assert.Equal("Numbers only", Validation.GetErrors(txt)(0).ErrorContent)

                     box.ErrorMessageOnValueOutOfRange = "Ten at most"
                     txt.Text = "11"
                     Assert.Equal("Ten at most", Validation.GetErrors(txt)(0).ErrorContent)
                 End Sub)
    End Sub

    <Fact>
    Public Sub BoundValue_TypedTextCommitsOnTheBindingsTrigger()
        InWindow(Function()
                     Dim box As New LongUpDown()
                     ' With UpdateSourceTrigger set to PropertyChanged, typed text reaches Value
                     ' as soon as the text changes, with no need to lose focus or press a key.
                     box.SetBinding(LongUpDown.ValueProperty, New Binding("Tag") With {.Source = New FrameworkElement With {.Tag = 3L}, .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                     Return box
                 End Function,
                 Sub(box)
                     Dim txt As TextBox = Part(Of TextBox)(box, "PART_Value")
                     Assert.Equal("3", txt.Text)
                     txt.Text = "7"
                     Assert.Equal(7L, box.Value)
                 End Sub)
    End Sub

End Class
