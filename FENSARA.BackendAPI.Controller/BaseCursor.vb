#Region " class BaseCursor "

''' <summary>
''' Holds the backend case cursor shared by the read, write and append cursors. A subclass sets
''' AccessType, then calls MakeCursor to open the cursor.
''' </summary>
Public MustInherit Class BaseCursor

#Region " Member Variables "

    Friend fErrCode As ErrorCode.FensaraErrorCode
    Private fAccessType As CursorAccess
    Private fIsRunning As Boolean

#End Region  ' member variables

#Region " Constructors "

    Friend Sub New(ByRef fensaraErrorCode As ErrorCode.FensaraErrorCode)
        fErrCode = fensaraErrorCode
        fAccessType = CursorAccess.Read
        fIsRunning = False
    End Sub 'New

#End Region  ' constructors

#Region " Public Member Functions "

    ''' <summary>
    ''' Ends the backend cursor and drops its registration. A second Close does nothing.
    ''' </summary>
    Public Overridable Sub Close()

        If fIsRunning Then
            fIsRunning = False
            fErrCode.errLevel = DotNetInvokeFensara.RemoveCaseCursorManaged()
            Internal.SingleProcedure.ReleaseCursor()
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

    End Sub 'Close

    ''' <summary>
    ''' Starts a new data pass from the first case.
    ''' </summary>
    Public Overridable Sub Reset()

        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.ResetDataPassManaged()
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'Reset

#End Region  ' public member functions

#Region " Inner Functions "

    Friend Property AccessType() As CursorAccess
        Get
            Return fAccessType
        End Get
        Set(ByVal Value As CursorAccess)
            fAccessType = Value
        End Set
    End Property

    Friend ReadOnly Property IsRunning() As Boolean
        Get
            Return fIsRunning
        End Get
    End Property

    ''' <summary>
    ''' Opens the backend cursor, named by the first letter of AccessType: "R", "A" or "W".
    ''' </summary>
    Friend Sub MakeCursor()

        fErrCode.errLevel = DotNetInvokeFensara.MakeCaseCursorManaged(fAccessType.ToString().Substring(0, 1))
        If fErrCode.IsError Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        fIsRunning = True

    End Sub 'MakeCursor

    ''' <summary>
    ''' Throws 1033 once the cursor is closed.
    ''' </summary>
    Friend Sub CheckRunning()

        fErrCode.Reset()
        If Not fIsRunning Then
            fErrCode.errLevel = 1033
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub 'CheckRunning

    Friend ReadOnly Property CaseCount() As Integer
        Get
            Dim count As Integer = DotNetInvokeFensara.GetRowCountInProcDSManaged(fErrCode.errLevel)
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return count
        End Get
    End Property

    Friend ReadOnly Property VariableCount() As UInteger
        Get
            Dim count As UInteger = DotNetInvokeFensara.GetVariableCountInProcDSManaged(fErrCode.errLevel)
            If fErrCode.IsError Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return count
        End Get
    End Property

#End Region  ' inner functions

End Class ' class BaseCursor

#End Region ' region class BaseCursor
