' Implements a WPF spin box for Single values: a templated text box shows Value, and the up and
' down repeat buttons or the Up and Down keys step it by Increment, staying between Minimum and
' Maximum. Typed input reaches Value through a TwoWay binding that RefreshBinding builds from
' PART_Value's Text. That binding carries two validation rules, and the property-changed callbacks
' keep their messages and range current. The shared cmdUp and cmdDown commands are bound once for
' the whole class, and their handlers find the target control from the sender. A change to Value
' updates both the IsMinimum and IsMaximum flags of UpDownBase, a change to Minimum or Maximum
' updates only its own flag, and each change raises a Direct routed event; the parts that need
' PART_Value do nothing until OnApplyTemplate has run.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup

''' <summary>
''' These attributes declare the template contract: the state names that GotoVisualState passes to
''' VisualStateManager, and the parts looked up with GetTemplateChild. Each lookup uses TryCast and
''' a Nothing check, so a template that lacks a part only loses that feature.
''' </summary>
<System.Windows.TemplateVisualState(Name:="Normal", GroupName:="CommonStates")> _
<System.Windows.TemplateVisualState(Name:="MouseOver", GroupName:="CommonStates")> _
<System.Windows.TemplateVisualState(Name:="Disabled", GroupName:="CommonStates")> _
<System.Windows.TemplateVisualState(Name:="Focused", GroupName:="FocusStates")> _
<System.Windows.TemplateVisualState(Name:="Unfocused", GroupName:="FocusStates")> _
<System.Windows.TemplatePart(Name:="PART_Value", Type:=GetType(TextBox))> _
<System.Windows.TemplatePart(Name:="PART_IncrementUp", Type:=GetType(System.Windows.Controls.Primitives.RepeatButton))> _
<System.Windows.TemplatePart(Name:="PART_IncrementDown", Type:=GetType(System.Windows.Controls.Primitives.RepeatButton))> _
<System.ComponentModel.DefaultProperty("Value")> _
Public Class SingleUpDown
    Inherits UpDownBase

#Region " Members "

    ''' <summary>
    ''' Each control owns its own rule instances. RefreshBinding adds these same objects to every
    ''' new binding, so later changes to their ErrorMessage or range reach the live binding without
    ''' rebuilding it.
    ''' </summary>
    Private SingleValidationRule As New NumericValidationRule With {.NumericType = NumericValidationRule.NumericTypes.SingleType}
    Private rangeValidationRule As New NumericRangeValidationRule With {.NumericType = NumericRangeValidationRule.NumericTypes.SingleType}

#End Region

#Region " UI "

#Region " Single "

    ''' <summary>
    ''' No default value is given, so WPF uses the Single default of 0 for Minimum, and the same
    ''' holds for Maximum and Value. On a fresh control all three are 0, so OnApplyTemplate sets
    ''' both IsMinimum and IsMaximum to True.
    ''' </summary>
    Public Shared ReadOnly MinimumProperty As DependencyProperty = _
        DependencyProperty.Register("Minimum", GetType(Single), GetType(SingleUpDown), New PropertyMetadata(New PropertyChangedCallback(AddressOf onMinimumChanged)))

    Public Shared ReadOnly MaximumProperty As DependencyProperty = _
        DependencyProperty.Register("Maximum", GetType(Single), GetType(SingleUpDown), New PropertyMetadata(New PropertyChangedCallback(AddressOf onMaximumChanged)))

    ''' <summary>
    ''' No coerce or validate callback is registered for Value, so any Single assigned in code is
    ''' stored as is, even one outside Minimum and Maximum.
    ''' </summary>
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.Register("Value", GetType(Single), GetType(SingleUpDown), New PropertyMetadata(New PropertyChangedCallback(AddressOf onValueChanged)))

    ''' <summary>
    ''' Increment defaults to 1. ValidateIncrementValue rejects zero or negative steps, and WPF then
    ''' throws ArgumentException from SetValue instead of storing the value.
    ''' </summary>
    Public Shared ReadOnly IncrementProperty As DependencyProperty = _
        DependencyProperty.Register("Increment", GetType(Single), GetType(SingleUpDown), New PropertyMetadata(CSng(1), New PropertyChangedCallback(AddressOf onIncrementChanged)), AddressOf ValidateIncrementValue)

    ''' <summary>
    ''' GetValue returns Object, and the wrappers rely on an implicit conversion back to Single.
    ''' They add no logic, so setting a property through SetValue or a binding runs the same
    ''' callbacks.
    ''' </summary>
    Public Property Minimum As Single
        Get
            Return GetValue(MinimumProperty)
        End Get
        Set(value As Single)
            SetValue(MinimumProperty, value)
        End Set
    End Property

    Public Property Maximum As Single
        Get
            Return GetValue(MaximumProperty)
        End Get
        Set(value As Single)
            SetValue(MaximumProperty, value)
        End Set
    End Property

    Public Property Value As Single
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(newValue As Single)
            SetValue(ValueProperty, newValue)
        End Set
    End Property

    Public Property Increment As Single
        Get
            Return GetValue(IncrementProperty)
        End Get
        Set(value As Single)
            SetValue(IncrementProperty, value)
        End Set
    End Property

