Namespace ErrorCode

    ''' <summary>
    ''' Named error levels, as listed in the message table.
    ''' </summary>
    Friend Enum ErrorLevel
        INVALIDVARFILEINDEX = 10
        INVALIDVARNAME = 27
    End Enum

End Namespace
