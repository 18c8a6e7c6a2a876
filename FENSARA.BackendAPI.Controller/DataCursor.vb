' Reads case data from the backend one row at a time or in blocks, returning only the variable
' columns the caller asked for, in the order asked. A requested index list is first validated, and
' an empty list is widened to every variable. The list is then kept as fIndexSet and grouped by
' variable in fIndexDict, so each distinct variable gets one Internal.Variable in fVarSet. GetRow
' advances the native cursor and copies each variable's value into every column where that
' variable was requested. GetRows and GetAllRows first check how many cases remain, then let
' fetchdata gather rows into a 2-D array, and ExtendIndexSet adds columns to a live cursor after
' the existing ones.
#Region " Imports "

Imports System.Collections.Generic

#End Region  ' imports

#Region " Namespace "

#End Region  ' namespace

#Region " class DataCursor "

Public Class DataCursor : Inherits BaseCursor

#Region " Member Variables "

    ''' <summary>
    ''' One Internal.Variable per distinct requested variable index, as built by SetIndexSet, so a
    ''' variable asked for twice is still read once per case.
    ''' </summary>
    Private fVarSet() As Internal.Variable
    ''' <summary>
    ''' Requested variable indices in output-column order; duplicates are allowed, and its length is
    ''' the width of every returned row.
    ''' </summary>
    Private fIndexSet() As Integer
    ''' <summary>
    ''' Maps a variable index to (occurrence number → output column); for a request of {2,0,2} it
    ''' holds 2 → {0→0, 1→2} and 0 → {0→1}.
    ''' </summary>
    Private fIndexDict As Dictionary(Of Integer, Dictionary(Of Integer, Integer))

    'For case values and set/extreme/sysmiss missing value.
    Private incMissing As Boolean

#End Region  ' member variables

