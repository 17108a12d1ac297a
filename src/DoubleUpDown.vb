Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Input

''' <summary>
'''  A Double type Up/Down control.
''' </summary>
<TemplateVisualState(Name:="Normal", GroupName:="CommonStates"), _
TemplateVisualState(Name:="MouseOver", GroupName:="CommonStates"), _
TemplateVisualState(Name:="Disabled", GroupName:="CommonStates"), _
TemplateVisualState(Name:="Focused", GroupName:="FocusStates"), _
TemplateVisualState(Name:="Unfocused", GroupName:="FocusStates"), _
TemplatePart(Name:="PART_Value", Type:=GetType(System.Windows.Controls.TextBox)), _
TemplatePart(Name:="PART_IncrementUp", Type:=GetType(System.Windows.Controls.Primitives.RepeatButton)), _
TemplatePart(Name:="PART_IncrementDown", Type:=GetType(System.Windows.Controls.Primitives.RepeatButton)), _
DefaultProperty("Value")> _
Public Class DoubleUpDown
    Inherits UpDownBase

#Region "Variables"
    ''' <summary>
    ''' Each control has its own rule instances, because messages and limits differ per control.
    ''' </summary>
    Private DoubleValidationRule As New NumericValidationRule() With {.NumericType = NumericValidationRule.NumericTypes.DoubleType}
    Private rangeValidationRule As New NumericRangeValidationRule() With {.NumericType = NumericRangeValidationRule.NumericTypes.DoubleType}
#End Region

#Region "Dependency properties"

    ''' <summary>
    ''' Minimum number of allowed.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = _
        DependencyProperty.Register("Minimum", _
                                    GetType(Double), _
                                    GetType(DoubleUpDown), _
                                    New PropertyMetadata(Double.MinValue, AddressOf onMinimumChanged))

    ''' <summary>
    ''' Maximum number of allowed.
    ''' </summary>
    Public Shared ReadOnly MaximumProperty As DependencyProperty = _
        DependencyProperty.Register("Maximum", _
                                    GetType(Double), _
                                    GetType(DoubleUpDown), _
                                    New PropertyMetadata(Double.MaxValue, AddressOf onMaximumChanged))

    ''' <summary>
    ''' Current value.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.Register("Value", _
                                    GetType(Double), _
                                    GetType(DoubleUpDown), _
                                    New UIPropertyMetadata(0.0, AddressOf onValueChanged))

    ''' <summary>
    ''' Increment value.
    ''' </summary>
    Public Shared ReadOnly IncrementProperty As DependencyProperty = _
        DependencyProperty.Register("Increment", _
                                    GetType(Double), _
                                    GetType(DoubleUpDown), _
                                    New PropertyMetadata(1.0, AddressOf onIncrementChanged))

#End Region

#Region "Routed events"

    ''' <summary>
    ''' Occurs when the Value value changes.
    ''' </summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Double)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            ' Handlers are kept in the routed event store, so they only run when RaiseEvent is
            ' called with args carrying ValueChangedEvent. The VB RaiseEvent block below is empty
            ' and calls no handler.
            [AddHandler](ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            [RemoveHandler](ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Bubbles, so a host container can handle ValueChanged from any spinner inside it.
    ''' </summary>
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("ValueChanged", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedPropertyChangedEventHandler(Of Double)), _
                                         GetType(DoubleUpDown))

    ''' <summary>
    ''' Occurs when the Minimum value changes.
    ''' </summary>
    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Double)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            [AddHandler](MinimumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            [RemoveHandler](MinimumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        End RaiseEvent
    End Event
    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MinimumChanged", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedPropertyChangedEventHandler(Of Double)), _
                                         GetType(DoubleUpDown))

    ''' <summary>
    ''' Occurs when the Maximum value changes.
    ''' </summary>
    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Double)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            [AddHandler](MaximumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Double))
            [RemoveHandler](MaximumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        End RaiseEvent
    End Event
    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MaximumChanged", _
                                         RoutingStrategy.Bubble, _
                                         GetType(RoutedPropertyChangedEventHandler(Of Double)), _
                                         GetType(DoubleUpDown))
