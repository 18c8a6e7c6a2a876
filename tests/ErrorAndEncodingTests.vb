Imports FENSARA.BackendAPI.Controller.ErrorCode

''' <summary>
''' This class does not inherit BackendTest, so no backend is started for these tests.
''' </summary>
Public Class ErrorAndEncodingTests

    <Fact>
    Public Sub StoppedBackendReportsLevel9WithItsMessage()
        Dim p As New Processor()
        Assert.Throws(Of FensaraException)(Function() p.GetVariableName(0))
        Assert.Equal(9, p.GetLastErrorLevel())
        Assert.Equal("The backend is not running.", p.GetLastErrorMessage())
    End Sub

    <Fact>
    Public Sub SetEncodingAcceptsDisplayNamesOnly()
        Dim utf8 As String = "Unicode (UTF-8)"
        ' SetEncoding accepts a display name. The web name "utf-8" returns 1034 and leaves the
        ' encoding unchanged.
        Assert.Equal(0, DotNetInvokeFensara.SetEncoding(utf8))
        Assert.Equal(utf8, DotNetInvokeFensara.GetEncodingName())

        Assert.Equal(1034, DotNetInvokeFensara.SetEncoding("utf-8"))
        Assert.Equal(utf8, DotNetInvokeFensara.GetEncodingName())

        Dim p As New Processor()
        ' Through Processor an unknown name throws instead of returning 1034. UTF-8 stays set,
        ' with code page 65001.
        Assert.Throws(Of FensaraException)(Sub() p.SetEncoding("no such encoding"))
        Assert.Equal(1034, p.GetLastErrorLevel())
        Assert.Equal(utf8, p.GetEncodingName())
        Assert.Equal(65001, p.GetEncoding().CodePage)
    End Sub

End Class
