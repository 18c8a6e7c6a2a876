Imports FENSARA.BackendAPI.Controller.Internal

Partial Public Class BasePivotTable

    Private _title As String, _templateName As String, _outline As String, _isSplit As Boolean, _caption As String
    Private _formatSpec As FormatSpec, _formatVarIndex As Integer, _formatVarName As String
    Private _fIsRunning As Boolean
    Private _dimensions As Dimensions
    Private _cells As CellCollection

    ''' <summary>
    ''' Every method writes its status into this error code before raising FensaraException with
    ''' it.
    ''' </summary>
    Private fErrCode As ErrorCode.FensaraErrorCode = Processor.fErrCode

#Region "Constructors"
    Friend Sub New(ByVal title As String, ByVal templateName As String, ByVal outline As String, ByVal isSplit As Boolean)
        If (title Is Nothing) Then
            Throw New ArgumentNullException("title ")
        ElseIf (templateName Is Nothing) Then
            Throw New ArgumentNullException("templateName")
        End If
        ' Empty strings are rejected with 1005 after the null checks above. Whitespace-only
        ' strings pass.
        If (0 = title.Length OrElse 0 = templateName.Length) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        Else
            ' The template name may be at most 64 characters and must start with a letter.
            If 64 < templateName.Length OrElse Not Char.IsLetter(templateName.ToCharArray()(0)) Then
                fErrCode.errLevel = 1036
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        ' Outline is optional. Nothing becomes an empty string, so the engine calls never receive
        ' Nothing for it.
        If (outline Is Nothing) Then outline = String.Empty
        _title = title : _templateName = templateName : _outline = outline : _isSplit = isSplit
        _caption = Nothing
        _formatSpec = FormatSpec.Count : _formatVarIndex = -1 : _formatVarName = Nothing
        _fIsRunning = False
        ' This runs while _fIsRunning is still False, so the call ends with errLevel 1055 instead
        ' of throwing. The start call below then overwrites that level. The Count format is
        ' therefore sent to the engine before StartPivotTableManaged.
        SetDefaultFormatSpec(_formatSpec)

        fErrCode.errLevel = DotNetInvokeFensara.StartPivotTableManaged(_outline, _title, _templateName, _isSplit)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)

        ' Running becomes True only after the engine accepted the start. Every method guarded by
        ' CheckRunning depends on this flag.
        _fIsRunning = True
        _dimensions = New Dimensions
        _cells = New CellCollection

    End Sub
#End Region

#Region "Properties"

    Friend ReadOnly Property Outline() As String
        Get
            Return _outline
        End Get
    End Property

    Friend ReadOnly Property Title() As String
        Get
            Return _title
        End Get
    End Property

    Friend ReadOnly Property TemplateName() As String
        Get
            Return _templateName
        End Get
    End Property

    Friend ReadOnly Property IsSplit() As Boolean
        Get
            Return _isSplit
        End Get
    End Property

    Friend ReadOnly Property IsRunning() As Boolean
        Get
            Return _fIsRunning
        End Get
    End Property

    ''' <summary>
    ''' This is a cache of assigned values keyed by a copy of the coordinate array. Setting an
    ''' existing key replaces its value.
    ''' </summary>
    Private Property Cells(ByVal coordinates As Object()) As Object
        Get
            Return _cells.Item(coordinates)
        End Get
        Set(ByVal value As Object)
            _cells.Add(coordinates.Clone(), value)
        End Set
    End Property

#End Region

