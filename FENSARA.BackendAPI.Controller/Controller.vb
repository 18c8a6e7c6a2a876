#Region "Imports statements"

Imports FENSARA.BackendAPI.Controller.Internal

#End Region


#Region "Dimension class"

''' <summary>
''' Dimension class
''' </summary>
Public Class Dimension

#Region "Members of Dimension"

    ''' <summary>
    ''' The table to which this dimension refers.
    ''' </summary>
    Private _table As BasePivotTable

    ''' <summary>
    ''' The name of the dimension.
    ''' </summary>
    Private _dimensionName As String

    ''' <summary>
    ''' Indicate the place of this dimension.
    ''' </summary>
    Private _place As Place

    ''' <summary>
    ''' The dimension this is on.
    ''' </summary>
    Private _position As Int32

    ''' <summary>
    ''' Indicate if the name is hidden.
    ''' </summary>
    Private _hideName As Boolean

    ''' <summary>
    ''' Indicate if the label is hidden.
    ''' </summary>
    Private _hideLabels As Boolean

    ''' <summary>
    ''' Save all of the categories been added.
    ''' </summary>
    Private _categories As ProcedureInstanceCollection

#End Region

#Region "Error Code object"
    ''' <summary>
    ''' The fensara error code.
    ''' </summary>
    Private fErrCode As FENSARA.BackendAPI.Controller.ErrorCode.FensaraErrorCode = Processor.fErrCode
#End Region

    '''<overloads>Initializes a new instance of the <see cref="Dimension" /> class.</overloads>
    ''' <param name="table">The pivot tabel to which this dimension refers.</param>
    ''' <param name="place">Indicate the place.</param>
    ''' <param name="position">The dimension this is on.</param>
    ''' <param name="dimName">The name of the dimension</param>
    ''' <param name="hideName">Indicate if the name is hidden.</param>
    ''' <param name="hideLabels">Indicate if the label is hidden.</param>
    ''' <remarks></remarks>
    Friend Sub New(ByRef table As BasePivotTable, ByVal place As Place, ByVal position As Int32, ByVal dimName As String, ByVal hideName As Boolean, ByVal hideLabels As Boolean)
        ' All checks run before AddDimensionManaged, so bad arguments never create a dimension
        ' in the back end.
        If dimName Is Nothing Then
            Throw New ArgumentNullException(NameOf(dimName))
        End If
        If 0 = dimName.Length Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If Not [Enum].IsDefined(GetType(Place), place) Then
            Throw New ArgumentException("Not a valid Dimension.Place.", NameOf(place))
        End If

        ' Positions start at 1; 0 and negatives are rejected.
        If position < 1 Then
            Throw New ArgumentOutOfRangeException(NameOf(position), "Can't less 1.")
        End If

        ' Every back-end call from this dimension sends this table's outline, title, template
        ' name and split flag.
        _table = table
        _dimensionName = dimName
        _place = place
        _position = position
        _hideName = hideName
        _hideLabels = hideLabels
        _categories = New ProcedureInstanceCollection

        'Add a dimension to hold the information (leaves)
        fErrCode.errLevel = DotNetInvokeFensara.AddDimensionManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
            , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels)
        If fErrCode.IsError() Then Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)

    End Sub


#Region "Property of Dimension"
    ''' <summary>
    ''' The name of this dimension.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property Name() As String
        Get
            Return _dimensionName
        End Get
    End Property

    ''' <summary>
    ''' The place which this dimension on.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property DimPlace() As Place
        Get
            Return _place
        End Get
    End Property

    ''' <summary>
    ''' The position which the dimension holds.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property Position() As Int32
        Get
            Return _position
        End Get
    End Property

    ''' <summary>
    ''' Indicate if the name is hidden.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property HideName() As Boolean
        Get
            Return _hideName
        End Get
    End Property

    ''' <summary>
    ''' Indicate if the label is hidden.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property HideLabels() As Boolean
        Get
            Return _hideLabels
        End Get
    End Property

    ''' <summary>
    ''' The categories added to this dimension.
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Friend ReadOnly Property Categories() As ProcedureInstanceCollection
        Get
            Return _categories
        End Get
    End Property

#End Region

    ''' <overloads>You must use the <c>SetCategory</c> method to initialize the dimension with category before you write any data to the table.</overloads>
    ''' <remarks></remarks>
    Public Sub SetCategory(ByVal category As CellText.Number)
        ' A closed table is rejected before the argument is even looked at.
        _table.CheckRunning()
        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        ' A category already in the collection is skipped with no back-end call, so it is
        ' never sent twice by SetCategory.
        If Me.Categories.Contains(category) Then
            Return
        End If

        ' The back-end call comes before Add, so a category whose call fails is not recorded
        ' and can be set again.
        ExSetCategory(category)
        _categories.Add(category)
    End Sub

    Public Sub SetCategory(ByVal category As CellText.NString)
        _table.CheckRunning()

        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Me.Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)
        _categories.Add(category)
    End Sub

    Public Sub SetCategory(ByVal category As CellText.VarName)
        _table.CheckRunning()

        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Me.Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)
        _categories.Add(category)
    End Sub

    Public Sub SetCategory(ByVal category As CellText.VarValue)
        _table.CheckRunning()

        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Me.Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)
        _categories.Add(category)

    End Sub

    ''' <overloads>Add DIMSG or CATSG footnote.</overloads>
    ''' <param name="footnotes">The footnotes.</param>
    ''' <remarks></remarks>
    Public Sub DimensionFootnotes(ByVal footnotes As String)
        _table.CheckRunning()
        ' Null or whitespace-only footnotes raise error level 1005 before any back-end call is
        ' made.
        If footnotes Is Nothing OrElse footnotes.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        ' The footnote is addressed by the same outline, title, template, split flag, name,
        ' place, position and hide flags used when the dimension was added. After
        ' PromotePosition, the new position is the one sent.
        fErrCode.errLevel = DotNetInvokeFensara.AddDimFootnotesManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
                    , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels, footnotes)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        Return
    End Sub

    Public Sub CategoryFootnotes(ByVal category As CellText.Number, ByVal footnotes As String)
        _table.CheckRunning()
        ' Footnotes are checked before the category, so a null category with blank footnotes
        ' reports error level 1005 rather than ArgumentNullException.
        If footnotes Is Nothing OrElse footnotes.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        ' CATSG-footnote can only be added to one or more categories that have already been added.
        ' Categories can be added only by calling SetCategory.
        ' In the InsightSDK, the outline used for CATSG-footnote must 
        ' have been added to a table by the SetCategory method.
        If Not Categories.Contains(category) Then
            Return
        End If

        ' AddCategoryFootnotesManaged receives only the dimension's fields, not the category.
        ' The category is therefore sent to the back end again just before it, so it is the
        ' last one added when the footnote call runs.
        ExSetCategory(category)

        fErrCode.errLevel = DotNetInvokeFensara.AddCategoryFootnotesManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
                    , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels, footnotes)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        Return
    End Sub

    ''' <remarks>
    ''' For CATSG-footnote, you can call this method with the CellText class variable.
    ''' </remarks>
    ''' <seealso cref="CategoryFootnotes(CellText.Number, String)"/>
    Public Sub CategoryFootnotes(ByVal category As CellText.NString, ByVal footnotes As String)
        _table.CheckRunning()
        If footnotes Is Nothing OrElse footnotes.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Not Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)

        fErrCode.errLevel = DotNetInvokeFensara.AddCategoryFootnotesManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
                    , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels, footnotes)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        Return
    End Sub
    ''' <remarks>
    ''' For CATSG-footnote, you can call this method with the CellText class variable.
    ''' </remarks>
    ''' <seealso cref="CategoryFootnotes(CellText.Number, String)"/>
    Public Sub CategoryFootnotes(ByVal category As CellText.VarName, ByVal footnotes As String)
        _table.CheckRunning()
        If footnotes Is Nothing OrElse footnotes.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Not Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)

        fErrCode.errLevel = DotNetInvokeFensara.AddCategoryFootnotesManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
                    , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels, footnotes)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        Return
    End Sub
    ''' <remarks>
    ''' For CATSG-footnote, you can call this method with the CellText class variable.
    ''' </remarks>
    ''' <seealso cref="CategoryFootnotes(CellText.Number, String)"/>
    Public Sub CategoryFootnotes(ByVal category As CellText.VarValue, ByVal footnotes As String)
        _table.CheckRunning()
        If footnotes Is Nothing OrElse footnotes.Trim().Length = 0 Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If category Is Nothing Then
            Throw New ArgumentNullException
        End If

        If Not Categories.Contains(category) Then
            Return
        End If

        ExSetCategory(category)

        fErrCode.errLevel = DotNetInvokeFensara.AddCategoryFootnotesManaged(_table.Outline, _table.Title, _table.TemplateName, _table.IsSplit _
                    , _dimensionName, CType(_place, Int32), _position, _hideName, _hideLabels, footnotes)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If

        Return
    End Sub

    ''' <summary>
    ''' Returns a <c>String</c> that represents the current <c>Dimension</c>.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return Me.Name
    End Function

