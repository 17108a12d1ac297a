Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Base for the up-down controls. It holds the settings that do not depend on the value type:
''' button width, error template, error messages, value format, and read-only state flags that
''' only derived controls in this assembly set through their keys.
''' </summary>
Public Class UpDownBase
    Inherits Control

#Region " Members "

    ''' <summary>
    ''' Smallest width that ValidateButtonsWidthValue accepts. Setting ButtonsWidth below it
    ''' makes SetValue throw ArgumentException, and the previous width stays.
    ''' </summary>
    Private Const CONST_MinButtonsWidth As Double = 10
    ''' <summary>
    ''' Default button width. It must stay at or above CONST_MinButtonsWidth, because the
    ''' dependency property system also runs the validation callback on the registered default.
    ''' </summary>
    Private Const CONST_InitButtonsWidth As Double = 15

#End Region

#Region " UI "

    ''' <summary>
    ''' Width of control buttons
    ''' </summary>
    Public Shared ReadOnly ButtonsWidthProperty As DependencyProperty = _
        DependencyProperty.Register("ButtonsWidth", GetType(Double), GetType(UpDownBase), _
                                    New FrameworkPropertyMetadata(CONST_InitButtonsWidth, _
                                    FrameworkPropertyMetadataOptions.AffectsRender), _
                                    AddressOf ValidateButtonsWidthValue)

    ''' <summary>
    ''' Width of control buttons
    ''' </summary>
    Public Property ButtonsWidth As Double
        Get
            ' GetValue returns Object, and VB converts it to Double on return.
            Return GetValue(ButtonsWidthProperty)
        End Get
        Set(value As Double)
            SetValue(ButtonsWidthProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Control template for incorrect value type and value out of range
    ''' </summary>
    Public Shared ReadOnly ErrorTemplateProperty As DependencyProperty = _
        DependencyProperty.Register("ErrorTemplate", GetType(ControlTemplate), GetType(UpDownBase), _
                                    New FrameworkPropertyMetadata(DirectCast(Nothing, ControlTemplate), _
                                    FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Control template for incorrect value type and value out of range
    ''' </summary>
    Public Property ErrorTemplate As ControlTemplate
        Get
            Return If(ErrorTemplateProperty Is Nothing, Nothing, DirectCast(GetValue(ErrorTemplateProperty), ControlTemplate))
        End Get
        Set(value As ControlTemplate)
            SetValue(ErrorTemplateProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Error message on incorrect input data
    ''' </summary>
    Public Shared ReadOnly ErrorMessageOnIncorrectValueTypeProperty As DependencyProperty = _
        DependencyProperty.Register("ErrorMessageOnIncorrectValueType", GetType(String), _
                                    GetType(UpDownBase), _
                                    New FrameworkPropertyMetadata("Incorrect value"))

    ''' <summary>
    ''' Error message on incorrect input data
    ''' </summary>
    Public Property ErrorMessageOnIncorrectValueType As String
        Get
            ' Defaults to "Incorrect value" when never set. SingleUpDown copies it into its
            ' type rule in OnApplyTemplate.
            Return GetValue(ErrorMessageOnIncorrectValueTypeProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageOnIncorrectValueTypeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Error message on value is out of range
    ''' </summary>
    Public Shared ReadOnly ErrorMessageOnValueOutOfRangeProperty As DependencyProperty = _
        DependencyProperty.Register("ErrorMessageOnValueOutOfRange", GetType(String), _
                                    GetType(UpDownBase), _
                                    New FrameworkPropertyMetadata("The value is out of range"))

    ''' <summary>
    ''' Error message on value is out of range
    ''' </summary>
    Public Property ErrorMessageOnValueOutOfRange As String
        Get
            ' Defaults to "The value is out of range" when never set. SingleUpDown copies it
            ' into its range rule in OnApplyTemplate.
            Return GetValue(ErrorMessageOnValueOutOfRangeProperty)
        End Get
        Set(value As String)
            SetValue(ErrorMessageOnValueOutOfRangeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Format of value
    ''' </summary>
    Public Shared ReadOnly ValueFormatProperty As DependencyProperty = _
        DependencyProperty.Register("ValueFormat", GetType(String), GetType(UpDownBase))

    ''' <summary>
    ''' Format of value
    ''' </summary>
    Public Property ValueFormat As String
        Get
            ' There is no default metadata, so this is Nothing until set, and the text binding
            ' then shows the value with no StringFormat.
            Return GetValue(ValueFormatProperty)
        End Get
        Set(value As String)
            SetValue(ValueFormatProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Indicates input data is incorrectly
    ''' </summary>
    Protected Friend Shared ReadOnly HasErrorPropertyKey As DependencyPropertyKey = _
        DependencyProperty.RegisterReadOnly("HasError", GetType(Boolean), GetType(UpDownBase), _
                                            New FrameworkPropertyMetadata(False))

    ''' <summary>
    ''' Indicates input data is incorrectly
    ''' </summary>
    Public Shared ReadOnly HasErrorProperty As DependencyProperty = HasErrorPropertyKey.DependencyProperty

    ''' <summary>
    ''' Indicates input data is incorrectly
    ''' </summary>
    Public ReadOnly Property HasError As Boolean
        Get
            ' SingleUpDown sets this on every text change from the text box's
            ' Validation.HasError, so it follows the typed text rather than the committed
            ' Value.
            Return GetValue(HasErrorProperty)
        End Get
    End Property

    ''' <summary>
    ''' Indicates current value is minimum
    ''' </summary>
    Protected Friend Shared ReadOnly IsMinimumPropertyKey As DependencyPropertyKey = _
       DependencyProperty.RegisterReadOnly("IsMinimum", GetType(Boolean), GetType(UpDownBase), _
                                           New FrameworkPropertyMetadata(False))

    ''' <summary>
    ''' Indicates current value is minimum
    ''' </summary>
    Public Shared ReadOnly IsMinimumProperty As DependencyProperty = IsMinimumPropertyKey.DependencyProperty

    ''' <summary>
    ''' Indicates current value is minimum
    ''' </summary>
    Public ReadOnly Property IsMinimum As Boolean
        Get
            ' SingleUpDown sets this only when Value equals Minimum exactly, with no
            ' tolerance.
            Return GetValue(IsMinimumProperty)
        End Get
    End Property

    ''' <summary>
    ''' Indicates current value is maximum
    ''' </summary>
    Protected Friend Shared ReadOnly IsMaximumPropertyKey As DependencyPropertyKey = _
       DependencyProperty.RegisterReadOnly("IsMaximum", GetType(Boolean), GetType(UpDownBase), _
                                           New FrameworkPropertyMetadata(False))

    ''' <summary>
    ''' Indicates current value is maximum
    ''' </summary>
    Public Shared ReadOnly IsMaximumProperty As DependencyProperty = IsMaximumPropertyKey.DependencyProperty

    ''' <summary>
    ''' Indicates current value is maximum
    ''' </summary>
    Public ReadOnly Property IsMaximum As Boolean
        Get
            ' SingleUpDown sets this only when Value equals Maximum exactly, with no
            ' tolerance.
            Return GetValue(IsMaximumProperty)
        End Get
    End Property

#End Region

#Region " Functions "

    ''' <summary>
    ''' Validation callback for ButtonsWidth. Returning False makes the assignment throw instead
    ''' of storing the width.
    ''' </summary>
    Private Shared Function ValidateButtonsWidthValue(value As Object) As Boolean
        Try
            ' CDbl throws on a value it cannot convert, and the Catch turns that into a
            ' rejection rather than an exception from the callback.
            If CDbl(value) < CONST_MinButtonsWidth Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function

#End Region

End Class
