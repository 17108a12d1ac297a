' A WPF spin box for 64-bit integers. A templated TextBox shows Value through a two-way binding
' that carries two validation rules. Two repeat buttons and the Up/Down keys drive shared routed
' commands that step Value by Increment within Minimum and Maximum. Property-changed callbacks
' keep the rules' bounds and messages, the IsMinimum/IsMaximum flags and the visual states in
' step, and raise bubbling routed events carrying the old and new values. Each template-part
' lookup is checked for Nothing. The binding, the rule messages and the button commands are only
' set up once OnApplyTemplate runs.
Imports System
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup

''' <summary>
''' The visual states listed here are the names GotoVisualState passes to VisualStateManager. The
''' parts are fetched by name and cast with TryCast, so a template may leave any of them out.
''' </summary>
<System.Windows.TemplateVisualState(GroupName:="CommonStates", Name:="Normal")> _
<System.Windows.TemplateVisualState(GroupName:="CommonStates", Name:="MouseOver")> _
<System.Windows.TemplateVisualState(GroupName:="CommonStates", Name:="Disabled")> _
<System.Windows.TemplateVisualState(GroupName:="FocusStates", Name:="Focused")> _
<System.Windows.TemplateVisualState(GroupName:="FocusStates", Name:="Unfocused")> _
<TemplatePart(Name:="PART_Value", Type:=GetType(TextBox)), _
 TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton)), _
 TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton)), _
 System.ComponentModel.DefaultProperty("Value")> _
Public Class LongUpDown
    Inherits UpDownBase

    ''' <summary>
    ''' One instance of each rule per control, so every binding rebuild reuses the same objects. The
    ''' rules' messages and range bounds are updated in place by the callbacks below. The first rule
    ''' checks that the text parses as a Long; the second checks that it lies between MinimumValue
    ''' and MaximumValue.
    ''' </summary>
    Private longValidationRule As NumericValidationRule = New NumericValidationRule() With {.NumericType = NumericValidationRule.NumericTypes.LongType}
    Private rangeValidationRule As NumericRangeValidationRule = New NumericRangeValidationRule With {.NumericType = NumericRangeValidationRule.NumericTypes.LongType}
    ''' <summary>
    ''' Internal names for the five template states; GotoVisualState maps each one to its string
    ''' state name.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState
        MouseOverState
        DisabledState
        FocusedState
        UnfocusedState
    End Enum

#Region "Dependency Properties"

    ''' <summary>
    ''' Defaults cover the full Long range. No coercion callback is registered, so setting Minimum
    ''' above Maximum or Value outside them is not corrected by the property itself; the range is
    ''' enforced only by the text validation rule and the command checks.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = DependencyProperty.Register("Minimum", _
        GetType(Long), GetType(LongUpDown), _
        New PropertyMetadata(Long.MinValue, New PropertyChangedCallback(AddressOf onMinimumChanged)))

    Public Shared ReadOnly MaximumProperty As DependencyProperty = DependencyProperty.Register("Maximum", _
        GetType(Long), GetType(LongUpDown), _
        New PropertyMetadata(Long.MaxValue, New PropertyChangedCallback(AddressOf onMaximumChanged)))

    ''' <summary>
    ''' Value starts at 0. With the default bounds it equals neither, so both IsMinimum and
    ''' IsMaximum begin False.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = DependencyProperty.Register("Value", _
        GetType(Long), GetType(LongUpDown), _
        New PropertyMetadata(CType(0, Long), New PropertyChangedCallback(AddressOf onValueChanged)))

    ''' <summary>
    ''' Increment defaults to 1, and its change callback does no work, so a new step size only takes
    ''' effect at the next command.
    ''' </summary>
    Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", _
        GetType(Long), GetType(LongUpDown), _
        New PropertyMetadata(CType(1, Long), New PropertyChangedCallback(AddressOf onIncrementChanged)))

    ''' <summary>
    ''' All three routed events bubble and are raised from the property-changed callbacks, carrying
    ''' the old and new values as Long.
    ''' </summary>
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Long)), GetType(LongUpDown))

    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Long)), GetType(LongUpDown))

    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Long)), GetType(LongUpDown))

#End Region

#Region "CLR Property Wrappers"

    ''' <summary>
    ''' The wrappers only forward to GetValue/SetValue, so bindings and styles that set the
    ''' dependency property directly bypass them; logic belongs in the callbacks, not here.
    ''' </summary>
    Public Property Minimum() As Long
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum() As Long
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property Value() As Long
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(ValueProperty, value)
        End Set
    End Property

    Public Property Increment() As Long
        Get
            Return GetValue(IncrementProperty)
        End Get
        Set(ByVal value As Long)
            SetValue(IncrementProperty, value)
        End Set
    End Property
