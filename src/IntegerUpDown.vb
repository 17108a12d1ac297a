' Implements a WPF spin box for whole numbers: a templated TextBox shows Value through a two-way
' binding, and two RepeatButtons step Value by Increment within Minimum and Maximum. The shared
' constructor registers the dependency properties, routed events and class-wide command bindings.
' Property-changed callbacks keep the IsMinimum/IsMaximum flags, the validation rules' bounds and
' the visual state in step with Value, Minimum and Maximum. OnApplyTemplate must run before the
' TextBox binding, its validation rules and the button commands exist; until then, callbacks that
' need PART_Value leave the TextBox alone. Typed text is validated on every keystroke but reaches
' Value only when the binding's trigger fires or a step command pushes it first.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Runtime.CompilerServices

<DefaultProperty("Value")> _
<TemplatePart(Name:="PART_Value", Type:=GetType(TextBox))> _
<TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton))> _
<TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton))> _
<TemplateVisualState(Name:="Normal", GroupName:="CommonStates")> _
<TemplateVisualState(Name:="MouseOver", GroupName:="CommonStates")> _
<TemplateVisualState(Name:="Disabled", GroupName:="CommonStates")> _
<TemplateVisualState(Name:="Focused", GroupName:="FocusStates")> _
<TemplateVisualState(Name:="Unfocused", GroupName:="FocusStates")> _
Public Class IntegerUpDown
    Inherits UpDownBase

#Region "Standard UpDownControl Members"

    ''' <summary>
    ''' Names the visual states this control can enter; GotoVisualState maps each member to the
    ''' state name declared in the TemplateVisualState attributes, across the CommonStates and
    ''' FocusStates groups.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState
        MouseOverState
        DisabledState
        FocusedState
        UnfocusedState
    End Enum

    ''' <summary>
    ''' Each instance owns its own rule objects. RefreshBinding attaches them to the TextBox
    ''' binding, and the error-message callbacks update them in place.
    ''' </summary>
    Private integerValidationRule As New NumericValidationRule() With {.NumericType = NumericValidationRule.NumericTypes.IntegerType}
    ''' <summary>
    ''' The bounds of this rule mirror Minimum and Maximum. They are copied in OnApplyTemplate and
    ''' updated by onMinimumChanged and onMaximumChanged, so typed text is checked against the
    ''' current range.
    ''' </summary>
    Private rangeValidationRule As New NumericRangeValidationRule() With {.NumericType = NumericRangeValidationRule.NumericTypes.IntegerType}

#Region "Dependency Properties"

#Region "Minimum Property"

    Public Shared ReadOnly MinimumProperty As DependencyProperty

    Public Property Minimum() As Integer
        Get
            Return MyBase.GetValue(MinimumProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(MinimumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs after Minimum changes. It recomputes IsMinimum against the current Value, moves the
    ''' range rule's lower bound, and raises MinimumChanged with the old and new values. Value
    ''' itself is not moved, so a Value below the new Minimum stays as it is until it is next
    ''' edited.
    ''' </summary>
    Private Shared Sub onMinimumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then

            Dim newMinimum As Integer = CInt(e.NewValue)

            ' Example: with Value at 5, setting Minimum to 5 sets IsMinimum to True; setting it to
            ' 3 afterwards sets IsMinimum back to False.
            If newMinimum = localNud.Value Then
                localNud.SetValue(UpDownBase.IsMinimumPropertyKey, True)
            Else
                localNud.SetValue(UpDownBase.IsMinimumPropertyKey, False)
            End If

            localNud.rangeValidationRule.MinimumValue = newMinimum

            ' The event bubbles from this control, so an ancestor can handle MinimumChanged for
            ' every spin box inside it.
            localNud.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Integer)(CInt(e.OldValue), newMinimum, MinimumChangedEvent))

        End If
    End Sub

#End Region

#Region "Maximum Property"

    Public Shared ReadOnly MaximumProperty As DependencyProperty

    Public Property Maximum() As Integer
        Get
            Return MyBase.GetValue(MaximumProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(MaximumProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Mirrors onMinimumChanged for the upper bound: it recomputes IsMaximum against Value, moves
    ''' the range rule's upper bound and raises MaximumChanged. Value is not clamped to the new
    ''' Maximum.
    ''' </summary>
    Private Shared Sub onMaximumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then

            Dim newMaximum As Integer = CInt(e.NewValue)

            If newMaximum = localNud.Value Then
                localNud.SetValue(UpDownBase.IsMaximumPropertyKey, True)
            Else
                localNud.SetValue(UpDownBase.IsMaximumPropertyKey, False)
            End If

            localNud.rangeValidationRule.MaximumValue = newMaximum

            localNud.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Integer)(CInt(e.OldValue), newMaximum, MaximumChangedEvent))

        End If
    End Sub

