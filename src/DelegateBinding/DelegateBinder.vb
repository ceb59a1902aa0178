' Fills the fields of a type with delegates found through its module's metadata.
' BindDelegateFields resolves a type by token from ManifestModule, pairs each of its fields with a
' method whose token comes from that field's own token, and stores a delegate to that method in
' the field. ManifestModule is set in the shared constructor, so it is in place before any binding
' runs. The small Shared wrappers hold the casts from Object to the reflection types.
Namespace DelegateBinding
    Friend Class DelegateBinder

        Friend Shared ManifestModule As Object
        Private Shared _instance As Object

        Friend Shared Sub BindDelegateFields(typemdt As Integer)
            ' The resolved type is used both as the source of the fields and as the delegate type
            ' given to CreateDelegateFrom. It must therefore be a delegate type whose signature
            ' matches each target method, or CreateDelegate throws.
            Dim delegateType As Type = GetTypeByToken(ManifestModule, 33554432 + typemdt)

            ' GetFields with no arguments returns only public fields, so non-public fields are
            ' never bound.
            Dim fields As System.Reflection.FieldInfo() = delegateType.GetFields

            For index As Integer = 0 To fields.Length - 1
                Dim field As System.Reflection.FieldInfo = fields(index)

                ' Each field is paired with a method by adding a fixed offset to the field's
                ' metadata token, so method tokens have to line up one-to-one with field tokens.
                Dim method As System.Reflection.MethodInfo = CType(CType(ManifestModule, System.Reflection.Module).ResolveMethod(GetMetadataToken(field) + 100663296), System.Reflection.MethodInfo)

                ' SetValue gets Nothing as its target, which only suits Shared fields.
                field.SetValue(Nothing, CType(CreateDelegateFrom(delegateType, method), MulticastDelegate))
            Next

        End Sub

        Public Sub New()
            Initialize()
        End Sub

        Shared Sub New()
            ' Initialize runs before the type handle lookup, and ManifestModule is then taken from
            ' the assembly of the type that handle resolves to.
            Initialize()
            ManifestModule = ToRuntimeType(GetTypeHandle(33554554)).Assembly.ManifestModule
        End Sub

        Friend Shared Function GetTypeByToken(o As Object, token As Integer) As Type
            Return CType(o, System.Reflection.Module).ResolveType(token)
        End Function

        Friend Shared Function GetMetadataToken(o As Object) As Integer
            Return CType(o, System.Reflection.MemberInfo).MetadataToken
        End Function

        Friend Shared Function CreateDelegateFrom(o As Type, method As Object) As Object
            Return [Delegate].CreateDelegate(o, CType(method, System.Reflection.MethodInfo))
        End Function

        Friend Shared Function IsInstanceMissing() As Boolean
            Return _instance Is Nothing
        End Function

        Friend Shared Function GetInstance() As DelegateBinder
            Return CType(_instance, DelegateBinder)
        End Function

        Friend Shared Sub Initialize()
            k.Bootstrap.Initialize()
        End Sub

        Friend Shared Function GetTypeHandle(token As Integer) As RuntimeTypeHandle
            Return l.TypeResolver.GetTypeHandle(token)
        End Function

        Friend Shared Function ToRuntimeType(o As RuntimeTypeHandle) As Type
            Return Type.GetTypeFromHandle(o)
        End Function

        Friend Delegate Sub ObjectCallback(o As Object)

    End Class
End Namespace
