' Holds the single data step session. The first GetInstance call checks that the backend is ready
' and starts a data step, and later calls return the same object until it is closed. Instance
' methods read or set the active dataset by name; the shared ActiveDataset also checks that name
' against the known DsDataset objects. Closing ends the data step, closes every DsDataset object
' and clears the singleton, so the next GetInstance starts a new session.
#Region " Imports "

Imports System
Imports FENSARA.BackendAPI.Controller.ErrorCode

#End Region

#Region " Namespace "

#End Region

#Region " Datastep "

Public Class Datastep
    Implements IDisposable

#Region " Member Variables "

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Taken from Processor.fErrCode when the instance is built; the shared members below use
    ''' Processor.fErrCode directly.
    ''' </summary>
    Private fErrCode As FensaraErrorCode = FENSARA.BackendAPI.Controller.Processor.fErrCode

#End Region

#Region " Singleton "

    Private Shared fDSp As Datastep

    ''' <summary>
    ''' Protected, so instances come through GetInstance. An unready backend raises 9 before any
    ''' data step is started.
    ''' </summary>
    Protected Sub New()
        fErrCode.Reset()
        If (Not DotNetInvokeFensara.IsBackendReadyManaged()) Then
            fErrCode.errLevel = 9
            Throw New FensaraException(fErrCode)
        End If
        fErrCode.errLevel = DotNetInvokeFensara.StartDataStepManaged()
        If (fErrCode.IsError) Then
            Throw New FensaraException(fErrCode)
        End If
    End Sub

    ''' <summary>
    ''' If the constructor throws, fDSp stays Nothing, so the next call tries again.
    ''' </summary>
    Friend Shared Function GetInstance() As Datastep
        If fDSp Is Nothing Then
            fDSp = New Datastep
        End If
        Return fDSp
    End Function

#End Region

#Region " Public Member Functions "

    ''' <summary>
    ''' ToArray builds a new array, so the result does not follow later changes to dsObjects.
    ''' </summary>
    Public Shared Function GetDatasetObjects() As DsDataset()
        Return DirectCast(DsDataset.dsObjects.ToArray(GetType(DsDataset)), DsDataset())
    End Function

    Public Function IsActive(ByVal ds As DsDataset) As Boolean

        If (ds Is Nothing) Then
            Throw New ArgumentNullException
        End If

        fErrCode.Reset()

        ' String.Equals compares case-sensitively, so names differing only in case do not match.
        Dim activeName As String = DotNetInvokeFensara.GetActiveManaged(fErrCode.errLevel)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        Return activeName.Equals(ds.Name)

    End Function 'IsActive

    Public Sub SetActive(ByVal ds As DsDataset)

        If (ds Is Nothing) Then
            Throw New ArgumentNullException
        End If

        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.SetActiveManaged(ds.Name)
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

    End Sub 'SetActive 

    ''' <summary>
    ''' Returns the active name even when no DsDataset object carries it; that case only sets
    ''' errLevel 93 without throwing, so callers must check Processor.fErrCode.
    ''' </summary>
    Public Shared Function ActiveDataset() As String

        Processor.fErrCode.Reset()

        Dim ds As String = DotNetInvokeFensara.GetActiveManaged(Processor.fErrCode.errLevel)
        If Processor.fErrCode.IsError() Then
            Throw New FensaraException(Processor.fErrCode)
        End If

        Dim isDSetExistFlag As Boolean = False
        Dim dataset As DsDataset
        Dim datasets() As DsDataset = GetDatasetObjects()
        For Each dataset In datasets
            If (dataset.Name.Equals(ds)) Then
                isDSetExistFlag = True
                Exit For
            End If
        Next

        If (Not isDSetExistFlag) Then
            Processor.fErrCode.errLevel = 93
        End If

        Return ds

    End Function 'ActiveDataset

#End Region

#Region "IDisposable Members"

    Public Sub Close()
        ' Dispose of Unmanaged Resources and Close it
        Dispose(True)
        ' Do not re-create Dispose clean-up code here.
        ' Calling Dispose(false) is optimal in terms of
        ' readability and maintainability.
        GC.SuppressFinalize(Me)
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>
    ''' disposedValue makes CloseIn run at most once per instance; the disposing flag is not
    ''' consulted.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            CloseIn()
        End If
        Me.disposedValue = True
    End Sub

#End Region

#Region " Inner Functions "
    ''' <summary>
    ''' Ends the native data step, closes each DsDataset from a snapshot array, and clears fDSp so
    ''' that GetInstance builds a fresh session.
    ''' </summary>
    Friend Shared Sub CloseIn()
        DotNetInvokeFensara.EndDataStepManaged()
        Dim dataset As DsDataset
        For Each dataset In GetDatasetObjects()
            dataset.Close()
        Next
        fDSp = Nothing
    End Sub
#End Region

End Class

#End Region ' class Datastep