#End Region

#Region "Value Property"

    Public Shared ReadOnly ValueProperty As DependencyProperty

    Public Property Value() As Integer
        Get
            Return MyBase.GetValue(ValueProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(ValueProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Runs after every change of Value, whether it comes from the binding, a step command or code.
    ''' It refreshes the visual state, recomputes both boundary flags and raises the bubbling
    ''' ValueChanged event.
    ''' </summary>
    Private Shared Sub onValueChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then

            Dim newValue As Integer = CInt(e.NewValue)

            With localNud

                CheckVisualStates(localNud, newValue)

                ' This branch is needed because Select Case stops at its first match. When Minimum
                ' equals Maximum, the Case .Minimum arm alone would leave IsMaximum False.
                If (newValue = .Minimum) And (newValue = .Maximum) Then
                    .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                    .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                Else
                    ' Example: Minimum 0 and Maximum 10. Value 0 gives IsMinimum True and
                    ' IsMaximum False; Value 10 gives the reverse; Value 4 clears both flags.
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

                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of Integer)(CInt(e.OldValue), newValue, ValueChangedEvent))

            End With

        End If
    End Sub

#End Region

#Region "Increment Property"

    Public Shared ReadOnly IncrementProperty As DependencyProperty


    Public Property Increment() As Integer
        Get
            Return MyBase.GetValue(IncrementProperty)
        End Get
        Set(ByVal value As Integer)
            MyBase.SetValue(IncrementProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Has no body; the increment is read fresh by the step commands each time they run, so nothing
    ''' has to be updated here.
    ''' </summary>
    Private Shared Sub onIncrementChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region

#End Region

#Region "Events"

#Region "ValueChanged Event"

    Public Shared ReadOnly ValueChangedEvent As RoutedEvent

    ''' <summary>
    ''' The handlers are stored in the routed-event system rather than in a delegate field. For that
    ''' reason the RaiseEvent block stays empty and the event is raised through UIElement.RaiseEvent
    ''' in onValueChanged.
    ''' </summary>
    Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Integer)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.AddHandler(ValueChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.RemoveHandler(ValueChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Integer))
            'not used
        End RaiseEvent
    End Event

#End Region

#Region "MinimumChanged Event"

    Public Shared ReadOnly MinimumChangedEvent As RoutedEvent

    Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Integer)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.AddHandler(MinimumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.RemoveHandler(MinimumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Integer))
            'not used
        End RaiseEvent
    End Event

#End Region

#Region "MaximumChanged Event"

    Public Shared ReadOnly MaximumChangedEvent As RoutedEvent

    Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Integer)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.AddHandler(MaximumChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of Integer))
            Me.RemoveHandler(MaximumChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Integer))
            'not used
        End RaiseEvent
    End Event

#End Region

#End Region

