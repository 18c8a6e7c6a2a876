Imports FENSARA.BackendAPI.Controller.AssistType
Imports FENSARA.BackendAPI.Controller.ErrorCode

''' <summary>
''' Each test inherits a fresh backend, started with its own output file in the BackendTest
''' constructor and stopped in Dispose, so no data or open cursor carries over between tests.
''' </summary>
Public Class CursorTests
    Inherits BackendTest

    <Fact>
    Public Sub AppendedCasesReadBack()
        MakeCases()
        Assert.Equal(3, Processor.GetCaseCount())
        Dim cursor As DataCursor = Processor.GetReadCursorInstance()
        Dim rows As Array = cursor.GetAllRows()
        cursor.Close()
        Assert.Equal(3, rows.GetLength(0))
        ' Row 1 is the second case, (2, "b"). Numeric values come back as Double, so the expected
        ' value is the boxed 2.0 and not the Integer 2.
        Assert.Equal(CObj(2.0), rows.GetValue(1, 0))
        ' String values come back padded with spaces to the declared width: "b" at width 8 is "b"
        ' followed by seven spaces.
        Assert.Equal(CObj("b       "), rows.GetValue(1, 1))
    End Sub

    <Fact>
    Public Sub ReadsTheDictionary()
        Dim w As DataCursorWrite = Processor.GetWriteCursorInstance()
        ' Variables are added one at a time here. Type 4 makes city a string variable, the same
        ' way 8 gives width 8 in MakeCases, and GetVariableType reads back that 4.
        w.SetOneVariableNameAndType("age", 0)
        w.SetOneVariableNameAndType("city", 4)
        w.SetVariableLabel("age", "Age in years")
        w.SetVariableNValueLabel("age", 99, "unknown")
        w.SetVariableCValueLabel("city", "LA", "Los Angeles")
        ' A range from 90 to 99. The read-back below checks that the second slot holds 99.
        w.SetVariableMissingValues("age", New NMissingValues(MissingFormat.RANGE_TYPE, 90, 99, 0))
        ' No format is passed for string missing values. The read-back expects DISCRETE_TYPE_1
        ' with "NA" in the first slot.
        w.SetVariableMissingValues("city", New CMissingValues("NA", Nothing, Nothing))
        ' The level is set in lower case, but Processor reports it as "Ordinal".
        w.SetVariableMeasurementLevel("age", "ordinal")
        ' Format code 5 with width 3 and 0 decimals reads back as "F3.0".
        w.SetVariableFormat("age", 5, 3, 0)
        w.SetVariableAttributes("age", "source", "survey", 0)
        w.CommitDictionary()
        w.Close()

        Assert.Equal(2UI, Processor.GetVariableCount())
        Assert.Equal("city", Processor.GetVariableName(1))
        Assert.Equal("Age in years", Processor.GetVariableLabel(0))
        Assert.Equal(4, Processor.GetVariableType(1))
        Assert.Equal("F3.0", Processor.GetVariableFormat(0))
        Assert.Equal("Ordinal", Processor.GetVariableMeasurementLevel(0))
        Dim nmv As NMissingValues = CType(Processor.GetVariableMissingValues(0), NMissingValues)
        Assert.Equal(MissingFormat.RANGE_TYPE, nmv.MissingFormat)
        Assert.Equal(99.0, nmv.MissingValues(1))
        Dim cmv As CMissingValues = CType(Processor.GetVariableMissingValues(1), CMissingValues)
        Assert.Equal(MissingFormat.DISCRETE_TYPE_1, cmv.MissingFormat)
        Assert.Equal("NA", cmv.MissingValues(0))
        Assert.Equal(New String() {"source"}, Processor.GetVariableAttributeNames(0))
        Assert.Equal(New String() {"survey"}, Processor.GetVariableAttributes(0, "source"))
        Assert.Equal("unknown", Processor.GetVariableNValueLabel(0)(0).Label)
        Assert.Equal("LA", Processor.GetVariableCValueLabel(1)(0).Value)
        Assert.True(Processor.FENSARALowValue < -1.0E+300 AndAlso Processor.FENSARAHighValue > 1.0E+300)
        Assert.Matches("^\d+\.\d+\.\d+$", Processor.Version)
        ' Only indexes 0 and 1 exist, so index 2 throws and leaves error level 10.
        Assert.Throws(Of FensaraException)(Function() Processor.GetVariableName(2))
        Assert.Equal(10, Processor.GetLastErrorLevel())
    End Sub

    <Fact>
    Public Sub ReadsChosenVariablesAcrossSplitGroups()
        MakeCases()
        ' Splitting by str makes two groups: the case with "a", then the two cases with "b".
        Processor.Submit("SPLIT FILE BY str.")
        ' The index set may repeat a variable. Here {1, 0, 1} yields str, num and str again, in
        ' that order.
        Dim cursor As DataCursor = CType(Processor.GetDataCursorInstance(New Integer() {1, 0, 1}), DataCursor)
        Assert.Equal(New Object() {"a       ", 1.0, "a       "}, cursor.GetRow())
        ' At the end of a split group, GetRow returns Nothing instead of moving on, and IsEndSplit
        ' reports the break.
        Assert.Null(cursor.GetRow())
        Assert.True(cursor.IsEndSplit())
        ' Five rows are asked for, but only the two cases of group "b" are left, so two rows come
        ' back. rows(1, 1) is num of the third case.
        Dim rows As Array = cursor.GetRows(5)
        Assert.Equal(2, rows.GetLength(0))
        Assert.Equal(3.0, rows(1, 1))
        Assert.Null(cursor.GetRow())
        ' Past the last case, GetRow again returns Nothing and leaves error level 23.
        Assert.Equal(23, Processor.GetLastErrorLevel())
        cursor.Reset()
        Assert.Equal(1.0, cursor.GetRow()(1))
        ' HasCursor is True only while a cursor is open. A second cursor is refused (see
        ' RefusesASecondCursorAndBadIndexSets).
        Assert.True(Processor.HasCursor())
        cursor.Close()
        Assert.False(Processor.HasCursor())
        ' An Object array of indexes is also accepted, as long as every element is a number.
        cursor = CType(Processor.GetDataCursorInstance(New Object() {1, 0}), DataCursor)
        Assert.Equal(New Object() {"a       ", 1.0}, cursor.GetRow())
        cursor.Close()
    End Sub

    <Fact>
    Public Sub UserMissingValuesAreIncludedOnRequest()
        Dim w As DataCursorWrite = Processor.GetWriteCursorInstance()
        w.SetOneVariableNameAndType("score", 0)
        ' The value 9 is a discrete user-missing value for score.
        w.SetVariableMissingValues("score", New NMissingValues(MissingFormat.DISCRETE_TYPE_1, 9, 0, 0))
        w.CommitDictionary()
        w.Close()
        Dim a As DataCursorAppend = Processor.GetAppendCursorInstance()
        a.SetValueNumeric("score", 9)
        a.CommitCase()
        ' This second case is committed without a value, so its score is system-missing.
        a.CommitCase()
        a.EndChanges()
        a.Close()

        Dim cursor As DataCursor = Processor.GetReadCursorInstance()
        ' By default the user-missing 9 reads as Nothing, just like the system-missing case.
        Assert.Equal(New Object() {Nothing}, cursor.GetRow())
        cursor.Reset()
        ' After Reset and with UserMissingInclude set, 9 reads as 9.0. The system-missing case
        ' still reads as Nothing.
        cursor.UserMissingInclude = True
        Assert.Equal(New Object() {9.0}, cursor.GetRow())
        Assert.Equal(New Object() {Nothing}, cursor.GetRow())
        cursor.Close()
    End Sub

    <Fact>
    Public Sub WriteCursorFillsANewVariableCaseByCase()
        MakeCases()
        ' A write cursor opened on existing cases can add a variable and then walk those cases to
        ' fill it in.
        Dim w As DataCursorWrite = Processor.GetWriteCursorInstance()
        w.SetOneVariableNameAndType("twice", 0)
        w.CommitDictionary()
        Dim row As Array = w.GetRow()
        ' GetRow returns the existing values and Nothing after the last case. For the case (1,
        ' "a"), twice becomes 2.
        Do While row IsNot Nothing
            w.SetValueNumeric("twice", CDbl(row(0)) * 2)
            w.CommitCase()
            row = w.GetRow()
        Loop
        w.Reset()
        ' After Reset the row includes the new column, so the first case reads 1.0, "a" padded to
        ' width 8, and 2.0.
        Assert.Equal(New Object() {1.0, "a       ", 2.0}, w.GetRow())
        w.Close()
        Assert.Equal("twice", Processor.GetVariableName(2))
    End Sub

    <Fact>
    Public Sub RefusedValueLeavesTheCaseMissing()
        MakeCases()
        Dim a As DataCursorAppend = Processor.GetAppendCursorInstance()
        ' A string value for the numeric num throws level 57. The case stays open, so str can
        ' still be set, and num stays system-missing in the fourth case.
        Assert.Equal(57, LevelOf(Sub() a.SetValueChar("num", "four")))
        a.SetValueChar("str", "d")
        a.CommitCase()
        a.EndChanges()
        a.Close()
        Dim rows As Array = Processor.GetReadCursorInstance().GetAllRows()
        Assert.Null(rows.GetValue(3, 0))
        Assert.Equal(CObj("d       "), rows.GetValue(3, 1))
    End Sub

    <Fact>
    Public Sub CommaFormatReadsBackAsANumber()
        Dim w As DataCursorWrite = Processor.GetWriteCursorInstance()
        w.SetOneVariableNameAndType("amount", 0)
        ' Format code 3 with width 10 and 2 decimals. The display format does not change the
        ' stored value, which reads back as the plain number 1234.5.
        w.SetVariableFormat("amount", 3, 10, 2)
        w.CommitDictionary()
        w.Close()
        Dim a As DataCursorAppend = Processor.GetAppendCursorInstance()
        a.SetValueNumeric("amount", 1234.5)
        a.CommitCase()
        a.EndChanges()
        a.Close()
        Assert.Equal(New Object() {1234.5}, Processor.GetReadCursorInstance().GetRow())
    End Sub

    <Fact>
    Public Sub RefusesASecondCursorAndBadIndexSets()
        MakeCases()
        Dim cursor As DataCursor = Processor.GetReadCursorInstance()
        ' An append cursor is refused with level 1025 while the read cursor is still open.
        Assert.Throws(Of FensaraException)(Function() Processor.GetAppendCursorInstance())
        Assert.Equal(1025, Processor.GetLastErrorLevel())
        cursor.Close()
        ' After the close, a string in the index set gives level 1002. Index 2, beyond the two
        ' variables, gives level 1028. A closed cursor's GetRow gives level 1033.
        Assert.Throws(Of FensaraException)(Function() Processor.GetReadCursorInstance(New Object() {0, "1"}))
        Assert.Equal(1002, Processor.GetLastErrorLevel())
        Assert.Throws(Of FensaraException)(Function() Processor.GetReadCursorInstance(New Integer() {2}))
        Assert.Equal(1028, Processor.GetLastErrorLevel())
        Assert.Throws(Of FensaraException)(Function() cursor.GetRow())
        Assert.Equal(1033, Processor.GetLastErrorLevel())
        ' The refused calls left no cursor open, so a procedure can still start and end.
        Processor.StartProcedure("P")
        Processor.EndProcedure()
    End Sub

End Class
