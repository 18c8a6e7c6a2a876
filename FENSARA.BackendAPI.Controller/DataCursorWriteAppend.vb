' Two cursors that send data to the backend: DataCursorWrite, which is also a reading DataCursor,
' and DataCursorAppend, which derives straight from BaseCursor. The write cursor declares new
' variables and sets their labels, value labels, missing values, measurement level, alignment,
' format and attributes. It also commits the dictionary, sets values by variable name and commits
' cases. Each variable it declares is recorded by index in newVars, counting up from the variable
' count seen at construction, and Reset appends those indices to the readable index set. Each
' setter checks the cursor is running, rejects Nothing where required and throws a
' FensaraException when IsError reports the native level.
#Region " Namespace "

#End Region

#Region " class DataCursorWrite "

Public Class DataCursorWrite : Inherits DataCursor : Implements IBaseWriteAppendCursor

#Region " Member Variables "

    ''' <summary>
    ''' Indices of variables declared through this cursor since the last Reset, in declaration
    ''' order.
    ''' </summary>
    Private newVars As List(Of Integer)
    ''' <summary>
    ''' Index the next declared variable receives. It starts at the variable count at construction
    ''' and Reset does not rewind it; with 10 existing variables, the first two new ones get 10 and
    ''' 11.
    ''' </summary>
    Private curNewIndex As Integer

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Uses the base constructor that makes no cursor, so AccessType is Write before MakeCursor.
    ''' The rest keeps the read cursor's order: validate the index set, make the cursor, store the
    ''' set. VariableCount is read after the cursor exists.
    ''' </summary>
    Friend Sub New(ByVal indexSet() As Integer, ByRef fensaraErrorCode As ErrorCode.FensaraErrorCode)
        MyBase.New(fensaraErrorCode)
        MyBase.AccessType = CursorAccess.Write
        CheckIndexSet(indexSet)
        MyBase.MakeCursor()
        SetIndexSet(indexSet)
        MyBase.UserMissingInclude = False
        newVars = New List(Of Integer)
        curNewIndex = CInt(MyBase.VariableCount())
    End Sub 'New

#End Region

