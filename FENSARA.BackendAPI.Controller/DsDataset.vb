Option Explicit On
Option Strict On

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports FENSARA.BackendAPI
Imports FENSARA.BackendAPI.Controller.ErrorCode
Imports FENSARA.BackendAPI.Controller.AssistType

''' <summary>FENSARA Dataset class</summary>
Public Class DsDataset

#Region "Private Variables"

    Private _name As String
    Private _isEmpty As Boolean
    Private _vars As DsVariableCollection
    Private _rows As DsCases
    Private _isOpen As Boolean
    Private fErrCode As FensaraErrorCode = Processor.fErrCode
    Friend Shared SYSMIS As Double
    Friend Shared dsObjects As New ArrayList

#End Region

#Region "Constructor(s)"

    Public Sub New()
        Me.New("*", False)
    End Sub

    Public Sub New(ByVal dsName As String)
        Me.New(dsName, False)
    End Sub

    ''' <summary>The constructor creates a new dataset and assigns a name to it </summary>
    ''' <param name="dsName">The name to assign to the newly created or existing dataset</param>
    ''' <param name="isNew">logic value that identified whether it was a new dataset</param>
    Public Sub New(ByVal dsName As String, ByVal isNew As Boolean)

        'initialize the error code
        fErrCode.Reset()

        ' check input name
        If dsName Is Nothing Then
            dsName = "*"
        End If

        ' The name is trimmed before the blank check, so "  " fails with error 87. Nothing is
        ' treated as "*".
        dsName = dsName.Trim()
        If dsName.Equals(String.Empty) Then
            fErrCode.errLevel = 87
            Throw New FensaraException(fErrCode)
        End If

        ' the temp name to be used
        Dim tempName As String
        Dim _boolAllDS As Boolean = dsName.Equals("*")
        If Not isNew Then
            ' check if dataset already exists
            Dim allDS As String() = Nothing
            fErrCode.errLevel = DotNetInvokeFensara.GetFensaraDatasetsManaged(allDS)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            ' A dataset that is not new must already be known to the runtime (error 99). "*"
            ' skips this check because it stands for the active dataset.
            If Not _boolAllDS Then

                ' for named dataset
                Dim exist As Boolean = False
                Dim i As Integer
                For i = 0 To allDS.Length - 1
                    If allDS(i).Equals(dsName) Then
                        exist = True
                        Exit For
                    End If
                Next
                If Not exist Then
                    fErrCode.errLevel = 99
                    Throw New FensaraException(fErrCode)
                End If
            End If
        End If

        tempName = dsName

        Dim activeName As String
        ' For "*", the duplicate check has to compare the real active name. If
        ' GetActiveManaged fails, tempName stays "*" and the duplicate check is skipped.
        ' CreateDatasetManaged then overwrites the error level.
        If (_boolAllDS And Not isNew) Then
            activeName = DotNetInvokeFensara.GetActiveManaged(fErrCode.errLevel)
            If (fErrCode.errLevel = 0) Then
                tempName = activeName
            End If
        End If

        Dim j As Integer

        'check whether it already been instantiated in this .NET domain
        If (Not tempName.Equals("*")) Then
            For j = 0 To dsObjects.Count - 1
                ' Name calls OnClosed, but Close removes an object from dsObjects, so every
                ' entry here is still open and Name does not throw.
                If CType(dsObjects.Item(j), DsDataset).Name.Equals(tempName) Then
                    fErrCode.errLevel = 91
                    Throw New FensaraException(fErrCode)
                End If
            Next
        End If

        ' create a new dataset
        fErrCode.errLevel = DotNetInvokeFensara.CreateDatasetManaged(dsName, isNew)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        ' The name "*" is never stored. Every later call passes Name to the runtime, so _name
        ' must be the resolved dataset name.
        If _boolAllDS Then
            ' get name from runtime since calls have been made using *
            dsName = DotNetInvokeFensara.GetActiveManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
        End If

        _name = dsName
        _isEmpty = isNew
        _isOpen = True

        'initialize built-in special var: $sysmis
        DotNetInvokeFensara.GetSystemMissingValueManaged(SYSMIS)

        ' The collection's constructor checks IsClosed and IsNew and reads Name, so it must
        ' run only after _name, _isEmpty and _isOpen are set. The collection also loads the
        ' variables of an existing dataset here.
        _vars = New DsVariableCollection(Me)
        _rows = New DsCases(Me)
        ' The instance is registered last. If any earlier step throws, no entry is left in
        ' dsObjects.
        dsObjects.Add(Me)

    End Sub

#End Region