#End Region

#Region "Events"
    ''' <summary>
    ''' Handlers are stored on the routed event, so code and XAML subscribers share one list. The
    ''' event is raised through UIElement.RaiseEvent in onValueChanged, not through this block.
    ''' </summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Long)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Long))
            ' Do nothing
        End RaiseEvent
    End Event

    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Long)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.AddHandler(MinimumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.RemoveHandler(MinimumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Long))
            ' Do nothing
        End RaiseEvent
    End Event

    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Long)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.AddHandler(MaximumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Long))
            Me.RemoveHandler(MaximumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As System.Object, ByVal e As System.Windows.RoutedPropertyChangedEventArgs(Of Long))
            ' Do nothing
        End RaiseEvent
    End Event
#End Region

#Region "Commands"

    ''' <summary>
    ''' Shared across all instances; the class command bindings registered in the shared constructor
    ''' make each LongUpDown the handler when it is the command target.
    ''' </summary>
    Public Shared ReadOnly Property cmdUp() As RoutedCommand
        Get
            Return _cmdUp
        End Get
    End Property
    Private Shared _cmdUp As RoutedCommand

    Public Shared ReadOnly Property cmdDown() As RoutedCommand
        Get
            Return _cmdDown
        End Get
    End Property
    Private Shared _cmdDown As RoutedCommand

    ''' <summary>
    ''' Gives the class its default style from Themes/Generic.xaml, binds the shared commands to
    ''' their handlers, and hooks the base class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        ' Points the default style key at this type, so the theme style keyed by LongUpDown
        ' supplies the template.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(LongUpDown), New FrameworkPropertyMetadata(GetType(LongUpDown)))

        ' The commands name UpDownBase as owner, but the bindings below attach them only to
        ' LongUpDown.
        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        ' Class-level bindings run for every instance without per-instance CommandBindings.
        ' CanExecute drives the enabled state of the buttons wired in OnApplyTemplate.
        CommandManager.RegisterClassCommandBinding(GetType(LongUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(LongUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ' Overriding metadata for these inherited properties adds per-type callbacks that run only
        ' for LongUpDown instances. Default values never raise callbacks, so OnApplyTemplate
        ' copies the current messages and error template itself.
        ValueFormatProperty.OverrideMetadata(GetType(LongUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(LongUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(LongUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(LongUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

#End Region

#Region "Property Changed Callbacks"

    ''' <summary>
    ''' Keeps the type-check rule's message equal to the property. A value that is not a String
    ''' makes the cast throw, and the Catch leaves the old message in place.
    ''' </summary>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)

        If numUpDown IsNot Nothing Then
            Try
                numUpDown.longValidationRule.ErrorMessage = CType(e.NewValue, String)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the range rule's message; the new text appears at the next validation of
    ''' the TextBox.
    ''' </summary>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                numUpDown.rangeValidationRule.ErrorMessage = CType(e.NewValue, String)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Applies the new template to the TextBox only when the template is already applied; otherwise
    ''' GetTemplateChild returns Nothing and OnApplyTemplate picks the value up later.
    ''' </summary>
    Private Shared Sub onErrorTemplateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Dim textbox As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If textbox IsNot Nothing Then
                Try
                    textbox.SetValue(Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates IsMinimum against the current Value. For example, with Value 5, setting Minimum to 5
    ''' sets IsMinimum True, which turns cmdDown off. IsMaximum is not touched here.
    ''' </summary>
    Private Shared Sub onMinimumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                Dim currentValue As Long = CType(e.NewValue, Long)

                If currentValue = .Value Then
                    .SetValue(IsMinimumPropertyKey, True)
                Else
                    .SetValue(IsMinimumPropertyKey, False)
                End If

                ' The range rule's lower bound follows Minimum, so text below the new bound fails
                ' validation at the next check.
                .rangeValidationRule.MinimumValue = currentValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Long) _
                    (CType(e.OldValue, Long), currentValue, LongUpDown.MinimumChangedEvent))
            End With
        End If

    End Sub

    ''' <summary>
    ''' Mirror of onMinimumChanged for the upper bound, IsMaximum and the range rule's MaximumValue.
    ''' </summary>
    Private Shared Sub onMaximumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)

        If numUpDown IsNot Nothing Then
            With numUpDown
                Dim currentValue As Long = CType(e.NewValue, Long)

                If currentValue = .Value Then
                    .SetValue(IsMaximumPropertyKey, True)
                Else
                    .SetValue(IsMaximumPropertyKey, False)
                End If

                .rangeValidationRule.MaximumValue = currentValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Long) _
                    (CType(e.OldValue, Long), currentValue, LongUpDown.MaximumChangedEvent))
            End With
        End If

    End Sub

    ''' <summary>
    ''' Refreshes the visual states, recomputes both edge flags from the new value and raises
    ''' ValueChanged with the old and new values.
    ''' </summary>
    Private Shared Sub onValueChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Dim currentValue As Long = CType(e.NewValue, Long)

            With numUpDown
                CheckVisualStates(numUpDown, currentValue)

                ' When Minimum equals Maximum, a value on that single point is both edges, so both
                ' flags are set. The Select below could only set one of them.
                If currentValue = .Minimum And currentValue = .Maximum Then
                    .SetValue(IsMinimumPropertyKey, True)
                    .SetValue(IsMaximumPropertyKey, True)
                Else
                    ' The first matching Case wins. With Minimum 0, Maximum 10 and Value 0,
                    ' IsMinimum becomes True and IsMaximum False; with Value 4 both become False.
                    Select Case currentValue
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

                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Long) _
                        (CType(e.OldValue, Long), currentValue, LongUpDown.ValueChangedEvent))
            End With
        End If
    End Sub

    Private Shared Sub onIncrementChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' Rebuilds the TextBox binding with the new format string, because a binding's StringFormat
    ''' cannot change once it is in use. Before the template is applied there is no TextBox, and
    ''' OnApplyTemplate uses ValueFormat instead.
    ''' </summary>
    Private Shared Sub onValueFormatChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Dim textBox As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If textBox IsNot Nothing Then
                numUpDown.RefreshBinding(textBox, CType(e.NewValue, String))
            End If
        End If
    End Sub
#End Region

#Region "Property Validation Methods"

    ''' <summary>
    ''' Returns True when the object converts to Long and False when the conversion throws.
    ''' </summary>
    Private Shared Function ValidateValue(ByVal value As Object) As Boolean
        Try
            Dim val As Long = CType(value, Long)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only values that convert to Long and are greater than zero, so 0 and -3 both return
    ''' False.
    ''' </summary>
    Private Shared Function ValidateIncrementValue(ByVal value As Object) As Boolean
        Try
            Dim val As Long = CType(value, Long)
            If val <= 0 Then
                Return False
            Else
                Return True
            End If
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Command CanExecute/Executed handlers"
    ''' <summary>
    ''' Enables Up only when a full step still fits. With Value 8, Increment 5 and Maximum 10, the
    ''' sum 13 exceeds 10, so Up is off even though Value is below Maximum.
    ''' </summary>
    Private Shared Sub cmdUp_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                ' VB checks Long arithmetic for overflow. Near Long.MaxValue the sum throws, and
                ' the Catch reports CanExecute False.
                e.CanExecute = numUpDown.IsEnabled AndAlso Not numUpDown.IsMaximum AndAlso (numUpDown.Value + numUpDown.Increment <= numUpDown.Maximum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves focus into the TextBox, commits any typed text to Value, shows the Focused state, then
    ''' steps Value up by Increment if the result stays within Maximum.
    ''' </summary>
    Private Shared Sub cmdUp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown

                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        ' Pushes the text into Value through the validation rules, so a typed but
                        ' uncommitted number becomes the base of the step. Text that fails
                        ' validation leaves Value unchanged, and the step starts from the old
                        ' Value.
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)

                    ' The step comes last so that a failure above leaves Value unchanged. A
                    ' missing binding expression throws before this line and the Catch
                    ' swallows it. Typed text committed above can already sit on Maximum, so
                    ' the step is checked again. An overflowing sum also throws here and
                    ' leaves Value as it was.
                    If .Value + .Increment <= .Maximum Then .Value += .Increment
                End With
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub cmdDown_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                ' Down counterpart of cmdUp_CanExecute. With Value 3, Increment 5 and Minimum 0,
                ' the difference -2 is below 0, so Down is off.
                e.CanExecute = numUpDown.IsEnabled AndAlso Not numUpDown.IsMinimum AndAlso (numUpDown.Value - numUpDown.Increment >= numUpDown.Minimum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as cmdUp_Executed, stepping down and bounded by Minimum.
    ''' </summary>
    Private Shared Sub cmdDown_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)

                    ' Rechecked after the commit above. Overflow below Long.MinValue throws into
                    ' the Catch and leaves Value unchanged.
                    If .Value - .Increment >= .Minimum Then .Value -= .Increment
                End With
            Catch
            End Try
        End If
    End Sub
#End Region

#Region "Control EventHandlers"

    'This code gets around the control not entering an error state while the user
    'is still in the middle of typing an invlaid value.
    'Instead we change the Has Error property of the control as soon as the user
    'types an invalid entry
    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs)
        ' Any failure, such as a TextBox with no binding on Text, is swallowed, and HasError keeps
        ' its last value.
        Try
            Dim currentTBox As TextBox = CType(sender, TextBox)
            ' Runs the binding's validation rules against the current text without writing to
            ' Value, so HasError follows each keystroke while Value changes only when the binding
            ' updates its source.
            currentTBox.GetBindingExpression(TextBox.TextProperty).ValidateWithoutUpdate()
            Me.SetValue(HasErrorPropertyKey, CType(currentTBox.GetValue(Validation.HasErrorProperty), Boolean))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Sends focus on to the inner TextBox and shows the Focused state.
    ''' </summary>
    Private Sub LongUpDown_GotKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    'Need to set isFocused on the internal textbox so
                    'that user doesnt need to click twice i.e. once to focus
                    'the control, when the control is already focused in terms
                    'of keyboard focus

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

    ''' <summary>
    ''' Recomputes Disabled/Normal and Focused/Unfocused once focus leaves the control.
    ''' </summary>
    Private Sub LongUpDown_LostKeyboardFocus(ByVal sender As Object, ByVal e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub

    ''' <summary>
    ''' MouseOver is shown only when the control is enabled and focus is not inside it, so hovering
    ''' does not replace the Focused look.
    ''' </summary>
    Private Sub LongUpDown_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseEnter
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                If .IsEnabled And Not .IsKeyboardFocusWithin Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Leaving restores the state from CheckVisualStates; a disabled control was never moved to
    ''' MouseOver, so it is skipped.
    ''' </summary>
    Private Sub LongUpDown_MouseLeave(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles Me.MouseLeave
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                If .IsEnabled Then
                    CheckVisualStates(numUpDown, .Value)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Switches between Disabled and the enabled states whenever IsEnabled flips.
    ''' </summary>
    Private Sub LongUpDown_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim numUpDown As LongUpDown = TryCast(sender, LongUpDown)
        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub

    ''' <summary>
    ''' Handled on key release in the preview phase, with this control as the command target.
    ''' Marking the key handled keeps it from reaching the TextBox and other handlers.
    ''' </summary>
    Private Sub LongUpDown_PreviewKeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
        If Not IsEnabled Then Exit Sub

        Select Case e.Key
            Case Key.Up
                LongUpDown.cmdUp.Execute(Nothing, Me)
                e.Handled = True
            Case Key.Down
                LongUpDown.cmdDown.Execute(Nothing, Me)
                e.Handled = True
        End Select
    End Sub
#End Region

#Region "Control Methods"

    ''' <summary>
    ''' Wires the template parts: configures both rules, applies a pending error template, builds
    ''' the TextBox binding, subscribes to text changes, sets the edge flags, assigns the button
    ''' commands and sets the initial visual state.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        Dim txtValue As TextBox = TryCast(Me.GetTemplateChild("PART_Value"), TextBox)
        If txtValue IsNot Nothing Then
            Try
                ' Copies the current messages, because the message callbacks fire only on changes
                ' and would miss values set before this point.
                With longValidationRule
                    .ErrorMessage = Me.ErrorMessageOnIncorrectValueType
                    ' ValidatesOnTargetUpdated also runs the rules when Value flows into the text,
                    ' so a Value set in code outside the range shows an error straight away.
                    .ValidatesOnTargetUpdated = True
                End With

                With rangeValidationRule
                    .ErrorMessage = Me.ErrorMessageOnValueOutOfRange
                    ' Bounds are copied here for the same reason as the messages; later changes
                    ' reach the rule through onMinimumChanged and onMaximumChanged.
                    .MinimumValue = Me.Minimum
                    .MaximumValue = Me.Maximum
                    .ValidatesOnTargetUpdated = True
                End With

                ' An ErrorTemplate set before the template existed is applied here.
                If Me.ErrorTemplate IsNot Nothing Then txtValue.SetValue(Validation.ErrorTemplateProperty, Me.ErrorTemplate)

                RefreshBinding(txtValue)

                'Hook an event handler onto the textbox to track if input is invalid
                RemoveHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
                ' Removing first keeps a single subscription when the template is applied again
                ' with the same TextBox.
                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
            Catch
            End Try
        End If


        ' Sets the flag when Value starts on a bound. With the defaults (Value 0, full Long range)
        ' neither case matches.
        Select Case Me.Value
            Case Me.Minimum
                Me.SetValue(LongUpDown.IsMinimumPropertyKey, True)
            Case Me.Maximum
                Me.SetValue(LongUpDown.IsMaximumPropertyKey, True)
        End Select

        ' The buttons take the shared commands, so their enabled state follows cmdUp_CanExecute
        ' and cmdDown_CanExecute.
        Dim PART_IncrementUp As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementUp"), RepeatButton)
        If PART_IncrementUp IsNot Nothing Then
            PART_IncrementUp.Command = LongUpDown.cmdUp
        End If

        Dim PART_IncrementDown As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementDown"), RepeatButton)
        If PART_IncrementDown IsNot Nothing Then
            PART_IncrementDown.Command = LongUpDown.cmdDown
        End If

        CheckVisualStates(Me, Me.Value)
    End Sub

    ''' <summary>
    ''' Rebuilds the binding with the control's current ValueFormat.
    ''' </summary>
    Private Overloads Sub RefreshBinding(ByRef txtValue As TextBox)
        RefreshBinding(txtValue, Me.ValueFormat)
    End Sub

    ''' <summary>
    ''' Builds a new two-way binding from the TextBox's Text to Value, with culture, format and both
    ''' validation rules, and swaps it onto the TextBox. Failures are swallowed and the old binding
    ''' stays.
    ''' </summary>
    Private Overloads Sub RefreshBinding(ByRef txtValue As TextBox, ByVal valueFormat As String)
        ' Retrieve the Language by walking up the visual tree.
        Dim lang As XmlLanguage = Me.Language
        If txtValue IsNot Nothing Then
            Try
                'This structure is required to update the Binding Source (if the user changes it) when the DP is updated
                Dim newBinding As New Binding
                With newBinding
                    ' FindAncestor at level 1 from the TextBox reaches this control, because the
                    ' TextBox sits inside its template.
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(LongUpDown), 1)
                    .Path = New PropertyPath("Value")
                    ' TwoWay lets edits in the text reach Value and lets changes to Value appear
                    ' in the text.
                    .Mode = BindingMode.TwoWay
                    ' Copies the trigger from a binding on this control's Value. Without one,
                    ' the TextBox default applies.
                    Dim valueBinding As Binding = BindingOperations.GetBinding(Me, LongUpDown.ValueProperty)
                    If valueBinding IsNot Nothing Then .UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
                    ' Raises Validation.Error on the TextBox when a rule fails, so listeners can
                    ' react to bad input.
                    .NotifyOnValidationError = True
                    ' An empty language tag, or none set on the control or above it, falls back
                    ' to the thread's current culture for parsing and formatting.
                    If lang.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        ' GetSpecificCulture turns a neutral tag into a specific culture, so
                        ' formatting and parsing get full number rules.
                        .ConverterCulture = lang.GetSpecificCulture
                    Else
                        .ConverterCulture = New CultureInfo(CultureInfo.CurrentCulture.Name)
                    End If
                    ' The format applies when Value is shown; for example "N0" shows 1234 as
                    ' "1,234" under a culture with comma grouping.
                    .StringFormat = valueFormat

                    ' Adds the shared rule instances, so later changes to their messages and
                    ' bounds take effect without another rebuild.
                    If Not .ValidationRules.Contains(Me.longValidationRule) Then
                        .ValidationRules.Add(Me.longValidationRule)
                    End If

                    If Not .ValidationRules.Contains(Me.rangeValidationRule) Then
                        .ValidationRules.Add(Me.rangeValidationRule)
                    End If
                End With

                'Reset the binding on the textbox so that the format change takes effect immediately
                'Clear binding first and then set to new binding
                BindingOperations.ClearBinding(txtValue, TextBox.TextProperty)
                ' Setting the binding takes the text again from Value, now with the new format and
                ' culture.
                txtValue.SetBinding(TextBox.TextProperty, newBinding)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Picks Disabled when the control is disabled. Otherwise it goes to Normal in the common
    ''' group, then Focused or Unfocused in the focus group from where keyboard focus lies.
    ''' </summary>
    Private Shared Sub CheckVisualStates(ByVal numUpDown As LongUpDown, ByVal currentValue As Long)
        With numUpDown
            If Not .IsEnabled Then
                .GotoVisualState(VisualStatesEnum.DisabledState)
            Else
                .GotoVisualState(VisualStatesEnum.NormalState)
                If .IsKeyboardFocusWithin OrElse .IsKeyboardFocused Then
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                Else
                    .GotoVisualState(VisualStatesEnum.UnfocusedState)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Maps each enum member to its declared state name and animates the change. A template without
    ''' that state leaves the control as it was.
    ''' </summary>
    Private Sub GotoVisualState(ByVal visState As VisualStatesEnum)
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