#Region " Constructors "

    ''' <summary>
    ''' Builds only the base cursor, with no index set and no MakeCursor call; DataCursorWrite uses
    ''' this constructor and sets its access type before making the cursor itself.
    ''' </summary>
    Friend Sub New(ByRef fensaraErrorCode As ErrorCode.FensaraErrorCode)
        MyBase.New(fensaraErrorCode)
    End Sub 'New

    ''' <summary>
    ''' Validation runs before MakeCursor, so an out-of-range index throws before any native cursor
    ''' exists. CheckIndexSet may replace the local array (Nothing or empty becomes every variable),
    ''' and that replaced array is what SetIndexSet stores. User-missing values start excluded.
    ''' </summary>
    Friend Sub New(ByVal indexSet() As Integer, ByRef fensaraErrorCode As ErrorCode.FensaraErrorCode)
        MyBase.New(fensaraErrorCode)
        CheckIndexSet(indexSet)
        MyBase.MakeCursor()
        SetIndexSet(indexSet)
        incMissing = False
    End Sub 'New

#End Region  ' constructors/destructors

#Region " Public Member Functions "

    ''' <summary>
    ''' Does nothing on a cursor that is not running, so a repeated Close has no effect; fIndexSet
    ''' is left in place.
    ''' </summary>
    Public Overrides Sub Close()

        If MyBase.IsRunning Then
            fIndexDict.Clear()
            fVarSet = Nothing
            MyBase.Close()
        End If

    End Sub 'Close

    ''' <summary>
    ''' Returns every remaining case as a 2-D Object array (rows × requested columns). It returns
    ''' Nothing with errLevel 23 when no case is left, and also Nothing when the fetch yields no
    ''' rows.
    ''' </summary>
    Public Function GetAllRows() As Array

        CheckRunning()

        ' Remaining cases = case count minus the current native position, e.g. 250 cases at
        ' position 100 leaves 150. A count of zero or less skips the position query; only exactly
        ' zero ends early, and a negative count goes straight to fetching.
        Dim ActualCasenum As Integer = Me.CaseCount
        If (ActualCasenum > 0) Then
            Dim CurrentCasenum As Integer
            fErrCode.errLevel = DotNetInvokeFensara.GetCursorPositionManaged(CurrentCasenum)
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            ActualCasenum = ActualCasenum - CurrentCasenum
        End If

        If 0 = ActualCasenum Then
            fErrCode.errLevel = 23
            Return Nothing
        End If

        ' -1 tells fetchdata to keep growing its buffer until the data runs out instead of
        ' stopping at a fixed size.
        Dim rows As Array = Me.fetchdata(-1)

        ' A fetch that read no cases gives a zero-row array, which callers receive as Nothing.
        If (0 = rows.Length) Then
            rows = Nothing
        End If

        Return rows

    End Function 'GetAllRows

    ''' <summary>
    ''' Reads up to nrows cases from the current position, and fewer when the data ends first; for
    ''' example, nrows 50 with 20 cases left returns 20 rows.
    ''' </summary>
    Public Function GetRows(ByVal nrows As Integer) As Array

        CheckRunning()

        ' Zero rows is not an error and returns Nothing. A negative count sets 1031 and throws if
        ' IsError reports it; otherwise it also returns Nothing.
        If (1 > nrows) Then
            If (0 > nrows) Then
                fErrCode.errLevel = 1031
                If fErrCode.IsError Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            End If

            Return Nothing
        End If

        Dim ActualCasenum As Integer = Me.CaseCount
        If (ActualCasenum > 0) Then
            Dim CurrentCasenum As Integer
            fErrCode.errLevel = DotNetInvokeFensara.GetCursorPositionManaged(CurrentCasenum)
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            ActualCasenum = ActualCasenum - CurrentCasenum
        End If

        If 0 = ActualCasenum Then
            fErrCode.errLevel = 23
            Return Nothing
        End If

        Dim rows As Array = Me.fetchdata(nrows)
        If 0 = rows.Length Then
            rows = Nothing
        End If

        Return rows

    End Function 'GetRows

    ''' <summary>
    ''' Advances the native cursor by one case and returns that case as a 1-D Object array whose
    ''' length and order follow fIndexSet.
    ''' </summary>
    Public Function GetRow() As Array

        CheckRunning()

        Dim row As Array = Nothing
        Dim RealCasenum As Integer = Me.CaseCount

        fErrCode.errLevel = DotNetInvokeFensara.NextCaseManaged()
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' A positive level that is not an error returns Nothing and stays in errLevel; that
        ' non-zero level is what fetchdata checks to stop filling rows.
        If (0 < fErrCode.errLevel) Then
            Return Nothing
        End If

        ' Both guards run after the case has already been advanced; each one closes the cursor and
        ' raises 1033.
        If fIndexSet.GetLength(0) < 1 Then
            Me.Close()
            fErrCode.errLevel = 1033
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        row = Array.CreateInstance(GetType(Object), fIndexSet.GetLength(0))

        If fVarSet Is Nothing Then
            Me.Close()
            fErrCode.errLevel = 1033
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        Dim lbound As Integer
        Dim ubound As Integer
        Dim index As Integer
        Dim element As Object


        lbound = fVarSet.GetLowerBound(0)
        ubound = fVarSet.GetUpperBound(0)

        Dim newvar As Internal.Variable
        Dim arrpos As Integer
        ' Each distinct variable's cell is read once and written to every column it was requested
        ' for; with fIndexSet {2,0,2}, the value of variable 2 fills positions 0 and 2. incMissing
        ' is passed to each read.
        For index = lbound To ubound
            newvar = CType(fVarSet.GetValue(index), Internal.Variable)
            element = newvar.GetCellValueFromFensaraDataSrc(incMissing)
            For Each arrpos In fIndexDict.Item(newvar.index).Values
                row.SetValue(element, arrpos)
            Next
        Next

        Return row

    End Function 'GetRow

    ''' <summary>
    ''' True only when the native flag is exactly 1; any other value is reported as False.
    ''' </summary>
    Public Function IsEndSplit() As Boolean

        CheckRunning()

        Dim endSplit As Integer
        fErrCode.errLevel = DotNetInvokeFensara.IsEndSplitManaged(endSplit)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        If 1 = endSplit Then
            Return True
        Else
            Return False
        End If

    End Function 'IsEndSplit 

    Public Sub SplitChange()

        CheckRunning()

        fErrCode.errLevel = DotNetInvokeFensara.SplitChangeManaged(Internal.SingleProcedure.Items(Internal.SingleProcedure.Type.All)(0))
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'SplitChange 

#End Region  ' public memeber functions

#Region " Properties "

    ''' <summary>
    ''' GetRow passes this flag to every cell read, so a change applies from the next row fetched.
    ''' </summary>
    Public Property UserMissingInclude() As Boolean
        Get
            Return incMissing
        End Get
        Set(ByVal Value As Boolean)
            incMissing = Value
        End Set
    End Property ' UserMissingInclude

#End Region  ' public properties

