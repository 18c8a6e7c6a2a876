Namespace CellText

    ''' <summary>
    ''' NUMBER stores the data as numeric in the cell 
    ''' </summary>
    ''' <remarks>
    ''' Value = string to be displayed in the cell
    ''' Sig = superscript string
    ''' FormatSpec = format specifier for displaying value.
    ''' if the formatSpec value is Variable, the variable associated with the cell is assumed to be the one
    ''' at VarIndex. Attempting to set a Variable formatSpec with a value larger than nvar-1 or less than
    ''' zero will be treated as. if in fact you are not using Variable, don't even specify
    ''' VarIndex.
    ''' </remarks>
    Public Class Number

        ''' <summary>
        ''' The number to be written into the cell.
        ''' </summary>
        ''' <remarks></remarks>
        Private _value As Double

        ''' <summary>
        ''' A member of FormatSpec.
        ''' </summary>
        ''' <remarks></remarks>
        Private _formatSpec As FormatSpec

        ''' <summary>
        ''' The index of the variable for which this is a value.
        ''' </summary>
        ''' <remarks></remarks>
        Private _varIndex As Integer

        ''' <summary>
        ''' Save system missing value.
        ''' </summary>
        ''' <remarks></remarks>
        Private _sysMissing As Double

#Region "Error Code object"
        ''' <summary>
        ''' The fensara error code.
        ''' </summary>
        Private fErrCode As FENSARA.BackendAPI.Controller.ErrorCode.FensaraErrorCode = Processor.fErrCode
#End Region

        ''' <summary>
        ''' Set the number display by default format.
        ''' </summary>
        ''' <param name="value">The value will be written into the cell.</param>
        ''' <remarks>
        ''' if the value was nothing, it will be set as system missing.
        ''' </remarks>
        Public Sub New(ByVal value As Object)
            fErrCode.Reset()
            ' Called only for its error level, so a failing back end stops construction before any
            ' value is stored. The count itself is not kept.
            DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If
            ' The system missing value must be read before the value is assigned, because Nothing
            ' maps to it. ToString compares against it later.
            fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(_sysMissing)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            If value Is Nothing Then
                _value = _sysMissing
            Else
                ' CDbl accepts numbers and numeric strings. Anything it cannot convert throws
                ' InvalidCastException, after the back-end calls above have already run.
                _value = CDbl(value)
            End If

            ' -1 marks "no format spec" and "no variable". ExSetCategory skips SetFormatSpec for a
            ' FormatSpec of -1.
            _formatSpec = -1
            _varIndex = -1
        End Sub

        ''' <summary>
        ''' Set the number display by specified 
        ''' </summary>
        ''' <param name="value">The value will be written into the cell.</param>
        ''' <param name="formatSpec">The format spec.</param>
        ''' <remarks>
        ''' if the formatSpec value is Variable, the variable associated with the cell is assumed to be the one
        ''' at VarIndex. Attempting to set a Variable formatSpec with a value larger than nvar-1 or less than
        ''' zero will be treated as. if in fact you are not using Variable, don't even specify
        ''' VarIndex.
        ''' if the value was nothing, it will be set as system missing.
        ''' </remarks>
        Public Sub New(ByVal value As Object, ByVal formatSpec As FormatSpec)
            fErrCode.Reset()
            DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If
            fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(_sysMissing)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            If value Is Nothing Then
                _value = _sysMissing
            Else
                _value = CDbl(value)
            End If

            ' IsDefined rejects integers cast to FormatSpec that name no member, before any
            ' format-specific rule is applied.
            If [Enum].IsDefined(formatSpec.GetType, formatSpec) Then

                Select Case formatSpec

                    Case Is = FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                        ' These formats need a variable index, which this overload cannot take, so
                        ' they are rejected here with error level 1051. Use the overload taking
                        ' varIndex or varName for them.
                        fErrCode.errLevel = 1051
                        Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                End Select

                _formatSpec = formatSpec
            Else
                Throw New ArgumentException("Not a valid FormatSpec value", "formatSpec")
            End If

            ' This overload never carries a variable, so the index is always -1 here.
            _varIndex = -1
        End Sub

        ''' <summary>
        ''' Set the number display by specified.
        ''' </summary>
        ''' <param name="value">The value will be written into the cell.</param>
        ''' <param name="formatSpec">The format spec.</param>
        ''' <param name="varIndex">The variable index.</param>
        ''' <remarks>
        ''' if the formatSpec value is Variable, the variable associated with the cell is assumed to be the one
        ''' at VarIndex. Attempting to set a Variable formatSpec with a value larger than nvar-1 or less than
        ''' zero will be treated as. if in fact you are not using Variable, don't even specify
        ''' VarIndex.
        ''' if the value was nothing, it will be set as system missing.
        ''' </remarks>
        Public Sub New(ByVal value As Object, ByVal formatSpec As FormatSpec, ByVal varIndex As Integer)
            fErrCode.Reset()
            Dim varCount As UInt32 = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If
            fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(_sysMissing)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            If value Is Nothing Then
                _value = _sysMissing
            Else
                _value = CDbl(value)
            End If

            If [Enum].IsDefined(formatSpec.GetType, formatSpec) Then

                Select Case formatSpec

                    Case Is = FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                        ' The negative test comes first, and the comparison with the unsigned
                        ' count is done in Long. Example: with 5 variables, indices 0 to 4 are
                        ' accepted and 5 raises error level 10.
                        If varIndex < 0 OrElse varIndex >= varCount Then
                            fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARFILEINDEX
                            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                        Else
                            Exit Select
                        End If
                    Case Else
                        ' Formats that carry no variable drop the given index. Two cells that
                        ' differ only in varIndex then compare equal, and ExSetCategory passes -1
                        ' along.
                        varIndex = -1
                End Select

                _formatSpec = formatSpec
            Else
                Throw New ArgumentException("Not a valid FormatSpec value", "formatSpec")
            End If

            _varIndex = varIndex
        End Sub

        ''' <summary>
        ''' Set the number display by specified.
        ''' </summary>
        ''' <param name="value">The value will be written into the cell.</param>
        ''' <param name="formatSpec">The format spec.</param>
        ''' <param name="varName">The variable name.</param>
        ''' <remarks>
        ''' if the formatSpec value is Variable, the variable associated with the cell is assumed to be the one
        ''' at VarIndex. Attempting to set a Variable formatSpec with a value larger than nvar-1 or less than
        ''' zero will be treated as. if in fact you are not using Variable, don't even specify
        ''' VarIndex.
        ''' if the value was nothing, it will be set as system missing.
        ''' </remarks>
        Public Sub New(ByVal value As Object, ByVal formatSpec As FormatSpec, ByVal varName As String)
            ' varName is required even for formats that take no variable, and for those formats it
            ' is otherwise ignored. It is checked before any back-end call.
            If varName Is Nothing Then
                Throw New ArgumentNullException(NameOf(varName))
            End If
            fErrCode.Reset()
            Dim varCount As UInt32 = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If
            fErrCode.errLevel = DotNetInvokeFensara.GetSystemMissingValueManaged(_sysMissing)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            If value Is Nothing Then
                _value = _sysMissing
            Else
                _value = CDbl(value)
            End If

            ' Set before the search, so a format without a variable ends with -1 and a failed
            ' search is caught below.
            _varIndex = -1
            If [Enum].IsDefined(formatSpec.GetType, formatSpec) Then

                Select Case formatSpec

                    Case Is = FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                        ' With zero variables the bound is -1, because UInt32 minus Integer widens
                        ' to Long. The loop then does not run, and the lookup fails with error
                        ' level 27 below. The first index whose name matches varName wins.
                        For varIndex As Integer = 0 To varCount - 1
                            Dim name As String = DotNetInvokeFensara.GetVariableNameManaged(varIndex, fErrCode.errLevel)
                            If fErrCode.IsError() Then
                                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                            End If
                            If varName.Equals(name) Then
                                _varIndex = varIndex
                                Exit For
                            End If
                        Next

                        ' Reached only for the variable formats. A name not found among the
                        ' dataset's variables raises error level 27.
                        If _varIndex < 0 Then
                            fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARNAME
                            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                        End If
                    Case Else
                End Select

                ' The format is stored only after the name lookup has succeeded.
                _formatSpec = formatSpec
            Else
                Throw New ArgumentException("Not a valid FormatSpec value", "formatSpec")
            End If

        End Sub

        ''' <summary>
        ''' The number to be written into the cell.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend ReadOnly Property Value() As Double
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' A member of FormatSpec.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend ReadOnly Property FormatSpec() As FormatSpec
            Get
                Return _formatSpec
            End Get
        End Property

        ''' <summary>
        ''' The index of the variable for which this is a value.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend ReadOnly Property VariableIndex() As Integer
            Get
                Return _varIndex
            End Get
        End Property

        Public Function ToNumber() As Double
            Return _value
        End Function

        ''' <summary>
        ''' The string representation for the <c>NUMBER</c> CellText.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' Any value equal to the system missing value shows as an empty cell, whether it came
            ' from Nothing or was passed in directly.
            If _value = _sysMissing Then
                Return String.Empty
            Else
                ' Double.ToString uses the current culture, so the decimal separator follows the
                ' thread's settings.
                Return _value.ToString()
            End If
        End Function

