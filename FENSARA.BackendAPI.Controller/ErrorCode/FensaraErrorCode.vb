#Region "Imports"
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
#End Region ' Imports

Namespace ErrorCode

''' <summary>
''' The fensara error traget system
''' </summary>
Friend Class FensaraErrorCode

#Region "Internal and Private Methods"

    ''' <summary>
    ''' Shared, so every FensaraErrorCode instance, including ones made with New, reads and writes
    ''' this single level. Assigning it on one instance changes it for all.
    ''' </summary>
    Private Shared fErrlvl As Integer = 0
    ''' <summary>
    ''' Maps each category to a table of level and message, filled by SetErrorTable.
    ''' </summary>
    Private Shared fTable As New Dictionary(Of ErrorType, Dictionary(Of Integer, String))
    Private Shared fCpTable As Dictionary(Of Integer, AssistType.FensaraLanguage)

    ''' <summary>
    ''' Loads the table once, on first use of the type. A failure here surfaces as
    ''' TypeInitializationException and leaves the type unusable.
    ''' </summary>
    Shared Sub New()
        SetErrorTable()
    End Sub

    Friend Property errLevel() As Integer
        Get
            Return fErrlvl
        End Get
        Set(ByVal value As Integer)
            fErrlvl = value
        End Set
    End Property

    ''' <summary>
    ''' get  error/warning message with error/warning level
    ''' </summary>
    Friend ReadOnly Property errMessage() As String
        Get
            Dim errTableDic As Dictionary(Of Integer, String)

            ' All three categories are searched. If a level appears in more than one, the message
            ' returned depends on dictionary enumeration order.
            For Each errTableDic In fTable.Values
                If errTableDic.ContainsKey(fErrlvl) Then
                    Return errTableDic.Item(fErrlvl)
                End If
            Next
            ' A level with no message in any category throws here, and that also happens inside
            ' the FensaraException constructor.
            Throw New KeyNotFoundException
        End Get
    End Property


    Friend Sub Reset()
        fErrlvl = 0
    End Sub

    Friend Function IsError() As Boolean

        ' Only levels listed under [error] count. Warnings, okay codes and levels absent from the
        ' table all return False.
        If fTable(ErrorType.ERRORS).ContainsKey(fErrlvl) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' the resource filename at Message.vbp file
    ''' </summary>
    Private Shared ReadOnly ErrFileName As String = "messages.Netplugin.vbp"
    Private Shared ReadOnly ErrResourceName As String = "messager.err"

    ''' <summary>
    ''' get the directory that has messages.vbp via registry
    ''' </summary>
    Private Shared Function GetErrorDir() As String
        Dim regKey As RegistryKey
        Dim regPath As String
        Dim versionLab As String

        Dim version As String = GetType(FensaraErrorCode).Assembly.GetName.Version.ToString
        ' Drops the last four characters of the assembly version to form the registry key name.
        versionLab = version.Substring(0, version.Length - 4)
        regPath = "SOFTWARE\FENSARA\FENSARA-NET " + versionLab + "\FENSARA"
        regKey = Registry.LocalMachine?.OpenSubKey(regPath)
        ' Empty means no registry entry, and the caller then falls back to the embedded resource.
        GetErrorDir = String.Empty
        If regKey IsNot Nothing Then
            Dim dir As Object = regKey.GetValue("")
            If dir IsNot Nothing Then GetErrorDir = dir.ToString + "\lang\en\"
            regKey.Close()
        End If
    End Function

    ''' <summary>
    ''' the default resource of messages.vbp. If the dir of messages.vbp is not found,the func will be called
    ''' </summary>
    Private Shared Sub GetDefaultErrResource(ByRef errResource As String)
        Try
            Dim msg As UnmanagedMemoryStream = _
                       CType(Assembly.GetExecutingAssembly().GetManifestResourceStream( _
                       "FENSARA.BackendAPI.Controller." + ErrResourceName), _
                       UnmanagedMemoryStream)
            ' The encoding comes from the engine, but a byte order mark in the stream takes
            ' precedence.
            Dim sr As New StreamReader(msg, DotNetInvokeFensara.GetEncoding(), True)
            errResource = sr.ReadToEnd()
            sr.Close()
            msg.Close()
        Catch ex As Exception
            ' Any failure, including a missing resource, leaves data empty.
            errResource = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' get FENSARA Error String
    ''' </summary>
    Friend Shared Sub SetErrorTable(Optional ByVal lang As String = Nothing)


        Dim data As String = String.Empty

        Dim errRecordTextArr() As String
        Dim okDic, errorDic, warningDic As Dictionary(Of Integer, String)
        '从messages.netplugin.vbp中获取错误信息
        Dim filestr As String = GetErrorDir()

        If filestr <> String.Empty Then    '如果能获取messages.netplugin.vbp文件的地址
            filestr = filestr + ErrFileName
            Try
                Dim sr As StreamReader = New StreamReader(filestr, DotNetInvokeFensara.GetEncoding(), True)
                data = sr.ReadToEnd()
                sr.Close()
            Catch ex As Exception
                GetDefaultErrResource(data) '当读取文件发生错误时，从资源中读取
            End Try
        Else      'no registry key and value
            GetDefaultErrResource(data)

        End If

        Try

            ' The old table is cleared before parsing. The new dictionaries are added only after
            ' every record parses, so a failure leaves fTable empty.
            fTable.Clear()

            okDic = New Dictionary(Of Integer, String)
            errorDic = New Dictionary(Of Integer, String)
            warningDic = New Dictionary(Of Integer, String)
            ' Record format is "[category] level: message". For example, "[error] 97: some text"
            ' gives key error, level 97 and message some text.
            Dim sepRecordChar() As Char = {"["c, "]"c, ":"c}

            ' Records are split on CR only. With CRLF text, the LF stays in front of the next '['
            ' and is not part of the key. Blank pieces, such as the one after a final line break,
            ' are skipped. Every other piece must contain '[', ']' and ':' with a whole number in
            ' between, otherwise Substring or Parse throws and the whole load fails.
            errRecordTextArr = data.Split(CChar(vbCr))

            For Each rec As String In errRecordTextArr
                If rec.Trim.Length = 0 Then Continue For
                Dim left As Integer = rec.IndexOf(sepRecordChar(0))
                Dim middle As Integer = rec.IndexOf(sepRecordChar(1))
                Dim right As Integer = rec.IndexOf(sepRecordChar(2))
                ' Category names are matched case-insensitively, and unknown categories are
                ' skipped.
                Dim key As String = rec.Substring(left + 1, middle - left - 1).Trim.ToLower
                Dim value As Integer = Integer.Parse(rec.Substring(middle + 1, right - middle - 1).Trim)
                Dim eMsg As String = rec.Substring(right + 1).Trim

                Select Case key
                    Case "okay"
                        ' A level repeated within one category makes Add throw and fails the whole
                        ' load.
                        okDic.Add(value, eMsg)
                    Case "error"
                        errorDic.Add(value, eMsg)
                    Case "warning"
                        warningDic.Add(value, eMsg)
                End Select
            Next
            fTable.Add(ErrorType.OKAY, okDic)
            fTable.Add(ErrorType.ERRORS, errorDic)
            fTable.Add(ErrorType.WARNINGS, warningDic)

        Catch ex As Exception
            Throw (New Exception("Set error table failure."))
        End Try
    End Sub
#End Region ' Internal and Private Methods

End Class
End Namespace