#Region "Public Methods"
    Public Sub Caption(ByVal caption As String)
        ' Assign a caption to the pivot table. 
        ' Before this call, the pivot table must not yet be being populated.

        CheckRunning()
        ' Nothing raises ArgumentNullException and an empty string raises 1005. Whitespace is
        ' accepted.
        If (caption Is Nothing) Then
            Throw New ArgumentNullException
        ElseIf (0 = caption.Length) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        _caption = caption
        fErrCode.errLevel = DotNetInvokeFensara.PivotTableCaptionManaged(_outline, _title, _templateName, _isSplit, _caption)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Public Sub HideTitle()
        ' Hide the title of a pivot table.
        CheckRunning()
        fErrCode.errLevel = DotNetInvokeFensara.HidePivotTableTitleManaged(_outline, _title, _templateName, _isSplit)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Public Sub SetDefaultFormatSpec(ByVal formatSpec As FormatSpec)
        ' Set the default format specification for numeric cell contents.
        ' publicly callable at all times
        ' cannot be used for FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum

        fErrCode.Reset()
        ' For FormatSpec that we support
        Select Case formatSpec
            ' These specs need a variable and are rejected with 1051. The overloads that take an
            ' index or a name accept them.
            Case FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                ' not defaultable
                fErrCode.errLevel = 1051
                Throw New ErrorCode.FensaraException(fErrCode)
            Case Else
                ' defaultable
        End Select

        ' The engine is told first, so a failing call leaves the stored default unchanged.
        SetFormatSpec(formatSpec, -1)
        _formatSpec = formatSpec
        _formatVarIndex = -1
        _formatVarName = Nothing

        ' A table that is not running still gets the new default. Only errLevel 1055 is left set,
        ' and nothing is thrown.
        If Not IsRunning Then
            ' pivot table not running
            fErrCode.errLevel = 1055
        End If
    End Sub

    Public Sub SetDefaultFormatSpec(ByVal formatSpec As FormatSpec, ByVal varIndex As Integer)
        ' Set the default format specification for numeric cell contents.
        ' publicly callable at all times
        ' can only be used for FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum

        fErrCode.Reset()
        ' For FormatSpec that we support
        Select Case formatSpec
            Case FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                ' must defaultable
                Dim varCount As UInteger = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
                If fErrCode.IsError() Then Throw New ErrorCode.FensaraException(fErrCode)

                ' Valid indexes are 0 to count - 1. With 3 variables, 0, 1 and 2 are accepted and
                ' anything else raises error 10.
                If varIndex < 0 OrElse varIndex >= varCount Then
                    fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARFILEINDEX
                    Throw New ErrorCode.FensaraException(fErrCode)
                Else
                    ' The name is kept so GetDefaultFormatSpec can report it alongside the spec.
                    _formatVarName = DotNetInvokeFensara.GetVariableNameManaged(varIndex, fErrCode.errLevel)
                    If fErrCode.IsError() Then Throw New ErrorCode.FensaraException(fErrCode)
                End If
            Case Else
                ' not defaultable
                varIndex = -1
                _formatVarName = Nothing
        End Select

        SetFormatSpec(formatSpec, varIndex)
        _formatSpec = formatSpec
        _formatVarIndex = varIndex

        If Not IsRunning Then
            fErrCode.errLevel = 1055
        End If
    End Sub

    Public Sub SetDefaultFormatSpec(ByVal formatSpec As FormatSpec, ByVal varName As String)
        ' Set the default format specification for numeric cell contents.
        ' publicly callable at all times
        ' can only be used for FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum

        fErrCode.Reset()
        Dim varIndex As Integer = -1
        ' For FormatSpec that we support
        Select Case formatSpec
            Case FormatSpec.Mean, FormatSpec.Variable, FormatSpec.StdDev, FormatSpec.Difference, FormatSpec.Sum
                ' must defaultable
                Dim varCount As UInteger
                varCount = DotNetInvokeFensara.GetVariableCountManaged(fErrCode.errLevel)
                If fErrCode.IsError() Then Throw New ErrorCode.FensaraException(fErrCode)
                Dim name As String
                ' Names are compared with String.Equals, so case matters, and the first match
                ' wins.
                For i As Integer = 0 To varCount - 1
                    name = DotNetInvokeFensara.GetVariableNameManaged(i, fErrCode.errLevel)
                    If fErrCode.IsError() Then Throw New ErrorCode.FensaraException(fErrCode)
                    If varName.Equals(name) Then
                        varIndex = i
                        _formatVarName = varName
                        Exit For
                    End If
                Next i

                ' No match leaves varIndex at -1 and raises error 27.
                If varIndex < 0 Then
                    fErrCode.errLevel = ErrorCode.ErrorLevel.INVALIDVARNAME
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            ' Specs that take no variable ignore varName and keep index -1.
            Case Else
                ' not defaultable
                _formatVarName = Nothing
        End Select

        SetFormatSpec(formatSpec, varIndex)
        _formatSpec = formatSpec
        _formatVarIndex = varIndex

        If Not IsRunning Then
            fErrCode.errLevel = 1055
        End If
    End Sub

    ''' <summary>
    ''' The result is {spec}, or {spec, variable name} once a name has been stored. GetFormatSpec
    ''' reports the index instead of the name.
    ''' </summary>
    Public Function GetDefaultFormatSpec() As Array
        ' Get the default format specification for numeric cell contents.
        ' publicly callable at all times

        Dim spec() As Object = New Object() {_formatSpec}
        If _formatVarName IsNot Nothing Then ' only for FormatSpec,Variable, StdDev, Diff, and Sum
            ReDim Preserve spec(1)
            spec(1) = _formatVarName
        End If
        Return spec

    End Function

    Public Sub SimplePivotTable(ByRef cells As Array)
        SimplePivotTable(Nothing, Nothing, Nothing, Nothing, cells)
    End Sub

    Public Sub SimplePivotTable(ByRef rowdim As String, ByRef coldim As String, ByRef cells As Array)
        SimplePivotTable(rowdim, Nothing, coldim, Nothing, cells)
    End Sub

    Public Sub SimplePivotTable(ByRef rowcats As Array, ByRef colcats As Array, ByRef cells As Array)
        SimplePivotTable(Nothing, rowcats, Nothing, colcats, cells)
    End Sub
#End Region

