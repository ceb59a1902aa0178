' Collects the checks a cargo item uses to decide whether the leader or a companion is tied to an
' entity, plus thin static wrappers over the scripting API, NativeBridge and the VB runtime. The
' instance checks read Leader, Companions, Binding and the two companion lists, and each one scans
' in order and returns on the first ped that qualifies. Most static wrappers take Object and cast
' it with DirectCast, so a value of the wrong type raises InvalidCastException instead of yielding
' a default. PedConfig is a bag of public tuning fields with one DefaultTuning value shared by
' every instance.
Imports System.Math
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Audio
Imports PedOutfits

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Partial Private Class CargoItem

        ''' <summary>
        ''' Returns True when the subject passes NativeBridge.IsVehicleEntity and one of its seats
        ''' holds a valid ped that is either the Leader or has its handle in Companions. Any other
        ''' subject returns False at once, before the DirectCast to Vehicle can fail.
        ''' </summary>
        Private Function ScanVehicleSeats(subject As Entity) As Boolean
            Dim ped As Ped
            Dim vehicle As Vehicle
            If Not NativeBridge.IsVehicleEntity(subject) Then
                Return False
            End If
            vehicle = DirectCast(subject, Vehicle)
            ped = Nothing
            ' VehicleSeat uses -1 for the driver, so this range checks the driver and passenger
            ' indices 0 through 14, sixteen seats in all.
            For seat As Short = -1 To 14
                ped = DirectCast(GetPedOnSeat2(vehicle, CType(seat, VehicleSeat)), Ped)
                ' Validity is checked before the ped is compared or its handle read, so a seat
                ' that yields no usable ped is skipped rather than passed on to the handle lookup.
                If IsPedValid(ped) Then
                    ' The leader test runs first, so a car driven by the leader matches without
                    ' any search of Companions.
                    If IsSameEntity(ped, Leader) Then
                        Return True
                    End If
                    If NativeBridge.ContainsPedHandle(Companions, GetHandle(ped)) Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Looks for another companion whose Blip field refers to the subject, and reports a match
        ''' only while the subject's health is below 500.
        ''' </summary>
        Private Function HasNearbyCompanion(subject As Entity) As Boolean
            Dim members As List(Of PedState)
            members = New List(Of PedState)
            ' Binding's state picks the pool: paused searches only _allCompanions, ragdolled
            ' searches only _activeCompanions, and any other state searches both. A member found
            ' in both lists is visited twice, which cannot change the result because the first
            ' match returns.
            If DirectCast(Binding, PedState).IsPaused2 Then
                members.AddRange(_allCompanions)
            ElseIf DirectCast(Binding, PedState).IsRagdolled Then
                members.AddRange(_activeCompanions)
            Else
                members.AddRange(_allCompanions)
                members.AddRange(_activeCompanions)
            End If

            For Each member As PedState In members
                Try
                    ' Binding is skipped so the companion this item is bound to never counts as a
                    ' match on its own blip.
                    If member IsNot Binding Then
                        If IsSameEntity(member.Blip, subject) Then
                            ' A subject at 300 health returns True here, while one at 500 or more
                            ' falls through and the scan moves on to the next member.
                            If GetHealth(subject) < 500 Then
                                Return True
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            Return False
        End Function

        ''' <summary>
        ''' Reports whether the leader or any companion stands within radius of the point, with the
        ''' boundary included. With radius 5, a ped exactly 5.0 away counts.
        ''' </summary>
        Private Function AnyPedNearPoint(point As Vector3, radius As Double) As Boolean
            Dim peds As List(Of Ped)
            peds = New List(Of Ped)
            ' The leader is added only if valid, while Companions is added unchecked, so a failed
            ' position read on one of them is absorbed by the Try below.
            If IsPedValid(Leader) Then
                peds.Add(DirectCast(Leader, Ped))
            End If
            peds.AddRange(Companions)
            For Each member As Entity In peds
                Try
                    Dim position As Vector3 = GetPosition(member)
                    If position.DistanceTo(point) <= radius Then
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next
            Return False
        End Function

        ''' <summary>
        ''' Returns the first member whose Target is the subject, or Nothing. Active companions go
        ''' in first, so when both lists hold a match the active one wins.
        ''' </summary>
        Private Function FindMemberFor(subject As Entity) As PedState
            Dim members As List(Of PedState)
            members = New List(Of PedState)
            members.AddRange(_activeCompanions)
            members.AddRange(_allCompanions)
            For Each member As PedState In members
                If IsSameEntity(member.Target, subject) Then
                    Return member
                End If
            Next
            Return Nothing
        End Function

        Friend Shared Function GetZeroVector() As Vector3
            Return Vector3.Zero
        End Function

        Friend Shared Function GetCurrentTime() As Date
            Return Now
        End Function

        ''' <summary>
        ''' Delegates to the VB runtime string comparison, which returns a negative number, zero or
        ''' a positive number. With textCompare True, "abc" and "ABC" compare as 0.
        ''' </summary>
        Friend Shared Function CompareStrings(value As Object, other As Object, textCompare As Boolean) As Integer
            Return Microsoft.VisualBasic.CompilerServices.Operators.CompareString(CStr(value), CStr(other), textCompare)
        End Function

        Friend Shared Function CreatePed(model As Model, position As Vector3) As Object
            Return World.CreatePed(model, position)
        End Function

        Friend Shared Sub Wait2(milliseconds As Integer)
            Script.Wait(milliseconds)
        End Sub

        ''' <summary>
        ''' The value must be an Entity. DirectCast does no conversion, so any other type throws.
        ''' </summary>
        Friend Shared Function GetPosition(value As Object) As Vector3
            Return DirectCast(value, Entity).Position
        End Function

        Friend Shared Function GetWorldUp() As Vector3
            Return Vector3.WorldUp
        End Function

        ''' <summary>
        ''' Scales each component, so (1, 2, 0) with factor 2 gives (2, 4, 0).
        ''' </summary>
        Friend Shared Function ScaleVector(vector As Vector3, factor As Single) As Vector3
            Return vector * factor
        End Function

        Friend Shared Function GetNextStreetPosition(position As Vector3) As Vector3
            Return World.GetNextPositionOnStreet(position)
        End Function

        Friend Shared Sub SetPosition(value As Object, position As Vector3)
            DirectCast(value, Entity).Position = position
        End Sub

        ''' <summary>
        ''' Despite the name, this casts to OutfitLibrary.OutfitEntry and reapplies its components.
        ''' </summary>
        Friend Shared Sub ResetTask(value As Object)
            DirectCast(value, OutfitLibrary.OutfitEntry).ApplyComponents()
        End Sub

        Friend Shared Function CreateBlip(value As Object) As Object
            Return DirectCast(value, Entity).AddBlip()
        End Function

        ''' <summary>
        ''' Casts to Ped first, so only a ped, not any entity, can become a native call argument
        ''' here.
        ''' </summary>
        Friend Shared Function ToInputArgument(value As Object) As Object
            Return CType(DirectCast(value, Ped), InputArgument)
        End Function

        Friend Shared Function DoubleToArgument(value As Double) As Object
            Return CType(value, InputArgument)
        End Function

        ''' <summary>
        ''' The arguments must already be an InputArgument array, for example built from
        ''' ToInputArgument and DoubleToArgument results. A plain Object array fails the cast.
        ''' </summary>
        Friend Shared Sub CallNative(hash As Hash, arguments As Object)
            [Function].Call(hash, DirectCast(arguments, InputArgument()))
        End Sub

        ''' <summary>
        ''' Returns the StringTable entry for the integer key, not a world entity.
        ''' </summary>
        Friend Shared Function GetEntityByHandle(value As Integer) As Object
            Return Localization.StringTable.GetString(value)
        End Function

        ''' <summary>
        ''' IsContextEmpty and GetContext both read SharedState, and GetContext's cast only holds
        ''' while SharedState is a CargoItem or Nothing.
        ''' </summary>
        Friend Shared Function IsContextEmpty() As Boolean
            Return SharedState Is Nothing
        End Function

        Friend Shared Function GetContext() As CargoItem
            Return DirectCast(SharedState, CargoItem)
        End Function

        ''' <summary>
        ''' Returns whatever NativeBridge.IsEntityDead2 reports for the value.
        ''' </summary>
        Friend Shared Function IsTrackedEntity(value As Object) As Boolean
            Return NativeBridge.IsEntityDead2(value)
        End Function

        Friend Shared Sub RemoveBlip(value As Object)
            DirectCast(value, Blip).Remove()
        End Sub

        Friend Shared Function IsPedValid(value As Object) As Boolean
            Return NativeBridge.IsEntityValid(value)
        End Function

        Friend Shared Sub ResetMember(value As Object)
            DirectCast(value, PedState).ConfigurePed()
        End Sub

        Friend Shared Sub ClearEntityList(value As Object)
            DirectCast(value, List(Of Entity)).Clear()
        End Sub

        Friend Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Object
            Return World.GetNearbyEntities(position, radius)
        End Function

        Friend Shared Function GetHandle(value As Object) As Integer
            Return DirectCast(value, Entity).Handle
        End Function

        Friend Shared Function IsAttachedTo2(value As Object, other As Object) As Boolean
            Return DirectCast(value, Entity).IsAttachedTo(DirectCast(other, Entity))
        End Function

        Friend Shared Function IsAlive(value As Object) As Boolean
            Return DirectCast(value, Entity).IsAlive
        End Function

        ''' <summary>
        ''' ClearErrorState and SetErrorState drive the VB runtime Err object: Set stores the given
        ''' exception there, and Clear resets it.
        ''' </summary>
        Friend Shared Sub ClearErrorState()
            Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError()
        End Sub

        ''' <summary>
        ''' Returns the NativeBridge vehicle test result, the same check ScanVehicleSeats uses as
        ''' its guard.
        ''' </summary>
        Friend Shared Function IsActivePed(value As Object) As Boolean
            Return NativeBridge.IsVehicleEntity(value)
        End Function

        Friend Shared Function IsEntityVisible(value As Object) As Boolean
            Return DirectCast(value, Entity).IsVisible
        End Function

        Friend Shared Sub SetEntityVisible(value As Object, visible As Boolean)
            DirectCast(value, Entity).IsVisible = visible
        End Sub

        Friend Shared Function GetHealth(value As Object) As Integer
            Return DirectCast(value, Entity).Health
        End Function

        Friend Shared Sub SetHealth(value As Object, health As Integer)
            DirectCast(value, Entity).Health = health
        End Sub

        Friend Shared Function GetPedTask(value As Object) As Object
            Return DirectCast(value, Ped).Task
        End Function

        Friend Shared Function IsEntityDead(value As Object) As Boolean
            Return DirectCast(value, Entity).IsDead
        End Function

        Friend Shared Function GetPlayer() As Object
            Return Game.Player
        End Function

        Friend Shared Function IsSameEntity(value As Object, other As Object) As Boolean
            Return NativeBridge.IsSameEntity(value, other)
        End Function

        Friend Shared Function GetPlayerCharacter(value As Object) As Object
            Return DirectCast(value, Player).Character
        End Function

        Friend Shared Function GetCameraPosition() As Vector3
            Return GameplayCamera.Position
        End Function

        ''' <summary>
        ''' Returns the member's HasFailed result, so True means HasFailed reported True.
        ''' </summary>
        Friend Shared Function IsMemberReady(value As Object) As Boolean
            Return DirectCast(value, PedState).HasFailed()
        End Function

        Friend Shared Sub ClearAllTasks(value As Object)
            DirectCast(value, Tasks).ClearAllImmediately()
        End Sub

        Friend Shared Function AddVectors(first As Vector3, second As Vector3) As Vector3
            Return first + second
        End Function

        ''' <summary>
        ''' Returns the NativeBridge ped test result for the value.
        ''' </summary>
        Friend Shared Function IsLoadedModel(value As Object) As Boolean
            Return NativeBridge.IsPedEntity(value)
        End Function

        Friend Shared Function GetCurrentVehicle(value As Object) As Object
            Return DirectCast(value, Ped).CurrentVehicle
        End Function

        Friend Shared Function ProjectToGround(position As Vector3) As Vector3
            Return NativeBridge.SnapPointToGround(position)
        End Function

        Friend Shared Function IsPedRagdoll(value As Object) As Boolean
            Return DirectCast(value, Ped).IsRagdoll
        End Function

        ''' <summary>
        ''' ActivateMember runs ClearState on the PedState, and DeactivateMember below runs
        ''' UpdateMovement.
        ''' </summary>
        Friend Shared Sub ActivateMember(value As Object)
            DirectCast(value, PedState).ClearState()
        End Sub

        Friend Shared Function IsPedGettingUp(value As Object) As Boolean
            Return DirectCast(value, Ped).IsGettingUp
        End Function

        Friend Shared Sub DeactivateMember(value As Object)
            DirectCast(value, PedState).UpdateMovement()
        End Sub

        ''' <summary>
        ''' Returns NativeBridge.RotationToDirection of the vector.
        ''' </summary>
        Friend Shared Function GetGroundPosition(vector As Vector3) As Vector3
            Return NativeBridge.RotationToDirection(vector)
        End Function

        Friend Shared Function AreVectorsDifferent(first As Vector3, second As Vector3) As Boolean
            Return first <> second
        End Function

        ''' <summary>
        ''' Passes the vector and amount to NativeBridge.WithRotation and returns its result.
        ''' </summary>
        Friend Shared Function OffsetVector(vector As Vector3, amount As Double) As Vector3
            Return NativeBridge.WithRotation(vector, amount)
        End Function

        Friend Shared Function GetVelocity(value As Object) As Vector3
            Return DirectCast(value, Entity).Velocity
        End Function

        Friend Shared Function AbsFloat(number As Single) As Single
            Return Abs(number)
        End Function

        Friend Shared Function GetWorldDown() As Vector3
            Return Vector3.WorldDown
        End Function

        ''' <summary>
        ''' Casts a capsule of the given radius from source to destination, with ignoreEntity cast
        ''' to Entity so the sweep can leave that entity out.
        ''' </summary>
        Friend Shared Function CastCapsuleRay(source As Vector3, destination As Vector3, radius As Single, options As IntersectOptions, ignoreEntity As Object) As RaycastResult
            Return World.RaycastCapsule(source, destination, radius, options, DirectCast(ignoreEntity, Entity))
        End Function

        Friend Shared Function SubtractVectors(first As Vector3, second As Vector3) As Vector3
            Return first - second
        End Function

        Friend Shared Function NormalizeVector(vector As Vector3) As Vector3
            Return Vector3.Normalize(vector)
        End Function

        Friend Shared Function GetVectorHeading(vector As Vector3) As Double
            Return NativeBridge.GetHeading(vector)
        End Function

        ''' <summary>
        ''' Builds the vector with NativeBridge.FromHeading, the counterpart of GetVectorHeading
        ''' above.
        ''' </summary>
        Friend Shared Function CreateVectorFromDouble(number As Double) As Vector3
            Return NativeBridge.FromHeading(number)
        End Function

        Friend Shared Function MinFloat(first As Single, second As Single) As Single
            Return Min(first, second)
        End Function

        Friend Shared Function MaxFloat(first As Single, second As Single) As Single
            Return Max(first, second)
        End Function

        Friend Shared Function AbsDouble(number As Double) As Double
            Return Abs(number)
        End Function

        Friend Shared Function MaxDouble(first As Double, second As Double) As Double
            Return Max(first, second)
        End Function

        Friend Shared Function GetRelativeBack() As Vector3
            Return Vector3.RelativeBack
        End Function

        Friend Shared Function GetWorldOffset(value As Object, offset As Vector3) As Vector3
            Return DirectCast(value, Entity).GetOffsetInWorldCoords(offset)
        End Function

        Friend Shared Function MinDouble(first As Double, second As Double) As Double
            Return Min(first, second)
        End Function

        Friend Shared Sub SetVelocity(value As Object, velocity As Vector3)
            DirectCast(value, Entity).Velocity = velocity
        End Sub

        Friend Shared Sub ApplyForce2(value As Object, force As Vector3)
            DirectCast(value, Entity).ApplyForce(force)
        End Sub

        Friend Shared Sub SetAlwaysKeepTask(value As Object, keepTask As Boolean)
            DirectCast(value, Ped).AlwaysKeepTask = keepTask
        End Sub

        Friend Shared Sub RunToPosition(value As Object, position As Vector3)
            DirectCast(value, Tasks).RunTo(position)
        End Sub

        Friend Shared Sub TurnToPosition(value As Object, position As Vector3)
            DirectCast(value, Tasks).TurnTo(position)
        End Sub

        Friend Shared Function AreVectorsEqual(first As Vector3, second As Vector3) As Boolean
            Return first = second
        End Function

        ''' <summary>
        ''' GetCount, NextRandom and RemoveAtIndex expect a List(Of Behavior) or a Random, and are
        ''' typically used together to pick and drop a random entry.
        ''' </summary>
        Friend Shared Function GetCount(value As Object) As Integer
            Return DirectCast(value, List(Of Behavior)).Count
        End Function

        ''' <summary>
        ''' The upper bound is exclusive, so (0, 3) yields 0, 1 or 2. A minValue above maxValue
        ''' throws.
        ''' </summary>
        Friend Shared Function NextRandom(value As Object, minValue As Integer, maxValue As Integer) As Integer
            Return DirectCast(value, Random).Next(minValue, maxValue)
        End Function

        ''' <summary>
        ''' Later items shift down by one. An index outside 0 to Count - 1 throws.
        ''' </summary>
        Friend Shared Sub RemoveAtIndex(value As Object, index As Integer)
            DirectCast(value, List(Of Behavior)).RemoveAt(index)
        End Sub

        Friend Shared Function GetPedOnSeat2(value As Object, seat As VehicleSeat) As Object
            Return DirectCast(value, Vehicle).GetPedOnSeat(seat)
        End Function

        Friend Shared Sub SetErrorState(value As Object)
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(DirectCast(value, Exception))
        End Sub
    End Class

    Partial Private Class PedConfig
        ''' <summary>
        ''' The fields are public and unvalidated, so any range such as MinDistance not exceeding
        ''' MaxDistance is up to the code that fills them.
        ''' </summary>
        Public Label As Object
        Public MaxPeds As Integer
        Public RetryDelayMs As Integer
        Public MinDistance As Double
        Public MaxDistance As Double
        Public SearchRadius As Double
        Public Intensity As Double
        ''' <summary>
        ''' Being Shared, this one value is seen by all PedConfig instances, and its Object type
        ''' means readers must cast it.
        ''' </summary>
        Friend Shared DefaultTuning As Object
    End Class
End Class
End Namespace
