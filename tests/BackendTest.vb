Imports System.IO
Imports FENSARA.BackendAPI.Controller.ErrorCode

' Processor and the backend keep process-wide state, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the backend stand-in with an output file before a test and stops it afterwards.
''' </summary>
Public MustInherit Class BackendTest
    Implements IDisposable

    Protected ReadOnly Processor As New Processor()
    Protected ReadOnly OutFile As String = Path.GetTempFileName()

    Protected Sub New()
        Processor.StartFENSARA(OutFile)
    End Sub

    ''' <summary>
    ''' The output written so far.
    ''' </summary>
    Protected Function Output() As String
        Return File.ReadAllText(OutFile)
    End Function

    ''' <summary>
    ''' The error level of the FensaraException that action throws.
    ''' </summary>
    Protected Function LevelOf(ByVal action As Action) As Integer
        Assert.Throws(Of FensaraException)(action)
        Return Processor.GetLastErrorLevel()
    End Function

    ''' <summary>
    ''' Defines a numeric variable num and a string variable str of width 8 with a write cursor, and
    ''' appends the cases (1, "a"), (2, "b") and (3, "b") with an append cursor.
    ''' </summary>
    Protected Sub MakeCases()
        Dim w As DataCursorWrite = Processor.GetWriteCursorInstance()
        w.SetVariableNameAndType(New String() {"num", "str"}, New Integer() {0, 8})
        w.CommitDictionary()
        w.Close()
        Dim a As DataCursorAppend = Processor.GetAppendCursorInstance()
        For Each c As Object() In {New Object() {1, "a"}, New Object() {2, "b"}, New Object() {3, "b"}}
            a.SetValueNumeric("num", c(0))
            a.SetValueChar("str", CStr(c(1)))
            a.CommitCase()
        Next
        a.EndChanges()
        a.Close()
    End Sub

    ''' <summary>
    ''' Ends what a failed test left open, so that the next test starts clean.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        While DotNetInvokeFensara.HasProcedureManaged()
            DotNetInvokeFensara.EndProcedureManaged()
        End While
        Processor.StopFENSARA()
        File.Delete(OutFile)
    End Sub

End Class
