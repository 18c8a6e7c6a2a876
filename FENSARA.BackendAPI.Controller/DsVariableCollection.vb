Imports System
Imports System.Collections
Imports System.Runtime.InteropServices.Marshal
Imports System.Collections.Generic

#If Not Win32 Then
Imports System.Runtime.InteropServices
#End If

''' <summary>Defines a class to represent the collection of variable in the dataset. </summary>
Public Class DsVariableCollection
    Implements ICollection

#Region "Private Variables"

    Private _dataset As DsDataset
    Private _list As ArrayList
    ''' <summary>
    ''' Two views of the same DsVariable objects: _list by position and _varDict by name. Each
    ''' variable's Index must equal its position in _list, so Insert and Remove renumber the
    ''' entries that shift.
    ''' </summary>
    Private _varDict As Dictionary(Of String, DsVariable)
    Private fErrCode As ErrorCode.FensaraErrorCode

#End Region

#Region "Constructors"

    '/////////////////////////////////////////////////////////////////////////////////////////
    'Constructor of VariableList object.
    '@param ds --- the underlying dataset object owning this collection
    '/////////////////////////////////////////////////////////////////////////////////////////
    Public Sub New(ByRef ds As DsDataset)

        If (ds Is Nothing) Then Throw New ArgumentNullException()
        fErrCode = Processor.fErrCode
        fErrCode.Reset()
        If (ds.IsClosed) Then
            fErrCode.errLevel = 1061
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        _dataset = ds
        _list = New ArrayList
        _varDict = New Dictionary(Of String, DsVariable)
        ' A new dataset starts with an empty collection. Only an existing one is loaded from
        ' the runtime.
        If (Not _dataset.IsNew) Then
            FillingExists()
        End If
    End Sub

#End Region

#Region "Properties"
    '-------------------------------------------------------------------------------------
    'To get the DsVariable object specified by index
    'index: The index of the member to return - 1 <= index
    '-------------------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal index As Integer) As DsVariable
        Get
            fErrCode.Reset()
            If (_dataset.IsClosed) Then
                fErrCode.errLevel = 1061
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            ' The index is zero-based. Out of range, ArrayList raises
            ' ArgumentOutOfRangeException rather than a FensaraException.
            Return CType(_list(index), DsVariable)
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'To get the DsVariable object specified by name
    'varName: The name of variable to return 
    '-------------------------------------------------------------------------------------
    Default Public ReadOnly Property Item(ByVal varName As String) As DsVariable
        Get
            fErrCode.Reset()
            ' The blank check comes before the closed check, so a blank name raises error 1005
            ' even on a closed dataset.
            If (varName Is Nothing OrElse varName.Trim().Length = 0) Then
                fErrCode.errLevel = 1005
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            If (_dataset.IsClosed) Then
                fErrCode.errLevel = 1061
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            ' The lookup is exact and case-sensitive. An unknown name raises
            ' KeyNotFoundException.
            Return _varDict(varName)
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'To get the number of elements in the collection 
    '-------------------------------------------------------------------------------------
    Public ReadOnly Property Count As Integer Implements ICollection.Count
        Get
            Dim nCount As UInt32
            fErrCode.Reset()

            ' Count is read from the runtime on every call, not from _list. _dataset.Name
            ' raises error 1061 when the dataset is closed. A count above Integer.MaxValue
            ' raises OverflowException in the conversion.
            nCount = DotNetInvokeFensara.GetVarCountInDSManaged(_dataset.Name, fErrCode.errLevel)

            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return CType(nCount, Integer)
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'To get whether access to the collection is synchronized. 
    '-------------------------------------------------------------------------------------
    Public ReadOnly Property IsSynchronized As Boolean Implements ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    '-------------------------------------------------------------------------------------
    'To get the Sync Root 
    '-------------------------------------------------------------------------------------
    Public ReadOnly Property SyncRoot As Object Implements ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property
#End Region

