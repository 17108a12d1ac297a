' A WPF spin control that holds a Decimal Value and changes it by Increment inside Minimum and
' Maximum. Two routed commands, bound once for the class, do the stepping for the template's
' repeat buttons and for the arrow keys. RefreshBinding links the template's PART_Value text box
' two-way to Value and attaches two validation rule instances owned by each control. The
' property-changed callbacks keep the rules' messages and bounds current, set the IsMinimum and
' IsMaximum flags, and raise bubbling change events. Focus, mouse and enablement handlers choose
' visual states. Anything that needs the text box only takes effect once OnApplyTemplate has run.
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Data
Imports System.Windows.Markup

<TemplateVisualState(Name:="Normal", GroupName:="CommonStates"), TemplateVisualState(Name:="MouseOver", GroupName:="CommonStates"), TemplateVisualState(Name:="Disabled", GroupName:="CommonStates"), TemplateVisualState(Name:="Focused", GroupName:="FocusStates"), TemplateVisualState(Name:="Unfocused", GroupName:="FocusStates"), TemplatePart(Name:="PART_Value", Type:=GetType(TextBox)), TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton)), TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton)), DefaultProperty("Value")>
Public Class DecimalUpDown
    Inherits UpDownBase


    ''' <summary>
    ''' Passes the new message to the numeric-type rule. If the value is not a String, the cast
    ''' fails silently and the old message stays. OnApplyTemplate copies the property into the rule
    ''' again.
    ''' </summary>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim d As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If d IsNot Nothing Then
            Try
                d.DecimalValidationRule.ErrorMessage = CType(e.NewValue, String)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same as the handler above, for the out-of-range rule.
    ''' </summary>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)

        Dim d As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If d IsNot Nothing Then
            Try
                d.rangeValidationRule.ErrorMessage = CType(e.NewValue, String)
            Catch

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applied straight to PART_Value once the template exists. A change made earlier finds no
    ''' text box here, and OnApplyTemplate applies it instead.
    ''' </summary>
    Private Shared Sub onErrorTemplateChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim DecUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)
        If DecUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(DecUpDown.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                Try
                    txtValue.SetValue(Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))
                Catch

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing coerces Value into the Minimum to Maximum range. Typed text is checked only by the
    ''' range rule, and buttons and keys only by the step checks in the command handlers. The
    ''' defaults are Minimum 1, Maximum 100, Value 0 and Increment 1.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", GetType(Decimal), GetType(DecimalUpDown), New FrameworkPropertyMetadata(CDec(1), AddressOf onMinimumChanged))

    ''' <summary>
    ''' IsMinimum becomes equality with the current Value, and IsMaximum is left alone. The range
    ''' rule gets the new bound, and MinimumChanged carries the old and new limits. Example: with
    ''' Value 5, setting Minimum to 5 sets IsMinimum, which makes the down command unavailable.
    ''' </summary>
    Private Shared Sub onMinimumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim d As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If d IsNot Nothing Then
            With d
                Dim newValue As Decimal = CDec(e.NewValue)
                If newValue = .Value Then
                    .SetValue(IsMinimumPropertyKey, True)
                Else
                    .SetValue(IsMinimumPropertyKey, False)
                End If
                .rangeValidationRule.MinimumValue = newValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Decimal)(CDec(e.OldValue), newValue, MinimumChangedEvent))
            End With
        End If
    End Sub

    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", GetType(Decimal), GetType(DecimalUpDown), New FrameworkPropertyMetadata(CDec(100), AddressOf onMaximumChanged))

    ''' <summary>
    ''' Mirrors onMinimumChanged: IsMaximum follows equality with Value, the range rule gets the new
    ''' upper bound, and MaximumChanged is raised.
    ''' </summary>
    Private Shared Sub onMaximumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim d As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If d IsNot Nothing Then
            With d
                Dim newValue As Decimal = CDec(e.NewValue)
                If newValue = .Value Then
                    .SetValue(IsMaximumPropertyKey, True)
                Else
                    .SetValue(IsMaximumPropertyKey, False)
                End If
                .rangeValidationRule.MaximumValue = newValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Decimal)(CDec(e.OldValue), newValue, MaximumChangedEvent))
            End With
        End If
    End Sub

    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", GetType(Decimal), GetType(DecimalUpDown), New FrameworkPropertyMetadata(CDec(0), AddressOf onValueChanged))

    ''' <summary>
    ''' Refreshes the visual states first, then recalculates both flags from the new value, then
    ''' raises ValueChanged with the old and new values.
    ''' </summary>
    Private Shared Sub onValueChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim d As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If d IsNot Nothing Then
            Dim newValue As Decimal = CDec(e.NewValue)
            With d
                CheckVisualStates(d, newValue)
                ' Needed because Select Case stops at its first matching case. With Minimum =
                ' Maximum = 3 and Value 3, only IsMinimum would be set without this branch.
                If newValue = .Minimum And newValue = .Maximum Then
                    .SetValue(IsMinimumPropertyKey, True)
                    .SetValue(IsMaximumPropertyKey, True)
                Else

                    ' Example with Minimum 0 and Maximum 10: a value of 0 sets only IsMinimum, 10
                    ' sets only IsMaximum, and 4 clears both.
                    Select Case newValue
                        Case .Minimum
                            .SetValue(IsMinimumPropertyKey, True)
                            .SetValue(IsMaximumPropertyKey, False)
                        Case .Maximum
                            .SetValue(IsMaximumPropertyKey, True)
                            .SetValue(IsMinimumPropertyKey, False)
                        Case Else
                            .SetValue(IsMinimumPropertyKey, False)
                            .SetValue(IsMaximumPropertyKey, False)
                    End Select
                End If
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Decimal)(CDec(e.OldValue), newValue, ValueChangedEvent))

            End With
        End If

    End Sub

    Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(Decimal), GetType(DecimalUpDown), New FrameworkPropertyMetadata(CDec(1), AddressOf onIncrementChanged))

    ''' <summary>
    ''' Does nothing. The command handlers read Increment fresh every time, so a new step size takes
    ''' effect at once.
    ''' </summary>
    Private Shared Sub onIncrementChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Rebuilds the text box binding with the new format string. Before the template exists no text
    ''' box is found, and OnApplyTemplate then uses the current ValueFormat.
    ''' </summary>
    Private Shared Sub onValueFormatChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim DecUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)
        If DecUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(DecUpDown.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                DecUpDown.RefreshBinding(txtValue, CType(e.NewValue, String))
            End If
        End If
    End Sub

    ''' <summary>
    ''' One instance per control. Each rebuilt binding reuses it, and the callbacks and
    ''' OnApplyTemplate change its message or bounds in place, so every binding sees the same
    ''' settings.
    ''' </summary>
    Private DecimalValidationRule As NumericValidationRule = New NumericValidationRule() With {.NumericType = NumericValidationRule.NumericTypes.DecimalType}

    Private rangeValidationRule As NumericRangeValidationRule = New NumericRangeValidationRule() With {.NumericType = NumericRangeValidationRule.NumericTypes.DecimalType}


    ''' <summary>
    ''' True when the value converts to Decimal. Any conversion exception becomes False.
    ''' </summary>
    Private Shared Function ValidateValue(value As Object) As Boolean
        Try
            Dim test As Decimal = CType(value, Decimal)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only steps above zero. For example, 0.5 gives True, while 0, -1 or text that cannot
    ''' convert give False.
    ''' </summary>
    Private Shared Function ValidateIncrementValue(value As Object) As Boolean
        Try
            If CType(value, Decimal) <= CDec(0) Then
                Return False
            End If
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Created in the shared constructor and bound to handlers for the whole class, so every
    ''' DecimalUpDown answers the same two command instances.
    ''' </summary>
    Private Shared _cmdUp As RoutedCommand

    Private Shared _cmdDown As RoutedCommand

    Public Shared ReadOnly Property cmdUp As RoutedCommand
        Get
            Return _cmdUp
        End Get
    End Property

    Public Shared ReadOnly Property cmdDown As RoutedCommand
        Get
            Return _cmdDown
        End Get
    End Property

    Private Shared Sub cmdUp_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            Try
                ' Blocks a step that would pass Maximum instead of clamping it. Example: Value
                ' 99.5, Increment 1, Maximum 100 gives 100.5, so the command is unavailable. A
                ' Decimal overflow in the sum lands in the Catch and also gives False.
                e.CanExecute = numUpDown.IsEnabled AndAlso numUpDown.IsMaximum = False AndAlso (numUpDown.Value + numUpDown.Increment <= numUpDown.Maximum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    Private Shared Sub cmdUp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    ' Focusing the text box and pushing its text to the source first means the
                    ' step applies to the number on screen. Example: text "42" not yet committed
                    ' while Value is 10; UpdateSource makes Value 42, and the step then gives 43.
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' Any exception here, including a text box with no binding, is swallowed
                    ' and no step happens. Typed text committed above can already sit on
                    ' Maximum, so the step is checked again.
                    If .Value + .Increment <= .Maximum Then .Value += .Increment
                End With
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub cmdDown_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            Try
                ' Mirrors the up check. Example: Value 1.5, Increment 1, Minimum 1 gives 0.5,
                ' which is below Minimum, so the command is unavailable.
                e.CanExecute = numUpDown.IsEnabled AndAlso numUpDown.IsMinimum = False AndAlso (numUpDown.Value - numUpDown.Increment >= numUpDown.Minimum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    Private Shared Sub cmdDown_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' Typed text committed just above can already be at or near Minimum, so the
                    ' bound is checked again before subtracting.
                    If .Value - .Increment >= .Minimum Then .Value -= .Increment
                End With
            Catch

            End Try
        End If
    End Sub

    Private Sub txtValue_TextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            Dim txt As TextBox = CType(sender, TextBox)
            ' Runs the binding's rules on the current text without writing to Value. The text
            ' box's error state then shows while typing, even when the update trigger holds the
            ' value back. Its result is copied into the control's HasError.
            txt.GetBindingExpression(TextBox.TextProperty).ValidateWithoutUpdate()
            Me.SetValue(HasErrorPropertyKey, CBool(txt.GetValue(Validation.HasErrorProperty)))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' When focus lands on the control itself, it is passed on to the inner text box so that typing
    ''' works at once.
    ''' </summary>
    Private Sub DecimalUpDown_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                    End If
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                End With
            Catch
            End Try
        End If
    End Sub

    Private Sub DecimalUpDown_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub

    Private Sub DecimalUpDown_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            With numUpDown
                ' MouseOver is skipped while focus is inside the control, so hovering does not
                ' replace the Focused look.
                If .IsEnabled And (.IsKeyboardFocusWithin = False) Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub

    Private Sub DecimalUpDown_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            With numUpDown
                If .IsEnabled Then
                    ' Leaving the mouse restores the state that fits the current enablement and
                    ' focus. A disabled control keeps its Disabled state.
                    CheckVisualStates(numUpDown, .Value)
                End If
            End With
        End If
    End Sub

    Private Sub DecimalUpDown_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim numUpDown As DecimalUpDown = TryCast(sender, DecimalUpDown)

        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub

    ''' <summary>
    ''' Runs in the preview phase, so the control sees the arrow keys before the text box does, and
    ''' marking them handled stops them there. It acts on key release, so holding an arrow down
    ''' gives a single step. The command handlers' own bound checks still apply.
    ''' </summary>
    Private Sub DecimalUpDown_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If Me.IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    cmdUp.Execute(Nothing, Me)
                    e.Handled = True
                Case Key.Down
                    cmdDown.Execute(Nothing, Me)
                    e.Handled = True
            End Select
        End If
    End Sub

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        Dim txtValue As TextBox = TryCast(Me.GetTemplateChild("PART_Value"), TextBox)

        If txtValue IsNot Nothing Then

            Try

                ' Copies the current property values into the shared rules. Values set before the
                ' template existed are applied here.
                With DecimalValidationRule
                    .ErrorMessage = ErrorMessageOnIncorrectValueType
                    .ValidatesOnTargetUpdated = True
                End With

                With rangeValidationRule
                    .ErrorMessage = ErrorMessageOnValueOutOfRange
                    .MinimumValue = Minimum
                    .MaximumValue = Maximum
                    .ValidatesOnTargetUpdated = True
                End With

                If ErrorTemplate IsNot Nothing Then
                    txtValue.SetValue(Validation.ErrorTemplateProperty, ErrorTemplate)
                End If

                ' Builds the binding only after the rules are configured, so the first validation
                ' of the text uses the right messages and bounds.
                RefreshBinding(txtValue)


                ' Removing before adding keeps a single subscription when the template is applied
                ' again to the same text box.
                RemoveHandler txtValue.TextChanged, New TextChangedEventHandler(AddressOf txtValue_TextChanged)

                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
            Catch
            End Try
        End If

        With Me
            ' This only sets flags and never clears one. Select Case stops at its first match, so
            ' when Minimum equals Maximum only IsMinimum is set here.
            Select Case .Value
                Case .Minimum
                    .SetValue(IsMinimumPropertyKey, True)
                Case .Maximum
                    .SetValue(IsMaximumPropertyKey, True)
            End Select
        End With

        Dim PART_IncrementUp As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementUp"), RepeatButton)

        If PART_IncrementUp IsNot Nothing Then
            ' Giving the repeat buttons the shared commands makes their enabled state follow
            ' CanExecute.
            PART_IncrementUp.Command = cmdUp
        End If

        Dim PART_IncrementDown As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementDown"), RepeatButton)

        If PART_IncrementDown IsNot Nothing Then
            PART_IncrementDown.Command = cmdDown
        End If

        CheckVisualStates(Me, Me.Value)

    End Sub

    Private Sub RefreshBinding(ByRef txtValue As TextBox)
        ' Uses the control's current ValueFormat.
        RefreshBinding(txtValue, ValueFormat)
    End Sub

    ''' <summary>
    ''' Builds a new binding on every call instead of editing the old one, because a binding cannot
    ''' be changed once it is in use. The old binding is cleared before the new one is set.
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox, valueFormat As String)
        Dim _language = Me.Language

        If txtValue IsNot Nothing Then
            Try

                Dim b As New Binding()

                With b
                    ' Ancestor level 1 from inside the template finds this DecimalUpDown.
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DecimalUpDown), 1)
                    .Path = New PropertyPath("Value")
                    .Mode = BindingMode.TwoWay
                    ' Copies the trigger from a binding on Value, so typed text reaches the
                    ' source when the outer binding asks. Without one, the TextBox default applies.
                    Dim valueBinding As Binding = BindingOperations.GetBinding(Me, ValueProperty)
                    If valueBinding IsNot Nothing Then .UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
                    .NotifyOnValidationError = True

                    ' An empty language tag, or none set on the control or above it, falls back
                    ' to the current culture. Example:
                    ' "de-DE" shows 1.5 as "1,5" and parses "1,5" back.
                    If _language.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        .ConverterCulture = _language.GetSpecificCulture
                    Else
                        .ConverterCulture = New CultureInfo(CultureInfo.CurrentCulture.Name)
                    End If


                    ' Applied with ConverterCulture. Example: format "F2" under en-US shows 3 as
                    ' "3.00". When no format is set, the value's default text is used.
                    .StringFormat = valueFormat


                    ' The numeric-type rule is added first, so text that is not a number fails
                    ' with its message before the range rule runs.
                    If .ValidationRules.Contains(DecimalValidationRule) = False Then
                        .ValidationRules.Add(DecimalValidationRule)
                    End If

                    If .ValidationRules.Contains(rangeValidationRule) = False Then
                        .ValidationRules.Add(rangeValidationRule)
                    End If

                End With

                ' Removes the earlier binding, so its rules and format no longer act on the text
                ' box.
                BindingOperations.ClearBinding(txtValue, TextBox.TextProperty)
                txtValue.SetBinding(TextBox.TextProperty, b)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The common group and the focus group are independent. An enabled control therefore gets
    ''' Normal and also Focused or Unfocused, depending on where the keyboard focus is.
    ''' </summary>
    Private Shared Sub CheckVisualStates(numUpDown As DecimalUpDown, currentValue As Decimal)
        With numUpDown
            If .IsEnabled Then
                .GotoVisualState(VisualStatesEnum.NormalState)
                If .IsKeyboardFocusWithin OrElse .IsKeyboardFocused Then
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                Else
                    .GotoVisualState(VisualStatesEnum.UnfocusedState)
                End If

            Else
                .GotoVisualState(VisualStatesEnum.DisabledState)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Maps each enum value to a state name declared in the class's TemplateVisualState attributes,
    ''' with transitions animated.
    ''' </summary>
    Private Sub GotoVisualState(visState As VisualStatesEnum)
        Select Case visState
            Case VisualStatesEnum.NormalState
                VisualStateManager.GoToState(Me, "Normal", True)
            Case VisualStatesEnum.MouseOverState
                VisualStateManager.GoToState(Me, "MouseOver", True)
            Case VisualStatesEnum.DisabledState
                VisualStateManager.GoToState(Me, "Disabled", True)
            Case VisualStatesEnum.FocusedState
                VisualStateManager.GoToState(Me, "Focused", True)
            Case VisualStatesEnum.UnfocusedState
                VisualStateManager.GoToState(Me, "Unfocused", True)
        End Select
    End Sub

#Region "Events"

    ''' <summary>
    ''' All three events bubble. The property callbacks raise them through UIElement.RaiseEvent.
    ''' </summary>
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Decimal)), GetType(DecimalUpDown))
    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Decimal)), GetType(DecimalUpDown))
    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Decimal)), GetType(DecimalUpDown))

    ''' <summary>
    ''' Adding and removing a handler go through the routed event system, so XAML handlers and code
    ''' handlers are stored in the same place.
    ''' </summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Decimal)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [AddHandler](ValueChangedEvent, value)
        End AddHandler

        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [RemoveHandler](ValueChangedEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Decimal))

        End RaiseEvent

    End Event

    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Decimal)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [AddHandler](MinimumChangedEvent, value)
        End AddHandler

        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [RemoveHandler](MinimumChangedEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Decimal))

        End RaiseEvent

    End Event
    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Decimal)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [AddHandler](MaximumChangedEvent, value)
        End AddHandler

        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Decimal))
            [RemoveHandler](MaximumChangedEvent, value)
        End RemoveHandler

        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Decimal))

        End RaiseEvent

    End Event

