' Provides a WPF spin box for 16-bit integers. A templated text box shows Value through a two-way
' binding, and two repeat buttons plus the Up and Down arrow keys step Value by Increment within
' Minimum and Maximum. The shared constructor registers the dependency properties, the bubbling
' change events and two class-wide commands. Property-changed callbacks then keep the base class's
' IsMinimum and IsMaximum flags, the range validation rule and the routed events in step with each
' new number. OnApplyTemplate wires the text box: it copies the current messages and bounds into
' the two validation rules, builds the text binding through RefreshBinding and gives the
' template's buttons their commands. Focus, mouse and enabled changes all end in CheckVisualStates
' and GotoVisualState, which pick states from the CommonStates and FocusStates groups.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup

<TemplateVisualState(GroupName:="CommonStates", Name:="Normal")>
<TemplateVisualState(GroupName:="CommonStates", Name:="MouseOver")>
<TemplateVisualState(GroupName:="CommonStates", Name:="Disabled")>
<TemplateVisualState(GroupName:="FocusStates", Name:="Focused")>
<TemplateVisualState(GroupName:="FocusStates", Name:="Unfocused")>
<TemplatePart(Name:="PART_Value", Type:=GetType(TextBox))>
<TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton))>
<TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton))>
<DefaultProperty("Value")>
Public Class ShortUpDown
    Inherits UpDownBase

#Region " Declarations "

    ''' <summary>
    ''' Each control owns one instance of this rule. Every binding that RefreshBinding builds reuses
    ''' it, so a new error message set on it reaches the live binding without rebuilding the
    ''' binding.
    ''' </summary>
    Private shortValidationRule As New NumericValidationRule With {.NumericType = NumericValidationRule.NumericTypes.ShortType}

    ''' <summary>
    ''' Checks typed text against the bounds. Its MinimumValue and MaximumValue are kept current by
    ''' onMinimumChanged, onMaximumChanged and OnApplyTemplate.
    ''' </summary>
    Private rangeValidationRule As New NumericRangeValidationRule With {.NumericType = NumericRangeValidationRule.NumericTypes.ShortType}

    ''' <summary>
    ''' Assigned once in the shared constructor, which must run before any instance reads or writes
    ''' these properties.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty
    Public Shared ReadOnly MaximumProperty As DependencyProperty
    Public Shared ReadOnly ValueProperty As DependencyProperty
    Public Shared ReadOnly IncrementProperty As DependencyProperty

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent
    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent
    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent

    ''' <summary>
    ''' A single pair of commands serves every instance. The class command bindings route each
    ''' execution to the control it targets, and that control arrives as the handler's sender.
    ''' </summary>
    Private Shared _cmdUp As RoutedCommand
    Private Shared _cmdDown As RoutedCommand

