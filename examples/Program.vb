Imports System.IO
Imports FENSARA.BackendAPI.Controller

''' <summary>
''' The library's main path, run against the backend stand-in in stubs/: start the backend with
''' an output file, define two variables, append cases, read them back, write a pivot table of
''' them in a procedure, stop, and print the output file.
''' </summary>
Module Program

    Sub Main()
        Dim outFile As String = Path.Combine(Path.GetTempPath(), "fensara-example.txt")
        Dim processor As New Processor()
        processor.StartFENSARA(outFile)

        Dim writer As DataCursorWrite = processor.GetWriteCursorInstance()
        writer.SetVariableNameAndType(New String() {"age", "city"}, New Integer() {0, 8})
        writer.CommitDictionary()
        writer.Close()

        Dim appender As DataCursorAppend = processor.GetAppendCursorInstance()
        For Each person As Object() In {New Object() {34, "Boston"}, New Object() {27, "Denver"}, New Object() {45, "Austin"}}
            appender.SetValueNumeric("age", person(0))
            appender.SetValueChar("city", CStr(person(1)))
            appender.CommitCase()
        Next
        appender.EndChanges()
        appender.Close()

        Dim reader As DataCursor = processor.GetReadCursorInstance()
        Dim rows As Array = reader.GetAllRows()
        reader.Close()
        For i As Integer = 0 To rows.GetUpperBound(0)
            Console.WriteLine("{0} is {1}", rows.GetValue(i, 1).ToString().Trim(), rows.GetValue(i, 0))
        Next

        processor.StartProcedure("Example")
        Dim table As BasePivotTable = processor.GetBasePivotTableInstance("Ages", "Ages", "Example")
        table.Append(Dimension.Place.row, "City")
        table.Append(Dimension.Place.column, "Statistic")
        For i As Integer = 0 To rows.GetUpperBound(0)
            table.SetCell(New Object() {New CellText.NString(rows.GetValue(i, 1).ToString().Trim()), New CellText.NString("Age")}, _
                          New CellText.Number(rows.GetValue(i, 0)))
        Next
        table.Close()
        processor.EndProcedure()
        processor.StopFENSARA()

        Console.WriteLine()
        Console.Write(File.ReadAllText(outFile))
    End Sub

End Module
