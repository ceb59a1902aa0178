Namespace k
    ''' <summary>
    ''' The obfuscator's start-up hooks. They have nothing to do in this build.
    ''' </summary>
    Public Class Bootstrap

        Public Shared Sub Initialize()
        End Sub

        Public Shared Sub Run()
        End Sub

        Public Shared Sub Reload()
        End Sub

        Public Shared Sub gbi()
        End Sub

    End Class

    Public Class Engine

        Public Shared Sub Initialize()
        End Sub

        Public Shared Sub Reset()
        End Sub

        Public Shared Sub gbi()
        End Sub

    End Class
End Namespace
