' Stand-in for the library's hidden string table, whose text is not in this repository.
' Each entry returns a fixed key of its own (its own name); no hidden text is decoded or guessed.
Namespace StringTable
    Public Class StringResources
        Public Shared Function GetEntry0() As String
            Return "GetEntry0"
        End Function

        Public Shared Function GetEntry1() As String
            Return "GetEntry1"
        End Function

        Public Shared Function GetEntry2() As String
            Return "GetEntry2"
        End Function

        Public Shared Function GetEntry3() As String
            Return "GetEntry3"
        End Function
    End Class
End Namespace