#End Region

#Region "Public properties"

    ''' <summary>
    ''' Minimum value.
    ''' </summary>
    Public Property Minimum() As Double
        Get
            Return CDbl(GetValue(MinimumProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Maximum value.
    ''' </summary>
    Public Property Maximum() As Double
        Get
            Return CDbl(GetValue(MaximumProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Current value.
    ''' </summary>
    Public Property Value() As Double
        Get
            Return CDbl(GetValue(ValueProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Increment value.
    ''' </summary>
    Public Property Increment() As Double
        Get
            Return CDbl(GetValue(IncrementProperty))
        End Get
        Set(ByVal value As Double)
            SetValue(IncrementProperty, value)
        End Set
    End Property

#End Region

#Region "Shared command properties"

    ''' <summary>
    ''' User click the button or press the keyboard Up arrow key. 
    ''' </summary>
    Private Shared _cmdUp As RoutedCommand
    ''' <summary>
    ''' User click the button or press the keyboard Down arrow key
    ''' </summary>
    Private Shared _cmdDown As RoutedCommand

    Public Shared ReadOnly Property cmdUp() As RoutedCommand
        Get
            Return DoubleUpDown._cmdUp
        End Get
    End Property
    Public Shared ReadOnly Property cmdDown() As RoutedCommand
        Get
            Return DoubleUpDown._cmdDown
        End Get
    End Property

    ''' <summary>
    ''' Gives the class its default style from Themes/Generic.xaml, binds the shared commands to
    ''' their handlers, and hooks the base class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(GetType(DoubleUpDown)))

        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        CommandManager.RegisterClassCommandBinding(GetType(DoubleUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(DoubleUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ValueFormatProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(DoubleUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

#End Region

#Region "Property changed callback handlers"

    ''' <summary>
    ''' Handles changes to the ErrorMessageOnIncorrectValueType property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try
                ' The rule instance is already in the binding, so the new message applies at the
                ' next validation without rebuilding the binding.
                numericUpDownControl.DoubleValidationRule.ErrorMessage = CStr(e.NewValue)

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the ErrorMessageOnValueOutOfRange property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try
                ' The rule instance is already in the binding, so the new message applies at the
                ' next validation without rebuilding the binding.
                numericUpDownControl.rangeValidationRule.ErrorMessage = CStr(e.NewValue)

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the ErrorTemplate property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onErrorTemplateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                Try
                    ' The error template goes on the TextBox, because the validation errors belong
                    ' to its binding. Before the template is applied there is no PART_Value, and
                    ' OnApplyTemplate applies the template instead.
                    txtValue.SetValue(Validation.ErrorTemplateProperty, DirectCast(e.NewValue, ControlTemplate))

                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the Minimum property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onMinimumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                Dim newMinimum As Double = CDbl(e.NewValue)
                ' Only the flag and the range rule follow the new limit. Value itself is left as
                ' it is here. The check uses exact equality.
                If newMinimum = .Value Then
                    .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                Else
                    .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                End If

                ' Keeps typed text validated against the current limits.
                .rangeValidationRule.MinimumValue = newMinimum
                ' Raised after the flag and the rule are updated, so handlers see the new limit
                ' already in force.
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Double)(CDbl(e.OldValue), newMinimum, MinimumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the Maximum property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onMaximumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                Dim newMaximum As Double = CDbl(e.NewValue)
                If newMaximum = .Value Then
                    .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                Else
                    .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                End If

                .rangeValidationRule.MaximumValue = newMaximum
                ' Raised after the flag and the rule are updated, so handlers see the new limit
                ' already in force.
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Double)(CDbl(e.OldValue), newMaximum, MaximumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the Value property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onValueChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numUpDown IsNot Nothing Then
            Dim currentValue As Double = CDbl(e.NewValue)
            
            With numUpDown

                CheckVisualStates(numUpDown, currentValue)

                ' Case .Minimum would win first and leave IsMaximum False, so a range where
                ' Minimum equals Maximum needs this branch to raise both flags.
                If currentValue = .Minimum And currentValue = .Maximum Then
                    .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                    .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                Else
                    Select Case currentValue
                        Case .Minimum
                            .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                            .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                        Case .Maximum
                            .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                            .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                        Case Else
                            .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                            .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                    End Select
                End If

                ' Raised after the flags are set, so handlers that read IsMinimum or IsMaximum see
                ' values that match the new Value.
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Double)(CDbl(e.OldValue), currentValue, ValueChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Handles changes to the Increment property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onIncrementChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Handles changes to the ValueFormat property.
    ''' </summary>
    ''' <param name="sender">The object where the property was changed.</param>
    ''' <param name="e">The event data that describes the property that changed, as well as the old and new values.</param>
    Private Shared Sub onValueFormatChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                ' A binding cannot be changed once it is in use, so a new StringFormat needs the
                ' binding rebuilt.
                numUpDown.RefreshBinding(txtValue, CStr(e.NewValue))
            End If
        End If
    End Sub

#End Region

#Region "Validate property callback functions"

    ''' <summary>
    ''' Simple validate function that just try to convert to a known type. In this demo Double
    ''' </summary>
    Private Shared Function ValidateValue(ByVal value As Object) As Boolean
        Try
            ' CDbl turns Nothing into 0, so Nothing passes. Text that is not a number throws and
            ' gives False.
            Dim convertedVal As Double = CDbl(value)

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Ensures that the Double value is neither negative nor zero.
    ''' </summary>
    ''' <param name="value">The object to check.</param>
    ''' <returns>A boolean that represents true (valid) or false (invalid).</returns>
    Private Shared Function ValidateIncrementValue(ByVal value As Object) As Boolean
        Try
            ' Increment must be above zero. For example, 0.5 passes, while 0, -1 and text that is
            ' not a number fail.
            If CDbl(value) <= 0 Then
                Return False
            End If
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Shared command handlers"

    Private Shared Sub cmdUp_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try
                ' A step that would pass Maximum disables Up instead of clamping. With Value 9.5,
                ' Increment 1 and Maximum 10, the sum 10.5 is over 10, so Up is off and Value
                ' stays at 9.5. An exception here also gives False.
                e.CanExecute = ((numericUpDownControl.IsEnabled = True) AndAlso (numericUpDownControl.IsMaximum = False) AndAlso (numericUpDownControl.Value + numericUpDownControl.Increment <= numericUpDownControl.Maximum))

            Catch ex As Exception
                e.CanExecute = False
            End Try
        End If
    End Sub
    Private Shared Sub cmdUp_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try

                With numericUpDownControl
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)

                    If txtValue IsNot Nothing Then
                        'force LostKeyboardFocus
                        txtValue.Focus()
                        ' Pushes text that was typed but not yet committed into Value before
                        ' stepping. Without it the step would start from the old Value and the
                        ' typed text would be lost.
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    ' Shows the focused look after a button click, since the TextBox has just
                    ' taken focus.
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' The setter runs onValueChanged, which updates the flags and raises
                    ' ValueChanged. Typed text committed above can already sit on Maximum, so
                    ' the step is checked again.
                    If .Value + .Increment <= .Maximum Then .Value += .Increment
                End With
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Shared Sub cmdDown_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try
                ' A step that would go below Minimum disables Down instead of clamping. With Value
                ' 0.5, Increment 1 and Minimum 0, the result -0.5 is under 0, so Down is off.
                e.CanExecute = ((numericUpDownControl.IsEnabled = True) AndAlso (numericUpDownControl.IsMinimum = False) AndAlso (numericUpDownControl.Value - numericUpDownControl.Increment >= numericUpDownControl.Minimum))

            Catch ex As Exception
                e.CanExecute = False
            End Try
        End If
    End Sub
    Private Shared Sub cmdDown_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try

                With numericUpDownControl
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        'force LostKeyboardFocus
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' The setter runs onValueChanged, which updates the flags and raises
                    ' ValueChanged.
                    If .Value - .Increment >= .Minimum Then .Value -= .Increment
                End With

            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

#Region "Control events"

    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        Try
            Dim currentTextBox As TextBox = DirectCast(sender, TextBox)
            currentTextBox.GetBindingExpression(TextBox.TextProperty).ValidateWithoutUpdate()
            ' ValidateWithoutUpdate runs the rules against the typed text without writing it to
            ' Value. The control's HasError then mirrors the TextBox while the user types.
            SetValue(HasErrorPropertyKey, CBool(currentTextBox.GetValue(Validation.HasErrorProperty)))

        Catch ex As Exception
        End Try
    End Sub

    Private Sub DoubleUpDown_GotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            Try

                With numericUpDownControl
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        ' GotKeyboardFocus bubbles, so this also runs when the TextBox itself
                        ' takes focus. Focus moves to the text so typed keys reach it.
                        txtValue.Focus()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)
                End With

            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub DoubleUpDown_LostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            CheckVisualStates(numericUpDownControl, numericUpDownControl.Value)
        End If
    End Sub

    'MouseEnter & MouseLeave VisualStates
    Private Sub DoubleUpDown_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseEnter
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            With numericUpDownControl
                ' MouseOver is skipped while keyboard focus is inside, so the focused look stays.
                If .IsEnabled And Not .IsKeyboardFocusWithin Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub
    Private Sub DoubleUpDown_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseLeave
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            With numericUpDownControl
                If .IsEnabled Then
                    ' Returns the common group to Normal once the pointer leaves.
                    CheckVisualStates(numericUpDownControl, .Value)
                End If
            End With
        End If
    End Sub

    Private Sub DoubleUpDown_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim numericUpDownControl As DoubleUpDown = TryCast(sender, DoubleUpDown)
        If numericUpDownControl IsNot Nothing Then
            CheckVisualStates(numericUpDownControl, numericUpDownControl.Value)
        End If
    End Sub

    Private Sub DoubleUpDown_PreviewKeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        If IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    ' The target is this control, so the shared command handlers get it as sender.
                    ' On KeyUp a held arrow key steps once per release.
                    cmdUp.Execute(Nothing, Me)
                    ' Marking the key handled stops it from reaching the inner TextBox or bubbling
                    ' further.
                    e.Handled = True
                Case Key.Down
                    cmdDown.Execute(Nothing, Me)
                    e.Handled = True
            End Select
        End If
    End Sub

