' Pairs one variable of the active FENSARA Statistics dataset with one value, for use in a
' CellArray. Each constructor first asks the native layer for the variable count. It then resolves
' the variable either by checking a zero-based index against that count or by scanning the
' variable names in order. The value is stored boxed, as a Double or a String. Native status flows
' through the fErrCode field, which is reset at the start of construction and checked with IsError
' after each native call, ending in a FensaraException on error.
Imports FENSARA.BackendAPI.Controller.ErrorCode

Namespace CellText

    '''-----------------------------------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' The VarValue is used in a CellArray. It identifies a variable of the active dataset by its index
    ''' and holds a value of that variable.
    ''' <seealso cref="CellText" />
    ''' </summary>
    '''-----------------------------------------------------------------------------------------------------------------------------------
    Public Class VarValue

        Private _index As Integer
        Private _value As Object
        ''' <summary>
        ''' Error state for construction; the same ErrorLevel values also serve as the reason
        ''' carried by any thrown FensaraException.
        ''' </summary>
        Private fErrCode As FensaraErrorCode = Processor.fErrCode

        '''-----------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="varIndex">The zero-based index of the variable in the FENSARA Statistics dataset.</param>
        ''' <param name="dValue">The value of the variable.</param>
        '''-----------------------------------------------------------------------------------------------------------------------------------
        Public Sub New(ByVal varIndex As Integer, ByVal dValue As Double)
            ' Clears any earlier error level so that IsError below reflects only the calls made by
            ' this constructor.
            fErrCode.Reset()
            Dim varCount As UInteger
            varCount = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            ' The Integer and UInteger are compared as Long, so negative indexes are caught by the
            ' first test. With 5 variables, indexes 0 to 4 pass and 5 throws INVALIDVARFILEINDEX;
            ' with 0 variables every index throws.
            If varIndex < 0 OrElse varIndex >= varCount Then
                fErrCode.errLevel = ErrorLevel.INVALIDVARFILEINDEX
                Throw New FensaraException(fErrCode)
            End If
            _index = varIndex
            _value = dValue
        End Sub

        '''-----------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="varName">The name of the variable in the FENSARA Statistics dataset.</param>
        ''' <param name="dValue">The value of the variable.</param>
        '''-----------------------------------------------------------------------------------------------------------------------------------
        Public Sub New(ByVal varName As String, ByVal dValue As Double)
            fErrCode.Reset()
            Dim varCount As UInteger
            varCount = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            ' -1 marks "not found" so the check after the loop can tell whether any name matched.
            _index = -1
            ' With an empty dataset, varCount - 1 is evaluated as Long -1, so the loop body never
            ' runs and INVALIDVARNAME is thrown.
            For i As Integer = 0 To varCount - 1
                Dim name As String = DotNetInvokeFensara.GetVariableNameManaged(i, fErrCode.errLevel)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
                ' String.Equals is an exact, case-sensitive ordinal match, and Exit For keeps the
                ' first variable with that name.
                If varName.Equals(name) Then
                    _index = i
                    Exit For
                End If
            Next
            If _index < 0 Then
                fErrCode.errLevel = ErrorLevel.INVALIDVARNAME
                Throw New FensaraException(fErrCode)
            End If
            ' The value is stored only after the name has resolved, so a failed lookup never
            ' leaves a half-built object in use.
            _value = dValue
        End Sub

        '''-----------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="varIndex">The zero-based index of the variable in the FENSARA Statistics dataset.</param>
        ''' <param name="sValue">The value of the variable.</param>
        '''-----------------------------------------------------------------------------------------------------------------------------------
        Public Sub New(ByVal varIndex As Integer, ByVal sValue As String)
            fErrCode.Reset()
            Dim varCount As UInteger
            varCount = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            If varIndex < 0 OrElse varIndex >= varCount Then
                fErrCode.errLevel = ErrorLevel.INVALIDVARFILEINDEX
                Throw New FensaraException(fErrCode)
            End If
            ' A Nothing string is replaced by the system missing value from the native layer, so
            ' _value then holds a Double rather than a String.
            If sValue Is Nothing Then
                Dim smv As Double
                ' This call returns its status directly instead of taking errLevel as an argument,
                ' so the result is assigned to errLevel before IsError is checked.
                fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(smv)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
                _value = smv
            Else
                _value = sValue
            End If
            ' The index is assigned after all checks pass, the same order the name-based
            ' constructors use for the value.
            _index = varIndex
        End Sub

        '''-----------------------------------------------------------------------------------------------------------------------------------
        ''' <summary>
        ''' Constructor.
        ''' </summary>
        ''' <param name="varName">The name of the variable in the FENSARA Statistics dataset.</param>
        ''' <param name="sValue">the value of the variable.</param>
        '''-----------------------------------------------------------------------------------------------------------------------------------
        Public Sub New(ByVal varName As String, ByVal sValue As String)
            fErrCode.Reset()
            Dim varCount As UInteger
            varCount = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            ' Same name scan as the numeric-name constructor: first exact match wins, and no match
            ' or an empty dataset throws INVALIDVARNAME.
            _index = -1
            For i As Integer = 0 To varCount - 1
                Dim name As String = DotNetInvokeFensara.GetVariableNameManaged(i, fErrCode.errLevel)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
                If varName.Equals(name) Then
                    _index = i
                    Exit For
                End If
            Next
            If _index < 0 Then
                fErrCode.errLevel = ErrorLevel.INVALIDVARNAME
                Throw New FensaraException(fErrCode)
            End If
            ' Same missing-value substitution as the index-based string constructor.
            If sValue Is Nothing Then
                Dim smv As Double
                fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(smv)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
                _value = smv
            Else
                _value = sValue
            End If
        End Sub

        ''' <summary>
        ''' Holds a zero-based index that was within range of the dataset's variable count when the
        ''' object was built.
        ''' </summary>
        Friend ReadOnly Property VariableIndex() As Integer
            Get
                Return _index
            End Get
        End Property

        ''' <summary>
        ''' Holds a boxed Double or String; for a Nothing input string it holds the system missing
        ''' value as a Double.
        ''' </summary>
        Friend ReadOnly Property Value() As Object
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' Returns the numeric representation of the VarValue.
        ''' </summary>
        ''' <returns>Always Nothing.</returns>
        Public Function ToNumber() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the string representation of the VarValue.
        ''' </summary>
        ''' <returns>Always Nothing.</returns>
        Public Overrides Function ToString() As String
            Return Nothing
        End Function

        ''' <summary>
        ''' Filters out Nothing, self and foreign types before delegating to the typed overload,
        ''' which the VarValue argument in the call below selects.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            If obj Is Me Then
                Return True
            End If
            If Not (TypeOf obj Is VarValue) Then
                Return False
            End If
            Dim var As VarValue = CType(obj, VarValue)
            Return Equals(var)
        End Function

        Friend Overloads Function Equals(ByVal obj As VarValue) As Boolean
            ' Object.Equals compares the boxed contents, so two Doubles of 1.5 match, while a
            ' Double and a String never do, even if they look alike.
            If (Object.Equals(obj._value, _value)) Then
                ' Both the value and the variable index must match; the same value on a different
                ' variable is not equal.
                If (obj._index = _index) Then
                    Return True
                End If
            End If
            Return False

        End Function


    End Class

End Namespace
