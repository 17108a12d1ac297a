' Implements a WPF spin control for a single Byte. A templated TextBox shows Value through a
' two-way binding, and two RepeatButtons run shared up and down commands that step Value by
' Increment within Minimum and Maximum. The shared constructor registers the dependency
' properties, routed events and class command bindings. OnApplyTemplate then finds the template
' parts, sets up the two validation rules and builds the TextBox binding through RefreshBinding.
' Property callbacks keep the IsMinimum and IsMaximum flags, the range rule and the visual state
' in step with Value and the bounds, and raise the matching routed events, while focus, mouse and
' enabled changes feed CheckVisualStates.
Imports System.Windows.Input
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows.Markup
Imports System.Windows.Controls

''' <summary>
''' Template contract: a TextBox named PART_Value and two RepeatButtons for stepping. Every lookup
''' of a part uses TryCast followed by a Nothing check, so a template that leaves out a part still
''' loads; the features tied to that part just do nothing.
''' </summary>
<TemplateVisualState(GroupName:="CommonStates", Name:="Normal"),
 TemplateVisualState(GroupName:="CommonStates", Name:="MouseOver"),
 TemplateVisualState(GroupName:="CommonStates", Name:="Disabled"),
 TemplateVisualState(GroupName:="FocusStates", Name:="Focused"),
 TemplateVisualState(GroupName:="FocusStates", Name:="Unfocused"),
 TemplatePart(Name:="PART_Value", Type:=GetType(TextBox)),
 TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton)),
 TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton)),
 System.ComponentModel.DefaultProperty("Value")>
Public Class ByteUpDown
	Inherits UpDownBase
	''' <summary>
	''' Internal names for the template states; GotoVisualState turns each one into the state name
	''' string declared in the attributes above.
	''' </summary>
	Private Enum VisualStatesEnum
		NormalState
		MouseOverState
		DisabledState
		FocusedState
		UnfocusedState
	End Enum
	''' <summary>
	''' Each instance owns its own rule objects. RefreshBinding adds these same instances to the
	''' TextBox binding, so when the property callbacks change their messages or bounds, the live
	''' binding sees the change without being rebuilt.
	''' </summary>
	Private byteValidationRule As New NumericValidationRule() With {.NumericType = NumericValidationRule.NumericTypes.ByteType}
	Private rangeValidationRule As New NumericRangeValidationRule() With {.NumericType = NumericRangeValidationRule.NumericTypes.ByteType}

	''' <summary>
	''' Defaults from the registrations are Minimum 0, Maximum 255, Value 0 and Increment 1. The
	''' range is enforced for typed text by rangeValidationRule and for steps by the command checks;
	''' a Value set in code is stored as given.
	''' </summary>
	Public Property Minimum() As Byte
		Get
			Return CByte(GetValue(MinimumProperty))
		End Get
		Set(value As Byte)
			SetValue(MinimumProperty, value)
		End Set
	End Property

	Public Property Maximum() As Byte
		Get
			Return CByte(GetValue(MaximumProperty))
		End Get
		Set(value As Byte)
			SetValue(MaximumProperty, value)
		End Set
	End Property

	Public Property Value() As Byte
		Get
			Return CByte(GetValue(ValueProperty))
		End Get
		Set(value As Byte)
			SetValue(ValueProperty, value)
		End Set
	End Property

	Public Property Increment() As Byte
		Get
			Return CByte(GetValue(IncrementProperty))
		End Get
		Set(value As Byte)
			SetValue(IncrementProperty, value)
		End Set
	End Property

	Public Shared ReadOnly MinimumProperty As DependencyProperty

	Public Shared ReadOnly MaximumProperty As DependencyProperty

	Public Shared ReadOnly ValueProperty As DependencyProperty

	Public Shared ReadOnly IncrementProperty As DependencyProperty


	''' <summary>
	''' Handlers go into the element's routed-event handler store. They run when onValueChanged
	''' raises ValueChangedEvent through UIElement.RaiseEvent, and, since the event bubbles, the
	''' event also reaches handlers on ancestor elements.
	''' </summary>
	Public Custom Event ValueChanged As RoutedPropertyChangedEventHandler(Of Byte)
		AddHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.AddHandler(ValueChangedEvent, value)
		End AddHandler
		RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.RemoveHandler(ValueChangedEvent, value)
		End RemoveHandler
		RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Byte))
		End RaiseEvent
	End Event

	Public Custom Event MinimumChanged As RoutedPropertyChangedEventHandler(Of Byte)
		AddHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.AddHandler(MinimumChangedEvent, value)
		End AddHandler
		RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.RemoveHandler(MinimumChangedEvent, value)
		End RemoveHandler
		RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Byte))
		End RaiseEvent
	End Event

	Public Custom Event MaximumChanged As RoutedPropertyChangedEventHandler(Of Byte)
		AddHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.AddHandler(MaximumChangedEvent, value)
		End AddHandler
		RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Byte))
			Me.RemoveHandler(MaximumChangedEvent, value)
		End RemoveHandler
		RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Byte))
		End RaiseEvent
	End Event

	Public Shared ReadOnly ValueChangedEvent As RoutedEvent
	Public Shared ReadOnly MinimumChangedEvent As RoutedEvent
	Public Shared ReadOnly MaximumChangedEvent As RoutedEvent
	Public Shared ReadOnly Property cmdUp As System.Windows.Input.RoutedCommand
		Get
			Return _cmdUp
		End Get
	End Property
	Private Shared _cmdUp As RoutedCommand

	Public Shared ReadOnly Property cmdDown As System.Windows.Input.RoutedCommand
		Get
			Return _cmdDown
		End Get
	End Property
	Private Shared _cmdDown As RoutedCommand

	''' <summary>
	''' Registers the properties and routed events, gives the class its default style from
	''' Themes/Generic.xaml, binds the shared commands to their handlers, and hooks the base
	''' class's settings to this class's callbacks.
	''' </summary>
	Shared Sub New()
		' ValidateValue rejects any value that cannot convert to Byte, so the property system
		' throws on such a value before any callback runs.
		MinimumProperty = DependencyProperty.Register("Minimum", GetType(Byte), GetType(ByteUpDown), New PropertyMetadata(Byte.MinValue, New PropertyChangedCallback(AddressOf onMinimumChanged)), AddressOf ValidateValue)
		MaximumProperty = DependencyProperty.Register("Maximum", GetType(Byte), GetType(ByteUpDown), New PropertyMetadata(Byte.MaxValue, New PropertyChangedCallback(AddressOf onMaximumChanged)), AddressOf ValidateValue)
		ValueProperty = DependencyProperty.Register("Value", GetType(Byte), GetType(ByteUpDown), New PropertyMetadata(CByte(0), New PropertyChangedCallback(AddressOf onValueChanged)), AddressOf ValidateValue)
		' ValidateIncrementValue also rejects zero, which keeps Increment in the range 1 to 255.
		IncrementProperty = DependencyProperty.Register("Increment", GetType(Byte), GetType(ByteUpDown), New PropertyMetadata(CByte(1), New PropertyChangedCallback(AddressOf onIncrementChanged)), AddressOf ValidateIncrementValue)

		ValueChangedEvent = EventManager.RegisterRoutedEvent("ValueChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Byte)), GetType(ByteUpDown))
		MinimumChangedEvent = EventManager.RegisterRoutedEvent("MinimumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Byte)), GetType(ByteUpDown))
		MaximumChangedEvent = EventManager.RegisterRoutedEvent("MaximumChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of Byte)), GetType(ByteUpDown))

		' Makes WPF look up the default style keyed by this type rather than by UpDownBase.
		DefaultStyleKeyProperty.OverrideMetadata(GetType(ByteUpDown), New FrameworkPropertyMetadata(GetType(ByteUpDown)))

		_cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
		_cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
		' Class-level bindings let every instance handle the shared commands without adding
		' per-instance CommandBindings. The command targets the ByteUpDown, so the handlers
		' receive it as sender.
		CommandManager.RegisterClassCommandBinding(GetType(ByteUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
		CommandManager.RegisterClassCommandBinding(GetType(ByteUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

		' These overrides attach this class's callbacks to properties declared on UpDownBase.
		' Format, error-template and error-message changes are pushed into the TextBox binding and
		' the validation rules.
		ValueFormatProperty.OverrideMetadata(GetType(ByteUpDown), New FrameworkPropertyMetadata(AddressOf onValueFormatChanged))
		ErrorTemplateProperty.OverrideMetadata(GetType(ByteUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
		ErrorMessageOnIncorrectValueTypeProperty.OverrideMetadata(GetType(ByteUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnIncorrectValueTypeChanged))
		ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(ByteUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
	End Sub

	''' <summary>
	''' The new text becomes the message the type rule reports the next time typed text fails to
	''' parse as a Byte; a value that cannot be cast to String is ignored by the empty Catch.
	''' </summary>
	Private Shared Sub ErrorMessageOnIncorrectValueTypeChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			Try
				numUpDown.byteValidationRule.ErrorMessage = CStr(e.NewValue)
			Catch
			End Try
		End If
	End Sub
	Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			Try
				numUpDown.rangeValidationRule.ErrorMessage = CStr(e.NewValue)
			Catch
			End Try
		End If
	End Sub
	Private Shared Sub onErrorTemplateChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim txtBox As TextBox
		If numUpDown IsNot Nothing Then
			' Before the template is applied this finds nothing; OnApplyTemplate then applies the
			' current ErrorTemplate.
			txtBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)

			If txtBox IsNot Nothing Then
				Try
					txtBox.SetValue(Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))
				Catch
				End Try
			End If
		End If
	End Sub
	''' <summary>
	''' Sets IsMinimum by comparing the new bound with the current Value, moves the range rule's
	''' lower bound so typed text is checked against it, and then raises MinimumChanged with the old
	''' and new bounds. Value itself is left as it is.
	''' </summary>
	Private Shared Sub onMinimumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim newValue As Byte
		If numUpDown IsNot Nothing Then
			With numUpDown
				newValue = CByte(e.NewValue)

				If (newValue = .Value) Then
					.SetValue(IsMinimumPropertyKey, True)
				Else
					.SetValue(IsMinimumPropertyKey, False)
				End If
				.rangeValidationRule.MinimumValue = newValue
				.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Byte)(CByte(e.OldValue), newValue, ByteUpDown.MinimumChangedEvent))
			End With
		End If
	End Sub
	''' <summary>
	''' Mirror of onMinimumChanged for the upper bound: it updates IsMaximum and the range rule's
	''' MaximumValue, then raises MaximumChanged.
	''' </summary>
	Private Shared Sub onMaximumChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim newValue As Byte
		If numUpDown IsNot Nothing Then
			With numUpDown
				newValue = CByte(e.NewValue)

				If (newValue = .Value) Then
					.SetValue(IsMaximumPropertyKey, True)
				Else
					.SetValue(IsMaximumPropertyKey, False)
				End If
				.rangeValidationRule.MaximumValue = newValue
				.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Byte)(CByte(e.OldValue), newValue, ByteUpDown.MaximumChangedEvent))
			End With
		End If
	End Sub
	''' <summary>
	''' Recomputes both edge flags from the new Value and raises ValueChanged with the old and new
	''' values. For example, with Minimum 0 and Maximum 255, a Value of 0 sets IsMinimum True and
	''' IsMaximum False, and a Value of 100 clears both.
	''' </summary>
	Private Shared Sub onValueChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim newValue As Byte
		If numUpDown IsNot Nothing Then
			newValue = CByte(e.NewValue)

			With numUpDown
				CheckVisualStates(numUpDown, newValue)

				' Needed for Minimum = Maximum = 5 with Value 5. The Select Case below stops at
				' its first matching Case and would leave IsMaximum False, while both flags must
				' be True.
				If newValue = .Minimum And newValue = .Maximum Then
					.SetValue(IsMinimumPropertyKey, True)
					.SetValue(IsMaximumPropertyKey, True)
				Else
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
				.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Byte)(CByte(e.OldValue), newValue, ByteUpDown.ValueChangedEvent))

			End With
		End If
	End Sub
	Private Shared Sub onIncrementChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
	End Sub
	''' <summary>
	''' Rebuilds the TextBox binding with the new format string. Before the template is applied no
	''' TextBox is found, and OnApplyTemplate later builds the binding with the current ValueFormat.
	''' </summary>
	Private Shared Sub onValueFormatChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim txtBox As TextBox
		If numUpDown IsNot Nothing Then
			txtBox = TryCast(numUpDown.GetTemplateChild("PART_Value"), TextBox)

			If txtBox IsNot Nothing Then
				numUpDown.RefreshBinding(txtBox, CStr(e.NewValue))
			End If
		End If
	End Sub
	''' <summary>
	''' The converted value is discarded; only whether CByte throws decides the result.
	''' </summary>
	Private Shared Function ValidateValue(value As Object) As Boolean
		Try
			Dim temp As Byte = CByte(value)
			Return True
		Catch

			Return False
		End Try
	End Function
	Private Shared Function ValidateIncrementValue(value As Object) As Boolean
		Try
			Dim temp As Byte = CByte(value)
			If temp <= 0 Then
				Return False
			End If

			Return True
		Catch

			Return False
		End Try
	End Function

	''' <summary>
	''' Enables Up only when the control is enabled, not already at Maximum, and one more step stays
	''' within Maximum. For example, with Value 250 and Maximum 255, an Increment of 5 gives 255 and
	''' enables the command. An Increment of 10 overflows Byte, and the Catch reports False.
	''' </summary>
	Private Shared Sub cmdUp_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			Try
				e.CanExecute = numUpDown.IsEnabled _
					AndAlso (Not numUpDown.IsMaximum) _
					AndAlso ((numUpDown.Value + numUpDown.Increment) <= numUpDown.Maximum)
			Catch
				e.CanExecute = False
			End Try
		End If
	End Sub

	''' <summary>
	''' Pulls focus into the TextBox and commits any pending typed text to Value before stepping.
	''' With Increment 1, typing 200 and then pressing Up therefore gives 201, not a step from the
	''' previous Value.
	''' </summary>
	Private Shared Sub cmdUp_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim txtBox As TextBox
		If numUpDown IsNot Nothing Then
			Try
				With numUpDown
					txtBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
					If txtBox IsNot Nothing Then
						txtBox.Focus()
						txtBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
					End If

					.GotoVisualState(VisualStatesEnum.FocusedState)

					' Typed text committed above can already sit on Maximum, so the step is checked
					' again. An overflowing step throws here and the Catch swallows it, leaving Value
					' unchanged.
					If .Value + .Increment <= .Maximum Then .Value += .Increment
				End With
			Catch
			End Try
		End If
	End Sub
	''' <summary>
	''' Mirror of cmdUp_CanExecute. With Value 3 and Increment 5, the subtraction would go below
	''' zero, which throws for Byte, so the Catch reports False.
	''' </summary>
	Private Shared Sub cmdDown_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			Try
				e.CanExecute = numUpDown.IsEnabled _
					AndAlso (Not numUpDown.IsMinimum) _
					AndAlso numUpDown.Value - numUpDown.Increment >= numUpDown.Minimum
			Catch
				e.CanExecute = False
			End Try
		End If
	End Sub

	''' <summary>
	''' Same commit-then-step sequence as cmdUp_Executed, in the downward direction.
	''' </summary>
	Private Shared Sub cmdDown_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim txtBox As TextBox
		If numUpDown IsNot Nothing Then
			Try
				With numUpDown
					txtBox = TryCast(.GetTemplateChild("PART_Value"), TextBox)
					If txtBox IsNot Nothing Then
						txtBox.Focus()
						txtBox.GetBindingExpression(TextBox.TextProperty).UpdateSource()
					End If

					.GotoVisualState(VisualStatesEnum.FocusedState)

					' A step that would go below zero throws, and the outer Catch leaves Value
					' unchanged. With Value 3 and Increment 5, Value stays 3.
					If .Value - .Increment >= .Minimum Then .Value -= .Increment

				End With
			Catch
			End Try
		End If
	End Sub
	''' <summary>
	''' Runs the binding's validation rules on the current text without writing to Value. It then
	''' copies the TextBox's Validation.HasError into this control's HasError, so the error flag
	''' follows each keystroke even when the binding updates its source later.
	''' </summary>
	Private Sub txtValue_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
		Try
			Dim txtBox As TextBox = CType(sender, TextBox)

			txtBox.GetBindingExpression(TextBox.TextProperty).ValidateWithoutUpdate()

			Me.SetValue(HasErrorPropertyKey, CType(txtBox.GetValue(Validation.HasErrorProperty), Boolean))
		Catch
		End Try
	End Sub
	''' <summary>
	''' Passes keyboard focus on to the TextBox so that typing goes into it rather than staying on
	''' the outer control.
	''' </summary>
	Private Sub ByteUpDown_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		Dim txtVal As TextBox
		If numUpDown IsNot Nothing Then
			Try
				With numUpDown
					txtVal = TryCast(.GetTemplateChild("PART_Value"), TextBox)

					If txtVal IsNot Nothing Then
						txtVal.Focus()
					End If

					.GotoVisualState(ByteUpDown.VisualStatesEnum.FocusedState)
				End With
			Catch
			End Try
		End If
	End Sub
	Private Sub ByteUpDown_LostKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			CheckVisualStates(numUpDown, numUpDown.Value)
		End If
	End Sub
	''' <summary>
	''' MouseOver is shown only when nothing inside has keyboard focus, so hovering does not replace
	''' the Focused look.
	''' </summary>
	Private Sub ByteUpDown_MouseEnter(sender As Object, e As MouseEventArgs) Handles Me.MouseEnter
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			With numUpDown
				If .IsEnabled And (Not .IsKeyboardFocusWithin) Then
					.GotoVisualState(VisualStatesEnum.MouseOverState)
				End If
			End With
		End If
	End Sub
	''' <summary>
	''' Skipped while disabled, so the Disabled state set by CheckVisualStates stays in place.
	''' </summary>
	Private Sub ByteUpDown_MouseLeave(sender As Object, e As MouseEventArgs) Handles Me.MouseLeave
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			With numUpDown
				If .IsEnabled Then
					CheckVisualStates(numUpDown, .Value)
				End If
			End With
		End If
	End Sub
	Private Sub ByteUpDown_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
		Dim numUpDown As ByteUpDown = TryCast(sender, ByteUpDown)
		If numUpDown IsNot Nothing Then
			CheckVisualStates(numUpDown, numUpDown.Value)
		End If
	End Sub
	''' <summary>
	''' Runs on key release, so each Up or Down arrow press gives one step. Marking the event
	''' handled keeps the TextBox and ancestors from acting on the same key.
	''' </summary>
	Private Sub ByteUpDown_PreviewKeyUp(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.PreviewKeyUp
		If Me.IsEnabled Then
			Select Case e.Key
				Case Key.Up
					cmdUp.Execute(Nothing, Me)
					e.Handled = True
				Case Key.Down
					cmdDown.Execute(Nothing, Me)
					e.Handled = True
				Case Else
					'Ignore this key
			End Select

		End If
	End Sub
	''' <summary>
	''' Wires the template parts together: it configures both validation rules from the current
	''' properties, builds the value binding, and hooks TextChanged. It then assigns the shared
	''' commands to the RepeatButtons and sets the initial visual state.
	''' </summary>
	Public Overrides Sub OnApplyTemplate()
		Dim txtVal As TextBox
		Dim incrementUp As RepeatButton

		Dim incrementDown As RepeatButton

		MyBase.OnApplyTemplate()
		txtVal = TryCast(GetTemplateChild("PART_Value"), TextBox)

		If txtVal IsNot Nothing Then
			Try
				With byteValidationRule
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
				If ErrorTemplate IsNot Nothing Then
					txtVal.SetValue(Validation.ErrorTemplateProperty, ErrorTemplate)
				End If

				' Built only after the rules are configured, because the binding validates on
				' target update and would otherwise report messages or bounds that are out of
				' date.
				RefreshBinding(txtVal)

				' Removing the handler before adding it keeps a reapplied template from attaching
				' it twice.
				RemoveHandler txtVal.TextChanged, AddressOf txtValue_TextChanged
				AddHandler txtVal.TextChanged, AddressOf txtValue_TextChanged
			Catch
			End Try
		End If

		' Only sets flags to True and stops at the first match. When Value equals Minimum,
		' IsMaximum is left unchanged, even if Maximum is the same number.
		Select Case Value
			Case Minimum
				SetValue(IsMinimumPropertyKey, True)
			Case Maximum
				SetValue(IsMaximumPropertyKey, True)
		End Select

		incrementUp = TryCast(GetTemplateChild("PART_IncrementUp"), RepeatButton)
		If incrementUp IsNot Nothing Then
			incrementUp.Command = cmdUp
		End If

		incrementDown = TryCast(GetTemplateChild("PART_IncrementDown"), RepeatButton)
		If incrementDown IsNot Nothing Then
			incrementDown.Command = cmdDown
		End If
		CheckVisualStates(Me, Value)
	End Sub
	''' <summary>
	''' Uses the control's current ValueFormat.
	''' </summary>
	Private Sub RefreshBinding(ByRef txtValue As TextBox)
		RefreshBinding(txtValue, ValueFormat)
	End Sub
	''' <summary>
	''' Builds a fresh binding from the TextBox's Text to this control's Value. The FindAncestor
	''' lookup at level 1 starts from the TextBox inside the template and resolves to the ByteUpDown
	''' that owns it.
	''' </summary>
	Private Sub RefreshBinding(ByRef txtValue As TextBox, valueFormat As String)
		Dim uiLang As XmlLanguage = Language
		If txtValue IsNot Nothing Then
			Try
				Dim numBinding As New Binding()

				With numBinding
					.RelativeSource = New RelativeSource(RelativeSourceMode.FindAncestor, GetType(ByteUpDown), 1)
					.Path = New PropertyPath("Value")
					.Mode = BindingMode.TwoWay
					' Check if UpdateSourceTrigger set on base class
					'  If it is, use value set; otherwise set to "PropertyChanged"
					'  so that textbox reacts as expected
					Dim valueBinding As Binding = BindingOperations.GetBinding(Me, ByteUpDown.ValueProperty)
					If valueBinding IsNot Nothing Then
						.UpdateSourceTrigger = valueBinding.UpdateSourceTrigger
					Else
						.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
					End If
					' Raises Validation.Error events on the TextBox when a rule fails, so
					' listeners up the tree can react.
					.NotifyOnValidationError = True

					' With no language tag set on the control or above it, parsing and formatting use
					' the thread's current culture; WPF's own default Language, en-US, is not a set tag.
					If uiLang.ToString.Length > 0 AndAlso DependencyPropertyHelper.GetValueSource(Me, LanguageProperty).BaseValueSource <> BaseValueSource.Default Then
						.ConverterCulture = uiLang.GetSpecificCulture
					Else
						.ConverterCulture = New CultureInfo(CultureInfo.CurrentCulture.Name)
					End If

					' The format is applied when Value is shown as text; a null format shows the
					' plain number.
					.StringFormat = valueFormat

					' The rules are the instances owned by this control, so later changes to their
					' bounds or messages reach this binding.
					If Not .ValidationRules.Contains(byteValidationRule) Then
						.ValidationRules.Add(byteValidationRule)
					End If
					If Not .ValidationRules.Contains(rangeValidationRule) Then
						.ValidationRules.Add(rangeValidationRule)
					End If
				End With

				' Clearing first detaches the old binding and its validation errors before the
				' rebuilt one takes effect.
				BindingOperations.ClearBinding(txtValue, TextBox.TextProperty)
				txtValue.SetBinding(TextBox.TextProperty, numBinding)
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Sets one state in each state group. CommonStates becomes Disabled or Normal, and, when
	''' enabled, FocusStates follows focus anywhere inside the control.
	''' </summary>
	Private Shared Sub CheckVisualStates(numUpDown As ByteUpDown, currentValue As Byte)

		With numUpDown

			If Not .IsEnabled Then
				.GotoVisualState(ByteUpDown.VisualStatesEnum.DisabledState)
			Else
				.GotoVisualState(ByteUpDown.VisualStatesEnum.NormalState)

				If .IsKeyboardFocusWithin OrElse .IsKeyboardFocused Then
					.GotoVisualState(ByteUpDown.VisualStatesEnum.FocusedState)
				Else
					.GotoVisualState(ByteUpDown.VisualStatesEnum.UnfocusedState)
				End If

			End If
		End With
	End Sub

	''' <summary>
	''' Uses transitions, so a template's VisualTransitions animate the change. The strings must
	''' match the TemplateVisualState names the template declares.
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
End Class
