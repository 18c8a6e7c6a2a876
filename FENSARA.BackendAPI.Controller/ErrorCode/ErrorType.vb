Namespace ErrorCode

    ''' <summary>
    ''' Members are numbered implicitly 0 to 2, so an unset ErrorType equals OKAY.
    ''' </summary>
    Friend Enum ErrorType
        OKAY           'No Error NoWarning
        ERRORS         'Errors Exist
        WARNINGS       'Warnings Exist
    End Enum


End Namespace
