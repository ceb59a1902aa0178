Namespace l
    ''' <summary>
    ''' Resolves a type token in this assembly's own module.
    ''' </summary>
    Public Class TypeResolver

        Public Shared Function GetTypeHandle(token As Integer) As RuntimeTypeHandle
            Return GetType(TypeResolver).Module.ResolveType(token).TypeHandle
        End Function

        Public Shared Function gbl(token As Integer) As RuntimeTypeHandle
            Return GetTypeHandle(token)
        End Function

    End Class
End Namespace