#End Region

    ''' <summary>
    ''' Registers the properties and routed events, gives the class its default style from
    ''' Themes/Generic.xaml, binds the shared commands to their handlers, and hooks the base
    ''' class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        ' Minimum and Maximum default to the full Short range, -32768 to 32767, so with default
        ' settings only overflow limits stepping.
        MinimumProperty = DependencyProperty.Register("Minimum", GetType(Short), GetType(ShortUpDown), New PropertyMetadata(Short.MinValue, New PropertyChangedCallback(AddressOf onMinimumChanged)), AddressOf ValidateValue)
        MaximumProperty = DependencyProperty.Register("Maximum", GetType(Short), GetType(ShortUpDown), New PropertyMetadata(Short.MaxValue, New PropertyChangedCallback(AddressOf onMaximumChanged)), AddressOf ValidateValue)
        ValueProperty = DependencyProperty.Register("Value", GetType(Short), GetType(ShortUpDown), New PropertyMetadata(CShort(0), New PropertyChangedCallback(AddressOf onValueChanged)), AddressOf ValidateValue)
        ' Increment defaults to 1, and ValidateIncrementValue rejects anything below 1. Setting 0,
        ' for example, makes SetValue throw an ArgumentException.
        IncrementProperty = DependencyProperty.Register("Increment", GetType(Short), GetType(ShortUpDown), New PropertyMetadata(CShort(1), New PropertyChangedCallback(AddressOf onIncrementChanged)), AddressOf ValidateIncrementValue)

        ' These events bubble, so a parent element can handle changes from every spin box inside
        ' it.
        ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Short)), GetType(ShortUpDown))
        MinimumChangedEvent = EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Short)), GetType(ShortUpDown))
        MaximumChangedEvent = EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Short)), GetType(ShortUpDown))

        DefaultStyleKeyProperty.OverrideMetadata(GetType(ShortUpDown), New FrameworkPropertyMetadata(GetType(ShortUpDown)))

        ' The commands are owned by UpDownBase but bound only for ShortUpDown, so they do nothing
        ' on other controls.
        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        CommandManager.RegisterClassCommandBinding(GetType(ShortUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(ShortUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ' Overriding metadata attaches this type's callbacks to the base class's properties, so a
        ' change to one of them on a ShortUpDown reaches the handlers below.
        ValueFormatProperty.OverrideMetadata(GetType(ShortUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(ShortUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(ShortUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(ShortUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

    Public Sub New()
        MyBase.New()

    End Sub

#Region " Public Properties "

    ''' <summary>
    ''' Lower bound for stepping and for typed text through the range rule. A Value assigned in code
    ''' is compared with it only to set the IsMinimum flag.
    ''' </summary>
    Public Property Minimum() As Short
        Get
            Return CShort(GetValue(MinimumProperty))
        End Get
        Set(ByVal value As Short)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>Gets or sets the largest value that is permitted for the Value property.</summary>
    Public Property Maximum() As Short
        Get
            Return CShort(GetValue(MaximumProperty))
        End Get
        Set(ByVal value As Short)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    ''' <summary>Gets or sets the currently selected value.</summary>
    ''' <returns>Short</returns>
    Public Property Value() As Short
        Get
            Return CType(GetValue(ValueProperty), Short)
        End Get
        Set(ByVal value As Short)
            SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>Gets or sets the increment value for the Value property.</summary>
    ''' <returns>Short</returns>
    Public Property Increment() As Short
        Get
            Return CShort(GetValue(IncrementProperty))
        End Get
        Set(ByVal value As Short)
            SetValue(IncrementProperty, value)
        End Set
    End Property

#End Region

#Region " Public Events "

    ''' <summary>Event that is triggered if the Value property changes.</summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Short)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            ' Handlers are stored with the routed-event system. The property callbacks raise the
            ' event through UIElement.RaiseEvent rather than through this event's RaiseEvent
            ' block.
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Short))
        End RaiseEvent
    End Event

    ''' <summary>Event that is triggered if the Minimum property changes.</summary>
    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Short)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            Me.AddHandler(MinimumChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            Me.RemoveHandler(MinimumChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Short))
        End RaiseEvent
    End Event

    ''' <summary>Event that is triggered if the Maximum property changes.</summary>
    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Short)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            Me.AddHandler(MaximumChangedEvent, value)
        End AddHandler

        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Short))
            Me.RemoveHandler(MaximumChangedEvent, value)
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Short))
        End RaiseEvent
    End Event

#End Region

#Region " Commands "

    ''' <summary>Command that increases the Value by the increment.</summary>
    ''' <value>RoutedCommand</value>
    ''' <returns>RoutedCommand</returns>
    Public Shared ReadOnly Property cmdUp As RoutedCommand
        Get
            ' OnApplyTemplate assigns this command to PART_IncrementUp, so cmdUp_CanExecute also
            ' enables or disables that button.
            Return _cmdUp
        End Get
    End Property

    ''' <summary>Command that decreases the Value by the increment.</summary>
    ''' <value>RoutedCommand</value>
    ''' <returns>RoutedCommand</returns>
    Public Shared ReadOnly Property cmdDown As RoutedCommand
        Get
            Return _cmdDown
        End Get
    End Property

