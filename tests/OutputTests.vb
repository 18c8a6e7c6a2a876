Imports System.IO
Imports System.Xml
Imports FENSARA.BackendAPI.Controller.ErrorCode

''' <summary>
''' Each test writes output into the backend's output file and reads it back through Output().
''' </summary>
Public Class OutputTests
    Inherits BackendTest

    Private Shared Function Str(ByVal value As String) As CellText.NString
        Return New CellText.NString(value)
    End Function

    <Fact>
    Public Sub PivotTableWritesEveryValueWhenItsProcedureEnds()
        MakeCases()
        ' The table belongs to procedure Proc. Its lines and the footnotes appear in the file once
        ' EndProcedure runs.
        Processor.StartProcedure("Proc")
        Dim table As BasePivotTable = Processor.GetBasePivotTableInstance("Title", "Tmpl", "Outline")
        table.Caption("Caption text")
        ' With the default Percent format, 12.5 prints as "12.5%". seven carries its own Count
        ' format and prints as 7.
        table.SetDefaultFormatSpec(FormatSpec.Percent)
        Dim rows As Dimension = table.Append(Dimension.Place.row, "Rows")
        Dim cols As Dimension = table.Append(Dimension.Place.column, "Cols")
        ' VarName(0) is shown as num. VarValue(1, "b") is shown as b, and VarName(1) as str in a
        ' cell.
        rows.SetCategory(New CellText.VarName(0))
        rows.SetCategory(Str("r2"))
        Dim seven As New CellText.Number(7, FormatSpec.Count)
        cols.SetCategory(seven)
        cols.SetCategory(New CellText.VarValue(1, "b"))
        table.SetCell(New Object() {New CellText.VarName(0), seven}, New CellText.Number(12.5))
        table.SetCell(New Object() {New CellText.VarName(0), New CellText.VarValue(1, "b")}, Str("text"))
        table.SetCell(New Object() {Str("r2"), seven}, New CellText.VarName(1))
        ' VarValue(0, 2.5) prints as "2.50".
        table.SetCell(New Object() {Str("r2"), New CellText.VarValue(1, "b")}, New CellText.VarValue(0, 2.5))
        Dim at() As Object = {Str("r3"), seven}
        table.SetCell(at, New CellText.Number(1))
        ' The array is changed after the first SetCell, yet the cell at r3 and seven still holds
        ' Number(1).
        at(1) = New CellText.VarValue(0, 2.5)
        table.SetCell(at, New CellText.Number(2))
        ' A new Number(1) equals the stored one, so CellText values compare by value.
        Assert.Equal(CObj(New CellText.Number(1)), table.GetCell(New Object() {Str("r3"), seven}))
        table.Footnotes(New Object() {Str("r2"), seven}, "cell note")
        table.TitleFootnotes("title note")
        rows.DimensionFootnotes("dim note")
        cols.CategoryFootnotes(seven, "cat note")
        table.Close()
        ' Procedure footnotes come after the table is closed and before EndProcedure. Outside a
        ' procedure they fail with level 13.
        Processor.AddProcedureFootnotes("proc note")
        Processor.EndProcedure()

        Dim text As String = Output()
        For Each line As String In {"Title", "Caption text", "Rows = num; Cols = 7: 12.5%", "Rows = num; Cols = b: text",
                                    "Rows = r2; Cols = 7: str", "Rows = r2; Cols = b: 2.50",
                                    "Footnote (Rows = r2; Cols = 7): cell note", "Footnote (title): title note",
                                    "Footnote (Rows): dim note", "Footnote (Cols = 7): cat note", "Note: proc note"}
            ' Each expected line must be followed by a line feed.
            Assert.Contains(line & vbLf, text)
        Next
    End Sub

    <Fact>
    Public Sub SimplePivotTableFillsItsGridWithoutTheHiddenTitle()
        Dim table As BasePivotTable = Processor.GetBasePivotTableInstance("Simple", "Tmpl", "")
        table.HideTitle()
        ' The hidden title keeps "Simple" out of the output. The grid is 2 by 3: row a, column x
        ' holds 1 and row b, column z holds "six".
        table.SimplePivotTable(New String() {"a", "b"}, New String() {"x", "y", "z"}, New Object(,) {{1, 2, 3}, {4, 5, "six"}})
        table.Close()
        Assert.Contains("Rows = a; Columns = x: 1" & vbLf, Output())
        Assert.Contains("Rows = b; Columns = z: six" & vbLf, Output())
        Assert.DoesNotContain("Simple", Output())
    End Sub

    <Fact>
    Public Sub FillsRowsAndColumnsOfInsertedDimensions()
        Dim table As BasePivotTable = Processor.GetBasePivotTableInstance("Grid", "Tmpl", "")
        Dim cols As Dimension = table.Append(Dimension.Place.column, "C")
        table.Insert(1, Dimension.Place.row, "R2")
        ' Both rows are inserted at position 1, so R1 ends up before R2 and is returned for
        ' position 1.
        Dim r1 As Dimension = table.Insert(1, Dimension.Place.row, "R1")
        Assert.Same(r1, table.GetDimension(Dimension.Place.row, 1))
        cols.SetCategory(Str("c1"))
        cols.SetCategory(Str("c2"))
        ' Row category a goes to R2 and b to R1. The values 1 and 2 fill c1 and c2, as GetCell and
        ' the output line show.
        table.SetCellsByRow(New Object() {Str("a"), Str("b")}, New Object() {New CellText.Number(1), New CellText.Number(2)})
        Assert.Equal(CObj(New CellText.Number(2)), table.GetCell(New Object() {Str("c2"), Str("a"), Str("b")}))
        ' Giving the Mean format with 0 gives level 10. Position 4, past the two row dimensions,
        ' gives level 1039.
        Assert.Equal(10, LevelOf(Sub() table.SetDefaultFormatSpec(FormatSpec.Mean, 0)))
        Assert.Equal(1039, LevelOf(Sub() table.Insert(4, Dimension.Place.row, "R4")))
        table.Close()
        Assert.Contains("R1 = b; R2 = a; C = c2: 2", Output())
    End Sub

    <Fact>
    Public Sub TextBlockSkipsLinesBeforeALine()
        Dim block As TextBlock = Processor.GetTextBlockInstance("Block", "first", "")
        block.Append("second")
        ' Passing 3 puts third three lines below second, with two empty lines between them.
        block.Append("third", 3)
        block.Close()
        Assert.Contains("Text block Block" & vbLf & "first" & vbLf & "second" & vbLf & vbLf & vbLf & "third" & vbLf, Output())
    End Sub

    <Fact>
    Public Sub DirectCallsReachTheNamedTable()
        Processor.StartProcedure("Proc")
        Processor.GetBasePivotTableInstance("T", "Tmpl", "O")
        ' Direct calls name the table by outline, title and template, an order that differs from
        ' GetBasePivotTableInstance.
        Assert.Equal(0, DotNetInvokeFensara.AddOutlineFootnotesManaged("O", "T", "Tmpl", "outline note", True))
        Assert.Equal(0, DotNetInvokeFensara.MinDataColumnWidthManaged("O", "T", "Tmpl", True, 20))
        Assert.Equal(0, DotNetInvokeFensara.MaxDataColumnWidthManaged("O", "T", "Tmpl", True, 90))
        ' With False and 90 this call returns 20, the width set by the Min call.
        Assert.Equal(20, DotNetInvokeFensara.MaxDataColumnWidthManaged("O", "T", "Tmpl", False, 90))
        Processor.EndProcedure()
        Assert.Contains("Footnote (outline): outline note" & vbLf, Output())
        Assert.Contains("min 20, max 90", Output())
    End Sub

    <Fact>
    Public Sub XPathDictionaryOfTheActiveDataset()
        MakeCases()
        ' The dictionary of the active dataset is stored under handle dict. The relative
        ' expression, evaluated from /dictionary, lists the names in order.
        Processor.CreateXPathDictionary("dict")
        Assert.Equal(New String() {"num", "str"}, CType(Processor.EvaluateXPath("dict", "/dictionary", "variable/@name"), String()))
        Assert.Equal(New String() {"dict"}, CType(Processor.GetHandleList(), String()))
        ' An unfinished XPath expression gives level 19.
        Assert.Equal(19, LevelOf(Sub() Processor.EvaluateXPath("dict", "", "variable[")))

        Dim file As String = Path.GetTempFileName()
        Processor.GetXmlUtf16("dict", file)
        Assert.Contains("<variable name=""num""", IO.File.ReadAllText(file))
        IO.File.Delete(file)
        Dim doc As XmlDocument = Processor.GetXmlObject("dict")
        Assert.Equal("A8", doc.SelectSingleNode("//variable[@name='str']/@format").Value)
        ' A numeric variable reads back as scale. str gets the format A8 from its width.
        Assert.Equal("scale", doc.SelectSingleNode("//variable[@name='num']/@measurementLevel").Value)

        Processor.DeleteXmlWorkspaceObject("dict")
        Assert.Empty(Processor.GetHandleList())
        ' After the delete, no handles remain and using dict gives level 18.
        Assert.Equal(18, LevelOf(Sub() Processor.GetXmlUtf16("dict")))
    End Sub

    <Fact>
    Public Sub OutputCallsRefuseBadUse()
        ' An empty title gives level 1005 and a template starting with a digit 1036.
        Assert.Equal(1005, LevelOf(Sub() Processor.GetBasePivotTableInstance("", "Tmpl", "")))
        Assert.Equal(1036, LevelOf(Sub() Processor.GetBasePivotTableInstance("T", "1Tmpl", "")))
        Assert.Equal(13, LevelOf(Sub() Processor.AddProcedureFootnotes("note")))
        Dim table As BasePivotTable = Processor.GetBasePivotTableInstance("T", "Tmpl", "")
        table.Close()
        ' A closed table gives level 1050 and a closed text block 1060.
        Assert.Equal(1050, LevelOf(Sub() table.Caption("caption")))
        Dim block As TextBlock = Processor.GetTextBlockInstance("B", "line", "")
        block.Close()
        Assert.Equal(1060, LevelOf(Sub() block.Append("line")))
        ' A blank handle gives level 1013. An unknown variable name fails in the VarValue
        ' constructor with level 27.
        Assert.Equal(1013, LevelOf(Sub() Processor.CreateXPathDictionary(" ")))
        Assert.Equal(27, LevelOf(Sub() Assert.NotNull(New CellText.VarValue("nosuch", 1.0))))
        Processor.StopFENSARA()
        ' Once the backend is stopped, XPath calls give level 17.
        Assert.Equal(17, LevelOf(Sub() Processor.EvaluateXPath("dict", "", "/")))
    End Sub

End Class