#End Region

#Region " Events "

#Region " ValueChanged "
    ''' <summary>
    ''' Direct routing means only handlers attached to this control receive the event. The change
    ''' callbacks raise it through UIElement.RaiseEvent with the old and new values, not through the
    ''' event's RaiseEvent block.
    ''' </summary>
    Public Shared ReadOnly ValueChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Direct, GetType(RoutedPropertyChangedEventHandler(Of Single)), GetType(SingleUpDown))

    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Single)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Single))
        End RaiseEvent
    End Event
#End Region

#Region " MinimumChanged "
    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Direct, GetType(RoutedPropertyChangedEventHandler(Of Single)), GetType(SingleUpDown))

    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Single)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.AddHandler(MinimumChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.RemoveHandler(MinimumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Single))
        End RaiseEvent
    End Event
#End Region

#Region " MaximumChanged "
    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent = _
        EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Direct, GetType(RoutedPropertyChangedEventHandler(Of Single)), GetType(SingleUpDown))

    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Single)
        AddHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.AddHandler(MaximumChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Single))
            Me.RemoveHandler(MaximumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Single))
        End RaiseEvent
    End Event
#End Region

#End Region

#End Region

#Region " Commands "

    ''' <summary>
    ''' This command will trigger of IncrementButtonUP
    ''' </summary>
    Private Shared _cmdUp As RoutedCommand
    ''' <summary>
    ''' One command object is shared by every SingleUpDown. The class command binding passes the
    ''' instance that handles it as the sender, and the handlers use that sender to pick the control
    ''' to step.
    ''' </summary>
    Public Shared ReadOnly Property cmdUp As RoutedCommand
        Get
            Return _cmdUp
        End Get
    End Property

    ''' <summary>
    ''' This command will trigger of IncrementButtonDOWN
    ''' </summary>
    Private Shared _cmdDown As RoutedCommand
    Public Shared ReadOnly Property cmdDown As RoutedCommand
        Get
            Return _cmdDown
        End Get
    End Property

    ''' <summary>
    ''' Gives the class its default style from Themes/Generic.xaml, binds the shared commands to
    ''' their handlers, and hooks the base class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(SingleUpDown), New FrameworkPropertyMetadata(GetType(SingleUpDown)))

        ' The owner type passed here is only the command's declared owner. The command is actually
        ' handled through the class bindings registered on SingleUpDown just below.
        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        CommandManager.RegisterClassCommandBinding(GetType(SingleUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(SingleUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ' Overriding the base class metadata attaches this class's callbacks, so that changing a
        ' format, template or message on a SingleUpDown reaches its text box binding and its
        ' validation rules.
        ValueFormatProperty.OverrideMetadata(GetType(SingleUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(SingleUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(SingleUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(SingleUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

#End Region

#Region " Functions "

    'UI

#Region " OnChange types property "

    ''' <summary>
    ''' Copies the new message into the type rule, which the binding already holds, so the next
    ''' validation reports it. A conversion failure is swallowed, and the rule keeps its previous
    ''' message.
    ''' </summary>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                Sud.SingleValidationRule.ErrorMessage = CStr(e.NewValue)
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                Sud.rangeValidationRule.ErrorMessage = CStr(e.NewValue)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Takes effect only once the template has been applied. Before then GetTemplateChild finds no
    ''' PART_Value and nothing happens, and OnApplyTemplate later applies the stored template
    ''' instead.
    ''' </summary>
    Private Shared Sub onErrorTemplateChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(Sud.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                Try
                    txtValue.SetValue(System.Windows.Controls.Validation.ErrorTemplateProperty, _
                                      DirectCast(e.NewValue, ControlTemplate))
                Catch
                End Try
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Keeps IsMinimum in line when the lower bound moves. For example, with Value at 5, setting
    ''' Minimum to 5 makes IsMinimum True, which turns off cmdDown. The range rule also receives the
    ''' new bound, so later typed text is checked against it. IsMaximum is not touched here.
    ''' </summary>
    Private Shared Sub onMinimumChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim number As SingleUpDown = TryCast(sender, SingleUpDown)
        If number IsNot Nothing Then
            With number
                Dim newValue As Single = CSng(e.NewValue)
                If newValue = .Value Then
                    .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                Else
                    .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                End If
                .rangeValidationRule.MinimumValue = newValue
                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Single)(CSng(e.OldValue), newValue, MinimumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' Mirrors onMinimumChanged for the upper bound: it sets IsMaximum from an exact comparison
    ''' with Value, updates the range rule's MaximumValue, and raises MaximumChanged with the old
    ''' and new bounds.
    ''' </summary>
    Private Shared Sub onMaximumChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim number As SingleUpDown = TryCast(sender, SingleUpDown)
        If number IsNot Nothing Then
            With number
                Dim newValue As Single = CSng(e.NewValue)
                If newValue = .Value Then
                    .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                Else
                    .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                End If
                .rangeValidationRule.MaximumValue = newValue

                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Single)(CSng(e.OldValue), newValue, MaximumChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' The flags are updated before ValueChanged is raised, so handlers of that event already see
    ''' the correct IsMinimum and IsMaximum. For example, with Minimum 0 and Maximum 10, setting
    ''' Value to 10 gives IsMaximum True and IsMinimum False.
    ''' </summary>
    Private Shared Sub onValueChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim number As SingleUpDown = TryCast(sender, SingleUpDown)
        If number IsNot Nothing Then
            Dim newValue As Single = CSng(e.NewValue)
            With number
                CheckVisualStates(number, newValue)

                ' This case occurs only when Minimum equals Maximum and both equal the new value.
                ' The Select Case below would stop at its first matching case and set just one of
                ' the flags.
                If newValue = .Minimum And newValue = .Maximum Then
                    .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                    .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                Else
                    ' The comparisons are exact Single equality, so a value such as 9.9999 counts
                    ' as neither Minimum nor Maximum when Maximum is 10.
                    Select Case newValue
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

                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Single)(CSng(e.OldValue), newValue, ValueChangedEvent))
            End With
        End If
    End Sub

    Private Shared Sub onIncrementChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' A binding cannot be changed once it is in use, so a new StringFormat is applied by building
    ''' and attaching a fresh binding. A Nothing format leaves the text unformatted.
    ''' </summary>
    Private Shared Sub onValueFormatChanged( _
        sender As DependencyObject,
        e As DependencyPropertyChangedEventArgs)

        Dim number As SingleUpDown = TryCast(sender, SingleUpDown)
        If number IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(number.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                number.RefreshBinding(txtValue, CStr(e.NewValue))
            End If
        End If
    End Sub

#Region " Validations "

    ''' <summary>
    ''' Returns False exactly when CSng throws, for example on text that is not a number.
    ''' </summary>
    Private Shared Function ValidateValue(value As Object) As Boolean
        Try
            Dim t As Single = CSng(value)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rejects values that fail conversion as well as values of zero or less. For example, -0.5
    ''' gives t &lt;= 0 and therefore False.
    ''' </summary>
    Private Shared Function ValidateIncrementValue(value As Object) As Boolean
        Try
            Dim t As Single = CSng(value)
            If t <= 0 Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#Region " Commands "

    ''' <summary>
    ''' Disables the up step when the control is off, already at Maximum, or when a full step would
    ''' overshoot. For example, Value 9.5, Increment 1 and Maximum 10 give 10.5 &gt; 10, so the step
    ''' is refused instead of clamped. Any exception, including one from a conversion, reports
    ''' False.
    ''' </summary>
    Private Shared Sub cmdUp_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                e.CanExecute = Sud.IsEnabled AndAlso _
                                    (Not Sud.IsMaximum) AndAlso _
                                    (Sud.Value + Sud.Increment <= Sud.Maximum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Focuses the text box and pushes its pending text into Value first, so the step starts from
    ''' what the user typed. For example, with Value 5 and the text "7", Value becomes 7 and then 8.
    ''' If the text fails a validation rule, the source is not updated and the step starts from the
    ''' old Value.
    ''' </summary>
    Private Shared Sub cmdUp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                With Sud
                    Dim text As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If text IsNot Nothing Then
                        text.Focus()
                        text.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' Assigning Value runs onValueChanged, which updates the flags and raises
                    ' ValueChanged. Any exception is swallowed and Value keeps its old value.
                    ' Typed text committed above can already sit on Maximum, so the step is
                    ' checked again.
                    If .Value + .Increment <= .Maximum Then .Value = .Value + .Increment
                End With
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Mirror of cmdUp_CanExecute: the down step is refused when the control is disabled, IsMinimum
    ''' is True, or Value - Increment would fall below Minimum.
    ''' </summary>
    Private Shared Sub cmdDown_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                e.CanExecute = Sud.IsEnabled AndAlso _
                                    (Not Sud.IsMinimum) AndAlso _
                                    (Sud.Value - Sud.Increment >= Sud.Minimum)
            Catch
                e.CanExecute = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Works like cmdUp_Executed, but steps downward and is bounded by Minimum.
    ''' </summary>
    Private Shared Sub cmdDown_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Sud As SingleUpDown = TryCast(sender, SingleUpDown)
        If Sud IsNot Nothing Then
            Try
                With Sud
                    Dim text As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If text IsNot Nothing Then
                        text.Focus()
                        text.GetBindingExpression(TextBox.TextProperty).UpdateSource()
                    End If
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                    ' For example, if the committed text gave Value 0.5 with Increment 1 and
                    ' Minimum 0, then 0.5 - 1 < 0 and Value stays at 0.5.
                    If .Value - .Increment >= .Minimum Then .Value = .Value - .Increment
                End With
            Catch
            End Try
        End If
    End Sub

#End Region

#Region " Events "

#Region " txtValue_TextChanged "
    ''' <summary>
    ''' Runs the binding's validation rules on every keystroke without writing to Value, and mirrors
    ''' the text box's Validation.HasError into HasError. HasError therefore follows the text as it
    ''' is typed, while Value changes only when the binding's UpdateSourceTrigger fires.
    ''' </summary>
    Private Sub txtValue_TextChanged(sender As Object, e As TextChangedEventArgs)
        Try
            Dim txtValue As TextBox = DirectCast(sender, TextBox)
            txtValue.GetBindingExpression(TextBox.TextProperty).ValidateWithoutUpdate()
            Me.SetValue(UpDownBase.HasErrorPropertyKey, CBool(txtValue.GetValue(Validation.HasErrorProperty)))
        Catch
        End Try
    End Sub
#End Region

#Region " SingleUpDown_GotKeyboardFocus "
    ''' <summary>
    ''' Passes focus on to the inner text box, so focusing the control as a whole puts the caret
    ''' where the user can type.
    ''' </summary>
    Private Sub SingleUpDown_GotKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim numUpDown As SingleUpDown = TryCast(sender, SingleUpDown)
        If numUpDown IsNot Nothing Then
            Try
                With numUpDown
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
                    If txtValue IsNot Nothing Then txtValue.Focus()
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                End With
            Catch
            End Try
        End If
    End Sub
#End Region

#Region " SingleUpDown_LostKeyboardFocus "
    ''' <summary>
    ''' The visual states are recomputed from IsKeyboardFocusWithin, so focus that moves between
    ''' elements inside the control does not show Unfocused.
    ''' </summary>
    Private Sub SingleUpDown_LostKeyboardFocus(sender As Object, e As System.Windows.Input.KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim numUpDown As SingleUpDown = TryCast(sender, SingleUpDown)
        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub
#End Region

#Region " SingleUpDown_MouseEnter "
    Private Sub SingleUpDown_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Dim numUpDown As SingleUpDown = TryCast(sender, SingleUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                'Update visual state
                If .IsEnabled And (Not .IsKeyboardFocusWithin) Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub
#End Region

#Region " SingleUpDown_MouseLeave "
    Private Sub SingleUpDown_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Dim numUpDown As SingleUpDown = TryCast(sender, SingleUpDown)
        If numUpDown IsNot Nothing Then
            With numUpDown
                'Update visual state
                If .IsEnabled Then
                    CheckVisualStates(numUpDown, .Value)
                End If
            End With
        End If
    End Sub
#End Region

#Region " SingleUpDown_IsEnabledChanged "
    Private Sub SingleUpDown_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim numUpDown As SingleUpDown = TryCast(sender, SingleUpDown)
        If numUpDown IsNot Nothing Then
            CheckVisualStates(numUpDown, numUpDown.Value)
        End If
    End Sub
#End Region

#Region " SingleUpDown_PreviewKeyUp "
    ''' <summary>
    ''' Up and Down are acted on when the key is released. The Executed handlers repeat their own
    ''' bounds checks, so steps from the keyboard also stay within Minimum and Maximum.
    ''' </summary>
    Private Sub SingleUpDown_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If Me.IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    SingleUpDown.cmdUp.Execute(Nothing, Me)
                    e.Handled = True
                Case Key.Down
                    SingleUpDown.cmdDown.Execute(Nothing, Me)
                    e.Handled = True
            End Select
        End If
    End Sub
#End Region

#End Region

#Region " Functions "

#Region " OVERRIDE EVENTS "

    ''' <summary>
    ''' The order matters here: the rules get their messages and range before RefreshBinding
    ''' attaches them, and the handler is removed before it is added, so applying the template again
    ''' does not subscribe twice.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

#Region " Add handlers to txtValue "
        Dim txtValue As TextBox = TryCast(Me.GetTemplateChild("PART_Value"), TextBox)
        If txtValue IsNot Nothing Then

            Try
                'validation
                With SingleValidationRule
                    .ErrorMessage = ErrorMessageOnIncorrectValueType
                    .ValidatesOnTargetUpdated = True
                End With

                With rangeValidationRule
                    .ErrorMessage = ErrorMessageOnValueOutOfRange
                    .MinimumValue = Minimum
                    .MaximumValue = Maximum
                    .ValidatesOnTargetUpdated = True
                End With

                ' An ErrorTemplate set before the template existed is applied here.
                If Me.ErrorTemplate IsNot Nothing Then txtValue.SetValue(Validation.ErrorTemplateProperty, Me.ErrorTemplate)

                RefreshBinding(txtValue)

                RemoveHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
            Catch
            End Try

        End If
#End Region

        ' Flags are only raised here, never cleared. Clearing them is left to onValueChanged and
        ' the Minimum and Maximum callbacks.
        Dim CurrentValue = Me.Value
        If CurrentValue = Me.Minimum Then
            Me.SetValue(UpDownBase.IsMinimumPropertyKey, True)
        End If
        If CurrentValue = Me.Maximum Then
            Me.SetValue(UpDownBase.IsMaximumPropertyKey, True)
        End If

#Region " PART_IncrementUp "
        Dim incrementUp As System.Windows.Controls.Primitives.RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementUp"), System.Windows.Controls.Primitives.RepeatButton)
        If incrementUp IsNot Nothing Then
            ' The button's command is routed up to this control, where the class binding handles
            ' it and the button's enabled state follows CanExecute.
            incrementUp.Command = cmdUp
        End If
#End Region

#Region " PART_IncrementDown "
        Dim incrementDown As System.Windows.Controls.Primitives.RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementDown"), System.Windows.Controls.Primitives.RepeatButton)
        If incrementDown IsNot Nothing Then
            incrementDown.Command = cmdDown
        End If
#End Region

        CheckVisualStates(Me, Me.Value)
    End Sub

#End Region

    Private Sub RefreshBinding(ByRef txtValue As TextBox)
        RefreshBinding(txtValue, Me.ValueFormat)
    End Sub

    ''' <summary>
    ''' The binding finds this control through FindAncestor at level 1. PART_Value sits inside this
    ''' control's template, so the nearest SingleUpDown ancestor is this instance.
    ''' </summary>
    Private Sub RefreshBinding(ByRef txtValue As TextBox, newFormat As String)
        Dim valueLanguage As XmlLanguage = Me.Language
        If txtValue IsNot Nothing Then
            Try
                Dim binding_txtvalue As New Binding()
                With binding_txtvalue
                    .RelativeSource = New RelativeSource(System.Windows.Data.RelativeSourceMode.FindAncestor, GetType(SingleUpDown), 1)
                    .Path = New PropertyPath("Value")
                    .Mode = BindingMode.TwoWay
                    ' If Value is itself bound with a Binding, its trigger is copied. For example,
                    ' an application binding with PropertyChanged makes typed text update Value on
                    ' every keystroke. Without such a binding, GetBinding returns Nothing and the
                    ' default trigger stays.
                    Dim valueBinding As Binding = System.Windows.Data.BindingOperations.GetBinding(Me, SingleUpDown.ValueProperty)
                    If valueBinding IsNot Nothing Then .UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
                    .NotifyOnValidationError = True
                    ' An empty language tag, or none set on the control or above it, gives no
                    ' culture to use, so the current culture is used instead.
                    If valueLanguage.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        ' GetSpecificCulture turns a neutral language tag into a specific culture,
                        ' so number parsing and formatting get definite separators.
                        .ConverterCulture = valueLanguage.GetSpecificCulture
                    Else
                        .ConverterCulture = New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name)
                    End If
                    .StringFormat = newFormat
                    If Not .ValidationRules.Contains(SingleValidationRule) Then .ValidationRules.Add(SingleValidationRule)
                    If Not .ValidationRules.Contains(rangeValidationRule) Then .ValidationRules.Add(rangeValidationRule)
                End With

                ' The old binding expression is detached before the new binding, with its format
                ' and culture, is attached.
                BindingOperations.ClearBinding(txtValue, TextBox.TextProperty)
                txtValue.SetBinding(TextBox.TextProperty, binding_txtvalue)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sets one state in each group: Disabled on its own, or Normal together with Focused or
    ''' Unfocused, depending on keyboard focus.
    ''' </summary>
    Private Shared Sub CheckVisualStates(numUpDown As SingleUpDown, currentValue As Single)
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
    ''' The numeric values carry no meaning. GotoVisualState maps each member to a state name
    ''' declared in the attributes on the class.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState = 0
        MouseOverState = 1
        DisabledState = 2
        FocusedState = 3
        UnfocusedState = 4
    End Enum

    ''' <summary>
    ''' Translates the enum member into a state name and asks VisualStateManager to go to it with
    ''' transitions. A value with no mapped name leaves the state unchanged.
    ''' </summary>
    Private Sub GotoVisualState(visState As VisualStatesEnum)
        Dim stateStr As String = ""
        Select Case visState
            Case VisualStatesEnum.NormalState : stateStr = "Normal"
            Case VisualStatesEnum.MouseOverState : stateStr = "MouseOver"
            Case VisualStatesEnum.DisabledState : stateStr = "Disabled"
            Case VisualStatesEnum.FocusedState : stateStr = "Focused"
            Case VisualStatesEnum.UnfocusedState : stateStr = "Unfocused"
            Case Else : Exit Sub
        End Select
        VisualStateManager.GoToState(Me, stateStr, True)
    End Sub

#End Region

#End Region

End Class
