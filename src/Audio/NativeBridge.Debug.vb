Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

    Friend Shared Sub ResetProjectError()
        Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError()
    End Sub

    Friend Shared Sub DrawLineWithColor(ByVal start As Vector3, ByVal [end] As Vector3, ByVal color As Color)
        ' DRAW_LINE: start XYZ, end XYZ, then red, green, blue and alpha.
        [Function].Call(CType(7742345298724472448UL, Hash), start.X, start.Y, start.Z, [end].X, [end].Y, [end].Z, CInt(color.R), CInt(color.G), CInt(color.B), CInt(color.A))
    End Sub

    Friend Shared Function IsEntityAProp(ByVal entity As Object) As Boolean
        Return IsPropEntity(entity)
    End Function

    ''' <summary>
    ''' The world position of the entity's bone with this name (GET_WORLD_POSITION_OF_ENTITY_BONE).
    ''' </summary>
    Friend Shared Function GetEntityOffsetFromObject(ByVal entity As Object, ByVal boneName As Object) As Vector3
        Return GetEntityOffset(entity, GetEntityBoneIndex(entity, boneName))
    End Function

    Friend Shared Function JitterPositionZ(ByVal position As Vector3, ByVal amount As Double) As Vector3
        Return New Vector3(position.X, position.Y, position.Z + CSng(amount))
    End Function

    ''' <summary>
    ''' The debug-setting load (LoadDebugFlag), run once at the start: the debug switch is registered
    ''' in the script's settings menu, off by default, and takes the value the INI file holds.
    ''' </summary>
    Friend Shared Sub LoadDebugSetting()
        Dim value As Object = DebugEnabled
        DirectCast(App.CompanionScript.GetInstance()._source, Scripts2.ScriptHost.BindingController).SetValue("DebugEnabled", "DebugEnabled", value, Scripts2.ScriptHost.SettingKind.BoolValue)
        DebugEnabled = CBool(value)
    End Sub

    ''' <summary>
    ''' The debug overlay step of ReleaseAll (DrawDebugOverlay). Its body is not in the first commit and
    ''' nothing in it says what it drew, so it does nothing.
    ''' </summary>
    Friend Shared Sub RenderDebugOverlay()
    End Sub

    Partial Public Class FollowerGroup

        ''' <summary>
        ''' A new group keeps its phase markers in _members, starts with its distance unseeded
        ''' (-100, see ApproachDistance) and queues itself in PendingEntries, which UnregisterAll
        ''' takes it out of.
        ''' </summary>
        Public Sub New()
            _members = New List(Of FollowTarget)()
            _smoothedDistance = -100
            PendingEntries.Add(Me)
        End Sub

        Friend Shared Function IsValidPed(ByVal ped As Object) As Boolean
            Return NativeBridge.IsEntityValid(ped) AndAlso NativeBridge.IsPedEntity(ped)
        End Function

        Friend Shared Function CompareText(ByVal left As Object, ByVal right As Object, ByVal ignoreCase As Boolean) As Integer
            Return StrComp(CStr(left), CStr(right), If(ignoreCase, CompareMethod.Text, CompareMethod.Binary))
        End Function

        ''' <summary>
        ''' The animation's speed (0 holds it still).
        ''' </summary>
        Friend Shared Sub ApplyStart(ByVal ped As Object, ByVal dictionary As Object, ByVal animation As Object, ByVal speed As Double)
            NativeBridge.SetScaledValue(ped, dictionary, animation, speed)
        End Sub

        ''' <summary>
        ''' The animation's current time.
        ''' </summary>
        Friend Shared Sub ApplyUpdate(ByVal ped As Object, ByVal dictionary As Object, ByVal animation As Object, ByVal time As Double)
            NativeBridge.SetPedStat(ped, dictionary, animation, time)
        End Sub

        Friend Shared Sub DisposeEntry(ByVal item As Object)
            DirectCast(item, FollowTarget).Disengage()
        End Sub

        Friend Shared Sub ResetEntry(ByVal item As Object)
            DirectCast(item, FollowTarget).ResetState()
        End Sub

    End Class

End Class
End Namespace
