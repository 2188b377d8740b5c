' Plain stand-in for part 001's hidden string table (Resources2.ResourceStrings). The real table
' is not part of this source; this stand-in holds no texts, so every GetString call returns
' String.Empty and part 001's hidden texts stay hidden.
Namespace Global.Resources2

    Friend NotInheritable Class ResourceStrings

        Public Shared Function GetString(ByVal iIndex As Integer) As String
            Return String.Empty
        End Function

    End Class

End Namespace
