' Holds a fixed number of Variable objects in a zero-based array, sized once at construction and
' bounds-checked on every read and write.
Imports System.ComponentModel

Namespace Internal

Friend Class VariableList

#Region "INTERNAL CONSTRUCT"

    Sub New(ByVal size As Integer)

        If size < 1 Then
            Throw New ArgumentOutOfRangeException("Size must be greater than 0")
        End If

        Me.size = size
        ' An upper bound of size - 1 gives exactly size slots, and each one is Nothing until
        ' assigned.
        ReDim list(size - 1)

    End Sub
#End Region  'INTERNAL CONSTRUCT


#Region "PROPERTIES"

    Default Property item(ByVal pos As Integer) As Variable

        Get
            ' Valid positions run from 0 to Length - 1, so with size 3 both pos 3 and pos -1
            ' throw.
            If pos < 0 Or pos > Me.Length - 1 Then

                Throw New ArgumentOutOfRangeException("0-based pos must greater than or equal to 0 and less than variable list length")
            End If

            Return list(pos)
        End Get
        Set(ByVal value As Variable)
            If pos < 0 Or pos > Me.Length - 1 Then
                Throw New ArgumentOutOfRangeException("0-based pos must greater than or equal to 0 and less than variable list length")
            End If

            list(pos) = value

        End Set
    End Property

    ReadOnly Property Length() As Integer
        Get
            Return Me.size
        End Get
    End Property

#End Region  'PROPERTIES


#Region "VARIABLES"

    Private list() As Variable
    Private size As Integer
    Private curPos As Integer

#End Region  'VARIABLES

End Class
End Namespace