#Region "Public Property(ies)"
    ''' <summary>Get the dataset name </summary>
    ''' <returns>Returns a dataset name in a string. </returns>
    Public ReadOnly Property Name() As String
        Get
            fErrCode.Reset()
            OnClosed()
            Return _name
        End Get
    End Property

    Public ReadOnly Property IsNew() As Boolean
        Get
            fErrCode.Reset()
            OnClosed()
            Return _isEmpty
        End Get
    End Property

    ''' <summary>
    ''' This is the only property that does not call OnClosed, so it stays usable after Close.
    ''' </summary>
    Public ReadOnly Property IsClosed() As Boolean
        Get
            Return Not _isOpen
        End Get
    End Property

    Public ReadOnly Property VarList() As DsVariableCollection
        Get
            fErrCode.Reset()
            OnClosed()
            Return _vars
        End Get
    End Property

    Public ReadOnly Property Cases() As DsCases
        Get
            fErrCode.Reset()
            OnClosed()
            Return _rows
        End Get
    End Property
#End Region

#Region "Public Method(s)"

    ''' <summary>Used to copy the current active dataset to another dataset </summary>
    ''' <param name="copyName">Copy dataset name </param>
    ''' <returns>DsDataset object </returns>
    Public Function Clone(ByVal copyName As String) As DsDataset

        fErrCode.Reset()
        OnClosed()

        If copyName Is Nothing OrElse copyName.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New FensaraException(fErrCode)
        End If

        ' The source is always this dataset, whether or not it is the active one. A copy named
        ' "*" is resolved to its real name before a wrapper is built for it.
        fErrCode.errLevel = DotNetInvokeFensara.CopyDatasetManaged(Name, copyName)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        If copyName.Equals("*") Then
            copyName = DotNetInvokeFensara.GetActiveManaged(fErrCode.errLevel)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
        End If

        ' The new wrapper goes through the constructor checks, so it raises error 91 if a
        ' wrapper for copyName is already registered.
        Return New DsDataset(copyName, False)
    End Function

    ''' <summary>
    ''' This only drops the wrapper and marks it closed. The runtime dataset stays open, so a
    ''' new DsDataset with the same name can be created afterwards. Repeated calls have no
    ''' effect.
    ''' </summary>
    Public Sub Close()
        dsObjects.Remove(Me)
        _isOpen = False
    End Sub

    ''' <summary>
    ''' The wrapper is marked closed only after the runtime close succeeds. On an already closed
    ''' wrapper this does nothing and does not throw.
    ''' </summary>
    Public Sub CloseDeep()
        fErrCode.Reset()
        If _isOpen Then
            fErrCode.errLevel = DotNetInvokeFensara.CloseDatasetManaged(_name)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            Me.Close()
        End If
    End Sub

    Public Property DataFileAttributes() As Dictionary(Of String, String())

        Get
            fErrCode.Reset()
            OnClosed()
            Dim retDic As New Dictionary(Of String, String())
            Dim attrNames As String() = Nothing
            fErrCode.errLevel = DotNetInvokeFensara.GetDataFileAttributeNamesInDSManaged(Name, attrNames)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            If (attrNames.Length > 0) Then
                Dim attrName As String
                Dim attributes As String()
                For Each attrName In attrNames
                    attributes = Nothing
                    fErrCode.errLevel = DotNetInvokeFensara.GetDataFileAttributesInDSManaged(Name, attrName, attributes)
                    If fErrCode.IsError() Then
                        Throw New FensaraException(fErrCode)
                    End If
                    ' Dictionary.Add throws ArgumentException if the runtime reports the same
                    ' attribute name twice. Each call returns a new dictionary, so changing it
                    ' does not change the dataset.
                    retDic.Add(attrName, attributes)
                Next attrName
            End If

            Return retDic
        End Get
        Set(ByVal value As Dictionary(Of String, String()))
            fErrCode.Reset()
            OnClosed()

            ' This is a snapshot of the current attributes for rollback: remove all, add each
            ' entry, and on any failure remove again, restore the snapshot and rethrow. A
            ' value of Nothing fails inside the Try, so it also rolls back and throws. Entries
            ' whose array is Nothing or empty are skipped by SetDataFileAttribute and end up
            ' absent.
            Dim oldAttrs As Dictionary(Of String, String()) = Me.DataFileAttributes
            RemoveDataFileAttribute()
            Try
                For Each kvp As KeyValuePair(Of String, String()) In value
                    SetDataFileAttribute(kvp.Key, kvp.Value)
                Next
            Catch e As Exception
                RemoveDataFileAttribute()
                For Each kvp As KeyValuePair(Of String, String()) In oldAttrs
                    SetDataFileAttribute(kvp.Key, kvp.Value)
                Next
                Throw
            End Try
        End Set

    End Property

    'Sets, adds, or replaces a dataset attribute.
    '
    '@param attrName the name of the attribute to be set, added, or replaced
    '@param attributes the content(s) of the attribute. If `attributes`
    '				  contains more than one element, it's a multivalued
    '				  attribute. If `attributes` is <code>Nothing</code> or contains 0
    '				  elements, nothing happens.
    Public Sub SetDataFileAttribute(ByVal attrName As String, ByVal attributes As String())
        fErrCode.Reset()
        OnClosed()
        If attrName Is Nothing OrElse attrName.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New FensaraException(fErrCode)
        End If

        If attributes IsNot Nothing Then
            If attributes.Length = 0 Then
                Exit Sub
            End If

            Dim oneAttribute As String
            ' Nothing elements are dropped: {"a", Nothing, "b"} sends {"a", "b"}. If every
            ' element is Nothing, an empty array is still sent, unlike an empty input, which
            ' returns early.
            Dim validAttributes As New ArrayList
            For Each oneAttribute In attributes
                If oneAttribute IsNot Nothing Then
                    validAttributes.Add(oneAttribute)
                End If
            Next oneAttribute

            fErrCode.errLevel = DotNetInvokeFensara.SetDataFileAttributesInDSManaged(Name, attrName, DirectCast(validAttributes.ToArray(GetType(String)), String()))
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
        End If
    End Sub

    'Removes all dataset attributes.
    Public Sub RemoveDataFileAttribute()
        fErrCode.Reset()
        OnClosed()

        Dim attrNames As String() = Nothing
        fErrCode.errLevel = DotNetInvokeFensara.GetDataFileAttributeNamesInDSManaged(Name, attrNames)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        If (attrNames.Length > 0) Then
            Dim attrName As String
            For Each attrName In attrNames
                fErrCode.errLevel = DotNetInvokeFensara.DelDataFileAttributesInDSManaged(Name, attrName)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
            Next attrName
        End If
    End Sub

    'Removes the named dataset attribute.
    '
    '@param attrName the name of the attribute to be removed
    Public Sub RemoveDataFileAttribute(ByVal attrName As String)
        fErrCode.Reset()
        OnClosed()
        ' Nothing removes every attribute rather than raising an error. A blank name raises
        ' error 1005.
        If attrName Is Nothing Then
            RemoveDataFileAttribute()
        ElseIf ((Not attrName Is Nothing) And attrName.Trim().Length = 0) Then
            fErrCode.errLevel = 1005
            Throw New FensaraException(fErrCode)
        Else
            fErrCode.errLevel = DotNetInvokeFensara.DelDataFileAttributesInDSManaged(Name, attrName)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Get/set all multiple response sets defined in the dataset
    ''' </summary>
    ''' <value>
    ''' All multiple response sets in an array of <code>VariableSetInfo</code> 
    ''' objects
    ''' </value>
    ''' <returns>
    ''' Newly allocated array of <code>VariableSetInfo</code>
    ''' </returns>
    ''' <remarks>
    ''' The set operation replaces all existing multiple response sets in the 
    ''' dataset. If <code>value</code> contains invalid variable set info 
    ''' object(s), an exception is thrown and the dataset's multiple response 
    ''' sets are unchanged. When input 'value' object is Nothing, the method 
    ''' does nothing.
    ''' </remarks>
    Public Property MultiResponseSets() As VariableSetInfo()

        Get
            fErrCode.Reset()
            OnClosed()
            Dim wantCodeForCategory As Integer
            Dim wantCountedValue As String
            Dim wantVarType As Integer
            Dim wantVarNames As String()
            ' With no sets, an empty array is returned, never Nothing.
            Dim retMultiRespSets As VariableSetInfo() = New VariableSetInfo(-1) {}

            Dim setNames As String() = Nothing
            fErrCode.errLevel = DotNetInvokeFensara.GetMultiResponseSetNamesInDSManaged(Name, setNames)
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            If (setNames.Length > 0) Then
                retMultiRespSets = New VariableSetInfo(setNames.Length - 1) {}
                Dim i As Integer
                Dim wantVariableSetLabel As String
                For i = 0 To setNames.Length - 1

                    ' These ByRef outputs are reset before each call so the previous set's
                    ' strings are not passed in.
                    wantVariableSetLabel = Nothing
                    wantCountedValue = Nothing
                    wantVarNames = Nothing
                    fErrCode.errLevel = DotNetInvokeFensara.GetMultiResponseSetInDSManaged(Name, setNames(i), _
                                                    wantVariableSetLabel, wantCodeForCategory, wantCountedValue, _
                                                    wantVarType, wantVarNames)
                    If fErrCode.IsError() Then
                        Throw New FensaraException(fErrCode)
                    End If

                    retMultiRespSets(i) = New VariableSetInfo(setNames(i), wantVariableSetLabel, _
                                                wantCodeForCategory, _
                                                wantCountedValue, wantVarType, _
                                                wantVarNames)
                Next
            End If

            Return retMultiRespSets
        End Get

        Set(ByVal value As VariableSetInfo())
            fErrCode.Reset()
            OnClosed()

            ' Unlike DataFileAttributes, Nothing leaves the sets unchanged instead of clearing
            ' them.
            If value Is Nothing Then
                Exit Property
            End If

            ' This is a snapshot for rollback. An invalid element (error 1063) or a Nothing
            ' element (ArgumentNullException) makes the catch remove the partial result,
            ' restore the old sets and rethrow.
            Dim oldMRSets As VariableSetInfo() = Me.MultiResponseSets
            Me.RemoveMultiResponseSet()
            Try
                Dim mrset As VariableSetInfo
                For Each mrset In value
                    Me.SetMultiResponseSet(mrset)
                Next
            Catch e As System.Exception
                Me.RemoveMultiResponseSet()
                Dim oldMultiRespSet As VariableSetInfo
                For Each oldMultiRespSet In oldMRSets
                    Me.SetMultiResponseSet(oldMultiRespSet)
                Next
                Throw
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Add or replace a multiple response set
    ''' </summary>
    ''' <param name="mrsetInfo">
    ''' A <code>VariableSetInfo</code> specifying the name and value of 
    ''' the multiple response set
    ''' </param>
    ''' <remarks>
    ''' Unlike the dataset attribute API, a nonmultiple dichotomy set cannot 
    ''' be created with this method.
    ''' </remarks>
    Public Sub SetMultiResponseSet(ByVal mrsetInfo As VariableSetInfo)
        fErrCode.Reset()
        OnClosed()

        If mrsetInfo Is Nothing Then
            Throw New ArgumentNullException()
        Else
            ' Validation comes before the runtime call, so an invalid set never reaches the
            ' dataset.
            If (Not mrsetInfo.IsValid()) Then
                fErrCode.errLevel = 1063
                Throw New FensaraException(fErrCode)
            End If

            fErrCode.errLevel = DotNetInvokeFensara.SetMultiResponseSetInDSManaged(Name, mrsetInfo.Name, mrsetInfo.Label, _
                                                                                CType(mrsetInfo.Code, Int32), _
                                                                                mrsetInfo.CountedValue, mrsetInfo.VarNames)
            If fErrCode.IsError Then
                Throw New FensaraException(fErrCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes all multiple response sets defined in the dataset.
    ''' </summary>
    Public Sub RemoveMultiResponseSet()
        fErrCode.Reset()
        OnClosed()

        Dim setNames As String() = Nothing
        fErrCode.errLevel = DotNetInvokeFensara.GetMultiResponseSetNamesInDSManaged(Name, setNames)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        If (setNames.Length > 0) Then
            Dim setName As String
            For Each setName In setNames
                fErrCode.errLevel = DotNetInvokeFensara.DelMultiResponseSetInDSManaged(Name, setName)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
            Next setName
        End If
    End Sub

    ''' <summary>
    ''' Removes the named multiple response set in the dataset.
    ''' </summary>
    ''' <param name="mrsetName">Name of the set to be removed</param>
    Public Sub RemoveMultiResponseSet(ByVal mrsetName As String)
        fErrCode.Reset()
        OnClosed()

        ' Nothing removes all sets. A blank name raises error 1005.
        If mrsetName Is Nothing Then
            RemoveMultiResponseSet()
        Else
            If mrsetName.Trim().Length = 0 Then
                fErrCode.errLevel = 1005
                Throw New FensaraException(fErrCode)
            Else
                fErrCode.errLevel = DotNetInvokeFensara.DelMultiResponseSetInDSManaged(Name, mrsetName)
                If fErrCode.IsError() Then
                    Throw New FensaraException(fErrCode)
                End If
            End If
        End If
    End Sub
#End Region

#Region "Protected/Protected Internal Method(s)"

    '///////////////////////////////////////////////////////////////////////////
    '// <summary>
    '// Checks whether this dataset (i.e. the calling object) is still open or 
    '// not. This method should be called in the beginning of each instance 
    '// members of this class (in the property get/set or methods).
    '// </summary>
    '///////////////////////////////////////////////////////////////////////////
    Protected Overridable Sub OnClosed()

        ' Error 1061 is raised for any member used after Close or CloseDeep.
        If (Not _isOpen) Then
            fErrCode.errLevel = 1061
            Throw New FensaraException(fErrCode)
        End If
    End Sub

#End Region

End Class