#Region " Inner Functions "

    ''' <summary>
    ''' ByRef, so the caller's array can be replaced. An empty array becomes 0..varCount-1 (all
    ''' variables in order). A non-empty array is only checked: every entry must lie in
    ''' 0..varCount-1, or 1028 is raised. With no variables, an empty set stays empty.
    ''' </summary>
    Friend Sub CheckIndexSet(ByRef indexSet() As Integer)

        ' Nothing becomes a zero-length array so the length test below handles both cases alike.
        If (indexSet Is Nothing) Then
            ReDim indexSet(-1)
        End If

        Dim varCount As Integer = CType(DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel), Integer)
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        If 0 = indexSet.GetLength(0) Then
            If 0 < varCount Then
                ReDim indexSet(varCount - 1)
                Dim index As Integer
                For index = indexSet.GetLowerBound(0) To indexSet.GetUpperBound(0)
                    indexSet.SetValue(index, index)
                Next
            End If
        Else
            Dim var As Object
            ' With 5 variables, {0,4} passes, while {5} or any negative entry raises 1028.
            For Each var In indexSet
                If (var < 0) Or (var > (varCount - 1)) Then
                    fErrCode.errLevel = 1028
                    If fErrCode.IsError Then
                        Throw New ErrorCode.FensaraException(fErrCode)
                    End If
                End If
            Next
        End If

    End Sub ' CheckIndexSet 

    ''' <summary>
    ''' Replaces the whole index set and rebuilds fIndexDict and fVarSet from it. An empty set
    ''' leaves fVarSet Nothing, and the 1033 guards in GetRow and fetchdata then report it.
    ''' </summary>
    Friend Sub SetIndexSet(ByRef indexSet() As Integer)

        fIndexSet = indexSet
        InitIndexDict(fIndexDict, fIndexSet)

        If 0 < fIndexDict.Count Then
            ReDim fVarSet(fIndexDict.Count - 1)
            Dim index As Integer = 0
            Dim varindex As Integer
            ' fVarSet follows the dictionary's key order; GetRow places values through fIndexDict,
            ' so the row layout does not depend on this order.
            For Each varindex In fIndexDict.Keys
                fVarSet.SetValue(New Internal.Variable(CType(varindex, UInteger)), index)
                index = index + 1
            Next
        Else
            fVarSet = Nothing
        End If

    End Sub ' SetIndexSet 

    ''' <summary>
    ''' Builds a new dictionary into dict (ByRef). A repeat's occurrence number is the count of its
    ''' earlier positions, so {3,3,3} gives 3 → {0→0, 1→1, 2→2}.
    ''' </summary>
    Friend Sub InitIndexDict(ByRef dict As Dictionary(Of Integer, Dictionary(Of Integer, Integer)), _
        ByVal values As Array)

        dict = New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
        Dim index As Integer
        Dim seq As Integer
        Dim tmp As Integer
        Dim positions As Dictionary(Of Integer, Integer)
        For index = values.GetLowerBound(0) To values.GetUpperBound(0)
            tmp = CType(values.GetValue(index), Integer)
            If dict.ContainsKey(tmp) Then
                seq = dict.Item(tmp).Count
                dict.Item(tmp).Add(seq, index)
            Else
                seq = 0
                positions = New Dictionary(Of Integer, Integer)
                positions.Add(seq, index)
                dict.Add(tmp, positions)
            End If
        Next

    End Sub 'InitIndexDict

    ''' <summary>
    ''' Validates before replacing, so an invalid index throws while the current set is still in
    ''' place.
    ''' </summary>
    Friend Sub RefreshIndexSet(ByVal indexSet() As Integer)

        CheckIndexSet(indexSet)
        SetIndexSet(indexSet)

    End Sub ' RefreshIndexSet 

    ''' <summary>
    ''' Appends columns after the existing ones, keeping their positions. Nothing returns at once,
    ''' but CheckIndexSet turns an empty array into every variable index, so a call with no
    ''' arguments appends all variables.
    ''' </summary>
    Friend Sub ExtendIndexSet(ByVal ParamArray append() As Integer)

        If append Is Nothing Then
            Return
        End If
        ' Uses the current variable count, so indices of variables created after the cursor was
        ' made pass once the backend counts them.
        CheckIndexSet(append)

        Dim preIndexLen As Integer = fIndexSet.Length
        Dim preVarLen As Integer = fVarSet.Length

        Dim seq As Integer
        Dim tmp As Integer
        Dim positions As Dictionary(Of Integer, Integer)
        Dim varIndex As Integer

        Dim appendLen As Integer = append.Length

        ' New columns start at the old length: with fIndexSet {0,1} and append {5}, fIndexSet
        ' becomes {0,1,5} and fIndexDict gains 5 → {0→2}.
        ReDim Preserve fIndexSet(preIndexLen + appendLen - 1)
        Array.ConstrainedCopy(append, 0, fIndexSet, preIndexLen, append.Length)

        ReDim Preserve fVarSet(preVarLen + appendLen - 1)

        If fIndexDict Is Nothing Then
            fIndexDict = New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
        End If

        For varIndex = 0 To appendLen - 1
            fVarSet.SetValue(New Internal.Variable(CType(append(varIndex), UInteger)), _
                preVarLen + varIndex)

            tmp = CType(append.GetValue(varIndex), Integer)
            ' Positions are offset by preIndexLen; an index already present gets the next
            ' occurrence number after its existing ones.
            If fIndexDict.ContainsKey(tmp) Then
                seq = fIndexDict.Item(tmp).Count
                fIndexDict.Item(tmp).Add(seq, varIndex + preIndexLen)
            Else
                seq = 0
                positions = New Dictionary(Of Integer, Integer)
                positions.Add(seq, varIndex + preIndexLen)
                fIndexDict.Add(tmp, positions)
            End If
        Next

    End Sub ' ExtendIndexSet 

