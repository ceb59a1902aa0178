Imports System.Drawing

Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class CallSiteCache

        Friend Shared Function IsValidEntity(o As Object) As Boolean
            Return NativeBridge.IsEntityValid(o)
        End Function

        ''' <summary>
        ''' A missing carriage (Nothing or a stale handle) reads as not alive.
        ''' </summary>
        Friend Shared Function IsEntityAlive(o As Object) As Boolean
            Return NativeBridge.IsEntityValid(o) AndAlso CType(o, Entity).IsAlive
        End Function

        Friend Shared Function AreSameEntity(o As Object, other As Object) As Boolean
            Return NativeBridge.AreSameEntity(o, other)
        End Function

        Friend Shared Function GetModel(o As Object) As Model
            Return GetEntityModel(o)
        End Function

        Friend Shared Sub RunHoldTask(o As Object)
            CType(o, Placement).Run()
        End Sub

        Friend Shared Function ToInputArgumentFromVehicle(o As Object) As InputArgument
            Return CType(CType(o, Vehicle), InputArgument)
        End Function

        Friend Shared Function ToInputArgumentFromPed(o As Object) As InputArgument
            Return CType(CType(o, Ped), InputArgument)
        End Function

        Friend Shared Function ToInputArgumentFromInt(o As Integer) As InputArgument
            Return CType(o, InputArgument)
        End Function

        Friend Shared Function ToInputArgumentFromBool(o As Boolean) As InputArgument
            Return CType(o, InputArgument)
        End Function

        Friend Shared Function ToInputArgumentFromDouble(o As Double) As InputArgument
            Return CType(o, InputArgument)
        End Function

        Friend Shared Function ResolveString(id As Integer) As Object
            Return Localization.StringTable.GetString(id)
        End Function

        Friend Shared Sub CallNativeWithArgs(handle As Integer, first As Object, second As Object, third As Object)
            NativeBridge.StartAnimationTask(handle, first, second, third)
        End Sub

        Friend Shared Sub Wait(ms As Integer)
            WaitFrames(ms)
        End Sub

        Friend Shared Function GetHandle(o As Object) As Integer
            Return GetEntityHandle(o)
        End Function

        Friend Shared Function GetPosition(o As Object) As Vector3
            Return GetEntityPosition(o)
        End Function

        Friend Shared Function GetHeading(o As Object) As Double
            Return GetEntityHeading(o)
        End Function

        Friend Shared Function GetVelocity(o As Object) As Vector3
            Return GetEntityVelocity(o)
        End Function

        Friend Shared Sub SetVelocity(o As Object, velocity As Vector3)
            SetEntityVelocity(o, velocity)
        End Sub

        Friend Shared Function IsVisible(o As Object) As Boolean
            Return IsEntityVisible2(o)
        End Function

        Friend Shared Sub SetVisible(o As Object, value As Boolean)
            SetEntityVisible(o, value)
        End Sub

        Friend Shared Sub SetFreezePosition(o As Object, value As Boolean)
            SetEntityFrozen2(o, value)
        End Sub

        Friend Shared Sub Detach3(o As Object)
            DetachEntity(o)
        End Sub

        Friend Shared Function IsAttachedTo5(o As Object, other As Object) As Boolean
            Return IsEntityAttachedTo(o, other)
        End Function

        Friend Shared Sub ApplyForce6(o As Object, direction As Vector3)
            ApplyEntityForce(o, direction)
        End Sub

        Friend Shared Function GetWorldDown() As Vector3
            Return Vector3.WorldDown
        End Function

        Friend Shared Function GetVehicleCount(list As Object) As Integer
            Return CType(list, List(Of Vehicle)).Count
        End Function

        Friend Shared Sub ClearSeatList(list As Object)
            CType(list, List(Of VehicleSeat)).Clear()
        End Sub

        Friend Shared Function FindNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return GetNearbyVehicles(position, radius)
        End Function

        Friend Shared Function FindNearbyPedsOf(o As Object, radius As Single) As Object
            Return GetNearbyPedsOfPed(o, radius)
        End Function

        Friend Shared Function FindNearbyPedsAt(position As Vector3, radius As Single) As Object
            Return GetNearbyPedsAt(position, radius)
        End Function

        Friend Shared Function CreateVehicle(model As Model, position As Vector3, heading As Single) As Object
            Return World.CreateVehicle(model, position, heading)
        End Function

        Friend Shared Function GetCurrentVehicle(o As Object) As Object
            Return GetPedCurrentVehicle(o)
        End Function

        Friend Shared Function GetVehicleSeat(o As Object) As VehicleSeat
            Return GetSeatIndex(o)
        End Function

        Friend Shared Function GetTask(o As Object) As Object
            Return GetPedTask(o)
        End Function

        Friend Shared Function GetLivery(o As Object) As Integer
            Return CType(o, Vehicle).Livery
        End Function

        Friend Shared Sub SetLivery(o As Object, value As Integer)
            CType(o, Vehicle).Livery = value
        End Sub

        Friend Shared Function GetSecondaryColor(o As Object) As VehicleColor
            Return CType(o, Vehicle).SecondaryColor
        End Function

        Friend Shared Sub SetPrimaryColor(o As Object, value As VehicleColor)
            CType(o, Vehicle).PrimaryColor = value
        End Sub

        Friend Shared Sub SetSecondaryColor(o As Object, value As VehicleColor)
            CType(o, Vehicle).SecondaryColor = value
        End Sub

        Friend Shared Function GetCustomPrimaryColor(o As Object) As Color
            Return CType(o, Vehicle).CustomPrimaryColor
        End Function

        Friend Shared Sub SetCustomPrimaryColor(o As Object, value As Color)
            CType(o, Vehicle).CustomPrimaryColor = value
        End Sub

        Friend Shared Function GetCustomSecondaryColor(o As Object) As Color
            Return CType(o, Vehicle).CustomSecondaryColor
        End Function

        Friend Shared Sub SetCustomSecondaryColor(o As Object, value As Color)
            CType(o, Vehicle).CustomSecondaryColor = value
        End Sub

    End Class

    Partial Public Class NativeWrappers

        Friend Shared Function IsTouchingEntity(o As Object, other As Object) As Boolean
            Return CType(o, Entity).IsTouching(CType(other, Entity))
        End Function

        Friend Shared Function RaycastCapsule(ByVal source As Vector3, ByVal destination As Vector3, ByVal capsuleRadius As Single, ByVal options As IntersectOptions, ByVal ignoreEntity As Object) As RaycastResult
            Return CastCapsuleRay(source, destination, capsuleRadius, options, ignoreEntity)
        End Function

        Friend Shared Function CompareEntities(o As Object, other As Object) As Boolean
            Return AreSameEntity(o, other)
        End Function

        Friend Shared Function IsAttachedTo6(o As Object, other As Object) As Boolean
            Return IsEntityAttachedTo(o, other)
        End Function

        Friend Shared Function IsAttached6(o As Object) As Boolean
            Return IsEntityAttached(o)
        End Function

        Friend Shared Function GetMinimum(first As Double, second As Double) As Double
            Return System.Math.Min(first, second)
        End Function

        ''' <summary>
        ''' True when the entity is a ped; the caller then treats it as one.
        ''' </summary>
        Friend Shared Function CheckEntityFlag(o As Object) As Boolean
            Return NativeBridge.IsPedEntity(o)
        End Function

        Friend Shared Sub ApplyEntityAction(ped As Object, kind As AnimationKind)
            NativeBridge.PlayPedAnimation(ped, kind)
        End Sub

        Friend Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Object
            Return GetNearbyPedsAt(position, radius)
        End Function

    End Class

    Partial Public Class ScanState

        Friend Shared Sub EndContext(menu As Object)
            DrawOverlayMenu(menu)
        End Sub

        Friend Shared Sub ResetContext(menu As Object)
            RestoreMenuSelection(menu)
        End Sub

        Friend Shared Sub ClearContext(menu As Object)
            DirectCast(menu, Overlay.Menu).SaveSelection()
        End Sub

        Friend Shared Function FindKeyBinding(menu As Object, key As System.Windows.Forms.Keys) As Overlay.Menu.MenuGroup
            Return DirectCast(menu, Overlay.Menu).ProcessKey(key)
        End Function

        Friend Shared Function GetContextValue(menu As Object) As Object
            Return DirectCast(menu, Overlay.Menu).GetSelectedItem()
        End Function

        Friend Shared Function LookupOption(page As Object, label As Object) As Object
            Return DirectCast(page, Overlay.Menu.MenuPage).FindChildByName(CStr(label))
        End Function

        Friend Shared Function Lookup(id As Integer) As Object
            Return Localization.StringTable.GetString(id)
        End Function

        Friend Shared Function CompareText(o As Object, other As Object, textCompare As Boolean) As Integer
            Return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(CStr(o), CStr(other), textCompare)
        End Function

        Friend Shared Function ContainsText(o As Object, part As Object) As Boolean
            Return CStr(o).Contains(CStr(part))
        End Function

        Friend Shared Function IsHotkeyActive(control As ControlId) As Boolean
            Return NativeBridge.IsOverlayVisible(control)
        End Function

        ''' <summary>
        ''' Writes one value to the settings file; the arguments go to IniFile.WriteString in the order
        ''' ShowReport passes them.
        ''' </summary>
        Friend Shared Sub ShowNotification(ini As Object, first As Object, second As Object, value As Object)
            DirectCast(ini, App.Ini.IniFile).WriteString(first, second, value)
        End Sub

        Friend Shared Function CurrentTime() As DateTime
            Return Now
        End Function

    End Class

    ''' <summary>
    ''' Casts a capsule of the given radius from source to target, ignoring one entity, and
    ''' returns the entity it hits within maxDistance of source, or Nothing.
    ''' </summary>
    Public Shared Function ProbeEntity(source As Vector3, target As Vector3, maxDistance As Double, ignore As Entity, radius As Double) As Entity
        Dim hit As RaycastResult = World.RaycastCapsule(source, target, CSng(radius), IntersectOptions.Everything, ignore)
        If hit.DitHitEntity AndAlso source.DistanceTo(hit.HitCoords) <= maxDistance Then
            Return hit.HitEntity
        End If
        Return Nothing
    End Function

End Class
End Namespace
