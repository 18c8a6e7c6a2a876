
''' <summary>
''' Lists three cursor access modes, and a write or append cursor that sets each value by variable
''' name.
''' </summary>
Friend Enum CursorAccess
    Read
    Append
    Write
End Enum

Friend Interface IBaseWriteAppendCursor
    Sub SetValueChar(ByVal varName As String, ByVal value As String)
    Sub SetValueNumeric(ByVal varName As String, ByVal value As Object)
    Sub CommitCase()
End Interface
