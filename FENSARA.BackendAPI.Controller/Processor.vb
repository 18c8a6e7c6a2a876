Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Imports System.Xml
Imports System.Data
Imports System.IO
Imports System.Text
Imports [FENSARA].BackendAPI.Controller.ErrorCode
Imports [FENSARA].BackendAPI.Controller.Internal
Imports [FENSARA].BackendAPI.Controller.AssistType
Imports System.Collections.Generic

''' <summary>
''' To receive Dataset and Statblock.
''' </summary>
Public Class Processor


    ''' <summary>
    ''' Each constructor replaces the shared error code and procedure-instance collection.
    ''' Constructing a second Processor drops the pivot tables and text blocks tracked so far and
    ''' clears the cursor reference.
    ''' </summary>
    Public Sub New(ByVal FensaraXdPath As String)
        ' The object is not kept. It is built only for what its constructor does with the given
        ' path.
        Dim dummy As DotNetInvokeFensara = New DotNetInvokeFensara(FensaraXdPath)
        fErrCode = New ErrorCode.FensaraErrorCode()
        fCur = Nothing
        fPTC = New ProcedureInstanceCollection()
    End Sub

    Public Sub New()
        fErrCode = New ErrorCode.FensaraErrorCode()
        fCur = Nothing
        fPTC = New ProcedureInstanceCollection()
    End Sub


    ''' <summary>
    ''' Returns a DataCursor Object, with both input and output access type and the full set of variables.
    ''' </summary>
    ''' <returns>DataCursor Object</returns>
    ''' <remarks></remarks>
    Public Function GetDataCursorInstance() As Object
        ' Same as GetReadCursorInstance, but typed as Object.
        Return GetDataCursorInstance(CursorAccess.Read, Nothing)
    End Function

    ''' <summary>
    ''' Returns a DataCursor Object, with both input and output access type and the values of specified variable will be obtained.
    ''' </summary>
    ''' <param name="indexSet">The variable list, (Array of Integer).</param>
    ''' <returns>Reference to the returned Object.</returns>
    ''' <remarks></remarks>
    Public Function GetDataCursorInstance(ByVal indexSet As Array) As Object
        Return GetDataCursorInstance(CursorAccess.Read, indexSet)
    End Function

    ''' <summary>
    ''' Gets the last occured error level
    ''' </summary>
    ''' <returns>error level value</returns>
    ''' <remarks></remarks>
    Public Function GetLastErrorLevel() As Integer
        Return Processor.fErrCode.errLevel
    End Function

    ''' <summary>
    '''Gets the last occured error message. 
    ''' </summary>
    ''' <returns>error message string</returns>
    ''' <remarks></remarks>
    Public Function GetLastErrorMessage() As String
        Return Processor.fErrCode.errMessage
    End Function

    ''' <summary>
    ''' Checks whether the backend is ready
    ''' </summary>
    ''' <returns> Return True if the server is ready, and return False if the server is not ready.</returns>
    ''' <remarks></remarks>
    Public Function IsBackendReady() As Boolean
        ' Any error level set before this call is lost. Callers set errLevel only after
        ' IsBackendReady returns.
        Processor.fErrCode.Reset()
        Return DotNetInvokeFensara.IsBackendReadyManaged()
    End Function

    ''' <summary>
    ''' Starts IBM FENSARA Statistics and opens the given FENSARA Statistics output with highest version.
    ''' An exception will be thrown if the backend cannot be connected.
    ''' </summary>
    ''' <param name="filename">(System.String)The name of the output file. 
    ''' The existing file will be overwritten if any.</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub StartFENSARA(ByVal filename As String)
        fErrCode.Reset()
        Dim commandLine As String
        Dim f As IO.FileStream

        If (filename Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If

        'Verify the procedures by trying to open the procedure output file.
        f = File.Open(filename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        f.Close()

        ' Example: a filename of "out.spv" gives the command line "-out out.spv". The name is
        ' passed without quotes.
        commandLine = "-out " & filename
        StartFensaraProcessor(commandLine)
    End Sub


    ''' <summary>
    ''' Note:this method is available for FENSARA Statistics version 16.0 and later.
    ''' Starts FENSARA Statistics only. An exception will be thrown if the FENSARA Statistics cannot be connected.
    ''' </summary>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub StartFENSARA()
        fErrCode.Reset()
        StartFensaraProcessor(Nothing)
    End Sub


    ''' <summary>
    ''' Stops IBM FENSARA Statistics. Any active cursor will be closed as well.
    ''' An exception will be thrown if a procedure is active.
    ''' </summary>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub StopFENSARA()
        fErrCode.Reset()
        ' Stopping an engine that is not running does nothing and raises no error.
        If (IsBackendReady()) Then
            If (DotNetInvokeFensara.HasProcedureManaged()) Then
                'A procedure is active.
                fErrCode.errLevel = 1012
                Throw (New ErrorCode.FensaraException(fErrCode))
            End If
            ' The tracked cursor and Datastep input are closed before the engine stops.
            If (fCur IsNot Nothing) Then
                fCur.Close()
            End If
            Datastep.CloseIn()
            DotNetInvokeFensara.StopFensaraManaged()
        End If
    End Sub


    ''' <summary>
    ''' Submits a command line.
    ''' If IsBackendReady  returns True, this method can execute only within an active procedure; otherwise, it will execute both inside a procedure and outside of a procedure.
    ''' </summary>
    ''' <param name="cmd">(System.String)The command line</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub Submit(ByVal cmd As String)
        Dim array(0) As String
        array(0) = cmd
        Me.Submit(array)
    End Sub

    ''' <summary>
    ''' Submits an Array of command lines.
    ''' If IsBackendReady returns True, this method can execute only within an active procedure; otherwise, it will execute both inside a procedure and outside of a procedure.
    ''' </summary>
    ''' <param name="cmdLines">(System.Array)The command lines</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub Submit(ByVal cmdLines As Array)
        fErrCode.Reset()

        ' Submitting is refused while a procedure is active. This check runs before the engine is
        ' started.
        If (DotNetInvokeFensara.HasProcedureManaged()) Then
            'procedure active
            fErrCode.errLevel = 1032
            If fErrCode.IsError() Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        'start iBM FENSARA Statistics if this did not happen yet.
        If (Not Me.IsBackendReady()) Then
            StartFENSARA()
        End If

        If (cmdLines Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If

        ' Only one-dimensional arrays that hold a command are accepted; an empty array or any
        ' higher rank is reported as 1003.
        If (cmdLines.Rank > 1 OrElse cmdLines.Length = 0) Then
            'bad argument: Wrong Array dimension
            fErrCode.errLevel = 1003
            If fErrCode.IsError() Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        ' Every element is checked before anything is queued. A null or non-String element rejects
        ' the whole batch without sending any part of it.
        Dim sCmd As Object
        For Each sCmd In cmdLines
            If (sCmd Is Nothing) Then
                fErrCode.errLevel = 1004
                Throw New ArgumentNullException()
            End If
            If Not (sCmd.GetType().Equals(GetType(String))) Then
                fErrCode.errLevel = 1003
                'bad argument: Wrong Array type
                If fErrCode.IsError() Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            End If
        Next

        ' Every element but the last is queued, and the last is then passed to SubmitCmd. With
        ' three lines, elements 0 and 1 are queued and element 2 is submitted.
        For idx As Integer = 0 To cmdLines.GetUpperBound(0) - 1
            Dim cmdToSubmit As Object
            cmdToSubmit = cmdLines.GetValue(idx)
            QueueCmd(CType(cmdToSubmit, String))
        Next

        Dim lastcmd As Object
        lastcmd = cmdLines.GetValue(cmdLines.GetUpperBound(0))
        SubmitCmd(lastcmd)

    End Sub


    ''' <summary>
    ''' Gets the number of observations in the active dataset
    ''' </summary>
    ''' <returns>The number of observations</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetCaseCount() As Integer
        fErrCode.Reset()
        Dim nCount As Integer
        Dim nErr As Integer = 0
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' nErr receives the engine status. The status is stored before being tested, so
        ' GetLastErrorLevel still shows it after the exception.
        nCount = DotNetInvokeFensara.GetRowCountManaged(nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return nCount
    End Function

    ''' <summary>
    ''' Gets the number of variables in the active dataset.
    ''' </summary>
    ''' <returns>The number of variables, Unsigned Integer.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableCount() As UInteger
        ' count is unsigned to match the return type.
        Dim count As UInt32
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        count = DotNetInvokeFensara.GetVariableCountManaged(nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return count
    End Function

    ''' <summary>
    ''' Gets the short variable name.
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>The variable name.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableName(ByVal index As Integer) As String
        Dim name As String
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        name = DotNetInvokeFensara.GetVariableNameManaged(index, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Gets the variable label.
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>The variable label.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableLabel(ByVal index As Integer) As String
        Dim name As String
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        name = DotNetInvokeFensara.GetVariableLabelManaged(index, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return name
    End Function

    ''' <summary>
    ''' Gets the variable type 
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>0 for numerical, n>0 for string type, where n is the length.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableType(ByVal index As Integer) As Integer
        Dim nRtnType As Integer
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        nRtnType = DotNetInvokeFensara.GetVariableTypeManaged(index, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return nRtnType
    End Function

    ''' <summary>
    ''' Gets the variable format.
    ''' </summary>
    ''' <param name="index">The variable index.One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>The variable format specification.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableFormat(ByVal index As Integer) As String
        Dim stValFmt As String
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        stValFmt = DotNetInvokeFensara.GetVariableFormatManaged(index, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return stValFmt
    End Function


    ''' <summary>
    ''' Gets the measurement level of the specified variable.
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>"Error"|"Unknown"|"Nominal"|"Ordinal"|"Scale"</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetVariableMeasurementLevel(ByVal index As Integer) As String
        Dim retLevel As Integer
        Dim nErr As Integer = 0
        Dim dictLevel As Dictionary(Of Integer, String)

        fErrCode.Reset()
        If Not (IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        retLevel = DotNetInvokeFensara.GetVariableMeasurementLevelManaged(index, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

        dictLevel = New Dictionary(Of Integer, String)
        dictLevel.Add(0, "Error")
        dictLevel.Add(1, "Unknown")
        dictLevel.Add(2, "Nominal")
        dictLevel.Add(3, "Ordinal")
        dictLevel.Add(4, "Scale")

        ' Levels outside 0 to 4 are not in the table, so the lookup throws KeyNotFoundException.
        Return dictLevel(retLevel)

    End Function

    ''' <summary>
    ''' Creates an XPath Dictionary that maps a given name to an XPath.
    ''' </summary>
    ''' <param name="handle">The name you want.</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub CreateXPathDictionary(ByVal handle As String)
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' A null handle is treated as empty and, like a blank one, rejected with 1013.
        If handle Is Nothing Then
            handle = ""
        End If
        If (handle.Trim().Length = 0) Then
            fErrCode.errLevel = 1013
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If
        fErrCode.errLevel = DotNetInvokeFensara.CreateXPathDictionaryManaged(handle)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
    End Sub


    ''' <summary>
    ''' Deletes the XPath handle.
    ''' </summary>
    ''' <param name="handle">The name of the XPath handle. </param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub DeleteXPathHandle(ByVal handle As String)
        fErrCode.Reset()
        ' Unlike most methods here, a stopped engine is not an error for this method.
        If Not (Me.IsBackendReady()) Then
            'backend is already closed
            Return
        End If
        If handle Is Nothing Then
            handle = ""
        End If
        If (handle.Trim().Length = 0) Then
            fErrCode.errLevel = 1013
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If
        fErrCode.errLevel = DotNetInvokeFensara.RemoveXPathHandleManaged(handle)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
    End Sub


    ''' <summary>
    ''' When an application wants to find out the list of available handles.
    ''' </summary>
    ''' <returns>The name of all available handles.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetHandleList() As Array
        Dim aOutput As Array
        Dim nErr As Integer = 0

        ' There is no readiness check here; any failure comes back through the engine's status
        ' value.
        fErrCode.Reset()
        aOutput = DotNetInvokeFensara.GetHandleListManaged(nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return aOutput
    End Function


    ''' <summary>
    ''' It is used to evaluate the given Xpath expression and add the evaluated node(or nodes) to XPath Dictionary.
    ''' </summary>
    ''' <param name="handle">The handle associated with the results of the Xpath evaluation.</param>
    ''' <param name="context">Context location to evaluate from.</param>
    ''' <param name="expression">Xpath expression to be evaluated.</param>
    ''' <returns>An array of strings, which contains the node indexes. The indexes are counted from 1.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function EvaluateXPath(ByVal handle As String, ByVal context As String, ByVal expression As String) As Array
        Dim aOutput As Array
        Dim nErr As Integer = 0

        fErrCode.Reset()
        ' This method and GetXmlUtf16 report a stopped engine as 17, not the 9 used by the
        ' metadata methods.
        If Not (Me.IsBackendReady()) Then
            'backend is not running
            fErrCode.errLevel = 17
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        If handle Is Nothing Then
            handle = ""
        End If
        ' Only the handle is validated. A null context or expression is passed on as an empty
        ' string.
        If context Is Nothing Then
            context = ""
        End If
        If expression Is Nothing Then
            expression = ""
        End If

        If (handle.Trim().Length = 0) Then
            fErrCode.errLevel = 1013
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        aOutput = DotNetInvokeFensara.EvaluateXPathManaged(handle, context, expression, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return aOutput

    End Function

    ''' <summary>
    ''' Get the xml information.
    ''' </summary>
    ''' <param name="handle">The handle value that represents the Xml content ,which will be obtained. Default is the one that represents the entire Xml content.</param>
    ''' <returns>The Xml Unicode string. The string will be returned.</returns>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Function GetXmlUtf16(ByVal handle As String) As String
        Dim bstrXml As String
        Dim nErr As Integer = 0

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend is not running
            fErrCode.errLevel = 17
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        If handle Is Nothing Then
            handle = ""
        End If
        If (handle.Trim().Length = 0) Then
            fErrCode.errLevel = 1013
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        bstrXml = DotNetInvokeFensara.GetXmlUtf16Managed(handle, nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return bstrXml
    End Function

    ''' <summary>
    ''' Get the xml information.
    ''' </summary>
    ''' <param name="handle">The handle value that represents the Xml content ,which will be obtained. Default is the one that represents the entire Xml content.</param>
    ''' <param name="fileName">The file name in which the Xml content will be  saved.  The file will be overwritten if any. </param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub GetXmlUtf16(ByVal handle As String, ByVal fileName As String)
        Dim xmlContent As String
        fErrCode.Reset()
        If (fileName Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If

        xmlContent = Me.GetXmlUtf16(handle)

        Dim writer As StreamWriter
        ' Overwrites the file, since append is False, and writes UTF-16 with a byte-order mark.
        ' WriteLine adds a line break after the XML.
        writer = New StreamWriter(fileName, False, Encoding.Unicode)
        writer.WriteLine(xmlContent)
        writer.Close()
    End Sub

    ''' <summary>
    ''' Sets the global macro.
    ''' </summary>
    ''' <param name="mName">The macro name. If the macro name, not including the ampersand, is longer than 15 bytes in the server's 
    ''' current code page, an error is returned.</param>
    ''' <param name="mValue">(Array of String) the macro definition strings.</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub SetMacroValue(ByVal mName As String, ByVal mValue As Array)
        Dim arrCmd As Array
        Dim fullCmd As String = ""
        fErrCode.Reset()
        If (mName Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If
        If (mValue Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If

        If (mValue.Rank > 1) Then
            fErrCode.errLevel = 1003
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        Dim sCmd As Object
        For Each sCmd In mValue
            If (sCmd Is Nothing) Then
                fErrCode.errLevel = 1004
                Throw New ArgumentNullException()
            End If
            If Not (sCmd.GetType().Equals(GetType(String))) Then
                fErrCode.errLevel = 1003
                'bad argument: Wrong Array type
                If (fErrCode.IsError()) Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            End If
            fullCmd += sCmd
            fullCmd = fullCmd + " "
        Next
        ' Values that are all blank would leave nothing between the brackets and the terminator,
        ' so they are rejected with 1014.
        If (fullCmd.Trim.Equals(String.Empty)) Then
            fErrCode.errLevel = 1014
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' Example: mName "!m" with mValue {"a", "b"} gives the single command "define !m() a b
        ' !enddefine.". Each part is followed by one space.
        arrCmd = New String(0) {String.Concat("define ", mName, "() ", fullCmd, "!enddefine.")}
        ' Goes through Submit, so defining a macro is refused while a procedure is active, and the
        ' engine is started if needed.
        Me.Submit(arrCmd)
    End Sub

    ''' <summary>
    ''' Sets an encoding name of the data file that will be read by FENSARA Statistics. FENSARA Statistics autodetects the encoding of the data file, 
    ''' and the default encoding that is used by the FENSARA Statistics is same as that used by the operating system. 
    ''' If the data file read by FENSARA Statistics is encoded with different encoding names, you can use this API.
    ''' </summary>
    ''' <param name="encodingName">(String)The encoding name supported in .Net framework.</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub SetEncoding(ByVal encodingName As String)
        Dim ret As Integer
        fErrCode.Reset()

        If (encodingName Is Nothing) Then
            fErrCode.errLevel = 1004
            Throw New ArgumentNullException()
        End If
        ' The engine's result for the name is stored as the error level and thrown if it counts as
        ' an error.
        ret = DotNetInvokeFensara.SetEncoding(encodingName)
        fErrCode.errLevel = ret
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
    End Sub

    ''' <summary>
    ''' Gets an encoding that is set when user uses the SetEncoding.
    ''' </summary>
    ''' <returns>The Encoding instance.</returns>
    ''' <remarks>If the SetEncoding does not succeed, SystemDefault encoding is returned.</remarks>
    Public Function GetEncoding() As Encoding
        fErrCode.Reset()
        Return DotNetInvokeFensara.GetEncoding()
    End Function

    ''' <summary>
    ''' Gets an encoding name that is set when user uses the SetEncoding.
    ''' </summary>
    ''' <returns>The encoding name.</returns>
    ''' <remarks>If the SetEncoding does not succeed, the name of System Default encoding is returned.</remarks>
    Public Function GetEncodingName() As String
        fErrCode.Reset()
        Return DotNetInvokeFensara.GetEncodingName()
    End Function


    ''' <summary>
    ''' Reads data with cursor starting.
    ''' </summary>
    ''' <returns>Cursor instance.</returns>
    ''' <remarks></remarks>
    Public Function GetReadCursorInstance() As DataCursor
        Return CType(GetDataCursorInstance(CursorAccess.Read, Nothing), DataCursor)
    End Function

    ''' <summary>
    ''' Reads data with a read cursor (DataCursor), which retrieves a set of variables.
    ''' </summary>
    ''' <param name="indexSet">The variables list to be read.</param>
    ''' <returns>Cursor instance.</returns>
    ''' <remarks></remarks>
    Public Function GetReadCursorInstance(ByVal indexSet As Array) As DataCursor
        Return CType(GetDataCursorInstance(CursorAccess.Read, indexSet), DataCursor)
    End Function


    ''' <summary>
    ''' Writes a data with a write cursor (DataCursorWrite), which updates all variables.
    ''' </summary>
    ''' <returns>DataCursorWrite instance</returns>
    ''' <remarks></remarks>
    Public Function GetWriteCursorInstance() As DataCursorWrite
        Return CType(GetDataCursorInstance(CursorAccess.Write, Nothing), DataCursorWrite)
    End Function

    ''' <summary>
    ''' Writes a data with a write cursor (DataCursorWrite), which updates a set of variables.
    ''' </summary>
    ''' <param name="indexSet">The variables list to be written.</param>
    ''' <returns>DataCursorWrite instance</returns>
    ''' <remarks></remarks>
    Public Function GetWriteCursorInstance(ByVal indexSet As System.Array) As DataCursorWrite
        Return CType(GetDataCursorInstance(CursorAccess.Write, indexSet), DataCursorWrite)
    End Function


    ''' <summary>
    ''' Appends cases to the Active dataset. The Append Cursor can only be created when there is no other cursors existed.
    ''' </summary>
    ''' <returns>DataCursorAppend instance</returns>
    ''' <remarks></remarks>
    Public Function GetAppendCursorInstance() As DataCursorAppend
        Return CType(GetDataCursorInstance(CursorAccess.Append, Nothing), DataCursorAppend)
    End Function

    ''' <summary>
    ''' Gets a pivot table instance. If the specific table has already created and active ,then the same instance will be returned.
    ''' </summary>
    ''' <param name="title">The pivot table title.</param>
    ''' <param name="templateName">The HTML OMS TemplateName tag for the pivot table.</param>
    ''' <param name="outline">The string presented in the Outline,and it is specified as a "/"-separated string.</param>
    ''' <returns>BasePivotTable instance.</returns>
    ''' <remarks></remarks>
    Public Function GetBasePivotTableInstance(ByVal title As String, ByVal templateName As String, ByVal outline As String) As BasePivotTable
        Return GetBasePivotTableInstance(title, templateName, outline, True)
    End Function

    ''' <summary>
    ''' Get a pivot table instance. If the specific table has already created and active ,then the same instance will be returned.
    ''' </summary>
    ''' <param name="title">The pivot table title.</param>
    ''' <param name="templateName">The HTML OMS TemplateName tag for the pivot table.</param>
    ''' <param name="outline">The string presented in the Outline,and it is specified as a "/"-separated string.</param>
    ''' <param name="isSplit">Decides whether the pivot table will be split into sub-tables by split vars.</param>
    ''' <returns>BasePivotTable instance. If the same table has already created and was active, then the same instance will be returned.</returns>
    ''' <remarks>If outline is an Empty string, then the outline is the same as title.</remarks>
    Public Function GetBasePivotTableInstance(ByVal title As String, ByVal templateName As String, ByVal outline As String, ByVal isSplit As Boolean) As BasePivotTable

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' Null arguments throw ArgumentNullException without setting an error level.
        If (title Is Nothing) Then
            Throw (New ArgumentNullException("title "))
        End If
        If (templateName Is Nothing) Then
            Throw (New ArgumentNullException("templateName"))
        End If
        ' Only zero-length values are rejected, with 1005; whitespace-only titles and template
        ' names pass.
        If (title.Length = 0 OrElse templateName.Length = 0) Then
            fErrCode.errLevel = 1005
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        ' Template names may be at most 64 characters and must start with a letter. The empty case
        ' was rejected above, so index 0 exists here.
        If Not (templateName.Length <= 64 AndAlso Char.IsLetter(templateName.ToCharArray()(0))) Then
            fErrCode.errLevel = 1036 'Invalid template name.
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        ' With no procedure active, an implicit one is registered under INNER_PROCEDURE_NAME.
        ' While that registration exists, EndProcedure throws 1038.
        If SingleProcedure.Count = 0 Then
            fErrCode.errLevel = SingleProcedure.Register(INNER_PROCEDURE_NAME, False)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        ' Lookup is by title and type only. A repeat request returns the existing table, and the
        ' new templateName, outline and isSplit are ignored.
        If (fPTC.Contains(title, GetType(BasePivotTable))) Then
            Return DirectCast(fPTC(title, GetType(BasePivotTable)), BasePivotTable)
        End If
        Dim bpt As BasePivotTable

        bpt = New BasePivotTable(title, templateName, outline, isSplit)

        fPTC.Add(bpt)
        Return bpt
    End Function

    ''' <summary>
    ''' Get a text block instance. If the specific text block has already created and active ,then the same instance will be returned.
    ''' </summary>
    ''' <param name="name">The Text Block name.</param>
    ''' <param name="content">The HTML formatted text content.</param>
    ''' <param name="outline">The string presented in the Outline,and it is specified as a "/"-separated string.</param>
    ''' <returns>TextBlock instance. If the same table has already created and was active, then the same instance will be returned.</returns>
    ''' <remarks></remarks>
    Public Function GetTextBlockInstance(ByVal name As String, ByVal content As String, ByVal outline As String) As TextBlock
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        If (name Is Nothing) Then
            Throw (New ArgumentNullException("name"))
        End If
        If (0 = name.Length) Then
            fErrCode.errLevel = 1005
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        If SingleProcedure.Count = 0 Then
            fErrCode.errLevel = SingleProcedure.Register(INNER_PROCEDURE_NAME, False)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

        ' Text blocks follow the same reuse rule as pivot tables. A repeat name returns the
        ' existing block and ignores the new content and outline.
        If (fPTC.Contains(name, GetType(TextBlock))) Then
            Return DirectCast(fPTC(name, GetType(TextBlock)), TextBlock)
        End If
        Dim tbk As TextBlock

        tbk = New TextBlock(name, content, outline)

        fPTC.Add(tbk)
        Return tbk
    End Function


    Public Sub DeleteXmlWorkspaceObject(ByVal handle As String)
        Me.DeleteXPathHandle(handle)
    End Sub

    ''' <summary>
    ''' Gets the workspace XML information and returns the XmlDocument.
    ''' </summary>
    ''' <param name="handle">The handle value that represents the XML content ,which will be obtained. Default is the one that represents the entire XML content.</param>
    ''' <returns>The XmlDocument instance.</returns>
    ''' <remarks></remarks>
    Public Function GetXmlObject(ByVal handle As String) As XmlDocument
        fErrCode.Reset()
        ' GetXmlUtf16 does the readiness and handle checks. LoadXml throws XmlException if the
        ' text is not well-formed XML.
        Dim xmlstr As String = Me.GetXmlUtf16(handle)
        Dim xml As New XmlDocument
        xml.LoadXml(xmlstr)

        Return xml
    End Function

    ''' <summary>
    ''' Checks whether the cursor is active.
    ''' </summary>
    ''' <returns>true - active /false - inactive</returns>
    ''' <remarks></remarks>
    Public Function HasCursor() As Boolean
        Dim nRet As Integer = 0

        fErrCode.Reset()
        fErrCode.errLevel = DotNetInvokeFensara.HasCursorManaged(nRet)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' Any nonzero result counts as an active cursor.
        If (0 = nRet) Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Gets the read and write procedure. 
    ''' </summary>
    ''' <param name="procedureName">A procedure to start.</param>
    ''' <remarks>Check an error message returned by the GetLastErrorMessage method.</remarks>
    Public Sub StartProcedure(ByVal procedureName As String)
        fErrCode.Reset()

        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        If (procedureName Is Nothing) Then
            Throw (New ArgumentNullException())
        End If
        ' Whitespace-only procedure names are rejected like empty ones, with 1005.
        If (procedureName.Trim().Length = 0) Then
            fErrCode.errLevel = 1005
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        ' True marks an explicit registration, the kind EndProcedure releases. The implicit
        ' registration elsewhere passes False.
        fErrCode.errLevel = SingleProcedure.Register(procedureName, True)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If

    End Sub

    ''' <summary>
    ''' The prcedure is not active ,all cursor is invalid.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EndProcedure()
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            Return
        End If
        If (DotNetInvokeFensara.HasProcedureManaged()) Then
            'procedure active
            If (SingleProcedure.Contains(INNER_PROCEDURE_NAME, False)) Then
                fErrCode.errLevel = 1038
                Throw (New ErrorCode.FensaraException(fErrCode))
            End If

            ' Releases the first explicitly registered procedure, which is the one registered by
            ' StartProcedure.
            fErrCode.errLevel = SingleProcedure.Release(SingleProcedure.Items(SingleProcedure.Type.Explicit)(0), True)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Gets missing value information for the given variable.
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>MissingValues instance</returns>
    ''' <remarks></remarks>
    Public Function GetVariableMissingValues(ByVal index As Integer) As AssistType.MissingValues
        Dim mv As AssistType.MissingValues
        Dim vartype As Integer

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' GetVariableType resets the error code itself and throws on failure. A result of 0 means
        ' numeric; a positive value means a string of that length.
        vartype = GetVariableType(index)
        If (0 = vartype) Then
            Dim format As Integer = 0
            Dim undefValue, lowerRangeValue, upperRangeValue As Double
            undefValue = 0.0
            lowerRangeValue = 0.0
            upperRangeValue = 0.0
            fErrCode.errLevel = DotNetInvokeFensara.GetVarNMissingValuesManaged(index, format, undefValue, lowerRangeValue, upperRangeValue)
            ' The value object is built even when the engine call failed. The check below throws
            ' before it can be returned.
            mv = New AssistType.NMissingValues(CType(format, AssistType.MissingFormat), undefValue, lowerRangeValue, upperRangeValue)
        Else
            'This format value is not significant,for not defined missing format is not supported in UDP.
            Dim format As Integer = 0
            Dim missValue1 As String = Nothing
            Dim missValue2 As String = Nothing
            Dim missValue3 As String = Nothing

            ' The format value is filled in but not passed on for string variables.
            fErrCode.errLevel = DotNetInvokeFensara.GetVarCMissingValuesManaged(index, format, missValue1, missValue2, missValue3)
            mv = New AssistType.CMissingValues(missValue1, missValue2, missValue3)
        End If

        If fErrCode.IsError() Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        Return mv


    End Function


    ''' <summary>
    ''' Gets variable attribute names for the given variable index. 
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>Variable attribute names. This method will return an array of all attribute names for the variable.</returns>
    ''' <remarks></remarks>
    Public Function GetVariableAttributeNames(ByVal index As Integer) As String()
        Dim namelist() As String

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        'The resulting string array must be re-dimension, otherwise the method  DotNetInvokeFensara.GetVarAttributeNamesManaged will throw 
        'System.AccessViolationException : Attempted to read or write protected memory.
        ReDim namelist(-1)
        fErrCode.errLevel = DotNetInvokeFensara.GetVarAttributeNamesManaged(index, namelist)

        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return namelist

    End Function

    ''' <summary>
    ''' Gets variable attributes for the given variable index and attribute name.
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <param name="attrName">The attribute name </param>
    ''' <returns>Variable attributes.This method will return an array of given attribute's values for the variable.</returns>
    ''' <remarks></remarks>
    Public Function GetVariableAttributes(ByVal index As Integer, ByVal attrName As String) As String()
        Dim valuearray() As String

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' A null attribute name throws before any engine call, without setting an error level.
        If (attrName Is Nothing) Then
            Throw (New ArgumentNullException("attrName"))
        End If

        ' Starts as a zero-length array for the same reason as in GetVariableAttributeNames.
        ReDim valuearray(-1)
        fErrCode.errLevel = DotNetInvokeFensara.GetVarAttributesManaged(index, attrName, valuearray)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        Return valuearray
    End Function


    ''' <summary>
    ''' Gets the weight variable name.
    ''' </summary>
    ''' <value></value>
    ''' <returns>If non-empty,represents the current weight variable name, or empty string if no weight variable is set.</returns>
    ''' <remarks></remarks>
    ReadOnly Property WeightVariable() As String
        Get
            fErrCode.Reset()
            If Not (Me.IsBackendReady()) Then
                'backend engine is shutdown
                fErrCode.errLevel = 9
                Throw (New ErrorCode.FensaraException(fErrCode))
            End If

            Dim nErr As Integer = 0
            ' The engine returns an empty string when no weight variable is set.
            Dim name As String = DotNetInvokeFensara.GetWeightVarManaged(nErr)
            fErrCode.errLevel = nErr
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return name

        End Get
    End Property

    ''' <summary>
    ''' Gets the FENSARA system-low value for numeric variables.
    ''' </summary>
    ''' <value></value>
    ''' <returns>The FENSARA system-low value for numeric variables.</returns>
    ''' <remarks></remarks>
    ReadOnly Property FENSARALowValue() As Double
        Get
            Dim dblLowest As Double
            Dim dblHighest As Double
            dblLowest = 0
            dblHighest = 0
            fErrCode.Reset()
            ' One call returns both limits. Each property makes its own call, and neither checks
            ' readiness first.
            fErrCode.errLevel = DotNetInvokeFensara.GetFENSARALowHighManaged(dblLowest, dblHighest)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return dblLowest
        End Get
    End Property

    ''' <summary>
    ''' Gets the FENSARA system-high value for numeric variables.
    ''' </summary>
    ''' <value></value>
    ''' <returns>The FENSARA system-high value for numeric variables.</returns>
    ''' <remarks></remarks>
    ReadOnly Property FENSARAHighValue() As Double
        Get
            Dim dblLowest As Double
            Dim dblHighest As Double
            dblLowest = 0
            dblHighest = 0

            fErrCode.Reset()
            fErrCode.errLevel = DotNetInvokeFensara.GetFENSARALowHighManaged(dblLowest, dblHighest)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            Return dblHighest
        End Get
    End Property


    ''' <summary>
    ''' Gets the variable number value labels defined in the active dataset for the given variable index. 
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>ValueLabelPair of double and string types.</returns>
    ''' <remarks></remarks>
    Public Function GetVariableNValueLabel(ByVal index As Integer) As AssistType.ValueLabelPair(Of Double, String)()
        Dim dblValueArray() As Double = Nothing
        Dim strLabels() As String = Nothing
        Dim nCount As Integer
        Dim rtnCollection() As AssistType.ValueLabelPair(Of Double, String)
        Dim i As Integer

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        fErrCode.errLevel = DotNetInvokeFensara.GetNValueLabelsManaged(index, dblValueArray, strLabels)
        If (fErrCode.IsError()) Then
            Throw New ErrorCode.FensaraException(fErrCode)
        End If
        ' Values and labels come back as parallel arrays, and pair i takes element i of each. With
        ' no labels, nCount is 0 and ReDim with -1 gives an empty result.
        nCount = dblValueArray.Length
        ReDim rtnCollection(nCount - 1)

        For i = 0 To nCount - 1 Step 1
            rtnCollection(i).Value = dblValueArray(i)
            rtnCollection(i).Label = strLabels(i)
        Next i
        Return rtnCollection

    End Function


    ''' <summary>
    ''' Gets the variable character value labels defined in the active dataset for the given variable index. 
    ''' </summary>
    ''' <param name="index">The variable index. One less than the variable sequence number) For examples, 
    ''' a variable index of 0 (zero) refers to the first variable in the active dataset. 
    ''' Because dictionary indexes are zero-based, the value of a given index is always one less than 
    ''' the variable sequence number.</param>
    ''' <returns>ValueLabelPair of string types.</returns>
    ''' <remarks></remarks>
    Public Function GetVariableCValueLabel(ByVal index As Integer) As AssistType.ValueLabelPair(Of String, String)()
        Dim strValueArray() As String = Nothing
        Dim strLabels() As String = Nothing
        Dim nCount As Integer
        Dim rtnCollection() As AssistType.ValueLabelPair(Of String, String)
        Dim i As Integer

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend engine is shutdown
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        fErrCode.errLevel = DotNetInvokeFensara.GetCValueLabelsManaged(index, strValueArray, strLabels)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' Values and labels are paired the same way as in GetVariableNValueLabel.
        nCount = strValueArray.Length
        ReDim rtnCollection(nCount - 1)
        For i = 0 To nCount - 1 Step 1
            rtnCollection(i).Value = strValueArray(i)
            rtnCollection(i).Label = strLabels(i)
        Next i
        Return rtnCollection

    End Function


    ''' <summary>
    ''' Gets the version numbers. This version number could be displayed in FENSARA Output's Notes.
    ''' </summary>
    ''' <value></value>
    ''' <returns>The version number, like 16.0.0.0</returns>
    ''' <remarks></remarks>
    ReadOnly Property Version() As String
        Get
            Dim netVersion As String
            netVersion = Me.GetType().Assembly.GetName.Version.ToString
            Return netVersion.Substring(0, netVersion.LastIndexOf("."))
        End Get
    End Property


    ''' <summary>
    ''' Gets the Datastep Instance.Reads the data and submit Datastep procedure to FENSARA server.
    ''' </summary>
    ''' <returns>Datastep instance</returns>
    ''' <remarks></remarks>
    Public Function GetDatastepInstance() As Datastep
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            'backend is not running
            fErrCode.errLevel = 17
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' This method only checks that the engine is running; the instance itself comes from
        ' Datastep.GetInstance.
        Return Datastep.GetInstance()
    End Function


    ''' <summary>
    ''' Gets split-file variable name.
    ''' </summary>
    ''' <returns>split-file variable names. The splitvar which has spaces in them will be double quoted.Return Empty string if No split variables exist.</returns>
    ''' <remarks>Returns empty string if no split variables exist.</remarks>
    Public Function GetSplitVariableNames() As String()
        Dim stNameArray As String()
        Dim nErr As Integer = 0
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        ' An empty result means no split variables are defined.
        stNameArray = DotNetInvokeFensara.GetSplitVariableNamesManaged(nErr)
        fErrCode.errLevel = nErr
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        Return stNameArray

    End Function


    ''' <summary>
    ''' Gets data file attribute names list defined in the Data Dictionary.
    ''' </summary>
    ''' <returns>Data file attribute names. This method will return an array of all attribute names for the data file.</returns>
    ''' <remarks></remarks>
    Public Function GetDataFileAttributeNames() As String()
        Dim strArray() As String = Nothing
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        fErrCode.errLevel = DotNetInvokeFensara.GetDataFileAttributeNamesManaged(strArray)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        Return strArray
    End Function

    ''' <summary>
    ''' Gets data file attribute values list for the given attribute name.
    ''' </summary>
    ''' <param name="attrName">Data file attribute name.</param>
    ''' <returns>Data file attributes. This method will return an array of given attribute's values for the file.</returns>
    ''' <remarks></remarks>
    Public Function GetDataFileAttributes(ByVal attrName As String) As String()
        Dim strArray() As String = Nothing

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        If (attrName Is Nothing) Then
            Throw (New ArgumentNullException())
        End If
        fErrCode.errLevel = DotNetInvokeFensara.GetDataFileAttributesManaged(attrName, strArray)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        Return strArray
    End Function


    ''' <summary>
    ''' Gets the set names of the Multiple response sets defined in the active dataset. 
    ''' </summary>
    ''' <returns>MRset Names. (Array of String) The set names of the Multiple response sets defined in the active dataset. 
    ''' The method will return an array of string of the MR set names.</returns>
    ''' <remarks></remarks>
    Public Function GetMultiResponseSetNames() As String()
        Dim strArray() As String = Nothing

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        fErrCode.errLevel = DotNetInvokeFensara.GetMultiResponseSetNamesManaged(strArray)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        Return strArray
    End Function

    ''' <summary>
    ''' Gets the MR set given by the set name.
    ''' </summary>
    ''' <param name="mrsetName">MRset Name.</param>
    ''' <returns>VariableSetInfo instance.</returns>
    ''' <remarks></remarks>
    Public Function GetMultiResponseSet(ByVal mrsetName As String) As VariableSetInfo
        Dim label As String = Nothing
        Dim code As Integer
        Dim dataType As Integer
        Dim countedValue As String = Nothing
        Dim varNames As String() = Nothing
        Dim setinfo As VariableSetInfo

        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' A null set name throws before any engine call, without setting an error level.
        If (mrsetName Is Nothing) Then
            Throw (New ArgumentNullException())
        End If
        fErrCode.errLevel = DotNetInvokeFensara.GetMultiResponseSetManaged(mrsetName, label, code, countedValue, dataType, varNames)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' The set name is stored as passed in, together with the values the engine filled in.
        setinfo = New AssistType.VariableSetInfo(mrsetName, label, code, countedValue, dataType, varNames)
        Return setinfo
    End Function

    ''' <summary>
    ''' Adds footnotes to the Notes box which is associated with the current, active procedure.
    ''' </summary>
    ''' <param name="footnotes">Specifies footnote string.</param>
    ''' <remarks></remarks>
    Public Sub AddProcedureFootnotes(ByVal footnotes As String)
        fErrCode.Reset()
        If Not (Me.IsBackendReady()) Then
            ' A stopped engine is reported as 17 here, as in the XML methods.
            fErrCode.errLevel = 17
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' A null or blank footnote is rejected with 1005 before the engine is called.
        If (footnotes Is Nothing OrElse footnotes.Trim().Length = 0) Then
            fErrCode.errLevel = 1005
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If

        fErrCode.errLevel = DotNetInvokeFensara.AddProcFootnotesManaged(footnotes)
        If (fErrCode.IsError()) Then
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
    End Sub

    Private Function GetDataCursorInstance(ByVal accessType As CursorAccess, ByVal indexSet As Array) As Object
        Dim sCmd As Object
        fErrCode.Reset()

        ' A previous cursor blocks a new one only while the engine still reports it active, giving
        ' 1025. An expired cursor is simply forgotten.
        If (Processor.fCur Is Nothing) Then
            'cursor inactive
            'Do nothing
        ElseIf (Me.HasCursor()) Then
            'cursor active
            fErrCode.errLevel = 1025
            'bad argument: index array invaild since there were active varible(s) beyond 256 bytes.
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        Else
            'the cursor has already expired
            Processor.fCur = Nothing
        End If

        ' A null indexSet means all variables. Otherwise indexSet must be one-dimensional, with
        ' every element a boxed Integer, or the call fails with 1002.
        If Not (indexSet Is Nothing) Then
            If (indexSet.Rank > 1) Then
                fErrCode.errLevel = 1002
                'bad argument: position array element is invalid
                If (fErrCode.IsError()) Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            End If

            For Each sCmd In indexSet
                If (sCmd Is Nothing) Then
                    fErrCode.errLevel = 1002
                    'bad argument: position array element is invalid
                    If (fErrCode.IsError()) Then
                        Throw New ErrorCode.FensaraException(fErrCode)
                    End If
                End If
                If Not (sCmd.GetType().Equals(GetType(Integer))) Then
                    fErrCode.errLevel = 1002
                    'bad argument: position array element is invalid
                    If (fErrCode.IsError()) Then
                        Throw New ErrorCode.FensaraException(fErrCode)
                    End If
                End If
            Next
        End If
        ' Readiness is checked only after the arguments. Bad arguments report 1002 even when the
        ' engine is down.
        If Not (Me.IsBackendReady()) Then
            'fix defect 142368:Cursor still returned when FENSARA is not started yet.
            fErrCode.errLevel = 9
            Throw (New ErrorCode.FensaraException(fErrCode))
        End If
        ' Boxed Integers in an Object array are copied into the Integer array that the cursors take.
        If indexSet IsNot Nothing Then indexSet = indexSet.Cast(Of Integer)().ToArray()
        Select Case accessType
            Case CursorAccess.Read
                Processor.fCur = New DataCursor(CType(indexSet, Integer()), fErrCode)
            Case CursorAccess.Write
                Processor.fCur = New DataCursorWrite(CType(indexSet, Integer()), fErrCode)
            ' An append cursor is built without indexSet; any index list given is ignored.
            Case CursorAccess.Append
                Processor.fCur = New DataCursorAppend(fErrCode)
        End Select
        ' Once the cursor is made and no procedure is registered, the cursor gets its own
        ' registration so it can be used outside StartProcedure.
        If SingleProcedure.Count = 0 Then
            SingleProcedure.RegisterCursor()
        End If


        Return Processor.fCur
    End Function


    Private Function IsXDriven() As Boolean
        fErrCode.Reset()
        Return DotNetInvokeFensara.IsXDrivenManaged()
    End Function


    Private Sub StartFensaraProcessor(ByVal commandLine As String)
        ' IsBackendReady resets the shared error code, so errLevel 1010 has to be set after that
        ' call, as it is here.
        If (Me.IsBackendReady()) Then
            fErrCode.errLevel = 1010
            'replace "error 4010 :Error 4010: Backend already running."  with code 1010
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        Else
            If commandLine Is Nothing Then
                commandLine = ""
            End If
            fErrCode.errLevel = DotNetInvokeFensara.StartFensaraManaged(commandLine)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
            ' This is always the first command the engine receives after a start made through this
            ' class, ahead of any user command.
            Dim s As String
            s = "set unicode off."
            fErrCode.errLevel = DotNetInvokeFensara.SubmitManaged(s, s.Length)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If
    End Sub

    Private Sub QueueCmd(ByVal cmd As String)
        ' Splitting an empty string with RemoveEmptyEntries yields no parts. Blank commands
        ' therefore take this branch and are queued once as they are.
        If (cmd.Trim() = "") Then
            fErrCode.errLevel = DotNetInvokeFensara.QueueCommandPartManaged(cmd, cmd.Length)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        Else
            Dim separator() As String
            Dim cmdPart As String
            ReDim separator(0)
            ' In Visual Basic, "\n" is the two characters backslash and n, not a line break. A
            ' command is split only where that two-character text appears, and real line breaks
            ' stay inside a part.
            separator(0) = "\n"
            Dim cmdParts() As String = cmd.Split(separator, StringSplitOptions.RemoveEmptyEntries)
            For Each cmdPart In cmdParts
                fErrCode.errLevel = DotNetInvokeFensara.QueueCommandPartManaged(cmdPart, cmdPart.Length)
                If (fErrCode.IsError()) Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            Next
        End If
    End Sub


    Private Sub SubmitCmd(ByVal cmd As String)
        Dim cmdlast As String
        ' As in QueueCmd, an empty or whitespace-only last command is submitted unchanged instead
        ' of being split into nothing.
        If (cmd.Trim() = "") Then
            fErrCode.errLevel = DotNetInvokeFensara.SubmitManaged(cmd, cmd.Length)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        Else
            Dim separator() As String
            Dim cmdPart As String
            ReDim separator(0)
            separator(0) = "\n"
            Dim cmdParts() As String = cmd.Split(separator, StringSplitOptions.RemoveEmptyEntries)
            ' All parts but the last are queued, and only the last goes through SubmitManaged. A
            ' command "A\nB\nC", written with literal backslash-n, queues A and B and submits C.
            For idx As Integer = 0 To cmdParts.GetUpperBound(0) - 1
                cmdPart = cmdParts(idx)
                fErrCode.errLevel = DotNetInvokeFensara.QueueCommandPartManaged(cmdPart, cmdPart.Length)
                If (fErrCode.IsError()) Then
                    Throw New ErrorCode.FensaraException(fErrCode)
                End If
            Next

            cmdlast = cmdParts(cmdParts.GetUpperBound(0))
            fErrCode.errLevel = DotNetInvokeFensara.SubmitManaged(cmdlast, cmdlast.Length)
            If (fErrCode.IsError()) Then
                Throw New ErrorCode.FensaraException(fErrCode)
            End If
        End If
    End Sub

    Friend Shared Sub CloseProcedureInstance(ByRef obj As Object)
        ' Nothing is removed when the collection is empty. Otherwise the given object is removed.
        If (fPTC.Count = 0) Then
            Return
        End If

        fPTC.Remove(obj)
    End Sub

    ''' <summary>
    ''' True while any pivot table or text block handed out by this class is still tracked.
    ''' </summary>
    Friend Shared Function HasProcedureInstance() As Boolean
        Return (fPTC.Count > 0)
    End Function


    ''' <summary>
    ''' An implicit procedure is registered under this name when a pivot table or text block is
    ''' requested with no procedure active. EndProcedure refuses to end it.
    ''' </summary>
    Friend Shared ReadOnly INNER_PROCEDURE_NAME As String = "mycurosr"

    ''' <summary>
    ''' Shared by every Processor instance and handed to the cursors it creates. GetLastErrorLevel
    ''' and GetLastErrorMessage therefore report the last call made through any instance.
    ''' </summary>
    Friend Shared fErrCode As ErrorCode.FensaraErrorCode
    ''' <summary>
    ''' Only one cursor is tracked per process. A new cursor is refused while this one is still
    ''' active.
    ''' </summary>
    Private Shared fCur As Object
    ''' <summary>
    ''' Holds the pivot tables and text blocks handed out, keyed by name and type, so that repeated
    ''' requests return the same object.
    ''' </summary>
    Private Shared fPTC As ProcedureInstanceCollection

End Class
