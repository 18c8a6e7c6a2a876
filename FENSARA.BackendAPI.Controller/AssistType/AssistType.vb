Namespace AssistType


    ''' <summary>
    ''' Values are explicit: the range forms are negative and the discrete forms run from 0 to 3.
    ''' </summary>
    Public Enum MissingFormat
        RANGE_DISCRETE_TYPE = -3
        RANGE_TYPE = -2
        DISCRETE_TYPE_0 = 0
        DISCRETE_TYPE_1 = 1
        DISCRETE_TYPE_2 = 2
        DISCRETE_TYPE_3 = 3
    End Enum

    ''' <summary>
    ''' User-missing values of a variable: a format and up to three values.
    ''' </summary>
    Public MustInherit Class MissingValues

        Private _format As MissingFormat

        Protected Sub New(ByVal format As MissingFormat)
            _format = format
        End Sub

        Public ReadOnly Property MissingFormat() As MissingFormat
            Get
                Return _format
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Numeric missing values. With a range format, values 0 and 1 are the low and high ends and
    ''' value 2 is the extra discrete value of RANGE_DISCRETE_TYPE.
    ''' </summary>
    Public Class NMissingValues : Inherits MissingValues

        Private _values() As Double

        Public Sub New(ByVal format As MissingFormat, ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double)
            MyBase.New(format)
            _values = New Double() {v1, v2, v3}
        End Sub

        Public ReadOnly Property MissingValues() As Double()
            Get
                Return _values
            End Get
        End Property

    End Class

    ''' <summary>
    ''' String missing values, always discrete. The format counts the leading values that are
    ''' neither Nothing nor empty, as the backend gives unset values as "": ("a", "b", "") is
    ''' DISCRETE_TYPE_2.
    ''' </summary>
    Public Class CMissingValues : Inherits MissingValues

        Private _values() As String

        Public Sub New(ByVal v1 As String, ByVal v2 As String, ByVal v3 As String)
            MyBase.New(CType(If(String.IsNullOrEmpty(v1), 0, If(String.IsNullOrEmpty(v2), 1, If(String.IsNullOrEmpty(v3), 2, 3))), MissingFormat))
            _values = New String() {v1, v2, v3}
        End Sub

        Public ReadOnly Property MissingValues() As String()
            Get
                Return _values
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A value and its label.
    ''' </summary>
    Public Structure ValueLabelPair(Of TValue, TLabel)
        Public Property Value() As TValue
        Public Property Label() As TLabel
    End Structure

    ''' <summary>
    ''' A multiple response set. Code is 1 when the elementary variables are coded as categories
    ''' and 2 when they are dichotomies counting CountedValue. DataType is 0 for numeric elementary
    ''' variables and the string width otherwise.
    ''' </summary>
    Public Class VariableSetInfo

        Private _name As String, _label As String, _code As Integer, _countedValue As String
        Private _dataType As Integer, _varNames() As String

        Public Sub New(ByVal name As String, ByVal label As String, ByVal code As Integer, ByVal countedValue As String, ByVal dataType As Integer, ByVal varNames() As String)
            _name = name : _label = label : _code = code : _countedValue = countedValue
            _dataType = dataType : _varNames = varNames
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Label() As String
            Get
                Return _label
            End Get
        End Property

        Public ReadOnly Property Code() As Integer
            Get
                Return _code
            End Get
        End Property

        Public ReadOnly Property CountedValue() As String
            Get
                Return _countedValue
            End Get
        End Property

        Public ReadOnly Property DataType() As Integer
            Get
                Return _dataType
            End Get
        End Property

        Public ReadOnly Property VarNames() As String()
            Get
                Return _varNames
            End Get
        End Property

        ''' <summary>
        ''' A set needs a name, at least two elementary variables, a known code, and a counted
        ''' value when it is a dichotomy set.
        ''' </summary>
        Public Function IsValid() As Boolean
            If _name Is Nothing OrElse _name.Trim().Length = 0 Then Return False
            If _varNames Is Nothing OrElse _varNames.Length < 2 Then Return False
            If _code = 2 Then Return _countedValue IsNot Nothing AndAlso _countedValue.Length > 0
            Return _code = 1
        End Function

    End Class


    Friend Enum FensaraLanguage
        de
        en
        es
        fr
        it
        ja
        ko
        pl
        ru
        zh_cn
        zh_tw
    End Enum

End Namespace
