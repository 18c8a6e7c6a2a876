Imports System.IO
Imports FENSARA.BackendAPI.Controller.AssistType

''' <summary>
''' Each test builds datasets inside a data step. People starts the step, and Dispose stops the
''' backend afterwards.
''' </summary>
Public Class DatastepTests
    Inherits BackendTest

    ''' <summary>
    ''' Starts a data step and makes the new dataset people: age (numeric) and name (string of
    ''' width 8), with the cases (30, "Ann") and (system-missing, "Bob").
    ''' </summary>
    Private Function People() As DsDataset
        ' The data step is started before any DsDataset is made. A later GetDatastepInstance call
        ' returns a step without error while this one is active.
        Processor.GetDatastepInstance()
        ' True makes a new dataset. A clone reports IsNew as False.
        Dim ds As New DsDataset("people", True)
        ds.VarList.Add("age", 0)
        ds.VarList.Add("name", 8)
        ds.Cases.Add(New Object() {30, "Ann"})
        ' Nothing gives a system-missing age. The Integer 30 reads back as 30.0.
        ds.Cases.Add(New Object() {Nothing, "Bob"})
        Return ds
    End Function

    Private Shared Sub Open(ByVal name As String, Optional ByVal isNew As Boolean = False)
        ' Only the constructor's checks matter here. The object is dropped, so LevelOf can read
        ' the error level a bad name or flag leaves.
        Dim ds As New DsDataset(name, isNew)
    End Sub

    <Fact>
    Public Sub OpensClonesAndClosesDatasets()
        Dim ds As DsDataset = People()
        Dim stepIn As Datastep = Processor.GetDatastepInstance()
        Assert.True(ds.IsNew)
        ' A new dataset is not active until SetActive. ActiveDataset is Shared and reports that
        ' dataset's name.
        Assert.False(stepIn.IsActive(ds))
        stepIn.SetActive(ds)
        Assert.True(stepIn.IsActive(ds))
        Assert.Equal("people", Datastep.ActiveDataset())

        ' Clone copies the cases into a new dataset named copy, so two dataset objects now exist.
        Dim copy As DsDataset = ds.Clone("copy")
        Assert.False(copy.IsNew)
        Assert.Equal(2, copy.Cases.Count)
        Assert.Equal(2, Datastep.GetDatasetObjects().Length)

        ' Close drops only the wrapper; CloseDeep closes the dataset in the backend too.
        ds.Close()
        ' The closed wrapper refuses further edits with level 1061.
        Assert.Equal(1061, LevelOf(Sub() ds.Cases.Add()))
        ' "*" opens the active dataset. This is still people, because Close left it open in the
        ' backend.
        Dim again As New DsDataset("*")
        Assert.Equal("people", again.Name)
        copy.CloseDeep()
        ' After CloseDeep, opening copy fails with 99, the same level as an unknown name.
        Assert.Equal(99, LevelOf(Sub() Open("copy")))

        stepIn.Close()
        ' Closing the data step also closes wrappers that are still open.
        Assert.True(again.IsClosed)
    End Sub

    <Fact>
    Public Sub EditsVariables()
        Dim vars As DsVariableCollection = People().VarList
        ' Inserting id at position 0 moves age to index 1. After id is removed, age's Index is 0
        ' again.
        vars.Insert("id", 0, 0)
        Dim age As DsVariable = vars("age")
        Assert.Equal(1, vars.IndexOf(age))
        ' Renaming changes the lookup key, so vars("years") returns this same object.
        age.Name = "years"
        age.Label = "Age"
        age.SetValueLabel(99, "unknown")
        age.MissingValues = New NMissingValues(MissingFormat.RANGE_TYPE, 90, 99, 0)
        age.SetAttribute("source", New String() {"survey", "2024"})
        ' Set in lower case, the level reads back here as "ORDINAL", in upper case.
        age.MeasurementLevel = "ordinal"
        age.Alignment = 2
        age.ColumnWidth = 5
        age.SetFormat(5, 3, 0)
        vars.Remove("id")

        Assert.Equal(New String() {"years", "name"}, vars.Cast(Of DsVariable).Select(Function(v) v.Name))
        Assert.Same(age, vars("years"))
        Assert.Equal(0, age.Index)
        Assert.Equal("Age", age.Label)
        Assert.Equal("unknown", age.ValueLabels(0).Label)
        ' A numeric value label's value is stored as the Double 99.0.
        Assert.Equal(CObj(99.0), age.ValueLabels(0).Value)
        Dim nmv As NMissingValues = CType(age.MissingValues, NMissingValues)
        Assert.Equal(MissingFormat.RANGE_TYPE, nmv.MissingFormat)
        Assert.Equal(New Double() {90, 99, 0}, nmv.MissingValues)
        Assert.Equal(New String() {"survey", "2024"}, age.Attributes("source"))
        Assert.Equal("ORDINAL", age.MeasurementLevel)
        Assert.Equal(2, age.Alignment)
        Assert.Equal(5, age.ColumnWidth)
        Assert.Equal("F3.0", age.Format)
        age.RemoveAttribute("source")
        Assert.Empty(age.Attributes)

        Dim name As DsVariable = vars(1)
        name.SetValueLabel("A", "Ann")
        name.SetValueLabel("B", "Bob")
        name.RemoveValueLabel("A")
        Assert.Equal(CObj("B"), name.ValueLabels.Single().Value)
        ' String missing values are cut to name's width of 8: "none-given" becomes "none-giv".
        ' Nothing reads back as "".
        name.MissingValues = New CMissingValues("NA", "none-given", Nothing)
        Assert.Equal(New String() {"NA", "none-giv", ""}, CType(name.MissingValues, CMissingValues).MissingValues)
        ' "interval" is refused with level 34.
        Assert.Equal(34, LevelOf(Sub() age.MeasurementLevel = "interval"))
    End Sub

    <Fact>
    Public Sub EditsCases()
        Dim cases As DsCases = People().Cases
        ' Cy's insert at row 0 shifts Ann to row 1, where age becomes 31. SetColumn fills name for
        ' all three rows in order and cuts "Annabelle" to width 8. Removing row 0 leaves Ann and
        ' Bob.
        cases.Insert(0, New Object() {20, "Cy"})
        cases.SetCell(1, "age", 31)
        cases.SetColumn(1, New Object() {"C", "Annabelle", "B"})
        cases.Remove(0)

        Assert.Equal(2, cases.Count)
        Assert.Equal(New Object() {31.0, "Annabell"}, CType(cases.GetRow(0), Object()))
        Assert.Equal(New Object() {31.0, Nothing}, CType(cases.GetColumn(0), Object()))
        Assert.Equal(CObj("B"), cases.GetCell(1, "name"))
        ' Enumerating the cases yields each row as an Object array.
        Assert.Equal(2, cases.Cast(Of Object()).Count())
    End Sub

    <Fact>
    Public Sub TypeChangesConvertTheValues()
        Dim ds As DsDataset = People()
        ' Width 2 cuts "Ann" to "An". Turning the numeric age into a string gives "" and the
        ' format A4.
        ds.VarList("name").Type = 2
        ds.VarList("age").Type = 4
        Assert.Equal(New Object() {"", "An"}, CType(ds.Cases.GetRow(0), Object()))
        Assert.Equal("A4", ds.VarList("age").Format)
        ' Back to numeric, "Bo" becomes system-missing (Nothing). Bob's missing age, converted to
        ' a string earlier, stays "".
        ds.VarList("name").Type = 0
        Assert.Equal(New Object() {"", Nothing}, CType(ds.Cases.GetRow(1), Object()))
    End Sub

    <Fact>
    Public Sub KeepsAttributesAndMultipleResponseSets()
        Dim ds As DsDataset = People()
        ds.VarList.Add("q1", 0)
        ds.VarList.Add("q2", 0)
        ' Data file attributes map a name to an array of strings. Removing note leaves only
        ' origin.
        ds.SetDataFileAttribute("origin", New String() {"survey", "2024"})
        ds.SetDataFileAttribute("note", New String() {"x"})
        ds.RemoveDataFileAttribute("note")
        Assert.Equal(New String() {"origin"}, ds.DataFileAttributes.Keys)
        Assert.Equal(New String() {"survey", "2024"}, ds.DataFileAttributes("origin"))

        ds.MultiResponseSets = {New VariableSetInfo("$q", "Questions", 2, "1", 0, New String() {"q1", "q2"})}
        Dim sets As VariableSetInfo() = ds.MultiResponseSets
        Assert.Equal("$q", sets.Single().Name)
        Assert.Equal("Questions", sets(0).Label)
        Assert.Equal(2, sets(0).Code)
        Assert.Equal("1", sets(0).CountedValue)
        Assert.Equal(New String() {"q1", "q2"}, sets(0).VarNames)

        ' One variable is too few, a string among numbers is a mix, and q9 is unknown; each
        ' leaves the sets as they were.
        Dim setTo = Function(vars As String()) LevelOf(Sub() ds.SetMultiResponseSet(New VariableSetInfo("$r", "", 1, Nothing, 0, vars)))
        Assert.Equal(1063, setTo({"q1"}))
        Assert.Equal(1063, setTo({"q1", "name"}))
        Assert.Equal(27, setTo({"q1", "q9"}))
        Assert.Equal("$q", ds.MultiResponseSets.Single().Name)
    End Sub

    <Fact>
    Public Sub ActiveDatasetIsReadThroughProcessor()
        Dim ds As DsDataset = People()
        ds.VarList.Add("q1", 0)
        ' age and q1 are both numeric, so this set is accepted, unlike the mixes tested below.
        ds.MultiResponseSets = {New VariableSetInfo("$s", "", 1, Nothing, 0, New String() {"age", "q1"})}
        ds.SetDataFileAttribute("origin", New String() {"survey"})
        Dim stepIn As Datastep = Processor.GetDatastepInstance()
        ' After SetActive and Close, Processor reads the dataset's three variables, its set, its
        ' attributes and its cases.
        stepIn.SetActive(ds)
        stepIn.Close()

        Assert.Equal(3UI, Processor.GetVariableCount())
        Assert.Equal("name", Processor.GetVariableName(1))
        Assert.Equal(New String() {"$s"}, Processor.GetMultiResponseSetNames())
        Assert.Equal(New String() {"age", "q1"}, Processor.GetMultiResponseSet("$s").VarNames)
        Assert.Equal(New String() {"origin"}, Processor.GetDataFileAttributeNames())
        Assert.Equal(New String() {"survey"}, Processor.GetDataFileAttributes("origin"))
        Dim cursor As DataCursor = Processor.GetReadCursorInstance()
        Dim rows As Array = cursor.GetAllRows()
        cursor.Close()
        Assert.Equal(CObj(30.0), rows.GetValue(0, 0))
        ' Read through a cursor, name comes back padded to width 8.
        Assert.Equal(CObj("Bob     "), rows.GetValue(1, 1))
    End Sub

    <Fact>
    Public Sub DirectCallsRenameListAndSave()
        People()
        Dim fresh As String = Nothing
        ' The call returns 0 on success and fills fresh ByRef with an unused dataset name.
        Assert.Equal(0, DotNetInvokeFensara.GetNewDatasetNameManaged(fresh))
        ' people is renamed, so the data step now lists only the new name.
        Assert.Equal(0, DotNetInvokeFensara.SetDatasetNameManaged("people", fresh))
        Dim names As String() = Nothing
        Assert.Equal(0, DotNetInvokeFensara.GetDatastepDatasetsManaged(names))
        Assert.Equal(New String() {fresh}, names)

        Dim saved As String = Path.GetTempFileName()
        Assert.Equal(0, DotNetInvokeFensara.SaveFileInDSManaged(fresh, saved, False))
        ' The saved file is tab-separated, with a header line. 30 is written as "30.00" and
        ' system-missing as ".".
        Assert.Equal("age" & vbTab & "name" & vbLf & "30.00" & vbTab & "Ann" & vbLf & "." & vbTab & "Bob" & vbLf,
                     File.ReadAllText(saved))
        File.Delete(saved)
        ' A missing directory gives 1065. The old name people no longer exists, which gives 99.
        Assert.Equal(1065, DotNetInvokeFensara.SaveFileInDSManaged(fresh, "/no/such/dir/x", False))
        Assert.Equal(99, DotNetInvokeFensara.SaveFileInDSManaged("people", saved, False))
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim ds As DsDataset = People()
        ' A blank name gives level 87, an unknown one 99, and reopening people while its wrapper
        ' is open 91.
        Assert.Equal(87, LevelOf(Sub() Open("  ", True)))
        Assert.Equal(99, LevelOf(Sub() Open("nosuch")))
        Assert.Equal(91, LevelOf(Sub() Open("people")))
        ' Cloning onto an existing name gives level 16. Removing index 2, with only two variables,
        ' gives level 10.
        Assert.Equal(16, LevelOf(Sub() ds.Clone("people")))
        Assert.Equal(10, LevelOf(Sub() ds.VarList.Remove(2)))
        Processor.GetDatastepInstance().Close()
        ' After the data step is closed, the direct call reports 15 as a return value instead of
        ' throwing.
        Assert.Equal(15, DotNetInvokeFensara.InsertCaseManaged("people", 0))
    End Sub

End Class
