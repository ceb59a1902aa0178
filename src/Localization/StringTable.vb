Namespace Localization
    ''' <summary>
    ''' The code's table of hidden strings. The table itself is not part of the project: each id
    ''' answers with its own digits, so GetString(3082) is "3082".
    ''' </summary>
    Public Class StringTable

        Public Shared Function GetString(id As Integer) As String
            Return id.ToString()
        End Function

        Public Shared Function GetText(id As Integer) As String
            Return GetString(id)
        End Function

    End Class
End Namespace
