' A spin-style date editor: a templated DatePicker holds the date, and two RepeatButtons or the Up
' and Down keys move it by a chosen number of days, months or years. OnApplyTemplate binds the
' inner picker's properties to this control's dependency properties. SelectedDate is bound two-way
' and checked by a per-instance DateTimeRangeValidationRule, which is kept in step with
' DisplayDateStart, DisplayDateEnd, the blackout dates and the error message. Each SelectedDate
' change updates the IsMinimum and IsMaximum flags from UpDownBase. The shared cmdUp and cmdDown
' CanExecute handlers read those flags together with a trial step. Focus, mouse and enabled
' changes drive the visual states, and the watermark is pushed into the picker's text box while
' the date is empty.
Imports System
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Media

''' <summary>
''' The part and state names declared here are the exact strings used by GetTemplateChild in
''' OnApplyTemplate and the handlers, and by GotoVisualState, so a replacement template must use the
''' same names for the parts to be wired up.
''' </summary>
<TemplateVisualState(Name:="Normal", GroupName:="CommonStates"),
 TemplateVisualState(Name:="MouseOver", GroupName:="CommonStates"),
 TemplateVisualState(Name:="Disabled", GroupName:="CommonStates"),
 TemplateVisualState(Name:="Focused", GroupName:="FocusStates"),
 TemplateVisualState(Name:="Unfocused", GroupName:="FocusStates"),
 TemplatePart(Name:="PART_DatePicker", Type:=GetType(DatePicker)),
 TemplatePart(Name:="PART_IncrementUp", Type:=GetType(RepeatButton)),
 TemplatePart(Name:="PART_IncrementDown", Type:=GetType(RepeatButton))>
<DefaultProperty("SelectedDate")>
Public Class DatePickerUpDown
    Inherits UpDownBase

#Region "DatePickerUpDown Properties"
    ''' <summary>
    ''' Nullable, with Nothing as the default. Its changed callback keeps DisplayDate, Text and the
    ''' IsMinimum/IsMaximum flags in step and raises SelectedDateChanged. The inner DatePicker reads
    ''' and edits this value through the two-way binding built in OnApplyTemplate.
    ''' </summary>
    Public Shared ReadOnly SelectedDateProperty As DependencyProperty = DependencyProperty.Register("SelectedDate", GetType(DateTime?), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(New DateTime?, New PropertyChangedCallback(AddressOf onSelectedDateChanged)), AddressOf ValidateNullableDateTimeValue)
    ''' <summary>
    ''' Gets/sets the date of the DatePickerUpDown; The content of the DatePickerUpDown represents this property
    ''' </summary>
    <Category("Miscellaneous")>
    Public Property SelectedDate() As DateTime?
        Get
            Return CType(GetValue(DatePickerUpDown.SelectedDateProperty), DateTime?)
        End Get
        Set(ByVal value As DateTime?)
            SetValue(DatePickerUpDown.SelectedDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Lower bound for stepping. When it is Nothing, the step handlers and boundary checks use
    ''' DateTime.MinValue instead. The changed callback copies it to the range validation rule, and
    ''' OnApplyTemplate binds the picker's own DisplayDateStart to it one way.
    ''' </summary>
    Public Shared ReadOnly DisplayDateStartProperty As DependencyProperty = DependencyProperty.Register("DisplayDateStart", GetType(Nullable(Of DateTime)), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(New Nullable(Of DateTime), New PropertyChangedCallback(AddressOf onDisplayDateStartChanged)), AddressOf ValidateNullableDateTimeValue)
    ''' <summary>
    ''' Gets/sets the start of selectable DateTimes of this DatePickerUpDown.
    ''' </summary>
    <Category("Common")>
    Public Property DisplayDateStart() As DateTime?
        Get
            Return CType(GetValue(DatePickerUpDown.DisplayDateStartProperty), DateTime?)
        End Get
        Set(ByVal value As DateTime?)
            SetValue(DatePickerUpDown.DisplayDateStartProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Upper bound for stepping. When it is Nothing, the step handlers and boundary checks fall
    ''' back to DateTime.MaxValue. The changed callback copies it to the range validation rule, and
    ''' the picker receives it through a one-way binding.
    ''' </summary>
    Public Shared ReadOnly DisplayDateEndProperty As DependencyProperty = DependencyProperty.Register("DisplayDateEnd", GetType(Nullable(Of DateTime)), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(New Nullable(Of DateTime), New PropertyChangedCallback(AddressOf onDisplayDateEndChanged)), AddressOf ValidateNullableDateTimeValue)
    ''' <summary>
    ''' Gets/sets the end of selectable DateTimes of this DatePickerUpDown.
    ''' </summary>
    <Category("Common")>
    Public Property DisplayDateEnd() As DateTime?
        Get
            Return CType(GetValue(DatePickerUpDown.DisplayDateEndProperty), DateTime?)
        End Get
        Set(ByVal value As DateTime?)
            SetValue(DatePickerUpDown.DisplayDateEndProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' onSelectedDateChanged sets this to each new non-empty date, so the picker's calendar follows
    ''' the current selection. The picker reads it through a one-way binding, and clearing
    ''' SelectedDate leaves it unchanged.
    ''' </summary>
    Public Shared ReadOnly DisplayDateProperty As DependencyProperty = DependencyProperty.Register("DisplayDate", GetType(Nullable(Of DateTime)), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(New Nullable(Of DateTime), New PropertyChangedCallback(AddressOf onDisplayDateChanged)), AddressOf ValidateNullableDateTimeValue)
    ''' <summary>
    ''' Gets/sets the month displayed by this DatePickerUpDown.
    ''' </summary>
    <Category("Common")>
    Public Property DisplayDate() As DateTime?
        Get
            Return CType(GetValue(DatePickerUpDown.DisplayDateProperty), DateTime?)
        End Get
        Set(ByVal value As DateTime?)
            SetValue(DatePickerUpDown.DisplayDateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Flows one way to the picker's SelectedDateFormat. Its validator only checks that the value
    ''' converts to an integer.
    ''' </summary>
    Public Shared ReadOnly SelectedDateFormatProperty As DependencyProperty = DependencyProperty.Register("SelectedDateFormat", GetType(DatePickerFormat), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(DatePickerFormat.Short), AddressOf ValidateDatePickerFormatValue)
    ''' <summary>
    ''' This property is used to get/set the format of the selected date.  The
    ''' following settings are supported:
    ''' 
    ''' Short - 2/1/2008
    ''' Long  - Friday, February 01, 2008
    ''' </summary>
    <Category("Common")>
    Public Property SelectedDateFormat() As DatePickerFormat
        Get
            Return CType(GetValue(DatePickerUpDown.SelectedDateFormatProperty), DatePickerFormat)
        End Get
        Set(ByVal value As DatePickerFormat)
            SetValue(DatePickerUpDown.SelectedDateFormatProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The default is read from CultureInfo.CurrentCulture once, when this shared field is
    ''' initialised. A culture change made later therefore does not alter the default seen by new
    ''' instances.
    ''' </summary>
    Public Shared ReadOnly FirstDayOfWeekProperty As DependencyProperty = DependencyProperty.Register("FirstDayOfWeek", GetType(DayOfWeek), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(CultureInfo.CurrentCulture.DateTimeFormat.FirstDayOfWeek), AddressOf ValidateDayOfWeekValue)
    ''' <summary>
    ''' This property is used to get/set the first day of the week.
    ''' </summary>
    <Category("Common")>
    Public Property FirstDayOfWeek() As DayOfWeek
        Get
            Return CType(GetValue(DatePickerUpDown.FirstDayOfWeekProperty), DayOfWeek)
        End Get
        Set(ByVal value As DayOfWeek)
            SetValue(DatePickerUpDown.FirstDayOfWeekProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Passed one way to the picker, so setting it here opens or closes the drop-down. The picker
    ''' opening or closing by itself is not written back into this property.
    ''' </summary>
    Public Shared ReadOnly IsDropDownOpenProperty As DependencyProperty = DependencyProperty.Register("IsDropDownOpen", GetType(Boolean), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(False), AddressOf ValidateBooleanValue)
    ''' <summary>
    ''' Gets/sets the whether or not the drop down is currently open.
    ''' </summary>
    <Category("Common")>
    Public Property IsDropDownOpen() As Boolean
        Get
            Return CType(GetValue(DatePickerUpDown.IsDropDownOpenProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(DatePickerUpDown.IsDropDownOpenProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True and reaches the picker only through the one-way binding set in
    ''' OnApplyTemplate.
    ''' </summary>
    Public Shared ReadOnly IsTodayHighlightedProperty As DependencyProperty = DependencyProperty.Register("IsTodayHighlighted", GetType(Boolean), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(True), AddressOf ValidateBooleanValue)
    ''' <summary>
    ''' Gets/sets whether or not to highlight today's date.
    ''' </summary>
    <Category("Common")>
    Public Property IsTodayHighlighted() As Boolean
        Get
            Return CType(GetValue(DatePickerUpDown.IsTodayHighlightedProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(DatePickerUpDown.IsTodayHighlightedProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Filled from two sides: onSelectedDateChanged writes each new date converted to a string, and
    ''' the OneWayToSource binding writes the picker's own text into it.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty = DependencyProperty.Register("Text", GetType(String), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(String.Empty))
    ''' <summary>
    ''' Gets/sets the text that represents the selected date.
    ''' </summary>
    <Category("Common")>
    Public Property Text() As String
        Get
            Return CType(GetValue(DatePickerUpDown.TextProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DatePickerUpDown.TextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Has no default and no validator; whatever value is set, Nothing included, is passed as is to
    ''' the picker's CalendarStyle by a one-way binding.
    ''' </summary>
    Public Shared ReadOnly CalendarStyleProperty As DependencyProperty = DependencyProperty.Register("CalendarStyle", GetType(System.Windows.Style), GetType(DatePickerUpDown))
    ''' <summary>
    ''' Style to apply to the drop down calendar
    ''' </summary>
    <Category("Miscellaneous")>
    Public Property CalendarStyle() As System.Windows.Style
        Get
            Return CType(GetValue(DatePickerUpDown.CalendarStyleProperty), System.Windows.Style)
        End Get
        Set(ByVal value As System.Windows.Style)
            SetValue(DatePickerUpDown.CalendarStyleProperty, value)
        End Set
    End Property

    ' default increment to Days
    Public Shared ReadOnly IncrementTypeProperty As DependencyProperty = DependencyProperty.Register("IncrementType", GetType(IncrementTypeEnum), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(IncrementTypeEnum.Days), AddressOf ValidateIncrementTypeValue)
    ''' <summary>
    ''' Determines which value is increment when the up or down button is clicked.        
    ''' </summary>
    Public Enum IncrementTypeEnum
        Days
        Months
        Years
    End Enum

    ''' <summary>
    ''' Selects which date part GetDateTimeByIncrement changes on each step; Increment says by how
    ''' much.
    ''' </summary>
    <Category("Miscellaneous")>
    Public Property IncrementType() As IncrementTypeEnum
        Get
            Return CType(GetValue(DatePickerUpDown.IncrementTypeProperty), IncrementTypeEnum)
        End Get
        Set(ByVal value As IncrementTypeEnum)
            SetValue(DatePickerUpDown.IncrementTypeProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Step size for each press. The validator rejects zero and negative values, and the down
    ''' handlers step backwards by negating it, so Increment 3 gives a step of -3. The changed
    ''' callback takes no action.
    ''' </summary>
    Public Shared ReadOnly IncrementProperty As DependencyProperty = DependencyProperty.Register("Increment", GetType(Integer), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(1, New PropertyChangedCallback(AddressOf onIncrementChanged)), AddressOf ValidateIncrementValue)
    ''' <summary>
    ''' Gets/sets how far the SelectedDate will increment (or decrement) when the
    ''' up and down buttons are clicked.
    ''' </summary>

    <Category("Miscellaneous")>
    Public Property Increment() As Integer
        Get
            Return CType(GetValue(DatePickerUpDown.IncrementProperty), Integer)
        End Get
        Set(ByVal value As Integer)
            SetValue(DatePickerUpDown.IncrementProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Shown in the picker's empty text box by CheckSelectedDateForNothing. Its changed callback
    ''' reapplies it at once when the template is already applied.
    ''' </summary>
    Public Shared ReadOnly DatePickerWatermarkProperty As DependencyProperty = DependencyProperty.Register("DatePickerWatermark", GetType(String), GetType(DatePickerUpDown), New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf onDatePickerWatermarkChanged)))
    ''' <summary>
    ''' Watermark to display if SelectedDate is currently empty.
    ''' </summary>
    <Category("Miscellaneous")>
    Public Property DatePickerWatermark() As String
        Get
            Return CType(GetValue(DatePickerUpDown.DatePickerWatermarkProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DatePickerUpDown.DatePickerWatermarkProperty, value)
        End Set
    End Property


#Region "DatePickerUpDown events"
    ''' <summary>
    ''' Bubbling event carrying the old and new SelectedDate. It is raised from
    ''' onSelectedDateChanged after the boundary flags are updated, so handlers already see
    ''' IsMinimum and IsMaximum for the new date.
    ''' </summary>
    Public Shared ReadOnly SelectedDateChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedDateChanged", RoutingStrategy.Bubble, GetType(RoutedPropertyChangedEventHandler(Of DateTime?)), GetType(DatePickerUpDown))
    ''' <summary>
    ''' Handlers are kept in the element's routed-handler store under SelectedDateChangedEvent, so
    ''' this event syntax and UIElement.AddHandler with the routed event both add to the same list.
    ''' </summary>
    Public Custom Event SelectedDateChanged As RoutedPropertyChangedEventHandler(Of DateTime?)
        AddHandler(ByVal value As RoutedPropertyChangedEventHandler(Of DateTime?))
            Me.AddHandler(SelectedDateChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedPropertyChangedEventHandler(Of DateTime?))
            Me.RemoveHandler(SelectedDateChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of DateTime?))
        End RaiseEvent
    End Event

#End Region

#End Region

#Region "DatePickerUpDown ICommands"
    ''' <summary>
    ''' Created once in the shared constructor and shared by every instance. Which control steps is
    ''' decided by the command target that reaches the class command binding.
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
    ''' Gives the class its default style from Themes/Generic.xaml, binds the shared commands to
    ''' their handlers, and hooks the base class's settings to this class's callbacks.
    ''' </summary>
    Shared Sub New()
        ' Without this override, the style lookup would use the base class's key rather than a
        ' style keyed to DatePickerUpDown.
        DefaultStyleKeyProperty.OverrideMetadata(GetType(DatePickerUpDown), New FrameworkPropertyMetadata(GetType(DatePickerUpDown)))

        ' The commands name UpDownBase as their owner, but the bindings are registered only for
        ' DatePickerUpDown, so the handlers run for this class and its subclasses. OnApplyTemplate
        ' gives the same commands to the template's repeat buttons, and PreviewKeyUp executes
        ' them.
        _cmdUp = New RoutedCommand("cmdUp", GetType(UpDownBase))
        _cmdDown = New RoutedCommand("cmdDown", GetType(UpDownBase))
        CommandManager.RegisterClassCommandBinding(GetType(DatePickerUpDown), New CommandBinding(_cmdUp, AddressOf cmdUp_Executed, AddressOf cmdUp_CanExecute))
        CommandManager.RegisterClassCommandBinding(GetType(DatePickerUpDown), New CommandBinding(_cmdDown, AddressOf cmdDown_Executed, AddressOf cmdDown_CanExecute))

        ' Both overrides replace the base metadata for this type only. Their callbacks forward
        ' each new value to the inner picker or to rangeDateTimeValidationRule.
        ErrorTemplateProperty.OverrideMetadata(GetType(DatePickerUpDown), New FrameworkPropertyMetadata(AddressOf onErrorTemplateChanged))
        ErrorMessageOnValueOutOfRangeProperty.OverrideMetadata(GetType(DatePickerUpDown), New FrameworkPropertyMetadata(AddressOf ErrorMessageOnValueOutOfRangePropertyChanged))
    End Sub


#End Region

#Region "Callbacks"

    ''' <summary>
    ''' Copies the base class's out-of-range message onto the validation rule, so the next failed
    ''' range check reports it. A value that cannot be converted to String is dropped by the empty
    ''' Catch.
    ''' </summary>
    Private Shared Sub ErrorMessageOnValueOutOfRangePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dateTimeUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dateTimeUpDown IsNot Nothing Then
            Try
                dateTimeUpDown.rangeDateTimeValidationRule.ErrorMessage = CStr(e.NewValue)
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub onErrorTemplateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim dtp As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtp IsNot Nothing Then
            Dim dtPicker As DatePicker = TryCast(dtp.GetTemplateChild("PART_DatePicker"), DatePicker)
            If dtPicker IsNot Nothing Then
                Try
                    ' Applies the error template to the inner picker once the template has been
                    ' applied; before that, OnApplyTemplate applies it. A cast failure is ignored.
                    dtPicker.SetValue(Validation.ErrorTemplateProperty, CType(e.NewValue, ControlTemplate))
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' One rule per control instance, added to the inner SelectedDate binding in OnApplyTemplate.
    ''' Its start, end, blackout collection and message are kept current by the bound-changed
    ''' callbacks, by OnApplyTemplate and by the blackout-date methods.
    ''' </summary>
    Private rangeDateTimeValidationRule As New DateTimeRangeValidationRule()


    ''' <summary>
    ''' Runs after SelectedDate changes from any source: code, an outer binding, the inner picker's
    ''' two-way binding or a step command.
    ''' </summary>
    Private Shared Sub onSelectedDateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            With dtUpDown

                Dim dtPicker As DatePicker = TryCast(.GetTemplateChild("PART_DatePicker"), DatePicker)

                If dtPicker IsNot Nothing Then
                    ' Resets the inner text box's background to transparent on every change.
                    ' FindName returns Nothing when the part is absent, and the check below then
                    ' skips the reset.
                    Dim dtPickerTextBox As DatePickerTextBox = CType(dtPicker.Template.FindName("PART_TextBox", dtPicker), DatePickerTextBox)
                    If dtPickerTextBox IsNot Nothing Then
                        dtPickerTextBox.Background = Brushes.Transparent
                    End If
                End If


                Dim oldDateValue As DateTime? = CType(e.OldValue, DateTime?)
                Dim newDateValue As DateTime? = CType(e.NewValue, DateTime?)

                ' An empty date clears both boundary flags and leaves DisplayDate alone. The
                ' CanExecute handlers already report False when no date is set.
                If newDateValue.HasValue Then
                    .DisplayDate = newDateValue
                    ' VB's implicit conversion turns the date into a string here. The
                    ' OneWayToSource binding can later overwrite Text with the picker's own
                    ' formatted text.
                    .Text = newDateValue.Value
                Else
                    .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                    .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                End If

                If newDateValue.HasValue Then
                    ' Missing bounds fall back to the full DateTime range, and the comparisons are
                    ' exact, so the time of day must match too. Example: DisplayDateStart is
                    ' Nothing and DisplayDateEnd equals the new date; MinDate becomes
                    ' DateTime.MinValue, so the third branch sets IsMaximum True and IsMinimum
                    ' False. When start and end are the same date and the selection equals it,
                    ' both flags become True and both buttons disable.
                    Dim MinDate As DateTime? = If(.DisplayDateStart.HasValue, .DisplayDateStart, New DateTime?(DateTime.MinValue))
                    Dim MaxDate As DateTime? = If(.DisplayDateEnd.HasValue, .DisplayDateEnd, New DateTime?(DateTime.MaxValue))
                    If newDateValue.Value = MinDate.Value And newDateValue.Value = MaxDate.Value Then
                        .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                        .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                    ElseIf newDateValue.Value = MinDate.Value Then
                        .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                        .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                    ElseIf newDateValue.Value = MaxDate.Value Then
                        .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                        .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                    Else
                        .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                        .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                    End If
                End If

                .RaiseEvent(New RoutedPropertyChangedEventArgs(Of DateTime?)(oldDateValue, newDateValue, DatePickerUpDown.SelectedDateChangedEvent))
            End With
        End If
    End Sub

    ''' <summary>
    ''' When this runs, DisplayDateStart already holds the new value, so the MinDate below reads it.
    ''' Only IsMinimum is recomputed, and only while a date is selected. The rule receives the raw
    ''' value, Nothing included.
    ''' </summary>
    Private Shared Sub onDisplayDateStartChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then

            Dim newDisplayDateStartValue As DateTime? = CType(e.NewValue, DateTime?)
            With dtUpDown
                If .SelectedDate.HasValue Then
                    Dim MinDate As DateTime? = If(.DisplayDateStart.HasValue, .DisplayDateStart, New DateTime?(DateTime.MinValue))
                    If .SelectedDate.Value = MinDate.Value Then
                        .SetValue(UpDownBase.IsMinimumPropertyKey, True)
                    Else
                        .SetValue(UpDownBase.IsMinimumPropertyKey, False)
                    End If
                End If
            End With
            dtUpDown.rangeDateTimeValidationRule.DateTimeStart = newDisplayDateStartValue
        End If


    End Sub

    ''' <summary>
    ''' Counterpart of onDisplayDateStartChanged: only IsMaximum is recomputed against the new end,
    ''' and the rule gets the new end even when it is Nothing.
    ''' </summary>
    Private Shared Sub onDisplayDateEndChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then

            Dim newDisplayDateEndValue As DateTime? = CType(e.NewValue, DateTime?)
            With dtUpDown
                If .SelectedDate.HasValue Then
                    Dim MaxDate As DateTime? = If(.DisplayDateEnd.HasValue, .DisplayDateEnd, New DateTime?(DateTime.MaxValue))
                    If .SelectedDate.Value = MaxDate.Value Then
                        .SetValue(UpDownBase.IsMaximumPropertyKey, True)
                    Else
                        .SetValue(UpDownBase.IsMaximumPropertyKey, False)
                    End If
                End If
            End With
            dtUpDown.rangeDateTimeValidationRule.DateTimeEnd = newDisplayDateEndValue
        End If

    End Sub

    ''' <summary>
    ''' Registered as the callback for DisplayDate but takes no action; DisplayDate reaches the
    ''' picker only through its binding.
    ''' </summary>
    Private Shared Sub onDisplayDateChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    Private Shared Sub onIncrementChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
    End Sub

    ''' <summary>
    ''' Does nothing before the template is applied, because GetTemplateChild then returns Nothing.
    ''' The Loaded handlers apply the watermark at that later point.
    ''' </summary>
    Private Shared Sub onDatePickerWatermarkChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            With dtUpDown
                Dim dtPicker As DatePicker = TryCast(.GetTemplateChild("PART_DatePicker"), DatePicker)
                If dtPicker IsNot Nothing Then
                    .CheckSelectedDateForNothing(dtPicker)
                End If
            End With
        End If
    End Sub
#End Region


#Region "DatePickerUpDown Validation Rules"

    ''' <summary>
    ''' Each validator below only tries a conversion and reports whether it threw. Only
    ''' ValidateIncrementValue also checks a range. Nothing passes here, because it converts to an
    ''' empty DateTime?.
    ''' </summary>
    Private Shared Function ValidateNullableDateTimeValue(ByVal value As Object) As Boolean
        Try
            Dim dTime As DateTime? = CType(value, DateTime?)
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Shared Function ValidateDatePickerFormatValue(ByVal value As Object) As Boolean
        Try
            Dim intFormat = CInt(value)
            Return True
        Catch
            Return False
        End Try
    End Function
    Private Shared Function ValidateDayOfWeekValue(ByVal value As Object) As Boolean
        Try
            Dim intFormat = CInt(value)
            Return True
        Catch
            Return False
        End Try
    End Function
    Private Shared Function ValidateIncrementTypeValue(ByVal value As Object) As Boolean
        Dim intFormat As Integer
        Try
            intFormat = CInt(value)
            Return True
        Catch
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rejects zero and negatives, so every step moves away from the current date. A rejected value
    ''' makes SetValue throw ArgumentException and leaves Increment unchanged.
    ''' </summary>
    Private Shared Function ValidateIncrementValue(ByVal value As Object) As Boolean
        Dim intFormat As Integer
        Try
            intFormat = CInt(value)
            If intFormat <= 0 Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function
    Private Shared Function ValidateBooleanValue(ByVal value As Object) As Boolean
        Try
            Dim boolVal = CBool(value)
            Return True
        Catch
            Return False
        End Try
    End Function
#End Region


#Region "DatePickerUpDown Up and Down buttons handlers"

    ''' <summary>
    ''' Enables the up button only when a date is selected, the control is enabled, IsMaximum is
    ''' False and one trial step stays within DisplayDateEnd or DateTime.MaxValue. Example: with
    ''' Days, Increment 7 and a date three days before the end, the step lands four days past the
    ''' end, so CanExecute is False even though IsMaximum is False. A step beyond DateTime.MaxValue
    ''' throws inside the Try and also gives False. Blackout dates are not considered here.
    ''' </summary>
    Private Shared Sub cmdUp_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            If dtUpDown.SelectedDate.HasValue Then
                Try
                    Dim MaxDate As DateTime = If(dtUpDown.DisplayDateEnd.HasValue, dtUpDown.DisplayDateEnd, New DateTime?(DateTime.MaxValue)).Value
                    e.CanExecute = dtUpDown.IsEnabled AndAlso Not dtUpDown.IsMaximum AndAlso Not (dtUpDown.GetDateTimeByIncrement(dtUpDown.SelectedDate.Value, dtUpDown.IncrementType, dtUpDown.Increment) > MaxDate)
                Catch
                    e.CanExecute = False
                End Try
            Else
                e.CanExecute = False
            End If
        End If
    End Sub

    Private Shared Sub cmdUp_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown.SelectedDate.HasValue AndAlso dtUpDown IsNot Nothing Then
            With dtUpDown
                Dim dtPicker As DatePicker = TryCast(.GetTemplateChild("PART_DatePicker"), DatePicker)
                ' Focuses the picker and pushes its pending value through UpdateSource before
                ' stepping. Text typed but not yet committed by the LostFocus trigger therefore
                ' becomes SelectedDate first, and the step starts from it.
                dtPicker.Focus()
                dtPicker.GetBindingExpression(DatePicker.SelectedDateProperty).UpdateSource()
                dtUpDown.GotoVisualState(VisualStatesEnum.FocusedState)

                Try
                    ' A single step from the current date, compared with DisplayDateEnd or
                    ' DateTime.MaxValue. An overflow throws, and the Catch returns with
                    ' SelectedDate unchanged.
                    Dim _tempValue As DateTime = .GetDateTimeByIncrement(.SelectedDate.Value, .IncrementType, .Increment)
                    Dim MaxDate As DateTime = If(.DisplayDateEnd.HasValue, .DisplayDateEnd, New DateTime?(DateTime.MaxValue)).Value

                    If _tempValue <= MaxDate Then
                        If dtPicker.BlackoutDates Is Nothing Then
                            .SelectedDate = _tempValue
                        Else
                            ' Skips blackout dates by repeating the same step until a free date is
                            ' found. Example: Days, Increment 1, and a blackout range covering the
                            ' next two days lands on the third day. If the search passes MaxDate,
                            ' the handler returns and SelectedDate keeps its old value.
                            While dtPicker.BlackoutDates.Contains(_tempValue)
                                _tempValue = .GetDateTimeByIncrement(_tempValue, .IncrementType, .Increment)
                                If _tempValue > MaxDate Then
                                    Return
                                End If
                            End While
                            .SelectedDate = _tempValue
                        End If
                    End If
                Catch
                    Return
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Mirror of cmdUp_CanExecute. The trial step uses the negated Increment and is compared with
    ''' DisplayDateStart or DateTime.MinValue, and IsMinimum gates it instead of IsMaximum.
    ''' </summary>
    Private Shared Sub cmdDown_CanExecute(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            If dtUpDown.SelectedDate.HasValue Then
                Try
                    Dim MinDate As DateTime = If(dtUpDown.DisplayDateStart.HasValue, dtUpDown.DisplayDateStart, New DateTime?(DateTime.MinValue)).Value
                    e.CanExecute = dtUpDown.IsEnabled AndAlso Not dtUpDown.IsMinimum AndAlso Not (dtUpDown.GetDateTimeByIncrement(dtUpDown.SelectedDate.Value, dtUpDown.IncrementType, (-1 * dtUpDown.Increment)) < MinDate)
                Catch
                    e.CanExecute = False
                End Try
            Else
                e.CanExecute = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as cmdUp_Executed, moving backwards. It commits the picker's pending value,
    ''' steps by minus Increment, then walks back past blackout dates. It gives up without a change
    ''' once a candidate falls before MinDate.
    ''' </summary>
    Private Shared Sub cmdDown_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown.SelectedDate.HasValue AndAlso dtUpDown IsNot Nothing Then
            With dtUpDown
                Dim dtPicker As DatePicker = TryCast(.GetTemplateChild("PART_DatePicker"), DatePicker)
                dtPicker.Focus()
                dtPicker.GetBindingExpression(DatePicker.SelectedDateProperty).UpdateSource()
                dtUpDown.GotoVisualState(VisualStatesEnum.FocusedState)

                Try
                    ' With Months and Increment 1, AddMonths clamps the day, so day 31 stepped
                    ' back into a 30-day month lands on day 30. The following step then starts
                    ' from day 30, not day 31.
                    Dim _tempValue As DateTime = .GetDateTimeByIncrement(.SelectedDate.Value, .IncrementType, (-1 * .Increment))
                    Dim MinDate As DateTime = If(.DisplayDateStart.HasValue, .DisplayDateStart, New DateTime?(DateTime.MinValue)).Value

                    If _tempValue >= MinDate Then
                        If dtPicker.BlackoutDates Is Nothing Then
                            .SelectedDate = _tempValue
                        Else
                            While dtPicker.BlackoutDates.Contains(_tempValue)
                                _tempValue = .GetDateTimeByIncrement(_tempValue, .IncrementType, (-1 * .Increment))
                                If _tempValue < MinDate Then Return
                            End While
                            .SelectedDate = _tempValue


                        End If
                    End If
                Catch
                    Return
                End Try
            End With
        End If

    End Sub

#End Region

#Region "DatePickerUpDown Events"

    ''' <summary>
    ''' Runs on each Loaded of the control. It applies the watermark, copies the picker's content
    ''' alignment to the picker's inner text box and clears that box's background, then sets the
    ''' visual states for the current enabled and focus state.
    ''' </summary>
    Private Sub DatePickerUpDown_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            Dim dtPicker As DatePicker = TryCast(dtUpDown.GetTemplateChild("PART_DatePicker"), DatePicker)
            If dtPicker IsNot Nothing Then
                CheckSelectedDateForNothing(dtPicker)
                Dim dtPickerTextBox As DatePickerTextBox = CType(dtPicker.Template.FindName("PART_TextBox", dtPicker), DatePickerTextBox)
                If dtPickerTextBox IsNot Nothing Then
                    dtPickerTextBox.HorizontalContentAlignment = dtPicker.HorizontalContentAlignment
                    dtPickerTextBox.VerticalContentAlignment = dtPicker.VerticalContentAlignment
                    dtPickerTextBox.Background = Brushes.Transparent
                End If
            End If
        End If
        CheckVisualStates(dtUpDown)

    End Sub


    ''' <summary>
    ''' Forwards keyboard focus to the picker's text box and puts the caret at the start with
    ''' nothing selected, then shows the Focused state. Any exception on the way is swallowed by the
    ''' empty Catch.
    ''' </summary>
    Private Sub DatePickerUpDown_GotKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.GotKeyboardFocus
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            Try
                With dtUpDown
                    Dim dtPicker As DatePicker = TryCast(dtUpDown.GetTemplateChild("PART_DatePicker"), DatePicker)
                    If dtPicker IsNot Nothing Then
                        Dim dtPickerTextBox As DatePickerTextBox = CType(dtPicker.Template.FindName("PART_TextBox", dtPicker), DatePickerTextBox)
                        If dtPickerTextBox IsNot Nothing Then
                            With dtPickerTextBox
                                .Focus()
                                .SelectionStart = 0
                                .SelectionLength = 0
                                dtUpDown.GotoVisualState(VisualStatesEnum.FocusedState)
                            End With
                        End If
                    End If
                End With
            Catch
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Recomputes the states, so losing focus shows Unfocused, or Disabled for a disabled control.
    ''' </summary>
    Private Sub DatePickerUpDown_LostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs) Handles Me.LostKeyboardFocus

        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            CheckVisualStates(dtUpDown)
        End If
    End Sub

    ''' <summary>
    ''' MouseOver is shown only while no keyboard focus is inside the control, so a focused control
    ''' keeps its Focused look under the mouse.
    ''' </summary>
    Private Sub DatePickerUpDown_MouseEnter(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseEnter
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            With dtUpDown
                If .IsEnabled And Not .IsKeyboardFocusWithin Then
                    .GotoVisualState(VisualStatesEnum.MouseOverState)
                End If
            End With
        End If
    End Sub
    ''' <summary>
    ''' A disabled control is left in Disabled. Otherwise the states are recomputed from focus,
    ''' which replaces MouseOver.
    ''' </summary>
    Private Sub DatePickerUpDown_MouseLeave(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseLeave
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            If dtUpDown.IsEnabled Then
                CheckVisualStates(dtUpDown)
            End If
        End If

    End Sub

    Private Sub DatePickerUpDown_IsEnabledChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.IsEnabledChanged
        Dim dtUpDown As DatePickerUpDown = TryCast(sender, DatePickerUpDown)
        If dtUpDown IsNot Nothing Then
            CheckVisualStates(dtUpDown)
        End If

    End Sub

    ''' <summary>
    ''' Acts on key release, so a held key gives one step rather than one per auto-repeat. Up and
    ''' Down are marked handled so elements inside the control do not receive that release. Other
    ''' keys pass through untouched.
    ''' </summary>
    Private Sub DatePickerUpDown_PreviewKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.PreviewKeyUp
        If Me.IsEnabled Then
            Select Case e.Key
                Case Key.Up
                    cmdUp.Execute(Nothing, Me)
                    e.Handled = True
                    Return
                Case Key.Down
                    cmdDown.Execute(Nothing, Me)
                    e.Handled = True
                    Return
                Case Else
                    Return
            End Select
        End If
    End Sub

#Region "dtPicker Events"
    ''' <summary>
    ''' A second place the watermark is applied, tied to the inner picker's own Loaded event rather
    ''' than this control's.
    ''' </summary>
    Private Sub dtPicker_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim dtPicker As DatePicker = TryCast(sender, DatePicker)
        If dtPicker IsNot Nothing Then
            CheckSelectedDateForNothing(dtPicker)
        End If

    End Sub

    ''' <summary>
    ''' Runs the binding's validation rules, the range rule included, against the picker's current
    ''' date without writing it to this control. It then mirrors Validation.HasError into the base
    ''' class's HasError. The watermark is refreshed because the picker may have just become empty.
    ''' </summary>
    Private Sub dtPicker_SelectedDateChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)

        Dim dtPicker As DatePicker = TryCast(sender, DatePicker)
        If dtPicker IsNot Nothing Then
            With dtPicker

                .GetBindingExpression(DatePicker.SelectedDateProperty).ValidateWithoutUpdate()
                Me.SetValue(UpDownBase.HasErrorPropertyKey, CBool(.GetValue(Validation.HasErrorProperty)))

            End With
            CheckSelectedDateForNothing(dtPicker)
        End If
    End Sub

#End Region

#End Region

#Region "BlackoutDates"

    ''' <summary>
    ''' Adds each range separately, so a range the collection rejects is skipped without stopping
    ''' the rest. addDaysInPast also blacks out every day before today. Nothing happens before the
    ''' template is applied. The rule is then pointed at the picker's collection, so validation sees
    ''' the same dates.
    ''' </summary>
    Public Sub AddBlackoutDates(ByVal listBlackoutDates As System.Collections.Generic.List(Of CalendarDateRange), Optional ByVal addDaysInPast As Boolean = False)
        Dim dtPicker As DatePicker = TryCast(Me.GetTemplateChild("PART_DatePicker"), DatePicker)
        If dtPicker IsNot Nothing Then
            If listBlackoutDates IsNot Nothing Then
                For Each dte In listBlackoutDates
                    Try
                        dtPicker.BlackoutDates.Add(dte)
                    Catch
                    End Try
                Next
            End If
            Try
                If addDaysInPast Then
                    dtPicker.BlackoutDates.AddDatesInPast()
                End If
            Catch

            End Try
            rangeDateTimeValidationRule.BlackoutDates = dtPicker.BlackoutDates
        End If

    End Sub

    ''' <summary>
    ''' Removes ranges matched by equal Start and End rather than by reference, so a newly built
    ''' CalendarDateRange with the same bounds works. If two stored ranges match, SingleOrDefault
    ''' throws and that entry is skipped by the empty Catch.
    ''' </summary>
    Public Sub RemoveBlackoutDates(ByVal listBlackoutDates As System.Collections.Generic.List(Of CalendarDateRange))
        Dim dtPicker As DatePicker = TryCast(Me.GetTemplateChild("PART_DatePicker"), DatePicker)
        If dtPicker IsNot Nothing Then
            If listBlackoutDates IsNot Nothing Then
                For Each dte In listBlackoutDates
                    Try
                        Dim _tmpDte = (From e In dtPicker.BlackoutDates Where e.Start = dte.Start And e.End = dte.End).SingleOrDefault
                        If _tmpDte IsNot Nothing Then
                            dtPicker.BlackoutDates.Remove(_tmpDte)
                        End If
                    Catch
                    End Try
                Next
            End If

            rangeDateTimeValidationRule.BlackoutDates = dtPicker.BlackoutDates
        End If

    End Sub

    ''' <summary>
    ''' Clears the picker's blackout collection and then the rule's. If the rule has no collection
    ''' yet, the resulting exception ends the method quietly.
    ''' </summary>
    Public Sub ClearBlackoutDays()
        Dim dtPicker As DatePicker = TryCast(Me.GetTemplateChild("PART_DatePicker"), DatePicker)
        If dtPicker IsNot Nothing Then
            Try
                dtPicker.BlackoutDates.Clear()
                rangeDateTimeValidationRule.BlackoutDates.Clear()
            Catch
            End Try
        End If
    End Sub


#End Region

#Region "DatePickerUpDown Overrides"

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        ' Every binding below uses TemplatedParent, so PART_DatePicker must sit inside this
        ' control's template. Each old binding is cleared before the new one is set, and both
        ' handlers are removed before being added. Applying the template again therefore does not
        ' stack bindings or handlers on the same picker.
        Dim dtPicker As DatePicker = TryCast(Me.GetTemplateChild("PART_DatePicker"), DatePicker)
        Dim lang As XmlLanguage = Me.Language
        If dtPicker IsNot Nothing Then

            Dim cult As CultureInfo
            ' An explicit Language on the control selects a specific culture for the date
            ' conversion. Otherwise a fresh CultureInfo built from the current culture's name is
            ' used.
            If lang.ToString.Length > 0 Then
                cult = lang.GetSpecificCulture()
            Else
                cult = New CultureInfo(CultureInfo.CurrentCulture.Name)
            End If

            ' Brings the rule up to date with the current message, bounds and the picker's
            ' blackout collection. ValidatesOnTargetUpdated makes it also check values arriving
            ' from this control, not only those entered in the picker.
            With rangeDateTimeValidationRule
                .ErrorMessage = ErrorMessageOnValueOutOfRange
                .DateTimeStart = Me.DisplayDateStart
                .DateTimeEnd = Me.DisplayDateEnd
                .BlackoutDates = dtPicker.BlackoutDates
                .ValidatesOnTargetUpdated = True
            End With

            ' An ErrorTemplate set before the template existed is applied here.
            If Me.ErrorTemplate IsNot Nothing Then dtPicker.SetValue(Validation.ErrorTemplateProperty, Me.ErrorTemplate)

            ' Two-way link for the date itself: the picker shows SelectedDate and writes edits
            ' back. NotifyOnValidationError raises Validation.Error on the picker whenever a rule,
            ' such as the range rule, fails.
            Dim selectedDateBinding As New Binding
            With selectedDateBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("SelectedDate")
                .Mode = BindingMode.TwoWay
                Dim outerBinding As Binding = System.Windows.Data.BindingOperations.GetBinding(Me, SelectedDateProperty)
                If outerBinding IsNot Nothing Then
                    ' The inner binding reuses the update trigger of a binding placed on this
                    ' control's SelectedDate. Otherwise the inner binding updates on lost focus.
                    .UpdateSourceTrigger = outerBinding.UpdateSourceTrigger
                Else
                    .UpdateSourceTrigger = UpdateSourceTrigger.LostFocus
                End If
                .NotifyOnValidationError = True
                .ConverterCulture = cult
                .StringFormat = CType(Me.SelectedDateFormat, String)
                If Not (.ValidationRules.Contains(rangeDateTimeValidationRule)) Then
                    .ValidationRules.Add(rangeDateTimeValidationRule)
                End If
                BindingOperations.ClearBinding(dtPicker, DatePicker.SelectedDateProperty)
                dtPicker.SetBinding(DatePicker.SelectedDateProperty, selectedDateBinding)
            End With

            Dim displayDateStartBinding As New Binding
            With displayDateStartBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("DisplayDateStart")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.DisplayDateStartProperty)
                dtPicker.SetBinding(DatePicker.DisplayDateStartProperty, displayDateStartBinding)
            End With

            Dim displayDateEndBinding As New Binding
            With displayDateEndBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("DisplayDateEnd")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.DisplayDateEndProperty)
                dtPicker.SetBinding(DatePicker.DisplayDateEndProperty, displayDateEndBinding)
            End With

            Dim displayDateBinding As New Binding
            With displayDateBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("DisplayDate")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.DisplayDateProperty)
                dtPicker.SetBinding(DatePicker.DisplayDateProperty, displayDateBinding)
            End With

            Dim selectedDateFormatBinding As New Binding
            With selectedDateFormatBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("SelectedDateFormat")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.SelectedDateFormatProperty)
                dtPicker.SetBinding(DatePicker.SelectedDateFormatProperty, selectedDateFormatBinding)
            End With

            Dim firstDayOfWeekBinding As New Binding
            With firstDayOfWeekBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("FirstDayOfWeek")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.FirstDayOfWeekProperty)
                dtPicker.SetBinding(DatePicker.FirstDayOfWeekProperty, firstDayOfWeekBinding)
            End With

            Dim isDropDownOpenBinding As New Binding
            With isDropDownOpenBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("IsDropDownOpen")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.IsDropDownOpenProperty)
                dtPicker.SetBinding(DatePicker.IsDropDownOpenProperty, isDropDownOpenBinding)
            End With

            Dim isTodayHighlightedBinding As New Binding
            With isTodayHighlightedBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("IsTodayHighlighted")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.IsTodayHighlightedProperty)
                dtPicker.SetBinding(DatePicker.IsTodayHighlightedProperty, isTodayHighlightedBinding)
            End With

            Dim textBinding As New Binding
            With textBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("Text")
                ' OneWayToSource copies the picker's own Text into this control's Text and never
                ' the reverse, so setting Text here does not change what the picker shows.
                .Mode = BindingMode.OneWayToSource
                BindingOperations.ClearBinding(dtPicker, DatePicker.TextProperty)
                dtPicker.SetBinding(DatePicker.TextProperty, textBinding)
            End With

            Dim calendarStyleBinding As New Binding
            With calendarStyleBinding
                .RelativeSource = New RelativeSource(RelativeSourceMode.TemplatedParent)
                .Path = New PropertyPath("CalendarStyle")
                .Mode = BindingMode.OneWay
                BindingOperations.ClearBinding(dtPicker, DatePicker.CalendarStyleProperty)
                dtPicker.SetBinding(DatePicker.CalendarStyleProperty, calendarStyleBinding)
            End With


            RemoveHandler dtPicker.SelectedDateChanged, AddressOf dtPicker_SelectedDateChanged
            RemoveHandler dtPicker.Loaded, AddressOf dtPicker_Loaded
            AddHandler dtPicker.SelectedDateChanged, AddressOf dtPicker_SelectedDateChanged
            AddHandler dtPicker.Loaded, AddressOf dtPicker_Loaded

        End If

        ' Only raises the boundary flags for the current date; resetting them to False is left to
        ' the SelectedDate and bound-changed callbacks.
        If Me.SelectedDate.HasValue Then
            Dim MinDate As DateTime? = If(Me.DisplayDateStart.HasValue, Me.DisplayDateStart, New DateTime?(DateTime.MinValue))
            Dim MaxDate As DateTime? = If(Me.DisplayDateEnd.HasValue, Me.DisplayDateEnd, New DateTime?(DateTime.MaxValue))
            If Me.SelectedDate.Value = MinDate.Value Then
                Me.SetValue(UpDownBase.IsMinimumPropertyKey, True)
            End If
            If Me.SelectedDate.Value = MaxDate.Value Then
                Me.SetValue(UpDownBase.IsMaximumPropertyKey, True)
            End If
        End If

        ' The repeat buttons get the shared commands, so holding a button repeats cmdUp or
        ' cmdDown, and the buttons enable and disable through the CanExecute handlers.
        Dim cmdUpRef As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementUp"), RepeatButton)
        If cmdUpRef IsNot Nothing Then
            cmdUpRef.Command = cmdUp
        End If

        Dim cmdDownRef As RepeatButton = TryCast(Me.GetTemplateChild("PART_IncrementDown"), RepeatButton)
        If cmdDownRef IsNot Nothing Then
            cmdDownRef.Command = cmdDown
        End If

        CheckVisualStates(Me)

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Callers pass a negative increment to step backwards. AddMonths and AddYears keep the day
    ''' where possible and otherwise clamp it to the month's last day, so day 29 of February plus
    ''' one year gives day 28. The time of day is kept. Results outside the DateTime range throw
    ''' ArgumentOutOfRangeException, and all four callers catch it.
    ''' </summary>
    Private Function GetDateTimeByIncrement(ByVal selectedDateValue As DateTime, ByVal incrementType As IncrementTypeEnum, ByVal increment As Integer) As DateTime
        Select Case incrementType
            Case IncrementTypeEnum.Days
                Return selectedDateValue.AddDays(increment)
            Case IncrementTypeEnum.Months
                Return selectedDateValue.AddMonths(increment)
            Case IncrementTypeEnum.Years
                Return selectedDateValue.AddYears(increment)
            Case Else
                ' Values outside the three members step by days from the given date. The
                ' IncrementType validator lets any integer through, so this branch can be reached.
                Return selectedDateValue.AddDays(increment)
        End Select
    End Function

    ''' <summary>
    ''' Writes DatePickerWatermark into the PART_Watermark element found inside the picker's
    ''' PART_TextBox template, and only while the picker has no date. When either part is missing,
    ''' nothing is written.
    ''' </summary>
    Private Sub CheckSelectedDateForNothing(ByVal dtPicker As DatePicker)
        If dtPicker IsNot Nothing Then
            If dtPicker.SelectedDate Is Nothing Then

                Dim presenterTextBox As DatePickerTextBox = CType(dtPicker.Template.FindName("PART_TextBox", dtPicker), DatePickerTextBox)
                If presenterTextBox IsNot Nothing Then
                    Dim watermark = CType(presenterTextBox.Template.FindName("PART_Watermark", presenterTextBox), ContentControl)
                    If watermark IsNot Nothing Then
                        watermark.Content = Me.DatePickerWatermark
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Precondition: SelectedDate must have a value, because .Value on an empty nullable throws
    ''' InvalidOperationException.
    ''' </summary>
    Private Function IsSelectedDateInBlackoutDates(ByVal dtPicker As DatePicker) As Boolean
        Return dtPicker.BlackoutDates.Contains(Me.SelectedDate.Value)
    End Function

    ''' <summary>
    ''' Sets the background of the picker's PART_TextBox and does nothing when that part is absent.
    ''' </summary>
    Private Sub ChangeBackgroundDatePickerTextBox(ByVal dtPicker As DatePicker, ByVal newBrush As Brush)
        Dim dtPickerTextBox As DatePickerTextBox = CType(dtPicker.Template.FindName("PART_TextBox", dtPicker), DatePickerTextBox)
        If dtPickerTextBox IsNot Nothing Then
            dtPickerTextBox.Background = newBrush
        End If
    End Sub

    ''' <summary>
    ''' Applies the given style to the picker's PART_Popup and does nothing when that part is
    ''' absent.
    ''' </summary>
    Private Sub ChangePopupStyleDatePickerTextBox(ByVal dtPicker As DatePicker, ByVal newstyle As Style)
        Dim datePickerPopup As Popup = CType(dtPicker.Template.FindName("PART_Popup", dtPicker), Popup)
        If datePickerPopup IsNot Nothing Then
            datePickerPopup.Style = newstyle
        End If
    End Sub
#End Region

#Region "VisualStates"
    ''' <summary>
    ''' Private names for the states declared in the class attributes; GotoVisualState turns each
    ''' into the matching string.
    ''' </summary>
    Private Enum VisualStatesEnum
        NormalState = 0
        MouseOverState = 1
        DisabledState = 2
        FocusedState = 3
        UnfocusedState = 4
    End Enum

    ''' <summary>
    ''' An enabled control goes to Normal in the common group first, then to Focused or Unfocused in
    ''' the focus group, so each such call leaves a state in both groups. A disabled control only
    ''' changes the common group.
    ''' </summary>
    Private Shared Sub CheckVisualStates(dateUpDown As DatePickerUpDown)
        With dateUpDown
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
    ''' useTransitions is True, so any transitions defined in the template animate the change. A
    ''' state name missing from the template makes GoToState return False, and that result is
    ''' ignored.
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
End Class
