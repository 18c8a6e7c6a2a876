Imports FENSARA.BackendAPI.Controller.ErrorCode

''' <summary>
''' Each test drives the shared Processor, then checks the result both through its members and
''' through direct DotNetInvokeFensara calls and the text returned by Output.
''' </summary>
Public Class ProcessorTests
    Inherits BackendTest

    <Fact>
    Public Sub StartsAndStopsTheBackend()
        ' The backend is expected to be ready when a test begins, so a second StartFENSARA is
        ' expected to give 1010.
        Assert.True(Processor.IsBackendReady())
        Assert.Equal(1010, LevelOf(Sub() Processor.StartFENSARA()))

        ' While a procedure is open, StopFENSARA is expected to give 1012; only after EndProcedure
        ' does the stop succeed and IsBackendReady turn false.
        Processor.StartProcedure("proc")
        Assert.Equal(1012, LevelOf(Sub() Processor.StopFENSARA()))
        Processor.EndProcedure()
        Processor.StopFENSARA()
        Assert.False(Processor.IsBackendReady())

        ' After the shared backend is stopped, a new Processor built on the application base
        ' directory can start it again.
        Dim other As New Processor(AppContext.BaseDirectory)
        other.StartFENSARA()
        Assert.True(other.IsBackendReady())
    End Sub

    <Fact>
    Public Sub SubmitsCommandsAndActsOnThem()
        ' MakeCases supplies the str and num variables that the SPLIT FILE and WEIGHT commands
        ' below name.
        MakeCases()
        ' Submit takes either an array of lines or one string with "\n" breaks; Output is expected
        ' to show each as a single command.
        Processor.Submit(New String() {"SPLIT FILE", "BY str."})
        Processor.Submit("WEIGHT\nBY num.")
        ' The macro values are expected in Output as a define block, with the values joined by a
        ' space.
        Processor.SetMacroValue("!m", New String() {"a", "b"})
        Assert.Equal(New String() {"str"}, Processor.GetSplitVariableNames())
        Assert.Equal("num", Processor.WeightVariable)
        Assert.Contains("SPLIT FILE BY str.", Output())
        Assert.Contains("WEIGHT BY num.", Output())
        Assert.Contains("define !m() a b !enddefine.", Output())

        Processor.Submit("SPLIT FILE OFF.")
        Processor.Submit("WEIGHT OFF.")
        Assert.Empty(Processor.GetSplitVariableNames())
        Assert.Equal("", Processor.WeightVariable)

        ' Submit is still expected to work after StopFENSARA, leaving the backend ready with UTF-8
        ' mode reported as 1.
        Processor.StopFENSARA()
        Processor.Submit("SET UNICODE ON.")
        Assert.True(Processor.IsBackendReady())
        Assert.Equal(1, DotNetInvokeFensara.IsUTF8modeManaged())
    End Sub

    <Fact>
    Public Sub StopClosesTheOpenCursor()
        ' A read cursor left open across StopFENSARA must not leave a procedure behind after the
        ' restart and a start and end pair.
        Processor.GetReadCursorInstance()
        Processor.StopFENSARA()
        Processor.StartFENSARA(OutFile)
        Processor.StartProcedure("P")
        Processor.EndProcedure()
        Assert.False(DotNetInvokeFensara.HasProcedureManaged())
    End Sub

    <Fact>
    Public Sub SubmitsSeveralCommandsInOneCall()
        MakeCases()
        Processor.Submit(New String() {"SPLIT FILE BY str.", "WEIGHT BY num."})
        Assert.Equal(New String() {"str"}, Processor.GetSplitVariableNames())
        Assert.Equal("num", Processor.WeightVariable)

        ' The first command fails with 27, yet the later SPLIT FILE OFF in the same call still
        ' clears the split, and the whole text is echoed.
        Assert.Equal(27, LevelOf(Sub() Processor.Submit("WEIGHT BY nothing.\nSPLIT FILE OFF.")))
        Assert.Empty(Processor.GetSplitVariableNames())
        Assert.Contains("WEIGHT BY nothing." & vbLf & "SPLIT FILE OFF.", Output())
    End Sub

    <Fact>
    Public Sub RefusesBadCommands()
        ' An array element that is not a string gives 1003, and a blank macro value gives 1014.
        Assert.Equal(1003, LevelOf(Sub() Processor.Submit(New Object() {"a.", 1})))
        Assert.Equal(1014, LevelOf(Sub() Processor.SetMacroValue("!m", New String() {" "})))
        Assert.Equal(27, LevelOf(Sub() Processor.Submit("WEIGHT BY nothing.")))
        Processor.StartProcedure("proc")
        Assert.Equal(1032, LevelOf(Sub() Processor.Submit("SPLIT FILE OFF.")))
        Processor.EndProcedure()

        ' An open text block makes EndProcedure give 1038; closing the block is what leaves no
        ' procedure open.
        Dim block As TextBlock = Processor.GetTextBlockInstance("implicit", "line", "")
        Assert.Equal(1038, LevelOf(Sub() Processor.EndProcedure()))
        block.Close()
        Assert.False(DotNetInvokeFensara.HasProcedureManaged())
    End Sub

    <Fact>
    Public Sub ProcedureWritesItsOutputAndSplitChanges()
        MakeCases()
        Processor.StartProcedure("Summary")
        Dim cursor As DataCursor = Processor.GetReadCursorInstance()
        cursor.SplitChange()
        cursor.Close()
        Processor.EndProcedure()
        Assert.Contains("Split group change", Output())
        Assert.Contains("Procedure Summary", Output())
        ' The procedure is already ended, so a further EndProcedureManaged call is expected to
        ' return 13.
        Assert.Equal(13, DotNetInvokeFensara.EndProcedureManaged())
    End Sub

    <Fact>
    Public Sub DirectCallsReachTheBackend()
        MakeCases()
        Assert.Equal(0, DotNetInvokeFensara.PostFensaraOutputManaged("posted text", 11))
        Assert.Contains("posted text", Output())

        ' The cursor calls run in order (make, next case, read, remove), and each is expected to
        ' return 0.
        Assert.Equal(0, DotNetInvokeFensara.MakeCaseCursorManaged())
        Dim has As Integer
        DotNetInvokeFensara.HasCursorManaged(has)
        Assert.Equal(1, has)
        Assert.Equal(0, DotNetInvokeFensara.NextCaseManaged())
        Dim value As Double, missing As Integer
        Assert.Equal(0, DotNetInvokeFensara.GetNumericValueManaged(0, value, missing))
        Assert.Equal(1.0, value)
        Assert.Equal(0, DotNetInvokeFensara.RemoveCaseCursorManaged())

        Dim type, width, dec, err As Integer
        ' Variable 1 is str with width 8, and the data set made by MakeCases has three rows.
        Assert.Equal(0, DotNetInvokeFensara.GetVariableFormatTypeManaged(1, type, width, dec))
        Assert.Equal(8, width)
        Assert.Equal("str", DotNetInvokeFensara.GetVariableNameInProcDSManaged(1, err))
        Assert.Equal(3, DotNetInvokeFensara.GetRowCountInProcDSManaged(err))
        ' For variable 2 the expected code, 10, comes back through the err argument and not
        ' through the return value.
        DotNetInvokeFensara.GetVariableTypeInProcDSManaged(2, err)
        Assert.Equal(10, err)
        Assert.Equal(0, DotNetInvokeFensara.SetXDriveModeManaged(0))
        Assert.False(DotNetInvokeFensara.IsXDrivenManaged())
    End Sub

End Class
