' Gives a per-variable view of an open dataset in the backend: the constructor checks that the
' dataset is open and that the 0-based position is below the backend's variable count, then each
' property or method forwards to backend calls keyed by dataset name and position. One
' FensaraErrorCode object, taken from Processor, receives each backend status, is reset at the
' start of most members, and is wrapped in a FensaraException whenever it reports an error. Type
' is read again before every missing-value and value-label operation to pick the numeric or
' character call. The Attributes and ValueLabels setters replace the whole set and put the earlier
' set back if any step fails.
Imports FENSARA.BackendAPI.Controller.ErrorCode
Imports FENSARA.BackendAPI.Controller.AssistType

''' <summary>
''' Wraps one variable of an open dataset, addressed by the dataset's name and a 0-based
''' position. No values are cached: every property read or write goes to the backend, and any
''' backend error becomes a FensaraException.
''' </summary>
Public Class DsVariable

    ''' <summary>
    ''' Dataset whose Name is passed to every backend call; the constructor never stores Nothing
    ''' here.
    ''' </summary>
    Private _dataset As DsDataset
    ''' <summary>
    ''' Position used by every backend call; after construction only SetIndex changes it.
    ''' </summary>
    Private _index As Integer   '0-based
    ''' <summary>
    ''' Status holder reused by every member of this instance, so after a call it describes only the
    ''' most recent backend operation.
    ''' </summary>
    Private fErrCode As FensaraErrorCode

    ''' <summary>
    ''' Validates in a fixed order (null, closed, count, range), and each failure throws before any
    ''' field is set.
    ''' </summary>
    Public Sub New(ByRef ds As DsDataset, ByVal index As Integer)

        If ds Is Nothing Then Throw New ArgumentNullException

        ' The error object comes from Processor and is reset so that an earlier status cannot be
        ' mistaken for a failure here.
        fErrCode = Processor.fErrCode
        fErrCode.Reset()

        If ds.IsClosed Then
            fErrCode.errLevel = 1061
            Throw New FensaraException(fErrCode)
        End If

        ' The count call reports its status through errLevel, which is checked before the count is
        ' trusted.
        Dim varCount As UInteger = GetVarCountInDSManaged(ds.Name, fErrCode.errLevel)
        If fErrCode.IsError Then Throw New FensaraException(fErrCode)

        ' The position must lie in 0 to count-1. With 5 variables, 0 to 4 pass, while 5 or -1
        ' raise INVALIDVARFILEINDEX. The negative test runs first, so the comparison with the
        ' unsigned count only sees non-negative values.
        If index < 0 OrElse index >= varCount Then
            fErrCode.errLevel = ErrorLevel.INVALIDVARFILEINDEX
            Throw New FensaraException(fErrCode)
        End If

        _dataset = ds
        _index = index

    End Sub

    '######################################################
    '##  Public Properteis
    '######################################################


    Public ReadOnly Property Index() As Integer
        Get
            ' Only this property checks for a closed dataset; it does not reset the error object,
            ' so any earlier status fields stay as they were.
            If _dataset.IsClosed Then
                fErrCode.errLevel = 1061
                Throw New FensaraException(fErrCode)
            End If
            Return Me._index
        End Get
    End Property


    Public Property Name() As String
        Get
            fErrCode.Reset()
            ' The name is fetched from the backend on every read, so a rename made elsewhere shows
            ' up at once.
            Dim _varName As String = GetVarNameInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _varName
        End Get
        Set(ByVal Value As String)
            fErrCode.Reset()

            ' Null, empty or all-blank names are rejected before any backend call.
            If Value Is Nothing OrElse Value.Trim.Length = 0 Then
                fErrCode.errLevel = 1005
                Throw New FensaraException(fErrCode)
            End If

            Value = Value.Trim

            ' The old name must be captured before the rename, because afterwards the getter
            ' returns the new one and the dataset's key could not be found.
            Dim _oldName As String = Name
            ' The comparison is exact and case-sensitive. Setting " Age " on a variable already
            ' named "Age" trims to "Age" and returns without a backend call.
            If Value.Equals(_oldName) Then Return

            fErrCode.errLevel = SetVarNameInDSManaged(_dataset.Name, Me._index, Value)

            If fErrCode.IsError Then
                Throw New FensaraException(fErrCode)
            Else
                ' The dataset's VarList key is moved only after the backend accepts the rename, so
                ' a failed rename leaves both unchanged.
                _dataset.VarList.UpdateDictKey(_oldName, Value)
            End If

        End Set
    End Property


    Public Property Type() As Integer
        Get
            fErrCode.Reset()
            Dim _dsVarType As Integer = GetVarTypeInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            ' Type 0 is treated as numeric by the missing-value and value-label members, and any
            ' other value as character or date-time.
            Return _dsVarType
        End Get
        Set(ByVal Value As Integer)
            fErrCode.Reset()

            ' Negative types are refused locally; any non-negative value is left for the backend
            ' to accept or refuse.
            If Value < 0 Then
                fErrCode.errLevel = 1006
                Throw New FensaraException(fErrCode)
            End If

            ' Since nothing is cached, the next missing-value or value-label call reads this new
            ' type and switches form.
            fErrCode.errLevel = SetVarTypeInDSManaged(_dataset.Name, Me._index, Value)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)

        End Set
    End Property


    Public Property Label() As String
        Get
            fErrCode.Reset()
            Dim _dsVarLabel As String = GetVarLabelInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _dsVarLabel
        End Get
        Set(ByVal Value As String)
            fErrCode.Reset()
            ' Nothing is turned into an empty string, so assigning Nothing sends an empty label to
            ' the backend.
            If Value Is Nothing Then Value = String.Empty
            Value = Value.Trim

            fErrCode.errLevel = SetVarLabelInDSManaged(Me._dataset.Name, Me._index, Value)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End Set
    End Property


    Public Property Alignment() As Integer
        Get
            fErrCode.Reset()
            Dim _dsVarAlign As Integer = GetVarAlignmentInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _dsVarAlign
        End Get
        Set(ByVal Value As Integer)
            fErrCode.Reset()
            ' Only 0, 1 and 2 are accepted; 3 or -1 throw with error level 35 without calling the
            ' backend.
            If Value < 0 OrElse Value > 2 Then
                fErrCode.errLevel = 35
                Throw New FensaraException(fErrCode)
            End If

            fErrCode.errLevel = SetVarAlignmentInDSManaged(Me._dataset.Name, Me._index, Value)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End Set
    End Property


    Public Property ColumnWidth() As Integer
        Get
            fErrCode.Reset()
            Dim _dsVarColWidth As Integer = GetVarColumnWidthInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _dsVarColWidth
        End Get
        Set(ByVal Value As Integer)
            fErrCode.Reset()
            ' Width is not range-checked here, so its validity rests entirely on the backend's
            ' return code.
            fErrCode.errLevel = SetVarColumnWidthInDSManaged(Me._dataset.Name, Me._index, Value)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End Set
    End Property

    Public Property MeasurementLevel() As String
        Get
            fErrCode.Reset()
            Dim _dsVarMeasurement As String = GetVarMeasurementLevelInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _dsVarMeasurement
        End Get
        Set(ByVal Value As String)
            fErrCode.Reset()
            If Value Is Nothing OrElse Value.Trim.Length = 0 Then
                fErrCode.errLevel = 1005
                Throw New FensaraException(fErrCode)
            End If

            ' The level is sent trimmed and upper-cased, so " scale " reaches the backend as
            ' "SCALE".
            Value = Value.Trim.ToUpper

            fErrCode.errLevel = SetVarMeasurementLevelInDSManaged(Me._dataset.Name, Me._index, Value)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End Set
    End Property


    Public ReadOnly Property Format() As String
        Get
            fErrCode.Reset()
            Dim _dsVarFormat As String = GetVarFormatInDSManaged(Me._dataset.Name, Me._index, fErrCode.errLevel)

            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Return _dsVarFormat
        End Get
    End Property

    ''' <summary>
    ''' Type, width and decimals pass through unchecked, and the backend's return code decides
    ''' success.
    ''' </summary>
    Public Sub SetFormat(ByVal formatType As Integer, ByVal formatWidth As Integer, ByVal formatDecimal As Integer)
        fErrCode.Reset()
        fErrCode.errLevel = SetVarFormatInDSManaged(Me._dataset.Name, Me._index, formatType, formatWidth, formatDecimal)
        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
    End Sub

    Public Property MissingValues() As MissingValues
        Get
            fErrCode.Reset()
            Dim _mv As MissingValues
            ' Reading Type costs a backend call and can throw on its own before any missing values
            ' are fetched.
            If 0 = Me.Type Then
                '### numeric format
                Dim _format As Integer
                Dim _value1, _value2, _value3 As Double
                fErrCode.errLevel = GetVarNMissingValuesInDSManaged(Me._dataset.Name, Me._index, _format, _value1, _value2, _value3)
                If Me.fErrCode.IsError Then Throw New FensaraException(fErrCode)
                ' The numeric form keeps the backend's format code together with three doubles.
                _mv = New NMissingValues(_format, _value1, _value2, _value3)
            Else
                '### character format or numeric date-time format
                Dim _format As Integer
                Dim _value1, _value2, _value3 As String
                ' The string slots start as Nothing so they are initialised before being passed
                ' for the backend to fill.
                _value1 = Nothing : _value2 = Nothing : _value3 = Nothing
                fErrCode.errLevel = GetVarCMissingValuesInDSManaged(Me._dataset.Name, Me._index, _format, _value1, _value2, _value3)
                If Me.fErrCode.IsError Then Throw New FensaraException(fErrCode)
                _mv = New CMissingValues(_value1, _value2, _value3)
            End If
            Return _mv
        End Get

        Set(ByVal Value As MissingValues)
            fErrCode.Reset()
            ' Assigning Nothing returns silently and leaves the stored missing values unchanged.
            If Nothing Is Value Then Return

            If 0 = Me.Type Then
                '### numeric format
                Try
                    ' A value of the wrong kind for the current type fails the cast and is mapped
                    ' to level 57 for numeric or 56 for character.
                    Dim _mv As NMissingValues = CType(Value, NMissingValues)
                    fErrCode.errLevel = SetVarNMissingValuesInDSManaged(Me._dataset.Name, Me._index, _mv.MissingFormat, _
                                                                        _mv.MissingValues(0), _mv.MissingValues(1), _mv.MissingValues(2))
                Catch ex As InvalidCastException
                    fErrCode.errLevel = 57
                    Throw New FensaraException(fErrCode)
                End Try
            Else
                '### character format or numeric date-time format
                Try
                    Dim _mv As CMissingValues = CType(Value, CMissingValues)
                    fErrCode.errLevel = SetVarCMissingValuesInDSManaged(Me._dataset.Name, Me._index, _mv.MissingFormat, _
                                                                        _mv.MissingValues(0), _mv.MissingValues(1), _mv.MissingValues(2))
                Catch ex As InvalidCastException
                    fErrCode.errLevel = 56
                    Throw New FensaraException(fErrCode)
                End Try
            End If

            ' The backend's own status is checked here, after the Try blocks, so cast errors and
            ' backend errors yield different levels.
            If Me.fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End Set
    End Property

    Public Property Attributes() As Dictionary(Of String, String())
        Get
            fErrCode.Reset()
            Dim _attrs As New Dictionary(Of String, String())
            Dim _attrNames() As String = Nothing
            Dim _attrValues() As String
            ' Names are fetched first, then each name's values in a separate call, so the result
            ' takes 1 + n backend calls for n attributes.
            fErrCode.errLevel = GetVarAttributeNamesInDSManaged(Me._dataset.Name, Me._index, _attrNames)
            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            If _attrNames.Length > 0 Then
                For Each _n As String In _attrNames
                    _attrValues = Nothing
                    fErrCode.errLevel = GetVarAttributesInDSManaged(Me._dataset.Name, Me._index, _n, _attrValues)
                    If fErrCode.IsError Then Throw New FensaraException(fErrCode)
                    ' Dictionary.Add throws if the backend ever lists the same name twice.
                    _attrs.Add(_n, _attrValues)
                Next
            End If
            Return _attrs
        End Get
        Set(ByVal value As Dictionary(Of String, String()))
            fErrCode.Reset()
            ' The current set is read before clearing so that it can be written back if the new
            ' set fails partway through.
            Dim _oldAttrs As Dictionary(Of String, String()) = Attributes
            RemoveAttribute()
            Try
                ' A Nothing dictionary also fails here and goes through the same restore path.
                ' Entries whose value array is Nothing or empty are skipped by SetAttribute, so
                ' they produce no attribute.
                For Each item As KeyValuePair(Of String, String()) In value
                    SetAttribute(item.Key, item.Value)
                Next
            Catch ex As Exception
                '### remove all the possible attributes has already been set
                RemoveAttribute()
                '### restore old attributes
                For Each item As KeyValuePair(Of String, String()) In _oldAttrs
                    SetAttribute(item.Key, item.Value)
                Next

                ' The bare Throw rethrows the original exception after the restore, so callers see
                ' the real cause.
                Throw

            End Try

        End Set
    End Property

    Public Sub SetAttribute(ByVal attrName As String, ByVal attrValues() As String)
        fErrCode.Reset()
        ' The name is checked for blankness but sent untrimmed.
        If attrName Is Nothing OrElse attrName.Trim.Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New FensaraException(fErrCode)
        End If

        ' A Nothing or empty value array returns without touching the backend, so it neither
        ' clears nor replaces the attribute.
        If attrValues Is Nothing OrElse 0 = attrValues.Length Then Return

        Dim _safeValues As New ArrayList
        ' Null entries are dropped: {"a", Nothing, "b"} is sent as {"a", "b"}, and an array of
        ' only Nothing values is sent as an empty array.
        For Each item As String In attrValues
            If Not (item Is Nothing) Then
                _safeValues.Add(item)
            End If
        Next

        fErrCode.errLevel = SetVarAttributesInDSManaged(Me._dataset.Name, Me._index, attrName, CType(_safeValues.ToArray(GetType(String)), String()))
        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
    End Sub

    Public Sub RemoveAttribute()
        fErrCode.Reset()

        Dim _attrNames() As String = Nothing
        ' Deletion goes name by name. If one delete fails, the exception stops the loop and the
        ' attributes already deleted stay deleted.
        fErrCode.errLevel = GetVarAttributeNamesInDSManaged(Me._dataset.Name, Me._index, _attrNames)
        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        If _attrNames.Length > 0 Then
            For Each _n As String In _attrNames
                fErrCode.errLevel = DelVarAttributesInDSManaged(Me._dataset.Name, Me._index, _n)
                If fErrCode.IsError Then Throw New FensaraException(fErrCode)
            Next
        End If

    End Sub

    Public Sub RemoveAttribute(ByVal attrName As String)
        fErrCode.Reset()
        ' A Nothing name means remove every attribute, while a blank name is an error.
        If attrName Is Nothing Then
            RemoveAttribute()
            Return
        ElseIf Not (attrName Is Nothing) And attrName.Trim.Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New FensaraException(fErrCode)
        Else
            fErrCode.errLevel = DelVarAttributesInDSManaged(Me._dataset.Name, Me._index, attrName)
            If fErrCode.IsError Then Throw New FensaraException(fErrCode)
        End If

    End Sub

    Public Property ValueLabels() As ValueLabelPair(Of Object, String)()
        Get
            fErrCode.Reset()
            Dim _values As Array
            Dim _labels() As String = Nothing
            ' The labels are read in the form that matches the variable's current type.
            If 0 = Me.Type Then
                Dim _nValues() As Double = Nothing
                fErrCode.errLevel = GetVarNValueLabelInDSManaged(Me._dataset.Name, Me._index, _nValues, _labels)
                _values = _nValues
            Else
                Dim _cValues() As String = Nothing
                fErrCode.errLevel = GetVarCValueLabelInDSManaged(Me._dataset.Name, Me._index, _cValues, _labels)
                _values = _cValues
            End If
            ' One status check covers whichever branch ran.
            If fErrCode.IsError Then Throw New FensaraException(fErrCode)

            ' The pair array is sized by the number of labels, and each value is taken by position
            ' through Array.GetValue, so numeric values come back boxed as Double.
            Dim _pairs(_labels.Length - 1) As ValueLabelPair(Of Object, String)
            For i As Integer = 0 To _labels.Length - 1
                _pairs(i).Value = _values.GetValue(i)
                _pairs(i).Label = _labels(i)
            Next
            Return _pairs
        End Get
        Set(ByVal value() As ValueLabelPair(Of Object, String))
            fErrCode.Reset()
            ' This is the same snapshot, clear, write and restore-on-failure pattern as the
            ' Attributes setter.
            Dim _old() As ValueLabelPair(Of Object, String) = Me.ValueLabels
            RemoveValueLabel()
            Try
                For Each _p As ValueLabelPair(Of Object, String) In value
                    SetValueLabel(_p.Value, _p.Label)
                Next
            Catch ex As Exception
                RemoveValueLabel()
                For Each _p As ValueLabelPair(Of Object, String) In _old
                    SetValueLabel(_p.Value, _p.Label)
                Next
                ' The caller gets the first exception raised while writing the new pairs, and the
                ' old labels have been written back first.
                Throw
            End Try

        End Set
    End Property

    Public Sub SetValueLabel(ByVal value As Object, ByVal label As String)
        fErrCode.Reset()
        ' A Nothing label is stored as an empty string.
        If Nothing Is label Then label = String.Empty
        If 0 = Me.Type Then
            '### numeric format
            If Nothing Is value Then value = DsDataset.SYSMIS
            Try
                ' CType accepts any value convertible to Double, such as the string "3". Anything
                ' else raises InvalidCastException and maps to level 57.
                fErrCode.errLevel = SetVarNValueLabelInDSManaged(Me._dataset.Name, Me._index, CType(value, Double), label)
            Catch ex As InvalidCastException
                fErrCode.errLevel = 57
                Throw New FensaraException(fErrCode)
            End Try
        Else
            '### character format or numeric date-time format
            If Nothing Is value Then value = String.Empty
            Try
                ' In the character branch any conversion exception, not only InvalidCastException,
                ' is reported as level 56.
                fErrCode.errLevel = SetVarCValueLabelInDSManaged(Me._dataset.Name, Me._index, CType(value, String), label)
            Catch ex As Exception
                fErrCode.errLevel = 56
                Throw New FensaraException(fErrCode)
            End Try
        End If

        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
    End Sub

    Public Sub RemoveValueLabel()
        fErrCode.Reset()
        ' Clears every value label of the variable in one backend call.
        fErrCode.errLevel = DelVarValueLabelInDSManaged(Me._dataset.Name, Me._index)
        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
    End Sub

    ''' <summary>
    ''' The value is converted exactly as in SetValueLabel, so a label set with a given value can be
    ''' removed with the same value, including Nothing.
    ''' </summary>
    Public Sub RemoveValueLabel(ByVal value As Object)
        fErrCode.Reset()
        If 0 = Me.Type Then
            '### numeric format
            If Nothing Is value Then value = DsDataset.SYSMIS
            Try
                fErrCode.errLevel = DelVarNValueLabelInDSManaged(Me._dataset.Name, Me._index, CType(value, Double))
            Catch ex As InvalidCastException
                fErrCode.errLevel = 57
                Throw New FensaraException(fErrCode)
            End Try
        Else
            '### character format or numeric date-time format
            If Nothing Is value Then value = String.Empty
            Try
                fErrCode.errLevel = DelVarCValueLabelInDSManaged(Me._dataset.Name, Me._index, CType(value, String))
            Catch ex As Exception
                fErrCode.errLevel = 56
                Throw New FensaraException(fErrCode)
            End Try
        End If

        If fErrCode.IsError Then Throw New FensaraException(fErrCode)
    End Sub

    ''' <summary>
    ''' Replaces the position used by every later backend call; unlike the constructor it performs
    ''' no range or closed-dataset check.
    ''' </summary>
    Friend Sub SetIndex(ByVal index As Integer)
        _index = index
    End Sub

End Class