#Region "Internal method"

    Friend Sub ExSetCategory(ByVal category As CellText.Number)
        ' A category without a format spec leaves the table's current format as it is before
        ' the back-end call.
        If category.FormatSpec <> -1 Then
            _table.SetFormatSpec(category.FormatSpec, category.VariableIndex)
        End If

        fErrCode.Reset()
        'VarIndex may be orperated.
        fErrCode.errLevel = DotNetInvokeFensara.AddNumberCategoryManaged(_table.Outline, _table.Title _
            , _table.TemplateName, _table.IsSplit, _dimensionName, CType(_place, Int32), _position _
            , _hideName, _hideLabels, category.Value)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        ' GetFormatSpec returns one element for a format without a variable, or two elements
        ' for a format and a variable index. Whatever it returns is applied to the table again
        ' after the category has been added.
        Dim obj As Object() = _table.GetFormatSpec()
        If obj.Length = 1 Then
            _table.SetFormatSpec(CType(obj(0), FormatSpec), -1)
        Else
            _table.SetFormatSpec(CType(obj(0), FormatSpec), CInt(obj(1)))
        End If

    End Sub

    Friend Sub ExSetCategory(ByVal category As CellText.NString)
        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.AddStringCategoryManaged(_table.Outline, _table.Title _
            , _table.TemplateName, _table.IsSplit, _dimensionName, CType(_place, Int32), _position _
            , _hideName, _hideLabels, category.Value)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
    End Sub

    Friend Sub ExSetCategory(ByVal category As CellText.VarName)
        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.AddVarNameCategoryManaged(_table.Outline, _table.Title _
            , _table.TemplateName, _table.IsSplit, _dimensionName, CType(_place, Int32), _position _
            , _hideName, _hideLabels, category.Value)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
    End Sub

    Friend Sub ExSetCategory(ByVal category As CellText.VarValue)
        fErrCode.Reset()
        ' String values go to the string call. Anything else is converted with CType to
        ' Double, which throws InvalidCastException when it cannot be converted.
        If TypeOf category.Value Is String Then
            fErrCode.errLevel = DotNetInvokeFensara.AddVarValueStringCategoryManaged(_table.Outline, _table.Title _
                , _table.TemplateName, _table.IsSplit, _dimensionName, CType(_place, Int32), _position _
                , _hideName, _hideLabels, category.VariableIndex, CType(category.Value, String))
        Else
            fErrCode.errLevel = DotNetInvokeFensara.AddVarValueDoubleCategoryManaged(_table.Outline, _table.Title _
                , _table.TemplateName, _table.IsSplit, _dimensionName, CType(_place, Int32), _position _
                , _hideName, _hideLabels, category.VariableIndex, CType(category.Value, Double))
        End If
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
    End Sub

    ''' <summary>
    ''' Picks the typed overload from the runtime type. Any other type raises ArgumentException.
    ''' </summary>
    Friend Sub ExSetCategory(ByVal category As Object)
        If TypeOf category Is CellText.Number Then
            ExSetCategory(CType(category, CellText.Number))
        ElseIf TypeOf category Is CellText.NString Then
            ExSetCategory(CType(category, CellText.NString))
        ElseIf TypeOf category Is CellText.VarName Then
            ExSetCategory(CType(category, CellText.VarName))
        ElseIf TypeOf category Is CellText.VarValue Then
            ExSetCategory(CType(category, CellText.VarValue))
        Else
            Throw New ArgumentException("Type not match.")
        End If
    End Sub

    ''' <summary>
    ''' Every later back-end call from this dimension, including footnotes and categories, sends
    ''' the new position.
    ''' </summary>
    Friend Sub PromotePosition()
        _position += 1
    End Sub

#End Region

#Region "Enum type"
    ''' <summary>
    ''' Indicate the place to be added.
    ''' </summary>
    Public Enum Place
        ''' <summary>
        ''' These values are sent to the back end as Int32: row is 0, column 1 and layer 2.
        ''' Reordering or inserting members changes what is sent.
        ''' </summary>
        row
        column
        layer
    End Enum