#End Region

#Region " Properties Changed Events "

#Region " OnErrorMessageChanged "

    ''' <summary>
    ''' Copies the new message into the type rule that the text binding already holds. A value that
    ''' CStr cannot convert is dropped by the Catch, and the rule keeps its old message.
    ''' </summary>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            Try
                numUpDown.shortValidationRule.ErrorMessage = CStr(e.NewValue)

            Catch

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Works the same way for the out-of-range message, which goes into the range rule.
    ''' </summary>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            Try
                numUpDown.rangeValidationRule.ErrorMessage = CStr(e.NewValue)

            Catch

            End Try
        End If

    End Sub

#End Region

#Region " ValueProperty "

    ''' <summary>
    ''' This only takes effect once the template has supplied PART_Value. Before that,
    ''' OnApplyTemplate applies the template instead.
    ''' </summary>
    Private Shared Sub onErrorTemplateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If Not txtValue Is Nothing Then
                Try
                    txtValue.SetValue(Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))

                Catch

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The current Value is left as it is. Only the IsMinimum flag, the range rule and the
    ''' MinimumChanged event follow the new bound.
    ''' </summary>
    Private Shared Sub onMinimumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                ' Example: with Value 5, setting Minimum to 5 turns IsMinimum on, so
                ' cmdDown_CanExecute reports False at once.
                Dim minimumValue As Short = CShort(e.NewValue)

                If minimumValue = .Value Then
                    .SetValue(IsMinimumPropertyKey, True)

                Else
                    .SetValue(IsMinimumPropertyKey, False)
                End If

                .rangeValidationRule.MinimumValue = minimumValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Short)(CShort(e.OldValue), minimumValue, MinimumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Mirrors onMinimumChanged for the upper bound. It sets IsMaximum, updates the range rule's
    ''' MaximumValue and raises MaximumChanged.
    ''' </summary>
    Private Shared Sub onMaximumChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                Dim maximumValue As Short = CShort(e.NewValue)

                If maximumValue = .Value Then
                    numUpDown.SetValue(IsMaximumPropertyKey, True)

                Else
                    numUpDown.SetValue(IsMaximumPropertyKey, False)
                End If

                .rangeValidationRule.MaximumValue = maximumValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Short)(CShort(e.OldValue), maximumValue, MaximumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Runs for every change to Value, whether it comes from code, the text binding or the
    ''' commands, so the flags always describe the newest number.
    ''' </summary>
    Private Shared Sub onValueChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            Dim newValue As Short = CShort(e.NewValue)

            With numUpDown
                CheckVisualStates(numUpDown, newValue)

                ' When Minimum and Maximum are equal, both flags must be on. Without this branch
                ' the Select Case would match Minimum first and leave IsMaximum off.
                If newValue = .Minimum And newValue = .Maximum Then
                    .SetValue(IsMinimumPropertyKey, True)

                    .SetValue(IsMaximumPropertyKey, True)
                Else
                    ' Example: Minimum 0 and Maximum 10. Value 10 turns IsMaximum on and IsMinimum
                    ' off, and Value 4 turns both off.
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

                ' The event is raised after the flags are set, so handlers already see IsMinimum
                ' and IsMaximum for the new value.
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Short)(CShort(e.OldValue), newValue, ValueChangedEvent))
            End With
        End If
    End Sub

    Private Shared Sub onIncrementChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    ''' <summary>
    ''' StringFormat is part of the binding, so a new format needs a whole new binding. Before the
    ''' template exists there is no text box, and OnApplyTemplate later reads ValueFormat through
    ''' the one-argument overload.
    ''' </summary>
    Private Shared Sub onValueFormatChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then numUpDown.RefreshBinding(txtValue, CStr(e.NewValue))
        End If
    End Sub

