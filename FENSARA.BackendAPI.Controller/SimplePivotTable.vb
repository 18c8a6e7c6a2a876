Partial Public Class BasePivotTable

#Region "Public Methods"
    ''' <summary>
    ''' Builds a table of one row and one column dimension from a 2-D array of cells, or from a
    ''' 1-D array taken as one column. A dimension name left Nothing becomes "Rows" or "Columns",
    ''' and a category list left Nothing numbers the rows or columns from 1. Cells and categories
    ''' may be CellText objects; any other String becomes NString and any other value Number.
    ''' </summary>
    Public Sub SimplePivotTable(ByRef rowdim As String, ByRef rowcats As Array, ByRef coldim As String, _
                                ByRef colcats As Array, ByRef cells As Array)
        CheckRunning()
        If (cells Is Nothing) Then
            Throw New ArgumentNullException("cells")
        ElseIf (2 < cells.Rank) Then
            fErrCode.errLevel = 1001
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        Dim nRows As Integer = cells.GetLength(0)
        Dim nCols As Integer = If(2 = cells.Rank, cells.GetLength(1), 1)
        Dim rowDimension As Dimension = Append(Dimension.Place.row, If(rowdim, "Rows"))
        Dim colDimension As Dimension = Append(Dimension.Place.column, If(coldim, "Columns"))

        Dim cell As Object
        For i As Integer = 0 To nRows - 1
            For j As Integer = 0 To nCols - 1
                cell = If(2 = cells.Rank, cells.GetValue(i, j), cells.GetValue(i))
                ' SetCell is bound late, so the overload for the cell's own CellText type is used.
                Me.SetCell(New Object() {ToCellText(rowcats, i), ToCellText(colcats, j)}, ToCellText(cell))
            Next j
        Next i
    End Sub
#End Region

#Region "Private Methods"
    Private Function ToCellText(ByVal cats As Array, ByVal index As Integer) As Object
        If (cats Is Nothing) Then Return New CellText.NString(CStr(index + 1))
        Return ToCellText(cats.GetValue(index))
    End Function

    Private Function ToCellText(ByVal value As Object) As Object
        If CheckCell(value) Then Return value
        If TypeOf value Is String Then Return New CellText.NString(CStr(value))
        Return New CellText.Number(value)
    End Function
#End Region

End Class
