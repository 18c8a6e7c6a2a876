Imports FENSARA.BackendAPI.Controller.ErrorCode
Imports FENSARA.BackendAPI.Controller.Internal

''' <summary>
''' Represent 2-dimension cases in dataset. 
''' </summary>
Public Class DsCases
    Implements IEnumerable

    ''' <summary>
    ''' All reads and writes go through the single ImplRow cursor. Each accessor first moves it with
    ''' RowIndex and then touches the cell, so the cursor stays wherever the last call left it.
    ''' </summary>
    Private _dataset As DsDataset
    Private ImplRow As DsRow

#Region "Internal construct"

    ''' <summary>
    ''' Error levels live in one Shared field of FensaraErrorCode, so this object, the DsRow one
    ''' and every other instance read and overwrite the same value. Reset or assign right before the
    ''' call being checked.
    ''' </summary>
    Private fErrCode As FensaraErrorCode

    ''' <summary>
    ''' DsCases Sub New
    ''' </summary>
    ''' <param name="ds">DsDataset instance</param>
    ''' <remarks>Initiate DsCases instance from DsDataset instance</remarks>
    Sub New(ByRef ds As DsDataset)
        ' Checked before IsClosed is read, so a null argument gives ArgumentNullException rather
        ' than a null dereference.
        If ds Is Nothing Then
            Throw New ArgumentNullException()
        End If
        fErrCode = Processor.fErrCode
        fErrCode.Reset()
        ' A closed dataset is rejected with code 1061. DsCases checks IsClosed only here, at
        ' construction.
        If ds.IsClosed Then
            fErrCode.errLevel = 1061
            Throw New FensaraException(fErrCode)
        End If
        Me._dataset = ds
        ' The cursor is created once and reused for every access on this DsCases.
        Me.ImplRow = New DsRow(Me._dataset)
    End Sub
#End Region  'internal construct

#Region "Properties"

    ''' <summary>
    ''' The Indexer of this class.
    ''' </summary>
    ''' <param name="rowIndex">Zero-based index of row in dataset cases.</param>
    ''' <value>The case array in dataset corresponding to rowIndex .rowIndex must be >= 0 and < Count.</value>
    ''' <returns>case array</returns>
    ''' <exception cref="FensaraException">Thrown when row index is out of range.</exception>
    ''' <remarks>Get or set a case(row) in dataset from DsCases. </remarks>
    Default Property Item(ByVal rowIndex As Integer) As Array
        Get
            ' Setting RowIndex validates the row against Cases.Count when it changes. The array is
            ' built only after that succeeds.
            Me.ImplRow.RowIndex = rowIndex
            ' One Object slot per variable. Numeric cells arrive as boxed Double, or Nothing for
            ' system-missing, and string cells as String.
            Dim rowArray As Array = Array.CreateInstance(GetType(Object), Me.VariableCount)
            ' ToArray walks the row with CellEnumerator, one engine call per variable, so a row of
            ' 20 variables costs 20 calls.
            Me.ImplRow.ToArray(rowArray, 0)
            Return rowArray
        End Get
        Set(ByVal value As Array)
            ' A null or multi-dimensional array is rejected with code 1001 before the cursor
            ' moves.
            If value IsNot Nothing AndAlso value.Rank = 1 Then
                Dim length As Integer = value.Length
                ' Extra elements are dropped, and a short array writes only its own length, so the
                ' rest of the row keeps its old values. With 3 variables, a 5-element array writes
                ' cells 0-2 and a 2-element array writes cells 0-1 only.
                If value.Length > Me.VariableCount Then
                    length = Me.VariableCount
                End If
                Me.ImplRow.RowIndex = rowIndex
                ' Cells are written one by one. If a conversion or engine write fails midway, the
                ' cells before it are already changed.
                Me.ImplRow.FromArray(value, 0, 0, length)
            Else
                fErrCode.errLevel = 1001
                Throw New FensaraException(fErrCode)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The indexer of this class
    ''' </summary>
    ''' <param name="rowIndex">Zero-based index of row in dataset cases.</param>
    ''' <param name="varIndex">
    ''' Zero-based index of variable in dataset variable list
    ''' </param>
    ''' <value>The cell value in dataset corresponding to rowIndex and varIndex .rowIndex must be >= 0 and < Count.</value>
    ''' <returns>cell value</returns>
    ''' <exception cref="FensaraException">Thrown when row index is out of range.</exception>
    ''' <remarks>Get or set a cell in dataset from DsCases. </remarks>
    Default Property Item(ByVal rowIndex As Integer, ByVal varIndex As Integer) As Object
        Get
            ' varIndex is not range-checked here. It goes straight to GetValue, which looks it up
            ' in VarList first.
            Me.ImplRow.RowIndex = rowIndex
            Return Me.ImplRow.GetValue(varIndex)
        End Get
        Set(ByVal value As Object)
            Me.ImplRow.RowIndex = rowIndex
            Me.ImplRow.SetValue(varIndex, value)
        End Set
    End Property

    ''' <summary>
    ''' The indexer of this class
    ''' </summary>
    ''' <param name="rowIndex">Zero-based index of row in dataset cases.</param>
    ''' <param name="varName">
    ''' Variable name in dataset variable list
    ''' </param>
    ''' <value>The cell value in dataset corresponding to rowIndex and varName .rowIndex must be >= 0 and < Count.</value>
    ''' <returns>cell value</returns>
    ''' <exception cref="FensaraException">Thrown when row index is out of range.</exception>
    ''' <remarks>Get or set a cell in dataset from DsCases. </remarks>
    Default Property Item(ByVal rowIndex As Integer, ByVal varName As String) As Object
        Get
            Me.ImplRow.RowIndex = rowIndex
            ' The name is resolved through the dataset's VarList on every access.
            Return Me.ImplRow(varName)
        End Get
        Set(ByVal value As Object)
            Me.ImplRow.RowIndex = rowIndex
            Me.ImplRow(varName) = value
        End Set
    End Property

    ''' <summary>
    ''' Number of rows in dataset cases.  
    '''  </summary>
    ''' <value>The row count of dataset cases</value>
    ''' <returns>The row count of dataset cases. </returns>
    Public ReadOnly Property Count() As Integer
        Get

            ' Reset first, so a level left by an earlier call is not reported if the engine leaves
            ' the code unchanged. Passing the errLevel property ByRef makes VB copy the engine's
            ' value back through the setter after the call.
            fErrCode.Reset()

            ' Count asks the engine every time and is not cached, so a loop that tests it per row
            ' pays one call per test.
            Dim caseCount As Integer = DotNetInvokeFensara.GetCaseCountInDSManaged(_dataset.Name, fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            Return caseCount
        End Get
    End Property

    ''' <summary>
    ''' Number of variables in the dataset，which is 'Read Only'.
    ''' </summary>
    ''' <value>Number of variables = [Dataset].VariableList.Count</value>
    ''' <returns>Number of variables in the dataset.</returns>
    ''' <remarks>Return the variable number in the dataset.Same function as [DsDataset].VariableList.Count </remarks>
    Public ReadOnly Property VariableCount() As Integer
        Get
            ' Read from VarList without an engine call or error check.
            Return Me._dataset.VarList.Count
        End Get
    End Property

#End Region  'properties

#Region "Public methods"

    ''' <summary>
    ''' Appends a new case at the end of dataset.
    ''' </summary>
    ''' <remarks>
    ''' All cell values of new case will be set to default value.
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when errors occur. 
    ''' </exception>
    Public Overloads Sub Add()

        ' Count is a valid insert position, so this appends.
        Me.Insert(Me.Count)

    End Sub

    ''' <summary>
    ''' Appends a new case at the end of dataset.
    ''' </summary>
    ''' <param name="array">
    ''' Array to copy the case data from.
    ''' </param>
    ''' <remarks>
    ''' Copy the new case from <paramref name="array"/>
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when implicit conversion of cell value failed, or errors occur.
    ''' </exception>
    Public Overloads Sub Add(ByVal array As Array)

        Me.Insert(Me.Count, array)

    End Sub

    ''' <summary>
    ''' Inserts a case(row) to specified position of cases.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based destination index.
    ''' <para>rowIndex must be &gt;= 0 and &lt;= Count.</para>
    ''' </param>
    ''' <remarks>
    ''' All cell values of new case will be set to default value.
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> is out of range or errors occur.
    ''' </exception>
    Public Overloads Sub Insert(ByVal rowIndex As Integer)

        fErrCode.Reset()
        ' Unlike Remove, the upper bound is inclusive. With Count = 5, indexes 0 through 5 are
        ' accepted, and on an empty dataset only 0 is.
        If rowIndex < 0 OrElse rowIndex > Me.Count Then
            fErrCode.errLevel = 1062
            Throw New FensaraException(fErrCode)
        End If

        ' This call returns the level directly instead of filling it ByRef.
        fErrCode.errLevel = DotNetInvokeFensara.InsertCaseManaged(Me._dataset.Name, rowIndex)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If
    End Sub

    ''' <summary>
    ''' Inserts a case(row) to specified position of cases.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based destination index.
    ''' <para>rowIndex must be &gt;= 0 and &lt;= Count.</para>
    ''' </param>
    ''' <param name="array">
    ''' Array to copy the case data from.
    ''' </param>
    ''' <remarks>
    ''' Copy the new case from <paramref name="array"/>
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> is out of range, or implicit conversion of cell value failed, or errors occur.
    ''' </exception>
    Public Overloads Sub Insert(ByVal rowIndex As Integer, ByVal array As Array)

        ' A null or multi-dimensional array is rejected with 1001 before the blank row is inserted.
        If array Is Nothing OrElse array.Rank <> 1 Then
            fErrCode.errLevel = 1001
            Throw New FensaraException(fErrCode)
        End If
        Me.Insert(rowIndex)

        Me(rowIndex) = array

    End Sub

    ''' <summary>
    ''' Removes the case(row) at the specified index.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of the case(row) to remove.
    ''' <para>rowIndex must be &gt;= 0 and &lt;  Count.</para>
    ''' </param>
    ''' <remarks>
    ''' throw FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> is out of range or errors occur.
    ''' </exception>
    Public Overloads Sub Remove(ByVal rowIndex As Integer)

        fErrCode.Reset()

        ' Upper bound is exclusive. On an empty dataset every index fails with code 97, the same
        ' code the row cursor uses.
        If rowIndex < 0 OrElse rowIndex >= Me.Count Then
            fErrCode.errLevel = 97
            Throw New FensaraException(fErrCode)
        End If

        ' The cursor is not moved here. If it pointed at the last row, it keeps that index after
        ' the dataset shrinks.
        fErrCode.errLevel = DotNetInvokeFensara.DeleteCaseManaged(Me._dataset.Name, rowIndex)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

    End Sub

    ''' <summary>
    '''  Get a row array from specified row index in fensara dataset.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of the case(row) to remove.
    ''' <para>rowIndex must be &gt;= 0 and &lt;  Count.</para>
    ''' </param>
    ''' <returns>
    ''' The row array the corresponding to rowIndex
    ''' </returns>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> is out of range or errors occur.
    ''' </exception>
    Public Function GetRow(ByVal rowIndex As Integer) As Array

        Return Me(rowIndex)

    End Function

    ''' <summary>
    ''' Get a column array from specified variable index in fensara dataset.
    ''' </summary>
    ''' <param name="varIndex">
    ''' Zero-based index of variable in dataset variable list.
    ''' <para>varIndex must be &gt;= 0 and &lt; VariableCount.</para>
    ''' </param>
    ''' <returns>The column array the corresponding to varIndex</returns>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="varIndex"/> is out of range or errors occur.
    ''' </exception>
    Public Function GetColumn(ByVal varIndex As Integer) As Array

        ' Checked before Count is read, so an invalid column costs no engine call.
        If varIndex < 0 OrElse varIndex >= Me.VariableCount Then
            fErrCode.errLevel = ErrorLevel.INVALIDVARFILEINDEX
            Throw New FensaraException(fErrCode)
        End If

        ' With Count = 4 this gives lastIndex 3 and a 4-element array. With Count = 0, Dim
        ' result(-1) makes an empty array and the loop does not run.
        Dim lastIndex As Integer = Me.Count - 1
        Dim result(lastIndex) As Object
        ' Count is read once, so the column reflects the row count at the start. Each row costs
        ' one cursor move and one engine read.
        For i As Integer = 0 To lastIndex
            Me.ImplRow.RowIndex = i
            result.SetValue(Me.ImplRow.GetValue(varIndex), i)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gets a cell value in the fensara dataset.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of row in dataset cases.
    ''' <para>rowIndex must be &gt;= 0 and &lt; Count.</para>
    ''' </param>
    ''' <param name="varIndex">
    ''' Zero-based index of variable in dataset variable list.
    ''' <para>varIndex must be &gt;= 0 and &lt; VariableCount.</para>
    ''' </param>
    ''' <returns>
    ''' The cell value corresponding to rowIndex and varIndex
    ''' </returns>
    ''' <remarks>
    ''' we cann't get system missing value through this function. If we get
    ''' a system missing value from FENSARA DataSet,we will get a <c>NULL</c> value.
    ''' So we cann't call this function to set data value into FENSARA DataSet.
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> or <paramref name="varIndex"/> is out of range or errors occur.
    ''' </exception>
    Public Function GetCell(ByVal rowIndex As Integer, ByVal varIndex As Integer) As Object

        Return Me(rowIndex, varIndex)

    End Function

    ''' <summary>
    ''' Gets the cell value corresponding to rowIndex and varName.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of row in dataset cases.
    ''' <para>rowIndex must be &gt;= 0 and &lt; Count.</para>
    ''' </param>
    ''' <param name="varName">
    ''' Variable name in case of insensitive mode
    ''' </param>
    ''' <returns>
    ''' The cell value corresponding to rowIndex and varName
    ''' </returns>
    ''' <remarks>
    ''' may be occur FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> or <paramref name="varName"/> is out of range or errors occur.
    ''' </exception>
    Public Function GetCell(ByVal rowIndex As Integer, ByVal varName As String) As Object

        Return Me(rowIndex, varName)

    End Function

    ''' <summary>
    ''' Copies the array to an existing row at the specified row index.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of row in dataset cases.
    ''' <para>rowIndex must be &gt;= 0 and &lt; Count.</para>
    ''' </param>
    ''' <param name="array">
    ''' Array to copy elements from.
    ''' </param>
    ''' <remarks>
    ''' may be occur FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> is out of range, implicit conversion of cell value is failed, or errors occur.
    ''' </exception>
    Public Sub SetRow(ByVal rowIndex As Integer, ByVal array As Array)
        Me(rowIndex) = array
    End Sub

    ''' <summary>
    ''' Copies the array to an existing column at the specified variable index.
    ''' </summary>
    ''' <param name="varIndex">
    ''' Zero-based index of variable in dataset variable list.
    ''' <para>varIndex must be &gt;= 0 and &lt; VariableCount.</para>
    ''' </param>
    ''' <param name="array">
    ''' Array to copy elements from.
    ''' <para>array.Rank must be equals to 1. </para>
    ''' <para>out of cases.Count elements will be discarded.</para>
    ''' </param>
    ''' <remarks>
    ''' may be occur FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="varIndex"/> is out of range, <paramref name="array"/>.Rank is not equals to 1 ,implicit conversion of cell value is failed, or errors occur.
    ''' </exception>
    Public Sub SetColumn(ByVal varIndex As Integer, ByVal array As Array)
        fErrCode.Reset()

        ' The array is checked before varIndex, so a null array reports 1001 even when varIndex is
        ' also out of range.
        If array IsNot Nothing AndAlso array.Rank = 1 Then
            If varIndex < 0 OrElse varIndex >= Me.VariableCount Then
                fErrCode.errLevel = ErrorLevel.INVALIDVARFILEINDEX
                Throw New FensaraException(fErrCode)
            End If

            Dim len As Integer = array.Length
            ' Elements beyond Count are discarded, and rows beyond the array keep their values.
            ' With Count = 10 and a 4-element array, only rows 0-3 change.
            If len > Me.Count Then
                len = Me.Count
            End If

            ' Earlier rows stay written if a later conversion or engine write throws.
            For i As Integer = 0 To len - 1
                Me.ImplRow.RowIndex = i
                Me.ImplRow.SetValue(varIndex, array.GetValue(i))
            Next
        Else
            fErrCode.errLevel = 1001
            Throw New FensaraException(fErrCode)
        End If
    End Sub

    ''' <summary>
    ''' Sets the cell value corresponding to rowIndex and varIndex.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of row in dataset cases.
    ''' <para>rowIndex must be &gt;= 0 and &lt;  Count.</para>
    ''' </param>
    ''' <param name="varIndex">
    ''' Zero-based index of variable in dataset variable list.
    ''' <para>varIndex must be &gt;= 0 and &lt; VariableCount.</para>
    ''' </param>
    ''' <param name="value">
    ''' Value to copy elements from.
    ''' </param>
    ''' <remarks>
    ''' may be occur FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> or <paramref name="varIndex"/> is out of range, implicit conversion of cell value is failed, or errors occur.
    ''' </exception>
    Public Sub SetCell(ByVal rowIndex As Integer, ByVal varIndex As Integer, ByVal value As Object)
        Me(rowIndex, varIndex) = value
    End Sub

    ''' <summary>
    ''' Sets the cell value corresponding to rowIndex and varName.
    ''' </summary>
    ''' <param name="rowIndex">
    ''' Zero-based index of row in dataset cases.
    ''' <para>rowIndex must be &gt;= 0 and &lt;  Count.</para>
    ''' </param>
    ''' <param name="varName">
    ''' variable name in case of insensitive mode
    ''' </param>
    ''' <param name="value">
    ''' Value to copy elements from.
    ''' </param>
    ''' <remarks>
    ''' may be occur FensaraException
    ''' </remarks>
    ''' <exception cref="FensaraException">
    ''' Thrown when <paramref name="rowIndex"/> or <paramref name="varName"/> is out of range, implicit conversion of cell value is failed, or errors occur.
    ''' </exception>
    Public Sub SetCell(ByVal rowIndex As Integer, ByVal varName As String, ByVal value As Object)
        Me(rowIndex, varName) = value
    End Sub

    ''' <summary>
    ''' Returns an enumerator that iterates through the case(row) collection.
    ''' </summary>
    ''' <returns>
    ''' An <see cref="System.Collections.IEnumerator"/> for the entire <c>DsCases</c> collection.
    ''' </returns>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        ' The enumerator holds this DsCases and reads rows live, so changes made during
        ' enumeration are visible.
        Return New CaseEnumerator(Me)

    End Function

#End Region

    ''' <summary>
    ''' Case enumerator
    ''' </summary>
    ''' <remarks>
    ''' May be thrown exception.
    ''' </remarks>
    Private Class CaseEnumerator
        Implements System.Collections.IEnumerator

        Public _rows As DsCases
        Private position As Integer = -1


        Public Sub New(ByVal rows As DsCases)
            Me._rows = rows
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            position += 1
            ' Count is queried on every step, so rows inserted or removed during a For Each change
            ' where the loop stops.
            Return position < Me._rows.Count
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            position = -1
        End Sub

        ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' Each read of Current fetches the whole row again from the engine. Outside
                    ' the valid range, the RowIndex setter throws FensaraException with code 97.
                    Return Me._rows(position)
                Catch ex As IndexOutOfRangeException
                    Throw New InvalidOperationException("Invalid Operation")
                End Try
            End Get
        End Property

    End Class

#Region "Support class"

    ''' <summary>
    ''' 1-dimension cells in dataset cases
    ''' </summary>
    ''' <remarks>represent a row in dataset cases. May be thrown exception</remarks>
    Private Class DsRow
        Implements IEnumerable

        ''' <summary>
        ''' -1 means no row is selected yet. Every cell call passes this index to the engine.
        ''' </summary>
        Private _rindex As Integer
        Private _dataset As DsDataset
#Region "Internal construct"
        Private fErrCode As FensaraErrorCode

        ''' <summary>
        ''' DsRow initiation.
        ''' </summary>
        ''' <param name="ds">DsDataset instance</param>
        ''' <remarks>initiate DsRow from DsDataset instance</remarks>
        Sub New(ByRef ds As DsDataset)

            fErrCode = Processor.fErrCode
            fErrCode.Reset()

            Me._dataset = ds
            ' -1 differs from every valid index, so the first assignment always goes through the
            ' range check in RowIndex.
            Me._rindex = -1

        End Sub

        ''' <summary>
        ''' DsRow initiation.
        ''' </summary>
        ''' <param name="ds">DsDataset instance</param>
        ''' <param name="rowIndex">Row index of Dataset Cases</param>
        ''' <remarks>initiate DsRow from DsDataset instance and Row Index</remarks>
        Sub New(ByVal ds As DsDataset, ByVal rowIndex As Integer)

            fErrCode = Processor.fErrCode
            fErrCode.Reset()

            Me._dataset = ds
            ' Goes through the property, so the index is validated at construction.
            Me.RowIndex = rowIndex

        End Sub

#End Region  'internal construct

#Region "Properties"

        ''' <summary>
        ''' The indexer of this class.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of variable in dataset variable list.
        ''' Index must be &gt;= 0 and &lt; VariableCount.
        ''' </param>
        ''' <value>
        '''  The cell value in dataset corresponding to index.
        ''' </value>
        ''' <exception cref="FensaraException">
        ''' Thrown when variable index is out of range or related operation failure.
        ''' </exception>
        ''' <returns> The cell value corresponding to index.</returns>
        Default Property Item(ByVal index As Integer) As Object
            Get
                Return Me.GetValue(index)
            End Get
            Set(ByVal value As Object)
                Me.SetValue(index, value)
            End Set
        End Property

        ''' <summary>
        ''' The indexer of this class.
        ''' </summary>
        ''' <param name="varName">
        ''' Variable name.
        ''' </param>
        ''' <value>
        ''' The cell value in dataset corresponding to varName.
        ''' </value>
        ''' <exception cref="FensaraException">
        ''' Thrown when varName not found or related operation failure.
        ''' </exception>
        ''' <returns>The cell value corresponding to varName.</returns>
        Default Property Item(ByVal varName As String) As Object
            Get
                ' Resolves the name to a position, then takes the same path as the integer
                ' indexer.
                Return Me.GetValue(Me._dataset.VarList(varName).Index)
            End Get
            Set(ByVal value As Object)
                Me.SetValue(Me._dataset.VarList(varName).Index, value)
            End Set
        End Property

        ''' <summary>
        ''' The Row Index of Dataset cases.
        ''' </summary>
        ''' <value>
        ''' 0-based index of cases row.Rowindex must be &gt;= 0 and &lt; Count.
        ''' </value>
        ''' <exception cref="FensaraException">
        ''' Thrown when RowIndex is out of range or related operation failure.
        ''' </exception>
        ''' <returns> RowIndex of DsCases</returns>
        Property RowIndex() As Integer
            Get
                Return Me._rindex
            End Get
            Set(ByVal value As Integer)
                ' The range check runs only when the index changes. Re-setting the current index
                ' skips it, even if rows were removed since it was last validated.
                If Me._rindex <> value Then

                    fErrCode.Reset()

                    ' Valid rows are 0 to Count - 1. Count comes from the engine, so each change
                    ' of row costs an engine call.
                    If value < 0 OrElse value >= Me._dataset.Cases.Count Then
                        fErrCode.errLevel = 97
                        Throw New FensaraException(fErrCode)
                    End If

                    Me._rindex = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' The length of this row.
        ''' </summary>
        ''' <value>
        ''' The number of variables. 1 &lt;= (read only)Length.
        ''' </value>
        ''' <returns>The actual length of row.</returns>
        ReadOnly Property Length() As Integer
            Get
                ' Live variable count, not cached.
                Return Me._dataset.VarList.Count
            End Get
        End Property

#End Region  ' Properties

#Region "Public methods"

        ''' <summary>
        ''' Gets the value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <returns>The cell value corresponding to specified variable index.If the type of variable is numeric and get a system missing value from FENSARA DataSet,we will get a <c>NULL</c> value.</returns>
        ''' <remarks>
        ''' we cann't get system missing value through this function. If we get
        ''' a system missing value from FENSARA DataSet,we will get a <c>NULL</c> value.
        ''' So we cann't call this function to set data value into FENSARA DataSet.
        ''' </remarks>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Function GetValue(ByVal index As Integer) As Object
            fErrCode.Reset()

            ' Type 0 is numeric here, matching Variable.IsNumeric. Any other type is read as a
            ' string.
            If Me._dataset.VarList(index).Type = 0 Then
                ' Must start False, because GetNumericValue only ever sets the flag to True.
                Dim sysMis As Boolean = False

                Dim value As Double = Me.GetNumericValue(index, sysMis)

                If sysMis Then
                    ' System-missing comes back as Nothing. SetValue maps Nothing back to
                    ' DsDataset.SYSMIS for numeric variables, so a read-then-write round trip
                    ' keeps the cell missing.
                    Return Nothing
                Else
                    Return value
                End If
            Else
                Return GetStringValue(index)
            End If
        End Function

        ''' <summary>
        ''' Gets the numeric value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <param name="sysMissing">True means the value is the system missing value.False means not.</param>
        ''' <returns>The system missing value if its type is numeric and cell value equals to system missing value, or the cell value corresponding to specified variable index.</returns>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Function GetNumericValue(ByVal index As Integer, ByRef sysMissing As Boolean) As Double
            fErrCode.Reset()

            Dim isMissing As Integer

            Dim value As Double = DotNetInvokeFensara.GetNCellValueManaged(Me._dataset.Name, Me._rindex, index, isMissing, fErrCode.errLevel)

            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            If isMissing = 2 Then '系统缺失值
                ' The flag is set here and never cleared, so callers must pass it in as False.
                sysMissing = True
            End If

            Return value
        End Function

        ''' <summary>
        ''' Gets the string value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <returns>The string value corresponding to specified variable index.</returns>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Function GetStringValue(ByVal index As Integer) As String
            fErrCode.Reset()

            Dim isMissing As Integer

            Dim value As String = DotNetInvokeFensara.GetCCellValueManaged(Me._dataset.Name, Me._rindex, index, isMissing, fErrCode.errLevel)

            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            Return value
        End Function

        ''' <summary>
        ''' Sets the value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <param name="value">The value to set.If value equals to nothing, we will set the system missing value.</param>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Sub SetValue(ByVal index As Integer, ByVal value As Object)
            fErrCode.Reset()
            If Me._dataset.VarList(index).Type = 0 Then
                If value Is Nothing Then
                    ' Nothing becomes DsDataset.SYSMIS before the numeric write.
                    value = DsDataset.SYSMIS
                End If
                ' The argument is typed Double, so the Double overload is chosen and this does not
                ' recurse into the Object overload. Strings go through VB conversion, and text
                ' that is not a number throws InvalidCastException rather than FensaraException.
                SetValue(index, CType(value, Double))
            Else
                ' Non-string values go through VB string conversion. Nothing passes on to the
                ' String overload unchanged.
                SetValue(index, CType(value, String))
            End If
        End Sub

        ''' <summary>
        ''' Sets the numeric value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <param name="value">The value to set.If value equals to SYSMIS, we will set the system missing value.</param>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Sub SetValue(ByVal index As Integer, ByVal value As Double)
            fErrCode.Reset()

            fErrCode.errLevel = DotNetInvokeFensara.SetNCellValueManaged(Me._dataset.Name, Me._rindex, index, value)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

        End Sub

        ''' <summary>
        ''' Sets the string value corresponding to specified variable index.
        ''' </summary>
        ''' <param name="index">
        ''' Zero-based index of row.Index must be &gt;= 0 and &lt; Length(VariableCount).
        ''' </param>
        ''' <param name="value">The value to set.</param>
        ''' <remarks>
        ''' The value will be truncated if value.Length is greater than the definition of FENSARA DataSet.
        ''' </remarks>
        ''' <exception cref="FensaraException">
        ''' Thrown when <paramref name="index"/> is out of range or related operation failure.
        ''' </exception>
        Sub SetValue(ByVal index As Integer, ByVal value As String)
            ' Nothing is written as an empty string.
            If value Is Nothing Then
                value = String.Empty
            End If

            fErrCode.Reset()

            fErrCode.errLevel = DotNetInvokeFensara.SetCCellValueManaged(Me._dataset.Name, Me._rindex, index, value)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
        End Sub

        ''' <summary>
        '''  Copy the elements to existing array
        ''' </summary>
        ''' <param name="array">The array to copy elements to.</param>
        ''' <param name="index">Zero-based index in <paramref name="array"/> where copying begins.</param>
        Sub ToArray(ByVal array As Array, ByVal index As Integer)
            Dim value As Object
            ' The target must have room for Length elements from index. Each cell costs one engine
            ' read.
            For Each value In Me
                array(index) = value
                index += 1
            Next
        End Sub

        ''' <summary>
        ''' Sets data from array to specified row in FENSARA dataset.
        ''' </summary>
        ''' <param name="array">The array to copy elements from.</param>
        ''' <param name="arrayIndex">The start index of the array.</param>
        ''' <param name="rowIndex">The start index of the row.</param>
        ''' <param name="length">The number of elements to copy.</param>
        ''' <remarks>
        ''' rowIndex must be >= 0.arrayIndex must be >= 0.length must be >= 0. rowIndex+length and arrayIndex+length must be ::aray.Length. rowIndex+length must be <=Length(VariableCount).
        ''' </remarks>
        ''' <exception cref="FensaraException">
        ''' Thrown when one of rowIndex,arrayIndex or length is out of range  or related operation failure.
        ''' </exception>
        Sub FromArray(ByVal array As Array, ByVal arrayIndex As Integer, ByVal rowIndex As Integer, ByVal length As Integer)
            fErrCode.Reset()

            ' Negative arguments give FensaraException 1006, while the overflow checks below
            ' throw ArgumentException instead.
            If rowIndex < 0 OrElse arrayIndex < 0 OrElse length < 0 Then
                fErrCode.errLevel = 1006
                Throw New FensaraException(fErrCode)
            End If

            ' Here rowIndex is the starting variable position within the row. With 5 variables,
            ' rowIndex 3 and length 3 reach position 6 and throw.
            If (rowIndex + length) > Me._dataset.VarList.Count Then
                Throw New ArgumentException("Larger than variable count")
            End If

            If (arrayIndex + length) > array.Length Then
                Throw New ArgumentException("Larger than array length")
            End If

            For i As Integer = 0 To length - 1
                ' Writes go one cell at a time, so a failure leaves earlier cells changed.
                Me.SetValue(i + rowIndex, array(i + arrayIndex))

            Next
        End Sub
#End Region 'public methods

#Region "IEnumerable"

        ''' <summary>
        '''  Returns an enumerator for Cells collection .
        ''' </summary>     
        ''' <returns>An <see cref="System.Collections.IEnumerator"/> for the entire <c>DsCases.DsRow</c> collection.</returns>
        ''' <remarks>
        ''' Cell Enumerator is defined at following.
        ''' </remarks>
        ''' <exception cref="FensaraException">
        ''' Thrown when CellEnumerator is false.
        ''' </exception>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return New CellEnumerator(Me)
        End Function

        ''' <summary>
        ''' The row Enumerator.
        ''' </summary>
        ''' <remarks>
        ''' may be thrown exception
        ''' </remarks>
        Public Class CellEnumerator
            Implements System.Collections.IEnumerator

            Public _row As DsRow
            Private position As Integer = -1


            Public Sub New(ByVal row As DsRow)
                Me._row = row
            End Sub

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                position += 1
                ' Length is read each step, so the walk follows the variable count as it is at
                ' that moment.
                Return position < Me._row.Length
            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                position = -1
            End Sub

            ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
                Get
                    Try
                        ' Current reads the cell from the engine on every access, so reading it
                        ' twice costs two calls.
                        Return Me._row(position)
                    Catch ex As IndexOutOfRangeException
                        Throw New InvalidOperationException("Invalid Operation")
                    End Try
                End Get
            End Property

        End Class

#End Region 'IEnumerable 

    End Class
#End Region  'support class
  
End Class