#Region "Equals"
        ''' <summary>
        ''' Determines whether the specified <c>NUMBER</c> is equal to the current <c>NUMBER</c>.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If obj Is Me Then
                Return True
            End If

            If (Not TypeOf (obj) Is Number) Then
                Return False
            End If

            ' The type test above guarantees the cast, so the typed overload below does the
            ' comparison.
            Return Equals(CType(obj, Number))
        End Function

        ''' <summary>
        ''' Determines whether the specified <c>NUMBER</c> is equal to the current <c>NUMBER</c>.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overloads Function Equals(ByVal obj As Number) As Boolean
            ' All three fields must match. Double equality is exact, so 0.1 + 0.2 and 0.3 are
            ' different values.
            If obj._value = _value AndAlso obj._formatSpec = _formatSpec AndAlso obj._varIndex = _varIndex Then
                Return True
            End If
            Return False
        End Function

#End Region

    End Class

#Region "Define Class NString and VarName"
    ''' <summary>
    ''' STRING stores the data as a string in the cell whether it is actually string data or numerical data. It is mainly intended to support a table look idea in which the row and column headings are string variable values, perhaps, or numbers entered into the cell. Centering, sorting and precision issues are then the developer's and must be handled appropriately.
    ''' </summary>
    ''' <remarks>
    ''' Value = string to be displayed in the cell
    ''' Sig = superscript string
    ''' </remarks>
    Public Class NString

        ''' <summary>
        ''' Value = string to be displayed in the cell
        '''  Sig = superscript string
        ''' </summary>
        ''' <remarks></remarks>
        Private _value As String

        ''' <summary>
        ''' Initializes a new instance of the <c>NString</c> class.
        ''' </summary>
        ''' <param name="value">The string will be view in cell.</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal value As String)
            If value Is Nothing Then
                Throw New ArgumentNullException(NameOf(value))
            End If
            _value = value
        End Sub

        ''' <summary>
        ''' The string to be displayed in the cell.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend ReadOnly Property Value() As String
            Get
                Return _value
            End Get
        End Property

        Public Function ToNumber() As Double
            ' CDbl throws InvalidCastException when the text is not numeric.
            Return CDbl(_value)
        End Function

        ''' <summary>
        ''' The string representation for the <c>String</c> CellText.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return _value
        End Function