#Region "Public Methods"
    Public Function Append(ByVal place As Dimension.Place, ByVal dimName As String) As Dimension
        ' Append a dimension to a Pivot table.
        ' This function can be called at any time before Write() is called.
        ' this call will create a new Dimension object
        ' and initialize it with the given values, then add this Dimension to
        ' the list of dimensions.

        Return Append(place, dimName, False, False)
    End Function

    ''' <summary>
    ''' An existing name returns the existing dimension, even if place or the hide flags differ.
    ''' </summary>
    Public Function Append(ByVal place As Dimension.Place, ByVal dimName As String, _
            ByVal hideName As Boolean, ByVal hideLabels As Boolean) As Dimension
        ' Append a dimension to a Pivot table.
        ' This function can be called at any time before Write() is called.
        ' this call will create a new Dimension object
        ' and initialize it with the given values, then add this Dimension to
        ' the list of dimensions.

        CheckRunning()

        ' the dimension exists, just return.
        If _dimensions.Contains(dimName) Then Return _dimensions(dimName)

        ' Create a dimension in this pivot table
        Dim [dim] As Dimension = New Dimension(Me, place, 1, dimName, hideName, hideLabels)
        ' The new dimension is built at position 1, and the loop below moves every earlier
        ' dimension of the same place one step back. Appending to rows that sit at 1 and 2 leaves
        ' them at 2 and 3, with the new one at 1.
        _dimensions.Add([dim])

        ' update position
        For i As Integer = 0 To _dimensions.Count - 2 ' except the last one
            ' If the position is ahead of newdimension's, it'll be advanced 1 step ahead.
            If place = _dimensions(i).DimPlace Then
                _dimensions(i).PromotePosition()
            End If
        Next

        Append = [dim]
    End Function

    Public Function Insert(ByVal position As Integer, ByVal place As Dimension.Place, _
                            ByVal dimName As String) As Dimension
        ' Insert a dimension at given position into a Pivot table.
        ' This function can be called at any time before Write() is called.
        ' this call will create a new Dimension object
        ' and initialize it with the given values, then add this Dimension to
        ' the list of dimensions.

        Return Insert(position, place, dimName, False, False)
    End Function

    Public Function Insert(ByVal position As Integer, ByVal place As Dimension.Place, _
                            ByVal dimName As String, ByVal hideName As Boolean, _
                            ByVal hideLabels As Boolean) As Dimension
        ' Insert a dimension at given position into a Pivot table.
        ' This function can be called at any time before Write() is called.
        ' this call will create a new Dimension object
        ' and initialize it with the given values, then add this Dimension to
        ' the list of dimensions.

        CheckRunning()

        ' the dimension exists, just return.
        If _dimensions.Contains(dimName) Then Return _dimensions(dimName)

        ' Positions are 1-based and may reach one past the current group size. With two row
        ' dimensions, 1 to 3 are accepted. The duplicate-name check above runs first, so an
        ' existing name is returned even when the position is out of range.
        If (position < 1 OrElse position > 1 + _dimensions.GetDimensionGroupCount(place)) Then
            fErrCode.errLevel = 1039
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' Create a dimension in this pivot table
        Dim [dim] As Dimension = New Dimension(Me, place, position, dimName, hideName, hideLabels)
        _dimensions.Add([dim])

        ' update position
        For i As Integer = 0 To _dimensions.Count - 2 '  except the last one
            ' If the position is ahead of this dim's, that dim will be moved to ahead.
            If place = _dimensions(i).DimPlace AndAlso position <= _dimensions(i).Position Then
                _dimensions(i).PromotePosition()
            End If
        Next

        Insert = [dim]
    End Function

    Public Sub SetCell(ByVal coordinates As Array, ByVal cell As CellText.Number)
        ' Assign text to one or more cells in the pivot table.
        ' This funcion can be called at any time between the creation of Proc table object and the
        ' call to the write method.
        '
        ' Parameters:
        ' coordinates - an array that contains the category names that identify where the cell should be placed
        ' cell - a value to plug into the table

        CheckRunning()

        CheckCoordinatesCell(coordinates, cell)
        ' Only a table with no dimensions passes CheckCoordinates with an empty array, and then
        ' nothing is sent.
        If (0 = coordinates.Length) Then Exit Sub

        ' check if duplicated, if not, add it to the dimension.
        Dim [dim] As Dimension = SetCoordinates(coordinates)
        ExSetCell([dim], cell)
        ' The value is cached only after the engine accepted it. A later SetCell with equal
        ' coordinates replaces the cached value.
        Me.Cells(coordinates) = cell
    End Sub

    Public Sub SetCell(ByVal coordinates As Array, ByVal cell As CellText.NString)
        ' Assign text to one or more cells in the pivot table.
        ' This funcion can be called at any time between the creation of Proc table object and the
        ' call to the write method.
        '
        ' Parameters:
        ' coordinates - an array that contains the category names that identify where the cell should be placed
        ' cell - a value to plug into the table

        CheckRunning()

        CheckCoordinatesCell(coordinates, cell)
        If (0 = coordinates.Length) Then Exit Sub

        ' check if duplicated, if not, add it to the dimension.
        Dim [dim] As Dimension = SetCoordinates(coordinates)
        ExSetCell([dim], cell)
        Me.Cells(coordinates) = cell
    End Sub

    Public Sub SetCell(ByVal coordinates As Array, ByVal cell As CellText.VarName)
        ' Assign text to one or more cells in the pivot table.
        ' This funcion can be called at any time between the creation of Proc table object and the
        ' call to the write method.
        '
        ' Parameters:
        ' coordinates - an array that contains the category names that identify where the cell should be placed
        ' cell - a value to plug into the table

        CheckRunning()

        CheckCoordinatesCell(coordinates, cell)
        If (0 = coordinates.Length) Then Exit Sub

        ' check if duplicated, if not, add it to the dimension.
        Dim [dim] As Dimension = SetCoordinates(coordinates)
        ExSetCell([dim], cell)
        Me.Cells(coordinates) = cell
    End Sub

    Public Sub SetCell(ByVal coordinates As Array, ByVal cell As CellText.VarValue)
        ' Assign text to one or more cells in the pivot table.
        ' This funcion can be called at any time between the creation of Proc table object and the
        ' call to the write method.
        '
        ' Parameters:
        ' coordinates - an array that contains the category names that identify where the cell should be placed
        ' cell - a value to plug into the table

        CheckRunning()

        CheckCoordinatesCell(coordinates, cell)
        If (0 = coordinates.Length) Then Exit Sub

        ' check if duplicated, if not, add it to the dimension.
        Dim [dim] As Dimension = SetCoordinates(coordinates)
        ExSetCell([dim], cell)
        Me.Cells(coordinates) = cell
    End Sub

    ''' <summary>
    ''' GetCell skips CheckRunning, so it also works after Close. Coordinates never set return
    ''' Nothing.
    ''' </summary>
    Public Function GetCell(ByVal coordinates As Array) As Object
        ' Return the value of a numeric cell based on its coordinates.
        ' This function can be called at any time between the creation of Proc table object

        CheckCoordinates(coordinates)
        GetCell = Me.Cells(coordinates)
    End Function

    Public Sub SetCellsByRow(ByRef rowcats As Array, ByRef cells As Array)
        ' Assign the cells along one row of the table along one row of the table.
        ' If more than one category is referenced by the input array, it is up to the
        ' caller to either provide enough cell values to fill multiple rows of
        ' the table or to handle splitting the available data over multiple calls.
        '     
        ' Each call to this function overrides any values previously assigned to the
        ' same row.
        '
        ' This function requires that there be only one column category.

        CheckRunning()

        If (rowcats Is Nothing) Then
            Throw New ArgumentNullException("rowcats")
        ElseIf (cells Is Nothing) Then
            Throw New ArgumentNullException("cells")
        ElseIf (1 <> rowcats.Rank OrElse 1 <> cells.Rank) Then
            fErrCode.errLevel = 1001
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' With two row dimensions and one column dimension holding categories A, B and C, rowcats
        ' needs 2 elements and cells needs 3.
        If (rowcats.Length <> _dimensions.GetDimensionGroupCount(Dimension.Place.row)) Then
            'the number of row categories is invalid.
            'The number of row categories passed must match the number of dimensions on the row side of the pivot table.
            fErrCode.errLevel = 1046
            Throw New ErrorCode.FensaraException(fErrCode)
        ElseIf (1 <> _dimensions.GetDimensionGroupCount(Dimension.Place.column)) Then
            'number of columns must be 1.
            fErrCode.errLevel = 1044
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Dim colDim As Dimension = CType(_dimensions.GetDimensionGroup(Dimension.Place.column)(0), Dimension)
        If (cells.Length <> colDim.Categories.Count) Then
            'the number of cells passed does not match the number of column categories.
            fErrCode.errLevel = 1045
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        ' Element types are checked only after all counts match. Row categories must also be
        ' CellText objects.
        CheckCellArray(rowcats, "rowcats")
        CheckCellArray(cells, "cells")

        Dim row() As Dimension = Nothing, [dim] As Dimension = Nothing
        ' Groups come back in the order dimensions were added, not in Position order. rowcats(i)
        ' is therefore matched to the i-th row dimension added.
        row = CType(_dimensions.GetDimensionGroup(Dimension.Place.row), Dimension())
        ' A table with no row dimensions passes the count check only with an empty rowcats and
        ' stores nothing.
        If (0 = row.Length) Then Exit Sub

        Dim i As Integer, j As Integer
        For i = 0 To row.Length - 1
            [dim] = CType(row(i), Dimension)
            If Not [dim].Categories.Contains(rowcats(i)) Then
                [dim].Categories.Add(rowcats(i))
            End If
            [dim].ExSetCategory(rowcats(i))
        Next i

        'Get the dimension array while write procedure
        Dim coordinates() As Object = New Object(rowcats.Length) {}
        Dim index As Integer = 0, colidx As Integer = 0 'the index of column dimension
        For i = 0 To coordinates.Length - 1
            Select Case _dimensions(i).DimPlace
                Case Dimension.Place.row
                    coordinates(i) = rowcats(index)
                    index += 1
                Case Dimension.Place.column
                    coordinates(i) = Nothing
                    colidx = i
            End Select
        Next i

        ' Each column category is selected in the engine just before its cell is sent, so the cell
        ' lands under that category.
        For j = 0 To colDim.Categories.Count - 1
            ' check if duplicated, if not, add it to the dimension.
            colDim.ExSetCategory(colDim.Categories(j))
            ExSetCell(colDim, cells(j))

            coordinates(colidx) = colDim.Categories(j)
            ' Clone gives each stored entry its own key array. Without it every entry would share
            ' the one coordinates array, and the next loop pass would overwrite its column slot.
            Me.Cells(coordinates.Clone()) = cells(j)
        Next j
    End Sub

    Public Sub SetCellsByColumn(ByRef colcats As Array, ByRef cells As Array)
        ' Assign the cells along one column of the table
        ' If more than one category is referenced by the input array, it is up to the
        ' caller to either provide enough cell values to fill multiple columns of
        ' the table or to handle splitting the available data over multiple calls.
        ' 
        ' Each call to this function overrides any values previously assigned to the
        ' same row.
        '   
        ' This function requires that there be only one row category.

        CheckRunning()

        If (colcats Is Nothing) Then
            Throw New ArgumentNullException("colcats")
        ElseIf (cells Is Nothing) Then
            Throw New ArgumentNullException("cells")
        ElseIf (1 <> colcats.Rank OrElse 1 <> cells.Rank) Then
            fErrCode.errLevel = 1001
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        If (colcats.Length <> _dimensions.GetDimensionGroupCount(Dimension.Place.column)) Then
            'the number of coloumn categories is invalid.
            'The number of column categories passed must match the number of dimensions on the column side of the pivot table.
            fErrCode.errLevel = 1046
            Throw New ErrorCode.FensaraException(fErrCode)
        ElseIf (1 <> _dimensions.GetDimensionGroupCount(Dimension.Place.row)) Then
            'number of rows must be 1.
            fErrCode.errLevel = 1044
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Dim rowDim As Dimension = CType(_dimensions.GetDimensionGroup(Dimension.Place.row)(0), Dimension)
        If (cells.Length <> rowDim.Categories.Count) Then
            'the number of cells passed does not match the number of row categories.
            fErrCode.errLevel = 1045
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        CheckCellArray(colcats, "colcats")
        CheckCellArray(cells, "cells")

        Dim col() As Dimension = Nothing, [dim] As Dimension = Nothing
        Dim j As Integer
        col = CType(_dimensions.GetDimensionGroup(Dimension.Place.column), Dimension())
        ' A table with no column dimensions stores nothing.
        If (0 = col.Length) Then Exit Sub
        Dim i As Integer
        For i = 0 To col.Length - 1
            [dim] = CType(col(i), Dimension)
            If Not [dim].Categories.Contains(colcats(i)) Then
                [dim].Categories.Add(colcats(i))
            End If
            [dim].ExSetCategory(colcats(i))
        Next i

        'Get the dimension array while write procedure
        Dim coordinates() As Object = New Object(colcats.Length) {}
        Dim index As Integer = 0, rowidx As Integer = 0 'the index of row dimension
        For i = 0 To coordinates.Length - 1
            Select Case _dimensions(i).DimPlace
                Case Dimension.Place.column
                    coordinates(i) = colcats(index)
                    index += 1
                Case Dimension.Place.row
                    coordinates(i) = Nothing
                    rowidx = i
            End Select
        Next i

        For j = 0 To rowDim.Categories.Count - 1
            rowDim.ExSetCategory(rowDim.Categories(j))
            ExSetCell(rowDim, cells(j))

            coordinates(rowidx) = rowDim.Categories(j)
            ' Clone keeps each stored key separate from the array reused on the next pass.
            Me.Cells(coordinates.Clone()) = cells(j)
        Next j

    End Sub

    Public Sub Footnotes(ByRef coordinates As Array, ByVal footnote As String)
        ' Assign text to one or more cells in the pivot table.
        ' This funcion can be called at any time between the creation of Proc table object and the
        ' call to the write method.
        '
        ' Parameters:
        ' coordinates - an array that contains the category names that identify where the cell should be placed
        ' footnote - contain the text of the footnote to be added

        CheckRunning()

        CheckCoordinates(coordinates)
        If (footnote Is Nothing) Then
            Throw New ArgumentNullException("footnote")
        ElseIf (0 = footnote.Length) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        Dim [dim] As Dimension = Nothing
        ' check if duplicated, if not, add it to the dimension.
        For i As Integer = 0 To _dimensions.Count - 1
            [dim] = _dimensions(i)
            ' Unlike SetCell, a footnote cannot create categories. Every coordinate must already
            ' be a category of its dimension, or error 1052 is raised.
            If Not [dim].Categories.Contains(coordinates(i)) Then
                ' The category does not exist in dim.Categories
                fErrCode.errLevel = 1052
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            [dim].ExSetCategory(coordinates(i))
        Next i

        ' support one cell footnote only
        fErrCode.errLevel = DotNetInvokeFensara.AddCellFootnotesManaged(_outline, _title, _templateName, _isSplit, [dim].Name, [dim].DimPlace, [dim].Position, [dim].HideName, [dim].HideLabels, footnote)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Public Sub TitleFootnotes(ByVal footnotes As String)
        ' Assign text to the table footnotes.
        CheckRunning()
        ' Whitespace-only text is rejected here too, while Caption rejects only the empty string.
        If (footnotes Is Nothing OrElse 0 = footnotes.Trim().Length) Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        fErrCode.errLevel = DotNetInvokeFensara.AddTitleFootnotesManaged(_outline, _title, _templateName, footnotes, _isSplit)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Public Function GetDimension(ByVal dimName As String) As Dimension
        ' Return the Dimension object with the given name
        ' This function requires that the table has not yet been written.

        CheckRunning()

        If dimName Is Nothing OrElse 0 = dimName.Length Then
            fErrCode.errLevel = 1005
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' An unknown name returns Nothing rather than raising an error.
        If _dimensions.Contains(dimName) Then
            Return _dimensions(dimName)
        End If
        Return Nothing
    End Function

    Public Function GetDimension(ByVal place As Dimension.Place, ByVal position As Integer) As Dimension
        ' Return the Dimension object with the given Place and position.
        ' This function requires that the table has not yet been written.

        CheckRunning()

        If Not Dimension.Place.IsDefined(GetType(Dimension.Place), place) Then
            Throw New ArgumentException("Not a valid Dimension.Place.", "place")
        End If

        Dim dimGroup() As Dimension = _dimensions.GetDimensionGroup(place)
        ' Position is 1-based and bounded by the size of that place's group.
        If (position < 1 OrElse position > dimGroup.Length) Then
            fErrCode.errLevel = 1064
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        For Each [dim] As Dimension In dimGroup
            If ([dim].Position = position) Then
                Return [dim]
            End If
        Next [dim]

        ' This is reached only if no dimension in the group holds the requested position.
        Return Nothing
    End Function

    Public Sub Close()
        ' Signal the end of modification
        ' With no procedure, Close only marks the table as not running. It needs no CheckRunning,
        ' so repeated calls are accepted.
        If (DotNetInvokeFensara.HasProcedureManaged()) Then
            Processor.CloseProcedureInstance(Me)
            Dim cursorCount As Integer
            DotNetInvokeFensara.HasCursorManaged(cursorCount)
            ' The inner procedure is released only when it is registered, no procedure instance
            ' remains after this table's was closed, and the cursor count is 0 or less.
            If (SingleProcedure.Contains(Processor.INNER_PROCEDURE_NAME, False) AndAlso _
                Not Processor.HasProcedureInstance AndAlso 0 >= cursorCount) Then
                fErrCode.errLevel = SingleProcedure.Release(Processor.INNER_PROCEDURE_NAME, False)
                If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If
        ' If the release above throws, this line is skipped and the table still reports running.
        _fIsRunning = False
    End Sub

    Public Overrides Function ToString() As String
        Return Title
    End Function
#End Region

#Region "Private Methods"
    Private Sub CheckCoordinatesCell(ByRef coordinates As Array, ByRef cell As Object)
        CheckCoordinates(coordinates)
        CheckCell(cell, "cell")
    End Sub

    ''' <summary>
    ''' Checks run in this order: null, rank 1, one element per dimension, then element types.
    ''' </summary>
    Private Sub CheckCoordinates(ByRef coordinates As Array)
        If coordinates Is Nothing Then
            Throw New ArgumentNullException("coordinates")
        ElseIf (1 <> coordinates.Rank) Then
            fErrCode.errLevel = 1001
            Throw New ErrorCode.FensaraException(fErrCode)
        ElseIf (coordinates.Length <> _dimensions.Count) Then
            'number of elements in coordinates does not match the number of dimensions in the table.
            fErrCode.errLevel = 1040
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        CheckCellArray(coordinates, "coordinates")
    End Sub

    ''' <summary>
    ''' Each element must be non-null and one of the four CellText types, otherwise 1041 is raised.
    ''' </summary>
    Private Sub CheckCellArray(ByRef cellArray As Array, ByVal objName As String)
        Dim cell As Object
        For Each cell In cellArray
            If (cell Is Nothing) Then
                Throw New ArgumentNullException(objName, "Element can't be NULL.")
            ElseIf Not TypeOf cell Is CellText.Number AndAlso Not TypeOf cell Is CellText.NString AndAlso _
                    Not TypeOf cell Is CellText.VarName AndAlso Not TypeOf cell Is CellText.VarValue Then
                fErrCode.errLevel = 1041
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        Next cell
    End Sub

    Private Sub CheckCell(ByRef cell As Object, ByVal objName As String)
        If (cell Is Nothing) Then
            Throw New ArgumentNullException(objName)
        ElseIf Not TypeOf cell Is CellText.Number AndAlso Not TypeOf cell Is CellText.NString AndAlso _
                    Not TypeOf cell Is CellText.VarName AndAlso Not TypeOf cell Is CellText.VarValue Then
            fErrCode.errLevel = 1041
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
    End Sub

    ''' <summary>
    ''' This variant only reports the type check, without raising.
    ''' </summary>
    Private Function CheckCell(ByRef cell As Object) As Boolean
        If Not TypeOf cell Is CellText.Number AndAlso Not TypeOf cell Is CellText.NString AndAlso _
                    Not TypeOf cell Is CellText.VarName AndAlso Not TypeOf cell Is CellText.VarValue Then
            Return False
        End If
        Return True
    End Function

    Private Function SetCoordinates(ByRef coordinates As Array) As Dimension
        Dim i As Integer = 0
        Dim [dim] As Dimension = Nothing
        For i = 0 To _dimensions.Count - 1
            [dim] = _dimensions(i)
            If Not [dim].Categories.Contains(coordinates(i)) Then
                [dim].Categories.Add(coordinates(i))
            End If
            [dim].ExSetCategory(coordinates(i))
        Next i
        ' return the last dimension
        SetCoordinates = [dim]
    End Function

    Private Sub ExSetCell(ByRef pivotDim As Dimension, ByRef cell As CellText.Number)
        ' A FormatSpec of -1 means the cell carries no format of its own. Otherwise the cell's
        ' format is sent before the value. The table default is sent again afterwards, so later
        ' cells do not inherit it.
        If (CType(-1, FormatSpec) <> cell.FormatSpec) Then
            SetFormatSpec(cell.FormatSpec, cell.VariableIndex)
        End If

        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.SetNumberCellManaged(_outline, _title, _templateName, _isSplit, pivotDim.Name, pivotDim.DimPlace, pivotDim.Position, pivotDim.HideName, pivotDim.HideLabels, cell.Value)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)

        ' while change format we must change related value
        Dim spec() As Object = GetFormatSpec()
        ' A one-element spec has no variable index, so -1 is passed, as the default-spec setters
        ' do for specs that take no variable.
        If spec.Length = 1 Then
            SetFormatSpec(CType(spec(0), FormatSpec), -1)
        Else
            SetFormatSpec(CType(spec(0), FormatSpec), CType(spec(1), Integer))
        End If
    End Sub

    Private Sub ExSetCell(ByRef pivotDim As Dimension, ByRef cell As CellText.NString)
        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.SetStringCellManaged(_outline, _title, _templateName, _isSplit, pivotDim.Name, pivotDim.DimPlace, pivotDim.Position, pivotDim.HideName, pivotDim.HideLabels, cell.Value)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Private Sub ExSetCell(ByRef pivotDim As Dimension, ByRef cell As CellText.VarName)
        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.SetVarNameCellManaged(_outline, _title, _templateName, _isSplit, pivotDim.Name, pivotDim.DimPlace, pivotDim.Position, pivotDim.HideName, pivotDim.HideLabels, cell.Value)
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    Private Sub ExSetCell(ByRef pivotDim As Dimension, ByRef cell As CellText.VarValue)
        fErrCode.Reset()
        ' String values use the string call. Any other value is converted with CType to Double,
        ' which throws for values that cannot convert.
        If (TypeOf (cell.Value) Is String) Then
            fErrCode.errLevel = DotNetInvokeFensara.SetVarValueStringCellManaged(_outline, _title, _templateName, _isSplit, pivotDim.Name, pivotDim.DimPlace, pivotDim.Position, pivotDim.HideName, pivotDim.HideLabels, cell.VariableIndex, CType(cell.Value, String))
        Else
            fErrCode.errLevel = DotNetInvokeFensara.SetVarValueDoubleCellManaged(_outline, _title, _templateName, _isSplit, pivotDim.Name, pivotDim.DimPlace, pivotDim.Position, pivotDim.HideName, pivotDim.HideLabels, cell.VariableIndex, CType(cell.Value, Double))
        End If
        If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
    End Sub

    ''' <summary>
    ''' This dispatches by runtime type for cells held as Object, such as array elements in
    ''' SetCellsByRow.
    ''' </summary>
    Private Sub ExSetCell(ByRef pivotDim As Dimension, ByRef cell As Object)
        If TypeOf (cell) Is CellText.Number Then
            ExSetCell(pivotDim, CType(cell, CellText.Number))
        ElseIf (TypeOf cell Is CellText.NString) Then
            ExSetCell(pivotDim, CType(cell, CellText.NString))
        ElseIf (TypeOf cell Is CellText.VarName) Then
            ExSetCell(pivotDim, CType(cell, CellText.VarName))
        ElseIf (TypeOf cell Is CellText.VarValue) Then
            ExSetCell(pivotDim, CType(cell, CellText.VarValue))
        Else
            Throw New ArgumentException("Type not match.")
        End If
    End Sub

    ''' <summary>
    ''' IsDefined rejects numbers outside the enum, so the -1 "no format" marker never reaches the
    ''' engine. Only Mean, Variable, StdDev, Difference and Sum pass varIndex on.
    ''' </summary>
    Friend Sub SetFormatSpec(ByVal format As FormatSpec, ByVal varIndex As Integer)
        ' This function requires that the table has not yet been written.

        If (FormatSpec.IsDefined(GetType(FormatSpec), format)) Then
            Select Case format
                Case FormatSpec.Coefficient
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecCoefficientManaged()
                Case FormatSpec.CoefficientSE
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecCoefficientSEManaged()
                Case FormatSpec.CoefficientVar
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecCoefficientVarManaged()
                Case FormatSpec.Correlation
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecCorrelationManaged()
                Case FormatSpec.GeneralStat
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecGeneralStatManaged()
                Case FormatSpec.Count
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecCountManaged()
                Case FormatSpec.Percent
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecPercentManaged()
                Case FormatSpec.PercentNoSign
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecPercentNoSignManaged()
                Case FormatSpec.Proportion
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecProportionManaged()
                Case FormatSpec.Significance
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecSignificanceManaged()
                Case FormatSpec.Residual
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecResidualManaged()
                Case FormatSpec.Mean
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecMeanManaged(varIndex)
                Case FormatSpec.Variable
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecVariableManaged(varIndex)
                Case FormatSpec.StdDev
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecStdDevManaged(varIndex)
                Case FormatSpec.Difference
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecDifferenceManaged(varIndex)
                Case FormatSpec.Sum
                    fErrCode.errLevel = DotNetInvokeFensara.SetFormatSpecSumManaged(varIndex)
                Case Else
                    Throw New ArgumentException("Not a valid FormatSpec value")
            End Select

            If (fErrCode.IsError()) Then Throw New ErrorCode.FensaraException(fErrCode)
        Else
            Throw New ArgumentException("Not a valid FormatSpec value")
        End If
    End Sub

    ''' <summary>
    ''' The result is {spec}, or {spec, variable index} when an index of 0 or more is stored.
    ''' </summary>
    Friend Function GetFormatSpec() As Array
        Dim spec() As Object = New Object() {_formatSpec}
        If _formatVarIndex >= 0 Then ' only for FormatSpec,Variable, StdDev, Diff, and Sum
            ReDim Preserve spec(1)
            spec(1) = _formatVarIndex
        End If
        Return spec

    End Function

    Friend Sub CheckRunning()
        ' Resetting first keeps a level left by an earlier call from leaking into this one. Error
        ' 1050 is raised once Close has run.
        fErrCode.Reset()
        If Not IsRunning Then
            ' pivot table not running
            fErrCode.errLevel = 1050
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
    End Sub

#End Region

#Region "class Dimensions"
    ''' <summary>
    ''' Dimensions are looked up by name or by insertion index. The index is independent of each
    ''' dimension's Position.
    ''' </summary>
    Private Class Dimensions
        Inherits ProcedureInstanceCollection

        Public Sub New()
            MyBase.New()
        End Sub

        Default Overloads Public ReadOnly Property Item(ByVal index As Integer) As Dimension
            Get
                Return CType(MyBase.Item(index), Dimension)
            End Get
        End Property

        Default Overloads Public ReadOnly Property Item(ByVal name As String) As Dimension
            Get
                Return CType(MyBase.Item(name), Dimension)
            End Get
        End Property

        ' Returns the array of dimensions that matches the specified type.
        Public Function GetDimensionGroup(ByVal type As Dimension.Place) As Dimension()
            Dim result As ArrayList = New ArrayList
            Dim [dim] As Dimension
            For i As Integer = 0 To Count - 1
                [dim] = Item(i)
                If [dim].DimPlace = type Then
                    result.Add([dim])
                End If
            Next i
            GetDimensionGroup = CType(result.ToArray(GetType(Dimension)), Dimension())
        End Function

        ' Returns the the number of dimensions that matches the specified type.
        Public Function GetDimensionGroupCount(ByVal type As Dimension.Place) As Integer
            GetDimensionGroupCount = 0
            Dim [dim] As Dimension
            For i As Integer = 0 To Count - 1
                [dim] = Item(i)
                If [dim].DimPlace = type Then GetDimensionGroupCount += 1
            Next i
        End Function
    End Class
#End Region

#Region "Class CellCollection"
    ''' <summary>
    ''' Values are held in a plain list of pairs. Every lookup is a linear scan comparing keys
    ''' element by element.
    ''' </summary>
    Private Class CellCollection
        Private pairs As ArrayList

        Public Sub New()
            pairs = New ArrayList
        End Sub

        Public Function ContainsKey(ByVal coordinates As System.Array) As Boolean
            Dim pair As KeyValuePair(Of System.Array, Object)
            For Each pair In pairs
                If Me.Equals(pair.Key, coordinates) Then Return True
            Next pair
            Return False
        End Function

        Public Sub Add(ByVal coordinates As Array, ByVal value As Object)
            Dim pair As KeyValuePair(Of Array, Object) = Find(coordinates)
            ' Find returns an empty pair when nothing matches. Only a real match is removed, so a
            ' repeated key replaces its value instead of adding a second entry.
            If Not pair.Equals(New KeyValuePair(Of Array, Object)(Nothing, Nothing)) Then pairs.Remove(pair)
            pairs.Add(New KeyValuePair(Of Array, Object)(coordinates, value))
        End Sub

        Public Function Remove(ByVal coordinates As Array) As Boolean
            Dim pair As KeyValuePair(Of Array, Object) = Find(coordinates)
            If Not pair.Equals(New KeyValuePair(Of Array, Object)(Nothing, Nothing)) Then
                pairs.Remove(pair)
                Return True
            End If
            Remove = False
        End Function

        Public Function Item(ByVal coordinates As Array) As Object
            Dim pair As KeyValuePair(Of Array, Object)
            For Each pair In pairs
                If Me.Equals(pair.Key, coordinates) Then
                    Return pair.Value
                End If
            Next pair
            Return Nothing
        End Function

        Private Function Find(ByVal coordinates As Array) As KeyValuePair(Of Array, Object)
            Dim pair As KeyValuePair(Of Array, Object)
            For Each pair In pairs
                If Me.Equals(pair.Key, coordinates) Then Return pair
            Next pair
            Return Nothing
        End Function

        ''' <summary>
        ''' Arrays of equal length are equal when every element's Equals agrees. Different lengths
        ''' are never equal.
        ''' </summary>
        Private Function Equals(ByRef objectA As Array, ByRef objectB As Array) As Boolean
            'Determines whether the specified Object instances are considered equal.
            If objectA Is objectB Then Return True
            If (objectA.Length = objectB.Length) Then
                For i As Integer = 0 To objectA.Length - 1
                    If Not objectA(i).Equals(objectB(i)) Then
                        Return False
                    End If
                Next i
                Return True
            Else
                Return False
            End If
        End Function

    End Class
#End Region

End Class