#Region " Public Member Functions "
    ''' <summary>
    ''' After the base reset, variables declared since the last Reset are appended as columns after
    ''' the existing ones, so later reads return them. The list is then emptied so they are not
    ''' appended twice.
    ''' </summary>
    Public Overrides Sub Reset()

        MyBase.Reset()

        If newVars.Count > 0 Then
            MyBase.ExtendIndexSet(newVars.ToArray())
        End If
        newVars.Clear()

    End Sub 'Reset() 

    ''' <summary>
    ''' Passes bufSize to the backend's new-variable buffer call; no index is recorded here.
    ''' </summary>
    Public Sub AllocNewVariablesBuffer(ByVal bufSize As UInteger)

        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.AllocNewVarsBufferManaged(bufSize)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'AllocNewVariablesBuffer 

    ''' <summary>
    ''' The index is recorded only after the native call returns without throwing, so a failed
    ''' declaration leaves curNewIndex unchanged.
    ''' </summary>
    Public Sub SetOneVariableNameAndType(ByVal varName As String, ByVal type As Integer)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetOneVarNameAndTypeManaged(varName, type)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        newVars.Add(curNewIndex)
        curNewIndex = curNewIndex + 1

    End Sub 'SetOneVariableNameAndType

    ''' <summary>
    ''' Declares several variables in one native call. The arrays must match in length, or 1056 is
    ''' thrown without consulting IsError; empty arrays do nothing. Every name is checked for
    ''' Nothing before the native call, so one bad element rejects the whole batch. Three names with
    ''' curNewIndex 10 record 10, 11 and 12.
    ''' </summary>
    Public Sub SetVariableNameAndType(ByVal varName() As String, ByVal type() As Integer)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If
        If varName.Length <> type.Length Then
            fErrCode.errLevel = 1056
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        If 0 = varName.Length Then
            Return
        End If
        Dim index As Integer

        For index = 0 To varName.Length - 1
            If (varName(index) Is Nothing) Then
                Throw New ArgumentNullException("varName", "Element can' be Null.")
            End If
        Next index
        fErrCode.errLevel = DotNetInvokeFensara.SetVarNameAndTypeManaged(varName, type, CType(varName.Length, UInteger))
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        For index = 0 To varName.Length - 1
            newVars.Add(curNewIndex)
            curNewIndex = curNewIndex + 1
        Next index

    End Sub 'SetVariableNameAndType 

    ''' <summary>
    ''' Both the variable name and the label must be non-Nothing; the backend's returned level
    ''' decides success.
    ''' </summary>
    Public Sub SetVariableLabel(ByVal varName As String, ByVal label As String)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If label Is Nothing Then
            Throw New ArgumentNullException("label")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarLabelManaged(varName, label)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableLabel 

    ''' <summary>
    ''' Labels a string value of the variable; all three strings must be non-Nothing.
    ''' </summary>
    Public Sub SetVariableCValueLabel(ByVal varName As String, ByVal value As String, _
        ByVal label As String)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If label Is Nothing Then
            Throw New ArgumentNullException("label")
        End If
        If value Is Nothing Then
            Throw New ArgumentNullException("value")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarCValueLabelManaged(varName, value, label)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableCValueLabel 

    ''' <summary>
    ''' Numeric counterpart: the value is a Double, so only the name and label need checking.
    ''' </summary>
    Public Sub SetVariableNValueLabel(ByVal varName As String, ByVal value As Double, _
        ByVal label As String)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If label Is Nothing Then
            Throw New ArgumentNullException("label")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarNValueLabelManaged(varName, value, label)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableNValueLabel 

    ''' <summary>
    ''' Nothing returns without a native call. An NMissingValues goes to the numeric setter; any
    ''' other subtype is cast to CMissingValues, so a type that is neither fails that cast. Both
    ''' paths read MissingValues(0) to (2), so the array must hold at least three entries.
    ''' </summary>
    Public Sub SetVariableMissingValues(ByVal varName As String, ByVal value As AssistType.MissingValues)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If value Is Nothing Then
            Return

        End If
        If TypeOf value Is AssistType.NMissingValues Then
            Dim userMiss As AssistType.NMissingValues = CType(value, AssistType.NMissingValues)

            fErrCode.errLevel = DotNetInvokeFensara.SetVarNMissingValuesManaged(varName, userMiss.MissingFormat, _
            userMiss.MissingValues(0), userMiss.MissingValues(1), userMiss.MissingValues(2))
        Else
            Dim userMiss As AssistType.CMissingValues = CType(value, AssistType.CMissingValues)

            fErrCode.errLevel = DotNetInvokeFensara.SetVarCMissingValuesManaged(varName, userMiss.MissingFormat, _
            userMiss.MissingValues(0), userMiss.MissingValues(1), userMiss.MissingValues(2))
        End If
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub ' SetVariableMissingValues 

    ''' <summary>
    ''' Matching ignores case: "scale" and "SCALE" both give 4, while NOMINAL gives 2 and ORDINAL
    ''' gives 3. Any other text sets 34 and throws before the native call.
    ''' </summary>
    Public Sub SetVariableMeasurementLevel(ByVal varName As String, ByVal measureLevel As String)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        Dim levelCode As Integer
        Select Case measureLevel.ToUpper()
            Case "NOMINAL"
                levelCode = 2
            Case "ORDINAL"
                levelCode = 3
            Case "SCALE"
                levelCode = 4
            Case Else
                fErrCode.errLevel = 34

                Throw New ErrorCode.FensaraException(fErrCode)
        End Select
        fErrCode.errLevel = DotNetInvokeFensara.SetVarMeasureLevelManaged(varName, levelCode)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableMeasurementLevel 

    ''' <summary>
    ''' The alignment code is passed through unchecked; only the backend's returned level can reject
    ''' it.
    ''' </summary>
    Public Sub SetVariableAlignment(ByVal varName As String, ByVal alignment As Integer)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarAlignmentManaged(varName, alignment)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableAlignment 

    ''' <summary>
    ''' Format type, width and decimals are passed through unchecked to the backend.
    ''' </summary>
    Public Sub SetVariableFormat(ByVal varName As String, ByVal formatType As Integer, _
        ByVal formatWidth As Integer, ByVal formatDecimal As Integer)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarFormatManaged(varName, formatType, _
        formatWidth, formatDecimal)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableFormat 

    ''' <summary>
    ''' The attribute index is passed through unchecked with the name and value.
    ''' </summary>
    Public Sub SetVariableAttributes(ByVal varName As String, ByVal attrName As String, _
        ByVal value As String, ByVal index As Integer)

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If attrName Is Nothing Then
            Throw New ArgumentNullException("attrName")
        End If
        If value Is Nothing Then
            Throw New ArgumentNullException("value")
        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetVarAttributesManaged(varName, attrName, _
        value, index)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetVariableAttributes

    ''' <summary>
    ''' Sends the variable declarations made so far to the backend through CommitHeaderManaged.
    ''' </summary>
    Public Sub CommitDictionary()

        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.CommitHeaderManaged()
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'CommitDictionary 

    ''' <summary>
    ''' A Nothing value returns without writing. Anything else goes through CDbl, so an Integer 3 or
    ''' a numeric string is accepted under CDbl's rules, while text it cannot convert raises
    ''' InvalidCastException.
    ''' </summary>
    Public Sub SetValueNumeric(ByVal varName As String, ByVal value As Object) Implements IBaseWriteAppendCursor.SetValueNumeric

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If value Is Nothing Then
            Return

        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetValueNumericManaged(varName, CDbl(value))
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetValueNumeric 

    ''' <summary>
    ''' The string is sent with its own length; Nothing returns without writing, while an empty
    ''' string is sent with length 0.
    ''' </summary>
    Public Sub SetValueChar(ByVal varName As String, ByVal value As String) Implements IBaseWriteAppendCursor.SetValueChar

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If value Is Nothing Then
            Return

        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetValueCharManaged(varName, value, value.Length)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetValueChar 

    ''' <summary>
    ''' The write cursor commits through CommitCaseRecordManaged; the append cursor uses
    ''' CommitNewCaseManaged instead.
    ''' </summary>
    Public Sub CommitCase() Implements IBaseWriteAppendCursor.CommitCase

        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.CommitCaseRecordManaged()
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub

#End Region

End Class 'DataCursorWrite

#End Region

#Region " Class DataCursorAppend "

''' <summary>
''' Derives from BaseCursor rather than DataCursor, so it has no index set and no row reading. It
''' only sets values, commits new cases and ends changes.
''' </summary>
Public Class DataCursorAppend : Inherits BaseCursor : Implements IBaseWriteAppendCursor

#Region " Constructors "

    ''' <summary>
    ''' AccessType is set to Append before MakeCursor, the same order the write cursor keeps.
    ''' </summary>
    Friend Sub New(ByRef fensaraErrorCode As ErrorCode.FensaraErrorCode)
        MyBase.New(fensaraErrorCode)
        MyBase.AccessType = CursorAccess.Append
        MyBase.MakeCursor()
    End Sub 'New