#Region "Commands"

    ''' <summary>
    ''' Set once in the shared constructor; the RepeatButtons and the arrow-key handler use these
    ''' same command instances.
    ''' </summary>
    Private Shared _cmdUp As RoutedCommand
    Public Shared ReadOnly Property cmdUp() As RoutedCommand
        Get
            Return _cmdUp
        End Get
    End Property

    Private Shared _cmdDown As RoutedCommand
    Public Shared ReadOnly Property cmdDown() As RoutedCommand
        Get
            Return _cmdDown
        End Get
    End Property

    ''' <summary>
    ''' Registers the properties and routed events, gives the class its default style from
    ''' Themes/Generic.xaml, binds the shared commands to their handlers, and hooks the base
    ''' class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        ' The defaults Integer.MinValue and Integer.MaxValue leave the range effectively open.
        ' Because a default never fires the changed callback, OnApplyTemplate copies these bounds
        ' into the range rule itself.
        MinimumProperty = DependencyProperty.Register("Minimum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MinValue, New PropertyChangedCallback(AddressOf onMinimumChanged)), AddressOf ValidateValue)
        MaximumProperty = DependencyProperty.Register("Maximum", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(Integer.MaxValue, New PropertyChangedCallback(AddressOf onMaximumChanged)), AddressOf ValidateValue)
        ValueProperty = DependencyProperty.Register("Value", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(0, New PropertyChangedCallback(AddressOf onValueChanged)), AddressOf ValidateValue)
        ' ValidateIncrementValue rejects zero and negative steps. WPF then refuses the assignment
        ' by throwing ArgumentException from SetValue.
        IncrementProperty = DependencyProperty.Register("Increment", GetType(Integer), GetType(IntegerUpDown), New PropertyMetadata(1, New PropertyChangedCallback(AddressOf onIncrementChanged)), AddressOf ValidateIncrementValue)

        ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Integer)), GetType(IntegerUpDown))
        MinimumChangedEvent = EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Integer)), GetType(IntegerUpDown))
        MaximumChangedEvent = EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Integer)), GetType(IntegerUpDown))

        DefaultStyleKeyProperty.OverrideMetadata(GetType(IntegerUpDown), New FrameworkPropertyMetadata(GetType(IntegerUpDown)))

        ' The commands are owned by UpDownBase. Class command bindings on IntegerUpDown make every
        ' instance handle them, with the instance that handles the command passed as sender.
        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        CommandManager.RegisterClassCommandBinding(GetType(IntegerUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(IntegerUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ' These four properties belong to the base class. Overriding their metadata for
        ' IntegerUpDown adds a per-type callback, and WPF merges it with any callback in the base
        ' metadata, so that callback still runs.
        ValueFormatProperty.OverrideMetadata(GetType(IntegerUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
        ErrorTemplateProperty.OverrideMetadata(GetType(IntegerUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(IntegerUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(IntegerUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub

#End Region

#Region "Dependency Property Callbacks"

    ''' <summary>
    ''' Copies the new message into the type rule at once. If this runs before the template is
    ''' applied, OnApplyTemplate later copies the property again, so the message is not lost.
    ''' </summary>
    Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try
                localNud.integerValidationRule.ErrorMessage = CStr(e.NewValue)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same as the type-message callback, but for the message the range rule reports when the value
    ''' lies outside Minimum..Maximum.
    ''' </summary>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try
                localNud.rangeValidationRule.ErrorMessage = CStr(e.NewValue)
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub onErrorTemplateChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            ' Before the template is applied PART_Value is not found; OnApplyTemplate then
            ' applies the current ErrorTemplate.
            Dim txtValue As TextBox = TryCast(localNud.GetTemplateChild("PART_Value"), TextBox)

            If txtValue IsNot Nothing Then
                Try
                    txtValue.SetValue(System.Windows.Controls.Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))
                Catch

                End Try
            End If
        End If
    End Sub

#End Region

#Region "Validation Methods"

    ''' <summary>
    ''' Returns False only when CInt throws on the incoming value; any value that converts is
    ''' accepted, including one outside Minimum..Maximum.
    ''' </summary>
    Private Shared Function ValidateValue(value As Object) As Boolean
        Try
            Dim tempNewValue As Integer = CInt(value)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Function ValidateIncrementValue(value As Object) As Boolean
        Try
            Dim tempNewIncrementValue As Integer = CInt(value)

            ' Example: 1 and 5 pass, while 0 and -2 fail. A zero step would leave Value unchanged,
            ' and a negative one would reverse the direction of the buttons.
            If tempNewIncrementValue <= 0 Then
                Return False
            End If

            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

#Region "Command Methods"

    ''' <summary>
    ''' Decides whether the up button and the Up key are active. A step that would pass Maximum
    ''' disables it. Example: Value 8, Increment 3, Maximum 10 gives 11 &gt; 10, so CanExecute is
    ''' False even though IsMaximum is False.
    ''' </summary>
    Private Shared Sub cmdUp_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try
                'Note: make sure NOT to exceed Maximum value (if Maximum is defined) 
                e.CanExecute = ((localNud.IsEnabled) AndAlso (Not localNud.IsMaximum) AndAlso ((localNud.Value + localNud.Increment) <= localNud.Maximum))
            Catch
                ' Reached when Value + Increment overflows Integer, because VB arithmetic raises
                ' OverflowException. Example: Value at Integer.MaxValue - 1 with Increment 5.
                e.CanExecute = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Pushes any pending text into Value first, then steps Value up by Increment if the result
    ''' stays within Maximum. There is no partial step to the bound.
    ''' </summary>
    Private Shared Sub cmdUp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then

            Try
                With localNud
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)

                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        ' Without this push, a number still being typed would be overwritten.
                        ' Example: Value 5 and text "8" with a LostFocus trigger: UpdateSource
                        ' makes Value 8, and the step gives 9. If the text fails a rule, the
                        ' source keeps its old Value and the step starts from that.
                        txtValue.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)

                    'Note: make sure NOT to bypass Maximum value (if Maximum is defined) 
                    If .Value + .Increment <= .Maximum Then .Value += .Increment
                End With
            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' The downward counterpart of cmdUp_CanExecute. Example: Value 2, Increment 3, Minimum 0 gives
    ''' -1 &lt; 0, so CanExecute is False.
    ''' </summary>
    Private Shared Sub cmdDown_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try
                'Note: make sure NOT to go below Minimum value (if Minimum is defined) 
                e.CanExecute = ((localNud.IsEnabled) AndAlso (Not localNud.IsMinimum) AndAlso ((localNud.Value - localNud.Increment) >= localNud.Minimum))
            Catch
                e.CanExecute = False
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Same sequence as cmdUp_Executed, in the other direction: commit the typed text, show focus,
    ''' then subtract Increment only if the result is not below Minimum.
    ''' </summary>
    Private Shared Sub cmdDown_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try

                With localNud
                    Dim txtValue As TextBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)

                    If txtValue IsNot Nothing Then
                        txtValue.Focus()
                        txtValue.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty).UpdateSource()
                    End If

                    .GotoVisualState(VisualStatesEnum.FocusedState)

                    'Note: make sure NOT to go below Minimum value (if Minimum is defined) 
                    If .Value - .Increment >= .Minimum Then .Value -= .Increment
                End With

            Catch
            End Try
        End If

    End Sub

#End Region

#Region "Control Events"

#Region "Private Event Handlers"

    Private Sub txtValue_TextChanged(sender As Object, e As TextChangedEventArgs) '(NOT a Dependency Property Callback!)

        'This event Handler is critically necessary to check whether the Text input is valid to set the HasError DependencyPropery (used for
        '	validation). Without this workaround any form of validation fails at the TextBox level, because I need a value of type [Integer]
        '	for the UpDownControl.Value DependencyProperty, but the user will be able to input whatever String they want. Thus in order to
        '	validate I must BYPASS the UpDownControl.Value TwoWay binding until this Text is validated, otherwise if -say- "0" is input
        '	(an Integer) I can't associate the boolean value [False] to the HasError DP, cause "0" ISN'T of the same Type as [Integer].

        Try
            ' The handler is attached only to PART_Value in OnApplyTemplate, so the sender is that
            ' TextBox.
            Dim txtValue As TextBox = CType(sender, TextBox)

            'Validates without updating, because this TextChanged event is fired each time the user adds or removes any character
            '	from the TextBox, while the UpdateSourceTrigger is set to LostFocus; I just need to continuesly evaluate the input each time 
            '	until it is finally considered valid and focus is finally lost, then the new Value of Type Integer will be finally assigned to 
            '	the Value DependencyProperty.
            Dim be As BindingExpression = txtValue.GetBindingExpression(System.Windows.Controls.TextBox.TextProperty)
            be.ValidateWithoutUpdate()

            'Grant visibility to the boolean value HasError, this is the magic that enables validation, since HasError is now set based
            '	on a correct Integer input! A correct input means: 1) it is valid and 2) it can be assigned to the Value DP, which is
            '	of Type Integer (while txtValue.text is NOT of Type Integer, it's of Type String) - THIS is the workaround!
            MyBase.SetValue(UpDownBase.HasErrorPropertyKey, CBool(txtValue.GetValue(System.Windows.Controls.Validation.HasErrorProperty)))

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' GotKeyboardFocus bubbles, so this also fires when focus lands on a child such as a
    ''' RepeatButton. Focus is then moved to the TextBox so that typing always goes into the value.
    ''' </summary>
    Private Sub IntegerUpDown_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Try
                With localNud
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
    ''' On leaving, CheckVisualStates switches the focus group to Unfocused, because keyboard focus
    ''' is no longer within the control.
    ''' </summary>
    Private Sub IntegerUpDown_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            CheckVisualStates(localNud, localNud.Value)
        End If

    End Sub

    ''' <summary>
    ''' MouseOver is skipped while keyboard focus is inside the control, so an edited box keeps its
    ''' Normal common state.
    ''' </summary>
    Private Sub IntegerUpDown_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            With localNud
                If (.IsEnabled) And (Not .IsKeyboardFocusWithin) Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If

    End Sub

    ''' <summary>
    ''' Restores Normal and the matching focus state. When disabled, it does nothing, so the
    ''' Disabled state is not replaced.
    ''' </summary>
    Private Sub IntegerUpDown_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            With localNud
                If .IsEnabled Then
                    CheckVisualStates(localNud, .Value)
                End If
            End With
        End If
    End Sub

    Private Sub IntegerUpDown_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            CheckVisualStates(localNud, localNud.Value)
        End If
    End Sub

    ''' <summary>
    ''' PreviewKeyUp tunnels, so this runs before the inner TextBox sees the key. Marking the key
    ''' Handled stops the key-up from travelling further. Holding an arrow key steps once per
    ''' release, while the RepeatButtons repeat while held.
    ''' </summary>
    Private Sub IntegerUpDown_PreviewKeyUp(sender As Object, e As KeyEventArgs) Handles Me.PreviewKeyUp
        If Me.IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    ' Executing through the command reuses the commit-then-step logic, and the
                    ' guard inside cmdUp_Executed keeps Value within bounds whatever CanExecute
                    ' reports.
                    cmdUp.Execute(Nothing, Me)
                    e.Handled = True
                Case Key.Down
                    cmdDown.Execute(Nothing, Me)
                    e.Handled = True
            End Select
        End If
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Wires the freshly built template: syncs the rules with the current properties, builds the
    ''' TextBox binding, hooks per-keystroke validation, sets the initial boundary flags, gives the
    ''' buttons their commands and sets the starting visual state.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        Dim txtValue As TextBox = TryCast(MyBase.GetTemplateChild("PART_Value"), TextBox)

        If txtValue IsNot Nothing Then
            Try
                ' Default property values never fire the changed callbacks, so the messages and
                ' bounds are copied here to make sure the rules start with them.
                integerValidationRule.ErrorMessage = ErrorMessageOnIncorrectValueType

                With rangeValidationRule
                    .ErrorMessage = ErrorMessageOnValueOutOfRange
                    .MinimumValue = Minimum
                    .MaximumValue = Maximum
                    ' With this set, the range rule also runs when Value flows to the TextBox. A
                    ' Value set from code outside Minimum..Maximum then shows as an error.
                    .ValidatesOnTargetUpdated = True
                End With

                ' An ErrorTemplate set before the template existed is applied here.
                If ErrorTemplate IsNot Nothing Then txtValue.SetValue(System.Windows.Controls.Validation.ErrorTemplateProperty, ErrorTemplate)

                ' Must come after the rules are configured, because the binding it builds includes
                ' these two rule objects.
                RefreshBinding(txtValue)

                'Carefull-removing the TextChanged handler in case it has already been added once
                RemoveHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
                ' Removing the handler first keeps a single subscription if this TextBox is met
                ' again; removing a handler that is not attached does nothing.
                AddHandler txtValue.TextChanged, AddressOf txtValue_TextChanged
            Catch
            End Try

        End If

#Region " Check Initial Values for Boolean Properties"

        ' Only sets flags to True here; onValueChanged and the bound callbacks are what clear them
        ' later. When Value equals both bounds, only the first arm runs.
        Select Case Value
            Case Minimum
                MyBase.SetValue(UpDownBase.IsMinimumPropertyKey, True)
            Case Maximum
                MyBase.SetValue(UpDownBase.IsMaximumPropertyKey, True)
            Case Else

        End Select

#End Region

#Region " Retrieve template parts "

        Dim incrementUp As RepeatButton = TryCast(GetTemplateChild("PART_IncrementUp"), RepeatButton)
        ' A RepeatButton executes its Command repeatedly while held, and it is disabled whenever
        ' the command's CanExecute is False, that is at the bounds.
        If incrementUp IsNot Nothing Then incrementUp.Command = cmdUp

        Dim incrementDown As RepeatButton = TryCast(GetTemplateChild("PART_IncrementDown"), RepeatButton)
        If incrementDown IsNot Nothing Then incrementDown.Command = cmdDown

#End Region

        ' Sets the starting state now that the template's VisualStateGroups exist; earlier
        ' GoToState calls had no states to find.
        CheckVisualStates(Me, Value)

    End Sub

    ''' <summary>
    ''' Uses the control's current ValueFormat; onValueFormatChanged calls the second overload
    ''' directly with the new format.
    ''' </summary>
    Private Overloads Sub RefreshBinding(ByRef txtValue As TextBox)
        RefreshBinding(txtValue, Me.ValueFormat)
    End Sub

    ''' <summary>
    ''' Builds a new two-way Binding from TextBox.Text to Value and replaces the old one. A Binding
    ''' cannot be changed once in use, so a change of format needs a new binding.
    ''' </summary>
    Private Overloads Sub RefreshBinding(ByRef txtValue As TextBox, valueFormat As String)
        Dim lang As Markup.XmlLanguage = Me.Language

        If txtValue IsNot Nothing Then
            Try
                Dim valueBinding As New Binding
                With valueBinding
                    ' Ancestor level 1 finds the nearest IntegerUpDown above the TextBox, which is
                    ' this control, since the TextBox lives in its template.
                    .RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(IntegerUpDown), 1)
                    .Path = New PropertyPath("Value")
                    .Mode = BindingMode.TwoWay
                    ' The TextBox binding copies its trigger from a binding on Value. When
                    ' Value is not bound, the TextBox default applies.
                    Dim outerBinding As Binding = BindingOperations.GetBinding(Me, ValueProperty)
                    If outerBinding IsNot Nothing Then .UpdateSourceTrigger = outerBinding.UpdateSourceTrigger
                    ' Lets Validation.Error bubble from the TextBox when a rule fails, so
                    ' ancestors can react to bad input.
                    .NotifyOnValidationError = True

                    ' An empty language tag, or none set on the control or above it, falls back
                    ' to the current culture. GetSpecificCulture turns a neutral tag into a
                    ' specific one, for example "de" into "de-DE".
                    If lang.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
                        ' ConverterCulture governs both how StringFormat renders Value and how
                        ' typed text is parsed back. Example: under "de-DE" with format "N0", 1234
                        ' shows as "1.234".
                        .ConverterCulture = lang.GetSpecificCulture
                    Else
                        .ConverterCulture = New CultureInfo(CultureInfo.CurrentCulture.Name)
                    End If

                    ' Example: "N0" shows 1234567 as "1,234,567" under en-US. An empty or null
                    ' format leaves the plain integer text.
                    .StringFormat = valueFormat

                    'integerValidationRule
                    If Not .ValidationRules.Contains(integerValidationRule) Then
                        .ValidationRules.Add(integerValidationRule)
                    End If

                    'rangeValidationRule
                    If Not .ValidationRules.Contains(rangeValidationRule) Then
                        .ValidationRules.Add(rangeValidationRule)
                    End If

                End With
                ' Clearing first drops the old binding together with its validation errors before
                ' the new one is attached.
                BindingOperations.ClearBinding(txtValue, System.Windows.Controls.TextBox.TextProperty)
                txtValue.SetBinding(System.Windows.Controls.TextBox.TextProperty, valueBinding)
            Catch

            End Try
        End If
    End Sub

#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Sets one state in each group: Disabled alone when disabled; otherwise Normal, plus Focused
    ''' or Unfocused depending on where keyboard focus is.
    ''' </summary>
    Private Shared Sub CheckVisualStates(ByVal numUpDown As IntegerUpDown, ByVal currentValue As Integer)
        With numUpDown
            If Not (.IsEnabled) Then
                .GotoVisualState(VisualStatesEnum.DisabledState)
            Else
                .GotoVisualState(VisualStatesEnum.NormalState)

                If (.IsKeyboardFocusWithin) OrElse (.IsKeyboardFocused) Then
                    .GotoVisualState(VisualStatesEnum.FocusedState)
                Else
                    .GotoVisualState(VisualStatesEnum.UnfocusedState)
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Transitions are enabled. GoToState returns False when the template lacks the named state;
    ''' that result is ignored, so a template without these states simply stays as it is.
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

#End Region

#Region "Validation"

    ''' <summary>
    ''' Fires after ValueFormat changes and rebuilds the TextBox binding with the new format. If no
    ''' template has been applied yet, OnApplyTemplate picks up the format later through
    ''' RefreshBinding.
    ''' </summary>
    Private Shared Sub onValueFormatChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim localNud As IntegerUpDown = TryCast(sender, IntegerUpDown)

        If localNud IsNot Nothing Then
            Dim txtValue As TextBox = TryCast(localNud.GetTemplateChild("PART_Value"), TextBox)
            If txtValue IsNot Nothing Then
                ' e.NewValue is passed explicitly although ValueFormat already holds it; the
                ' result is the same as calling the one-argument overload.
                localNud.RefreshBinding(txtValue, CStr(e.NewValue)) 'Refresh the binding by applying properly the newly changed Format property!
            End If
        End If
    End Sub

#End Region

#End Region

#End Region

End Class