#End Region

#Region "Private methods"

    ''' <summary>
    ''' Runs each time a template is applied. It wires the rules, the binding, the handlers, the
    ''' limit flags and the buttons to the new parts.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        Dim txtValue As TextBox = TryCast(GetTemplateChild("PART_Value"), TextBox)
        If txtValue IsNot Nothing Then
            Try
                ' Validation Rules
                With DoubleValidationRule
                    .ErrorMessage = ErrorMessageOnIncorrectValueType
                    ' The rule also runs when Value is pushed into the text, not only on user
                    ' input, so an out-of-range Value set in code is flagged too.
                    .ValidatesOnTargetUpdated = True
                End With
                With rangeValidationRule
                    .ErrorMessage = ErrorMessageOnValueOutOfRange
                    .MinimumValue = Minimum
                    .MaximumValue = Maximum
                    .ValidatesOnTargetUpdated = True
                End With
                ' An ErrorTemplate set before the template existed is applied here.
                If ErrorTemplate IsNot Nothing Then
                    txtValue.SetValue(Validation.ErrorTemplateProperty, ErrorTemplate)
                End If
                ' Builds the binding only after both rules are configured, so the new binding
                ' carries the current messages and limits.
                RefreshBinding(txtValue)

                ' Removing before adding keeps a reapplied template from attaching the handler
                ' twice. Removing a handler that was never added does nothing.
                RemoveHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged

            Catch ex As Exception
            End Try
        End If


        ' onValueChanged only fires on a change, so the flags for the starting Value are set here.
        ' Only the first matching case runs.
        Select Case Value
            Case Minimum
                SetValue(IsMinimumPropertyKey, True)
            Case Maximum
                SetValue(IsMaximumPropertyKey, True)
        End Select

        Dim cmdUpButton As RepeatButton = TryCast(GetTemplateChild("PART_IncrementUp"), RepeatButton)
        If cmdUpButton IsNot Nothing Then
            ' A RepeatButton clicks repeatedly while held, and a command button disables itself
            ' whenever CanExecute is False.
            cmdUpButton.Command = cmdUp
        End If

        Dim cmdDownButton As RepeatButton = TryCast(GetTemplateChild("PART_IncrementDown"), RepeatButton)
        If cmdDownButton IsNot Nothing Then
            cmdDownButton.Command = cmdDown
        End If

        ' Sets the first visual state once the template parts exist.
        CheckVisualStates(Me, Value)
    End Sub

    ''' <summary>
    ''' Refresh the binding to force a evaluation of the current value. 
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox)
        ' Uses the control's current ValueFormat.
        RefreshBinding(txtValue, ValueFormat)
    End Sub

    ''' <summary>
    ''' Refresh the binding to force a evaluation of the current value. 
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox, ByVal valueFormat As String)
        Dim xmlLanguage As XmlLanguage = Me.Language

        If txtValue IsNot Nothing Then
            Try

                Dim b As New Binding()
                With b
                    ' The TextBox sits inside this control's template, so the nearest DoubleUpDown
                    ' ancestor is this control.
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(DoubleUpDown), 1)
                    .Path = New PropertyPath("Value")
                    .Mode = BindingMode.TwoWay
                    ' Commits typed text on the same trigger as the host's own binding on Value,
                    ' if there is one. Otherwise the TextBox default applies.
                    Dim valueBinding As Binding = BindingOperations.GetBinding(Me, ValueProperty)
                    If valueBinding IsNot Nothing Then .UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
                    .NotifyOnValidationError = True

                    ' If a Language is set on the control or above it, its specific culture parses
                    ' and formats the text. For example, "de-DE" reads "1,5" as 1.5. If no
                    ' Language is set (WPF's default is en-US), the current culture is used.
                    If xmlLanguage.ToString().Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        .ConverterCulture = xmlLanguage.GetSpecificCulture()
                    Else
                        .ConverterCulture = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
                    End If

                    ' For example, "N2" shows 1.5 as "1.50" in the chosen culture. Nothing means
                    ' no format.
                    .StringFormat = valueFormat

                    ' The Binding is new, so both rules are always added. The same two rule
                    ' instances are reused on every rebuild, so message and limit changes made on
                    ' them carry over.
                    If Not .ValidationRules.Contains(DoubleValidationRule) Then
                        .ValidationRules.Add(DoubleValidationRule)
                    End If
                    If Not .ValidationRules.Contains(rangeValidationRule) Then
                        .ValidationRules.Add(rangeValidationRule)
                    End If
                End With
                BindingOperations.ClearBinding(txtValue, TextBox.TextProperty) ' We need to clear current binding to avoid binding errors
                txtValue.SetBinding(TextBox.TextProperty, b)

            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Check IsEnabled & IsKeyboardFocused
    ''' </summary>
    Private Shared Sub CheckVisualStates(ByVal numUpDown As DoubleUpDown, ByVal currentValue As Double)
        With numUpDown
            ' Disabled overrides every other state, so nothing else is set.
            If Not .IsEnabled Then
                .GotoVisualState(VisualStatesEnum.DisabledState)
                Exit Sub
            End If

            ' Normal and the focus states are in separate groups, so both apply. Going to Normal
            ' clears MouseOver.
            .GotoVisualState(VisualStatesEnum.NormalState)

            If .IsKeyboardFocusWithin OrElse .IsKeyboardFocused Then
                .GotoVisualState(VisualStatesEnum.FocusedState)
            Else
                .GotoVisualState(VisualStatesEnum.UnfocusedState)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The states of the control.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState
        MouseOverState
        DisabledState
        FocusedState
        UnfocusedState
    End Enum

    ''' <summary>
    ''' Transition control to a new state.
    ''' </summary>
    ''' <param name="visState">The new state to change to.</param>
    Private Sub GotoVisualState(ByVal visState As VisualStatesEnum)
        ' The names must match the TemplateVisualState attributes. GoToState does nothing if the
        ' template lacks a state.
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

#End Region

End Class
