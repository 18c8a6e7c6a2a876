' Describes one dataset variable and reads its current cell value. A Variable is either filled
' from the engine by id, with one DotNetInvokeFensara call per attribute, or built from values
' passed in. GetCellValueFromFensaraDataSrc picks the numeric or string engine call by type. It
' turns missing codes into Nothing and passes every other value to FENSARA_Converter, which casts
' by format type. Every check goes through FensaraErrorCode's one shared level, so each call's
' level is assigned right before IsError.
Imports FENSARA.BackendAPI.Controller.ErrorCode

Namespace Internal

Friend Class Variable

#Region "Internal Construct"

    ''' <summary>
    ''' Leaves every attribute at its default, so fType is 0 and IsNumeric reports True.
    ''' </summary>
    Public Sub New()

        ' A new instance still shares the one Shared error level with all other FensaraErrorCode
        ' objects.
        fErrCode = New FensaraErrorCode()

    End Sub

    Public Sub New(ByVal id As UInteger)

        fErrCode = New FensaraErrorCode

        Me.fID = id

        ' errlvl is reused across the five engine calls. After each call its value is copied into
        ' the shared level and checked, so the first listed error stops construction.
        Dim errlvl As Integer = 0

        fName = DotNetInvokeFensara.GetVariableNameInProcDSManaged(id, errlvl)

        fErrCode.errLevel = errlvl
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If


        fLabel = DotNetInvokeFensara.GetVariableLabelInProcDSManaged(id, errlvl)

        fErrCode.errLevel = errlvl
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        fType = DotNetInvokeFensara.GetVariableTypeInProcDSManaged(id, errlvl)

        fErrCode.errLevel = errlvl
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        fMeasurementLevel = DotNetInvokeFensara.GetVariableMeasurementLevelInProcDSManaged(id, errlvl)

        fErrCode.errLevel = errlvl
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

        ' Unlike the calls above, this one returns its level and fills the three format fields
        ' through its arguments.
        errlvl = DotNetInvokeFensara.GetVariableFormatTypeInProcDSManaged(id, fFormatType, fFormatWidth, fFormatDecimal)

        fErrCode.errLevel = errlvl
        If fErrCode.IsError() Then
            Throw New FensaraException(fErrCode)
        End If

    End Sub

    ''' <summary>
    ''' Copies the supplied attributes directly, with no engine calls or error checks.
    ''' </summary>
    Public Sub New(ByVal id As UInteger, ByVal varName As String, ByVal varLabel As String, ByVal varType As Integer, ByVal varMeasurementLevel As Integer, ByVal varformatType As Integer, ByVal varformatWidth As Integer, ByVal varformatDecimal As Integer, ByVal varFlags As Integer)

        Me.fID = id
        Me.fName = varName
        Me.fLabel = varLabel
        Me.fType = varType
        Me.fMeasurementLevel = varMeasurementLevel
        Me.fFormatType = varformatType
        Me.fFormatWidth = varformatWidth
        Me.fFormatDecimal = varformatDecimal

    End Sub

#End Region  'intern construct


#Region "Properties"

    ReadOnly Property IsNumeric() As Boolean
        Get
            Return (0 = fType)
        End Get

    End Property

    ReadOnly Property index() As UInteger
        Get
            Return fID
        End Get

    End Property

    ReadOnly Property name() As String
        Get
            Return fName
        End Get

    End Property

    ReadOnly Property label() As String
        Get
            Return fLabel
        End Get

    End Property

    ReadOnly Property type() As Integer
        Get
            Return fType
        End Get
    End Property

    ReadOnly Property measurementLevel() As Integer
        Get
            Return fMeasurementLevel
        End Get

    End Property

    ''' <summary>
    ''' Joins the three numbers with no separator, so type 5, width 8 and decimals 2 give "582", and
    ''' different triples can give the same text.
    ''' </summary>
    ReadOnly Property format() As String
        Get
            Return fFormatType.ToString + fFormatWidth.ToString + fFormatDecimal.ToString
        End Get

    End Property

#End Region  'public property


#Region "public method"

    ''' <summary>
    ''' Reads the cell for this variable's id, and incMissing chooses whether user-missing values
    ''' (code 1) come back converted or as Nothing.
    ''' </summary>
    Public Function GetCellValueFromFensaraDataSrc(ByVal incMissing As Boolean) As Object

        Dim value As Object
        Dim valueString As String = Nothing
        Dim valueDouble As Double = 0
        Dim isSysmis As Integer = 0
        Dim errlvl As Integer = 0

        If IsNumeric Then
            errlvl = DotNetInvokeFensara.GetNumericValueManaged(Me.fID, valueDouble, isSysmis)
            fErrCode.errLevel = errlvl
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If
            'The numeric cell value must be one math (or convertible) number or system missing value or the value users omitted. 
            If ((2 = isSysmis) Or (1 = isSysmis And incMissing = False)) Then
                ' This branch is taken for code 2 (system missing) in every case, and for code 1
                ' only when incMissing is False. With code 1 and incMissing True, the value is
                ' converted instead.
                value = Nothing
            Else
                ' Converted by format type. An unlisted format raises code 1022 or returns
                ' Nothing, as FENSARA_Converter shows.
                value = FENSARA_Converter.Convert(valueDouble, Me.fFormatType)
            End If
        Else 'CaseSense.Char == this->type
            errlvl = DotNetInvokeFensara.GetStringValueManaged(Me.fID, valueString, Me.fType, isSysmis)

            fErrCode.errLevel = errlvl
            If fErrCode.IsError() Then
                Throw New FensaraException(fErrCode)
            End If

            ' For strings only code 1 is tested, so any other code is converted normally.
            If (1 = isSysmis And incMissing = False) Then
                value = Nothing
            Else
                value = FENSARA_Converter.Convert(valueString, Me.fFormatType)
            End If
        End If

        Return value

    End Function

#End Region  'public method

#Region "private var"

    Private fID As UInteger
    Private fName As String
    Private fLabel As String
    Private fType As Integer
    Private fMeasurementLevel As Integer
    Private fFormatType As Integer
    Private fFormatWidth As Integer
    Private fFormatDecimal As Integer
    Private fErrCode As FensaraErrorCode

#End Region  'private var

End Class

Friend Class FENSARA_Converter

    Public Shared Function Convert(ByVal obj As Object, ByVal formatType As Integer) As Object

        ' FIELD_Type numbers the formats: A and AHEX give String, its numeric formats give
        ' Double. Codes it lacks (0, 13, 14, 18, 19, negatives, above 53) reach Case Else.
        Select Case formatType
            ' CType follows VB conversion rules, so a numeric value under an A format comes back
            ' in its string form.
            Case FIELD_Type.fmt_A, FIELD_Type.fmt_AHEX
                Return CType(obj, String)
            Case FIELD_Type.fmt_COMMA To FIELD_Type.fmt_RBHEX, FIELD_Type.fmt_Z To FIELD_Type.fmt_E
                Return CType(obj, Double)
            Case FIELD_Type.fmt_DATE To FIELD_Type.fmt_LCJ
                Return CType(obj, Double)
            Case Else
                ' A new instance still writes the shared level, so 1022 replaces whatever level
                ' other code last set.
                Dim errCode As FensaraErrorCode = New FensaraErrorCode()
                errCode.errLevel = 1022
                ' IsError is true only when 1022 is listed as an error in the loaded table.
                ' Otherwise Nothing is returned and the shared level stays at 1022.
                If errCode.IsError() Then
                    Throw New FensaraException(errCode)
                Else
                    Return Nothing
                End If
        End Select
    End Function
End Class
End Namespace