#Region "Methods"

    '   /////////////////////////////////////////////////////////////////////////////////
    '   //
    '   // Purpose:
    '   //   To filling the Variable collection within the corresponding dataset. 
    '   /////////////////////////////////////////////////////////////////////////////////
    Protected Sub FillingExists()
        Dim i As Integer

        ' Both views are rebuilt from the runtime by position. A duplicate variable name makes
        ' Dictionary.Add throw ArgumentException.
        _list.Clear()
        _varDict.Clear()

        For i = 0 To Me.Count - 1
            Dim var As New DsVariable(_dataset, i)
            _list.Add(var)
            _varDict.Add(var.Name, var)
        Next i

    End Sub

    '-------------------------------------------------------------------------------------
    'To add a variable into the list
    '
    '@param varName
    '			the name of the variable
    '@param varType
    '			the type of the variable
    '-------------------------------------------------------------------------------------
    Public Sub Add(ByVal varName As String, ByVal varType As Integer)
        Insert(varName, varType, Count)
    End Sub

    '-------------------------------------------------------------------------------------
    'I insert a variable into the list by specify its name, type and index where it
    'to be inserted.
    '@param varName --- the name of the variable
    '@param varType --- the type of the variable
    '@param index --- the index where the variable being inserted
    '-------------------------------------------------------------------------------------
    Public Sub Insert(ByVal varName As String, ByVal varType As Integer, ByVal index As Integer)

        fErrCode.Reset()
        If (varName Is Nothing OrElse varName.Trim().Length = 0) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' Index may equal Count, which appends; Add relies on this. Outside 0 to Count, error
        ' 1062 is raised.
        If (index < 0 OrElse index > Count) Then
            fErrCode.errLevel = 1062
            Throw New ErrorCode.FensaraException(fErrCode)
        Else
            Dim var As DsVariable
            Dim i As Integer

            fErrCode.errLevel = DotNetInvokeFensara.InsertVariableManaged(_dataset.Name, index, varName, varType)
            If fErrCode.IsError() Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If

            ' The wrapper is created only after the runtime insert succeeds, so a failed
            ' insert leaves _list and _varDict unchanged.
            var = New DsVariable(_dataset, index)
            _list.Insert(index, var)
            ' Assigning through the indexer replaces an existing entry with the same name
            ' instead of throwing.
            _varDict(var.Name) = var

            ' Count already includes the new variable. Inserting at 2 into 5 variables gives
            ' Count 6, and entries 3 to 5 are set to indices 3 to 5.
            For i = index + 1 To Count - 1
                Item(i).SetIndex(i)
            Next
        End If
    End Sub

    '-------------------------------------------------------------------------------------
    'Remove the variable at the given index position of the list
    'index: The index of the variable to be removed
    '-------------------------------------------------------------------------------------
    Public Sub Remove(ByVal index As Integer)

        Dim varName As String
        Dim i As Integer
        fErrCode.Reset()

        ' The valid range is 0 to Count - 1. Anything outside raises error 10.
        If (index < 0 OrElse index >= Count) Then
            fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARFILEINDEX
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' The name is captured before the delete, because afterwards Item(index) holds the
        ' next variable.
        varName = Item(index).Name
        fErrCode.errLevel = DotNetInvokeFensara.DeleteVariableManaged(_dataset.Name, index)
        If fErrCode.IsError() Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        _list.RemoveAt(index)
        _varDict.Remove(varName)

        ' Count is re-read after the delete. Removing index 1 from 4 variables leaves Count 3,
        ' and entries 1 and 2 are renumbered.
        For i = index To Count - 1
            Item(i).SetIndex(i)
        Next

    End Sub

    '-------------------------------------------------------------------------------------
    'Remove the variable by given name from the list
    'varName: The name of variable to be removed 
    '-------------------------------------------------------------------------------------
    Public Sub Remove(ByVal varName As String)

        Dim index As Integer
        Dim i As Integer
        fErrCode.Reset()

        If (varName Is Nothing OrElse varName.Trim().Length = 0) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' An unknown name raises KeyNotFoundException before the runtime is called. The
        ' position comes from the stored Index, which depends on the renumbering after each
        ' Insert and Remove.
        index = _varDict(varName).Index
        fErrCode.errLevel = DotNetInvokeFensara.DeleteVariableManaged(_dataset.Name, index)
        If fErrCode.IsError() Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        _list.RemoveAt(index)
        _varDict.Remove(varName)

        For i = index To Count - 1
            Item(i).SetIndex(i)
        Next

    End Sub

    '-------------------------------------------------------------------------------------
    'Returns the index of the first occurrence of the specified variable in this 
    'collections or -1 if no occurrence of the variable was found.
    '@param value The variable object to be checked
    '-------------------------------------------------------------------------------------
    Public Function IndexOf(ByVal value As DsVariable) As Integer

        fErrCode.Reset()
        If (_dataset.IsClosed) Then
            fErrCode.errLevel = 1061
            Throw New ErrorCode.FensaraException(fErrCode)
        Else
            ' Returns -1 when the object is not in the collection.
            Return _list.IndexOf(value)
        End If
    End Function

    '-------------------------------------------------------------------------------------
    'Copies this collection to an array
    '@param array The one-dimensional array that is the destination of the 
    '				  elements copied from this collection.
    '@param index The zero-based index in the array parameter at which copying 
    '				  begins
    '-------------------------------------------------------------------------------------
    Public Sub CopyTo(ByVal array As Array, ByVal index As Integer) Implements ICollection.CopyTo

        fErrCode.Reset()
        If (_dataset.IsClosed) Then
            fErrCode.errLevel = 1061
            Throw New ErrorCode.FensaraException(fErrCode)
        Else
            _list.CopyTo(array, index)
        End If

    End Sub

    '-------------------------------------------------------------------------------------
    'Gets the enumerator for the dataset list
    '-------------------------------------------------------------------------------------
    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

        fErrCode.Reset()
        If (_dataset.IsClosed) Then
            fErrCode.errLevel = 1061
            Throw New ErrorCode.FensaraException(fErrCode)
        Else
            ' Enumerating over _list; an Insert or Remove during enumeration makes the
            ' enumerator raise InvalidOperationException.
            Return _list.GetEnumerator()
        End If

    End Function

    '-------------------------------------------------------------------------------------
    'Update dictionary index when variable is renamed.
    '@param oldKey the variable name prior to renaming
    '@param newKey the new variable name after renaming
    '-------------------------------------------------------------------------------------
    Friend Sub UpdateDictKey(ByVal oldKey As String, ByVal newKey As String)

        Dim var As DsVariable

        ' A rename keeps the variable's position, so _list is untouched and only the name key
        ' moves.
        var = _varDict(oldKey)
        _varDict.Remove(oldKey)
        _varDict.Add(newKey, var)

    End Sub

#End Region

End Class