#End Region

End Class

#End Region

#Region "TextBlock class"
''' <summary>
''' The TextBlock represents a region of text in the output,
''' </summary>
''' <remarks></remarks>
Public Class TextBlock

    Private _name As String
    Private _content As ArrayList
    Private _outline As String
    Private _fIsRunning As Boolean

#Region "Error Code object"
    ''' <summary>
    ''' The fensara error code.
    ''' </summary>
    Private fErrCode As FENSARA.BackendAPI.Controller.ErrorCode.FensaraErrorCode = Processor.fErrCode
#End Region

    Friend Sub New(ByVal name As String, ByVal content As String, ByVal outline As String)
        ' Clears any error level left from an earlier call before the name is checked.
        fErrCode.Reset()
        If name Is Nothing Then
            Throw New ArgumentNullException(NameOf(name))
        End If
        If 0 = name.Length Then
            fErrCode.errLevel = 1005
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        ' A null content becomes an empty line, so every new block starts with exactly one
        ' appended line.
        If content Is Nothing Then
            content = String.Empty
        End If
        If outline Is Nothing Then
            outline = String.Empty
        End If
        _name = name
        _outline = outline
        _content = New ArrayList()
        ' Must be set before the first Append, which calls CheckRunning.
        _fIsRunning = True

        ' If the first line fails, the block is closed so its procedure instance is released.
        ' The bare Throw then keeps the original exception and stack trace.
        Try
            Me.Append(content)
        Catch ex As Exception
            Me.Close()
            Throw
        End Try

    End Sub

    Friend ReadOnly Property IsRunning() As Boolean
        Get
            Return _fIsRunning
        End Get
    End Property

    ''' <summary>
    ''' return the name 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return _name
    End Function

    ''' <overloads>Append lines for <c>TextBlock</c>.</overloads>
    ''' <param name="line">The line to be appended.</param>
    ''' <remarks></remarks>
    Public Sub Append(ByVal line As String)
        Append(line, 1)
    End Sub

    ''' <param name="line">The line to be appended.</param>
    ''' <param name="skip">The skip.</param>
    ''' <remarks></remarks>
    Public Sub Append(ByVal line As String, ByVal skip As Integer)
        Me.CheckRunning()

        ' skip must be at least 1. A value of 0 or less raises error level 1007 before the
        ' line is recorded or sent.
        If skip <= 0 Then
            fErrCode.errLevel = 1007
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
        If line Is Nothing Then
            line = String.Empty
        End If

        ' The line stays in _content even when the back-end call below fails.
        _content.Add(line)
        Me.fErrCode.errLevel = DotNetInvokeFensara.AddTextBlockManaged(_outline, _name, line, skip)
        If fErrCode.IsError() Then
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
    End Sub


    Public Sub Close()
        Dim nCursor As Integer
        ' Nothing is released unless the back end reports an open procedure.
        If DotNetInvokeFensara.HasProcedureManaged() Then
            Processor.CloseProcedureInstance(Me) 'Note by using `Me', Maybe System close many times.
            DotNetInvokeFensara.HasCursorManaged(nCursor)
            If SingleProcedure.Contains(Processor.INNER_PROCEDURE_NAME, False) Then
                If Not Processor.HasProcedureInstance() Then
                    ' The inner procedure is released only when no procedure instances remain
                    ' and no cursor is open.
                    If 0 >= nCursor Then
                        fErrCode.errLevel = SingleProcedure.Release(Processor.INNER_PROCEDURE_NAME, False)
                        If fErrCode.IsError() Then
                            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
                        End If
                    End If
                End If
            End If
        End If

        ' Reached only when no error was raised above. If Release fails, the block stays
        ' marked as running.
        _fIsRunning = False
    End Sub

    Private Sub CheckRunning()
        fErrCode.Reset()
        If Not IsRunning Then
            ' Every Append on a closed block raises error level 1060.
            fErrCode.errLevel = 1060
            Throw New Controller.ErrorCode.FensaraException(Me.fErrCode)
        End If
    End Sub

End Class
#End Region
