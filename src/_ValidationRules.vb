' Two WPF validation rules check text typed into up-down controls. The first accepts any value
' that parses as the chosen numeric type in the supplied culture. The second also requires the
' parsed number to lie inside an inclusive minimum-to-maximum range. Both follow the same flow:
' reject null or blank input, parse inside a Try whose exceptions are swallowed, then turn a
' Boolean into a ValidationResult that carries ErrorMessage on failure. Each class declares its
' own NumericTypes enum, so a value of one is not a value of the other.
Imports System.Globalization
Imports System.Windows.Controls

#Region "Validation Numeric Rules For Up-Down Controls"

''' <summary>
''' Passes whenever the parse succeeds. The parsed number is discarded, so no range is checked.
''' </summary>
Public Class NumericValidationRule : Inherits ValidationRule

    ' This class detects if the value could be successfully
    ' converted into the given numeric type.

#Region " Public Enumerators "

    Public Enum NumericTypes As Byte
        ByteType
        ShortType
        IntegerType
        LongType
        SingleType
        DoubleType
        DecimalType
    End Enum

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Properties are read on every Validate call, so changing them affects only later validations.
    ''' </summary>
    Public Property NumericType As NumericTypes = NumericTypes.IntegerType
    Public Property ErrorMessage As String = "Incorrect value."

#End Region

#Region " Public Sub [New] "

    Public Sub New()
        ' Empty
    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' Blank input such as "   " fails before any parse. NumberStyles.Any lets the parsers accept
    ''' group separators, currency symbols, parentheses and exponents, so "(1,000)" parses as -1000
    ''' under an English culture.
    ''' </summary>
    Public Overrides Function Validate(ByVal value As Object,
                                       ByVal cultureInfo As CultureInfo) As ValidationResult

        Dim result As Boolean = False

        If value IsNot Nothing AndAlso value.ToString.Trim.Length > 0 Then
            Try
                Select Case NumericType
                    ' Overflow also lands in the Catch, so "300" with ByteType throws and fails
                    ' the rule.
                    Case NumericTypes.ByteType : Byte.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.ShortType : Short.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.IntegerType : Integer.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.LongType : Long.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.SingleType : Single.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.DoubleType : Double.Parse(value, NumberStyles.Any, cultureInfo)
                    Case NumericTypes.DecimalType : Decimal.Parse(value, NumberStyles.Any, cultureInfo)
                End Select
                ' Reached only when the selected Parse returned without throwing.
                result = True
            Catch
            End Try
        End If

        ' A passing result carries no error content, and a failing one shows ErrorMessage.
        Return If(Not result, New ValidationResult(False, ErrorMessage), New ValidationResult(True, Nothing))

    End Function

#End Region

End Class

''' <summary>
''' Validation succeeds only if parsing succeeds and the number falls between MinimumValue and
''' MaximumValue.
''' </summary>
Public Class NumericRangeValidationRule : Inherits ValidationRule

    ' This class detects if the value could be
    ' converted into the given numeric type in given range of values.

#Region " Public Enumerators "

    Public Enum NumericTypes As Byte
        ByteType
        ShortType
        IntegerType
        LongType
        SingleType
        DoubleType
        DecimalType
    End Enum

#End Region

#Region " Private Fields "

    Private _NumericType As NumericTypes = NumericTypes.IntegerType
    ''' <summary>
    ''' The bounds are Objects, so the comparisons in Validate are resolved at run time against
    ''' whatever type they hold. The defaults give an inclusive range of 0 to 100.
    ''' </summary>
    Private _MinimumValue As Object = 0
    Private _MaximumValue As Object = 100
    Private _ErrorMessage As String = "The value is out of range"

#End Region

#Region " Properties "

    Public Property NumericType As NumericTypes
        Get
            Return _NumericType
        End Get
        Set(ByVal value As NumericTypes)
            _NumericType = value
        End Set
    End Property

    Public Property MinimumValue As Object
        Get
            Return _MinimumValue
        End Get
        Set(ByVal value As Object)
            _MinimumValue = value
        End Set
    End Property

    Public Property MaximumValue As Object
        Get
            Return _MaximumValue
        End Get
        Set(ByVal value As Object)
            _MaximumValue = value
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(ByVal value As String)
            _ErrorMessage = value
        End Set
    End Property

#End Region

    Public Overrides Function Validate(ByVal value As Object,
                                       ByVal cultureInfo As CultureInfo) As ValidationResult

        Dim result As Boolean = False

        ' Same blank-input rule as NumericValidationRule. A parse failure, or an exception thrown
        ' by a comparison, is caught and leaves result False.
        If value IsNot Nothing AndAlso value.ToString.Trim.Length > 0 Then
            Try
                Select Case NumericType

                    Case NumericTypes.ByteType
                        Dim byteValue As Byte = Byte.Parse(value, NumberStyles.Any, cultureInfo)
                        ' Both ends are inclusive, and both comparisons are always evaluated
                        ' because And does not short-circuit. With the defaults, "100" passes and
                        ' "101" fails. For ByteType, "-1" never reaches this line because parsing
                        ' it overflows.
                        result = ((byteValue >= MinimumValue) And (byteValue <= MaximumValue))
                    Case NumericTypes.ShortType
                        Dim shortValue As Short = Short.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((shortValue >= MinimumValue) And (shortValue <= MaximumValue))
                    Case NumericTypes.IntegerType
                        Dim integerValue As Integer = Integer.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((integerValue >= MinimumValue) And (integerValue <= MaximumValue))
                    Case NumericTypes.LongType
                        Dim longValue As Long = Long.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((longValue >= MinimumValue) And (longValue <= MaximumValue))
                    Case NumericTypes.SingleType
                        Dim singleValue As Single = Single.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((singleValue >= MinimumValue) And (singleValue <= MaximumValue))
                    Case NumericTypes.DoubleType
                        Dim doubleValue As Double = Double.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((doubleValue >= MinimumValue) And (doubleValue <= MaximumValue))
                    Case NumericTypes.DecimalType
                        Dim decimalValue As Decimal = Decimal.Parse(value, NumberStyles.Any, cultureInfo)
                        result = ((decimalValue >= MinimumValue) And (decimalValue <= MaximumValue))

                End Select

            Catch
            End Try
        End If

        ' Out-of-range and unparsable input return the same ErrorMessage, so the message cannot
        ' tell the two cases apart.
        Return If(Not result, New ValidationResult(False, ErrorMessage), New ValidationResult(True, Nothing))

    End Function

End Class

#End Region