#End Region

    Private Enum VisualStatesEnum
        NormalState
        MouseOverState
        DisabledState
        FocusedState
        UnfocusedState
    End Enum

    ''' <summary>
    ''' Runs once per type. It makes the theme style for DecimalUpDown apply, creates and binds the
    ''' two commands for the class, and attaches this class's callbacks to properties it does not
    ''' declare.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DecimalUpDown), New FrameworkPropertyMetadata(GetType(DecimalUpDown)))

        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))

        CommandManager.RegisterClassCommandBinding(GetType(DecimalUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(DecimalUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ValueFormatProperty.OverrideMetadata(GetType(DecimalUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(DecimalUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(DecimalUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(DecimalUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

    ''' <summary>
    ''' Plain wrappers. XAML and bindings set the dependency property directly, so logic added here
    ''' would be skipped; it belongs in the changed callbacks.
    ''' </summary>
    Public Property Minimum() As Decimal
        Get
            Return CDec(GetValue(MinimumProperty))
        End Get
        Set
            SetValue(MinimumProperty, Value)
        End Set
    End Property

    Public Property Maximum() As Decimal
        Get
            Return CDec(GetValue(MaximumProperty))
        End Get
        Set
            SetValue(MaximumProperty, Value)
        End Set
    End Property

    Public Property Value() As Decimal
        Get
            Return CDec(GetValue(ValueProperty))
        End Get
        Set
            SetValue(ValueProperty, Value)
        End Set
    End Property

    Public Property Increment() As Decimal
        Get
            Return CDec(GetValue(IncrementProperty))
        End Get
        Set
            SetValue(IncrementProperty, Value)
        End Set
    End Property

End Class