#Region "Equals"
        ''' <summary>
        ''' Determines whether the specified <c>STRING</c> is equal to the current <c>STRING</c>.
        ''' </summary>
        ''' <param name="obj">The object to compare with the current instance.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If obj Is Me Then
                Return True
            End If

            If (Not TypeOf (obj) Is NString) Then
                Return False
            End If

            Return Equals(CType(obj, NString))
        End Function

        ''' <summary>
        ''' Determines whether the specified <c>STRING</c> is equal to the current <c>STRING</c>.
        ''' </summary>
        ''' <param name="obj">The object to compare with the current instance.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overloads Function Equals(ByVal obj As NString) As Boolean
            ' Only the stored text is compared.
            If obj._value = _value Then
                Return True
            End If
            Return False
        End Function

#End Region

    End Class

    ''' <summary>
    ''' VARNAME stores the name of the variable or its index.
    ''' </summary>
    ''' <remarks>
    ''' this is just a constructor for setting the variable name given a string containing its name
    ''' or given a variable index.
    ''' Value = an integer variable index
    ''' Sig = superscript string if any
    ''' </remarks>
    Public Class VarName

        ''' <summary>
        ''' Value = an integer variable index
        ''' Sig? = superscript string if any
        ''' </summary>
        ''' <remarks></remarks>
        Private _index As Integer

