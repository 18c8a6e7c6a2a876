' Wraps a FensaraErrorCode, building the message from the shared level and its table text.
Namespace ErrorCode

Public Class FensaraException
    Inherits ApplicationException

    Friend Sub New(ByRef errCode As FensaraErrorCode)

        MyBase.New(" FensaraException is thrown. Error code equals to " + errCode.errLevel.ToString() + ", " + errCode.errMessage)

    End Sub

End Class
End Namespace