#End Region

#Region " Public Member Functions "

    ''' <summary>
    ''' Same rules as the write cursor: the name is required, Nothing writes nothing, and the length
    ''' sent is the string's own length.
    ''' </summary>
    Public Sub SetValueChar(ByVal varName As String, ByVal value As String) Implements IBaseWriteAppendCursor.SetValueChar

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If value Is Nothing Then
            Return

        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetValueCharManaged(varName, value, value.Length)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetValueChar 

    ''' <summary>
    ''' A Nothing value returns without writing; other values are converted by CDbl before the
    ''' native call.
    ''' </summary>
    Public Sub SetValueNumeric(ByVal varName As String, ByVal value As Object) Implements IBaseWriteAppendCursor.SetValueNumeric

        CheckRunning()
        If varName Is Nothing Then
            Throw New ArgumentNullException("varName")
        End If
        If value Is Nothing Then
            Return

        End If
        fErrCode.errLevel = DotNetInvokeFensara.SetValueNumericManaged(varName, CDbl(value))
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SetValueNumeric 

    Public Sub EndChanges()

        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.EndChangesManaged()
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'EndChanges 

    ''' <summary>
    ''' Commits through CommitNewCaseManaged, unlike the write cursor's CommitCaseRecordManaged.
    ''' </summary>
    Public Sub CommitCase() Implements IBaseWriteAppendCursor.CommitCase

        CheckRunning
        fErrCode.errLevel = DotNetInvokeFensara.CommitNewCaseManaged
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub

#End Region

End Class 'DataCursorAppend

#End Region

#Region " End Namespace "

#End Region