#Region "Error Code object"
        ''' <summary>
        ''' The fensara error code.
        ''' </summary>
        Private fErrCode As FENSARA.BackendAPI.Controller.ErrorCode.FensaraErrorCode = Processor.fErrCode
#End Region

        ''' <summary>
        ''' Initializes a new instance of the <c>VARNAME</c> class.
        ''' </summary>
        ''' <param name="varIndex">An integer variable index</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal varIndex As Integer)
            fErrCode.Reset()
            Dim varCount As UInt32 = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            ' Same range rule as Number: with 5 variables, indices 0 to 4 pass and anything else
            ' raises error level 10.
            If varIndex < 0 OrElse varIndex >= varCount Then
                fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARFILEINDEX
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            Else
                _index = varIndex
            End If
        End Sub

        ''' <summary>
        ''' Given the string containing the variable name, it will find the index
        ''' </summary>
        ''' <param name="varName">A string containing the variable name</param>
        ''' <remarks>
        ''' In FENSARA BACK-END, the current datafile 
        ''' </remarks>
        Public Sub New(ByVal varName As String)
            If varName Is Nothing Then
                Throw New ArgumentNullException(NameOf(varName))
            End If

            fErrCode.Reset()
            Dim varCount As UInt32 = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

            ' -1 means "not found" until the loop matches a name.
            _index = -1
            ' With zero variables the bound is -1 and the loop does not run, so the lookup fails
            ' with error level 27. The first index whose name matches wins.
            For i As Integer = 0 To varCount - 1
                Dim name As String = DotNetInvokeFensara.GetVariableNameManaged(i, fErrCode.errLevel)
                If fErrCode.IsError() Then
                    Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                End If
                If varName.Equals(name) Then
                    _index = i
                    Exit For
                End If
            Next

            If _index < 0 Then
                fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARNAME
                Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
            End If

        End Sub

        Friend ReadOnly Property Value() As Integer
            Get
                Return _index
            End Get
        End Property

        Public Function ToNumber() As Object
            Return Nothing
        End Function

        Public Overrides Function ToString() As String
            Return Nothing
        End Function

#Region "Equals"
        ''' <summary>
        ''' Determines whether the specified <c>VARNAME</c> is equal to the current <c>VARNAME</c>.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            If obj Is Me Then
                Return True
            End If

            If (Not TypeOf (obj) Is VarName) Then
                Return False
            End If

            Return Equals(CType(obj, VarName))
        End Function

        ''' <summary>
        ''' Determines whether the specified <c>VARNAME</c> is equal to the current <c>VARNAME</c>.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Overloads Function Equals(ByVal obj As VarName) As Boolean
            ' Only the variable index is compared, so a VarName built from a name equals one built
            ' from that name's index.
            If obj._index = _index Then
                Return True
            End If
            Return False
        End Function

#End Region

    End Class
#End Region

End Namespace