#End Region

#End Region

#Region " Validate Callbacks "

    ''' <summary>
    ''' Returns False when CShort throws. For example, a boxed Integer 40000 overflows and is
    ''' rejected instead of being stored.
    ''' </summary>
    Private Shared Function ValidateValue(ByVal value As Object) As Boolean
        Try
            Dim testValue As Short = CShort(value)
            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Accepts only whole numbers of 1 or more. Any conversion failure also counts as invalid.
    ''' </summary>
    Private Shared Function ValidateIncrementValue(ByVal value As Object) As Boolean
        Try
            If CShort(value) <= 0 Then Return False
            Return True

        Catch
            Return False
        End Try
    End Function

#End Region

#Region " Event Callbacks "

#Region " Increment "

    ''' <summary>
    ''' Example: Value 8, Increment 5 and Maximum 10 give 13 &gt; 10, so the command is off even
    ''' though IsMaximum is still False. When the Short sum overflows, for example Value 32760 plus
    ''' 10, the Catch reports False.
    ''' </summary>
    Private Shared Sub cmdUp_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            Try
                e.CanExecute = (numUpDown.IsEnabled AndAlso Not numUpDown.IsMaximum AndAlso Not (numUpDown.Value + numUpDown.Increment > numUpDown.Maximum))

            Catch
                e.CanExecute = False

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The text box is focused and its pending text is pushed into Value first, so the step starts
    ''' from what the user typed. Text that fails validation is not written, and the old Value is
    ''' stepped instead.
    ''' </summary>
    Private Shared Sub cmdUp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    ' Example: Value 5, typed text "9", Increment 2 and Maximum 10. UpdateSource
                    ' makes Value 9, then 9 + 2 = 11 exceeds 10, so Value stays 9.
                    Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' Typed text committed above can already sit on Maximum, so the step is
                    ' checked again. If the sum overflows, the Catch swallows the exception and
                    ' Value keeps its old number.
                    If .Value + .Increment <= .Maximum Then numUpDown.Value += .Increment
                End With
            Catch

            End Try
        End If
    End Sub

#End Region

#Region " Decrement "

    ''' <summary>
    ''' Mirror of cmdUp_CanExecute. For example, Minimum -10, Value -9 and Increment 2 give -11, so
    ''' the command is off. Subtraction that falls below -32768 throws, and the Catch reports False.
    ''' </summary>
    Private Shared Sub cmdDown_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            Try
                e.CanExecute = (numUpDown.IsEnabled AndAlso Not numUpDown.IsMinimum AndAlso Not (numUpDown.Value - numUpDown.Increment < numUpDown.Minimum))

            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    Private Shared Sub cmdDown_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    Dim txtValue As TextBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' The bound is checked again after the commit above. Example: Minimum 0, Value
                    ' 3 and Increment 2 step to 1, then 1 - 2 = -1 is refused.
                    If .Value - .Increment >= .Minimum Then numUpDown.Value -= .Increment
                End With
            Catch
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Runs the binding's validation rules on each keystroke without writing Value, then copies the
    ''' text box's Validation.HasError into this control's HasError. When no binding exists yet, the
    ''' exception is swallowed and HasError is left unchanged.
    ''' </summary>
    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs)
        Try
            Dim txtValue As TextBox = CType(sender, TextBox)
            Dim b As BindingExpression = txtValue.GetBindingExpression(TextBox.TextProperty)
            b.ValidateWithoutUpdate()

            SetValue(HasErrorPropertyKey, CBool(txtValue.GetValue(Validation.HasErrorProperty)))

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region " Keyboard Focus Events "


    ''' <summary>
    ''' Moves keyboard focus into the inner text box, so typing reaches it even when the control
    ''' itself was focused, for example by tabbing.
    ''' </summary>
    Private Sub ShortUpDown_GotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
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

    ''' <summary>
    ''' Recomputes the states so the focus group shows Unfocused once focus has left both the
    ''' control and its text box.
    ''' </summary>
    Private Sub ShortUpDown_LostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub

#End Region

#Region " Mouse Events "

    ''' <summary>
    ''' MouseOver is skipped while keyboard focus is inside, so hovering over a control being edited
    ''' does not move it out of its focused look.
    ''' </summary>
    Private Sub ShortUpDown_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseEnter
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            With numUpDown
                If .IsEnabled And Not .IsKeyboardFocusWithin Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Recomputes the states on leaving, which returns the CommonStates group to Normal, unless the
    ''' control is disabled.
    ''' </summary>
    Private Sub ShortUpDown_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseLeave
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)

        If numUpDown IsNot Nothing Then
            With numUpDown
                If .IsEnabled Then CheckVisualStates(numUpDown, .Value)
            End With
        End If
    End Sub

#End Region

#Region " IsEnabled Changed Event "

    Private Sub ShortUpDown_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim numUpDown As ShortUpDown = TryCast(sender, ShortUpDown)
        If numUpDown IsNot Nothing Then CheckVisualStates(numUpDown, numUpDown.Value)
    End Sub

#End Region

#Region " KeyUp Event "

    ''' <summary>
    ''' Reacting on key release means that holding an arrow key steps once, not repeatedly. Marking
    ''' the event handled keeps the key from reaching the text box.
    ''' </summary>
    Private Sub ShortUpDown_PreviewKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyUp
        If Me.IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    'this calls the command
                    ShortUpDown.cmdUp.Execute(Nothing, Me)

                    e.Handled = True

                Case Key.Down
                    'this calls the command
                    ShortUpDown.cmdDown.Execute(Nothing, Me)

                    e.Handled = True
            End Select
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Each time a template is applied, this repeats the whole wiring against that template's
    ''' parts. A template without PART_Value still gets its buttons and visual states.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        Dim txtValue As TextBox = TryCast(GetTemplateChild("PART_Value"), TextBox)

        If txtValue IsNot Nothing Then
            Try
                With shortValidationRule
                    ' Callbacks fire only on changes, so default messages and the default bounds
                    ' of -32768 and 32767 would never reach the rules without these assignments.
                    .ErrorMessage = ErrorMessageOnIncorrectValueType
                End With

                With rangeValidationRule
                    .ErrorMessage = ErrorMessageOnValueOutOfRange
                    .MinimumValue = Minimum
                    .MaximumValue = Maximum
                    ' The rules also run when Value pushes new text into the box, so a Value set
                    ' in code outside the bounds is shown as an error.
                    .ValidatesOnTargetUpdated = True
                End With

                ' An ErrorTemplate set before the template existed is applied here.
                If ErrorTemplate IsNot Nothing Then txtValue.SetValue(Validation.ErrorTemplateProperty, ErrorTemplate)

                RefreshBinding(txtValue)

                ' Removing before adding keeps a single subscription when the same text box gets
                ' wired again. For a new text box the removal does nothing.
                RemoveHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged

            Catch
            End Try
        End If

        ' Only raises flags and never clears them. If Minimum equals Maximum, the first Case
        ' matches and only IsMinimum is set here.
        Select Case Value
            Case Minimum
                SetValue(IsMinimumPropertyKey, True)
            Case Maximum
                SetValue(IsMaximumPropertyKey, True)
        End Select

        'Now check to see if the increment/decrement properties
        'are set to their min/max values so we can disable controls
        Dim increment As RepeatButton = TryCast(GetTemplateChild("PART_IncrementUp"), RepeatButton)

        If increment IsNot Nothing Then
            ' With the command set, the button's enabled state follows cmdUp_CanExecute, so it
            ' greys out at the upper bound.
            increment.Command = cmdUp
        End If

        Dim decrement As RepeatButton = TryCast(GetTemplateChild("PART_IncrementDown"), RepeatButton)

        If decrement IsNot Nothing Then
            decrement.Command = cmdDown
        End If

        ' Sets the first visual states from the current enabled and focus conditions.
        CheckVisualStates(Me, Value)
    End Sub

#Region " Methods "

    ''' <summary>
    ''' Rebuilds the binding with the control's current ValueFormat.
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox)
        RefreshBinding(txtValue, ValueFormat)
    End Sub

    ''' <summary>
    ''' Creates a new binding on every call and replaces the old one, which is how a new format or
    ''' culture reaches the text box. Failures are ignored, and the previous binding stays if
    ''' ClearBinding was never reached.
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox, ByVal valueFormat As String)
        Dim lan As XmlLanguage = Me.Language

        If txtValue IsNot Nothing Then
            Try
                Dim b As New Binding
                With b
                    ' The text box lives inside this control's template, so the first ShortUpDown
                    ' above it is this control.
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(ShortUpDown), 1)
                    .Path = New PropertyPath("Value")
                    .Mode = BindingMode.TwoWay
                    ' The text box commits with the same trigger as a binding on this
                    ' control's Value. Without one, the TextBox default applies.
                    Dim valueBinding As Binding = BindingOperations.GetBinding(Me, ValueProperty)
                    If valueBinding IsNot Nothing Then .UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
                    ' Lets Validation.Error events from failed rules bubble from the text box.
                    .NotifyOnValidationError = True

                    ' An empty language tag, or none set on the control or above it, falls back to
                    ' the current culture. Otherwise a neutral tag becomes a specific culture,
                    ' for example "de" becomes de-DE, so number parsing and StringFormat follow
                    ' the control's Language.
                    If lan.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        .ConverterCulture = lan.GetSpecificCulture
                    Else
                        .ConverterCulture = New CultureInfo(CultureInfo.CurrentCulture.Name)
                    End If

                    ' Example: the format "0000" shows Value 42 as "0042". A Nothing format shows
                    ' the plain number.
                    .StringFormat = valueFormat

                    ' The same two rule instances are attached every time, so the message and
                    ' bound updates above keep applying to the newest binding.
                    If Not .ValidationRules.Contains(shortValidationRule) Then
                        .ValidationRules.Add(shortValidationRule)
                    End If

                    If Not .ValidationRules.Contains(rangeValidationRule) Then
                        .ValidationRules.Add(rangeValidationRule)
                    End If
                End With

                BindingOperations.ClearBinding(txtValue, TextBox.TextProperty)
                txtValue.SetBinding(TextBox.TextProperty, b)

            Catch
                'ignore
            End Try
        End If
    End Sub

    ''' <summary>
    ''' One member for each visual state declared in the class attributes, used by GotoVisualState.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState
        MouseOverState
        DisabledState
        FocusedState
        UnfocusedState
    End Enum

    ''' <summary>
    ''' Disabled ends the method early, so the focus group keeps its last state while the control is
    ''' disabled. When enabled, CommonStates goes to Normal and FocusStates is chosen separately.
    ''' </summary>
    Private Shared Sub CheckVisualStates(ByVal numUpDown As ShortUpDown, ByVal currentValue As Short)
        With numUpDown
            'First checks if the control is enabled
            If Not .IsEnabled Then
                .GotoVisualState(VisualStatesEnum.DisabledState)

                Return
            End If

            'if it's enabled we just make it normal and start
            'checking the focused state.
            .GotoVisualState(VisualStatesEnum.NormalState)

            ' IsKeyboardFocusWithin is true while the inner text box has focus, which is the usual
            ' case while typing.
            If .IsKeyboardFocusWithin OrElse .IsKeyboardFocused Then
                .GotoVisualState(VisualStatesEnum.FocusedState)

            Else
                .GotoVisualState(VisualStatesEnum.UnfocusedState)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Translates an enum member into its state name and asks the VisualStateManager to move there
    ''' with transitions. A template without that state is simply left in its current state.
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