#End Region  ' inner functions

#Region " Private Functions "
    ''' <summary>
    ''' Fills a rows × columns Object array by calling GetRow until size rows are read or GetRow
    ''' leaves a non-zero errLevel. A size of -1 starts at 100 rows and doubles whenever the buffer
    ''' is full; any other size below 1 returns Nothing. The result is cut down to the number of
    ''' cases read.
    ''' </summary>
    Private Function fetchdata(ByVal size As Integer) As Array

        ' Cleared first because the loop treats any non-zero level after GetRow as the end of
        ' data.
        fErrCode.Reset()

        Dim case_num As Integer
        Dim findex As Integer
        Dim cell As System.Array
        Dim ncells As Integer
        Dim expand As Boolean
        Dim errout As Boolean

        Dim rows(,) As Object
        Dim oldRows(,) As Object

        case_num = 0
        ncells = 0
        expand = False
        errout = False

        If -1 = size Then
            size = 100
            expand = True
        End If

        If 1 > size Then
            Return Nothing
        End If

        If fIndexSet.GetLength(0) < 1 Then
            Me.Close()
            fErrCode.errLevel = 1033
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        ' Rows are the first dimension, and multi-dimensional arrays are stored row by row, so
        ' copying the first k × columns elements moves exactly the first k rows; the grow and trim
        ' copies rely on this.
        ReDim rows(size - 1, fIndexSet.GetLength(0) - 1)

        Do
            ' Each pass resumes at ncells, the number of rows already kept from earlier passes.
            For findex = ncells To rows.GetUpperBound(0)
                cell = Me.GetRow

                If 0 = fErrCode.errLevel Then
                    Dim jj As Integer
                    For jj = 0 To cell.GetLength(0) - 1
                        rows.SetValue(cell.GetValue(jj), findex, jj)
                    Next

                    case_num = case_num + 1
                Else
                    errout = True
                    Exit For
                End If
            Next

            If errout Then
                Exit Do
            End If

            If Not expand Then
                Exit Do
            End If

            ' Growth trace for 250 remaining cases: 100 rows fill and the buffer becomes 200 with
            ' ncells 100; rows 100–199 fill and it becomes 400; rows 200–249 fill and the next
            ' GetRow ends the loop.
            ReDim oldRows(size - 1, fIndexSet.GetLength(0) - 1)
            Array.ConstrainedCopy(rows, 0, oldRows, 0, size * fIndexSet.GetLength(0))

            ncells = size
            size = size * 2

            ReDim rows(size - 1, fIndexSet.GetLength(0) - 1)
            Array.ConstrainedCopy(oldRows, 0, rows, 0, ncells * fIndexSet.GetLength(0))
        Loop While True

        ' A full buffer is returned as is. Otherwise the first case_num rows are copied out; for
        ' zero cases that copy is a zero-row array, which the callers turn into Nothing.
        If size = case_num Then
            Return rows
        Else
            Dim trimmed(,) As Object

            ReDim trimmed(case_num - 1, fIndexSet.GetLength(0) - 1)
            Array.ConstrainedCopy(rows, 0, trimmed, 0, case_num * fIndexSet.GetLength(0))

            Return trimmed
        End If

    End Function 'fetchdata

#End Region

End Class ' class DataCursor 

#End Region ' region class DataCursor
