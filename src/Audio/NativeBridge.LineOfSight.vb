' Answers three questions about peds through NativeBridge helpers: a damage tier for an entity,
' whether a viewer can see a target, and which vehicle seat a ped occupies. Each falls back to a
' fixed result (1, False or VehicleSeat.Any) when an entity is missing or no match is found.
Imports GTA
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

    Public Shared Function TrackEntity(item As Object) As Integer
        ' Missing entities, non-peds and dead peds all get tier 1, before any record lookup.
        If DoesEntityExist(item) Then
            If IsEntityAPed(item) Then
                If IsEntityDead3(item) Then
                    Return 1
                End If

                ' A stored record matched by entity handle is preferred; otherwise a fresh DamageTier
                ' is built each call and never added to the list.
                For Each c As DamageTier In _groupRecords
                    If c.EntityHandle = GetEntityHandle(item) Then
                        Return GetDamageTier(c)
                    End If
                Next

                Return GetDamageTier(New DamageTier(CType(item, Entity)))
            Else
                Return 1
            End If
        Else
            Return 1
        End If
    End Function

    Public Shared Function CanSeePed(viewer As Object, target As Object, Optional part As Double = 1) As Boolean
        Dim dir As Vector3
        Dim fDir As Double
        Dim sDir As Double
        Dim h As Vector3
        Dim ray As Entity

        ' A ped inside a vehicle is swapped for that vehicle, so a ray that hits the vehicle body
        ' counts as seeing the ped.
        If IsPedEntity(target) AndAlso IsEntityValid(GetPedCurrentVehicle(CType(target, Ped))) Then
            target = GetPedCurrentVehicle(CType(target, Ped))
        End If

        dir = GetEntityOffsetInWorld(viewer, GetZeroVector())

        ' Rays fan out in a grid: three heights (-0.45, 0, 0.45) times sideways offsets stepping
        ' 0.2 from -0.5. Each ray ends part units ahead of the viewer. The first ray that hits the
        ' target returns True.
        fDir = -0.45
        While fDir <= 0.45
            sDir = -0.5
            While sDir <= 0.5
                h = GetEntityOffsetInWorld(viewer, AddVectors(GetRelativeFrontVector() * CSng(part) + ScaleVector(Vector3.RelativeLeft, CSng(sDir)), ScaleVector(Vector3.RelativeTop, CSng(fDir))))
                ray = RaycastEntity(dir, h, 2, CType(viewer, Entity), 0)

                If DoesEntityExist(ray) AndAlso GetEntityHandle(ray) = GetEntityHandle(target) Then
                    Return True
                End If

                sDir += 0.2
            End While

            fDir += 0.45
        End While

        Return False
    End Function

    Public Shared Function FindPedSeat(occupant As Object) As VehicleSeat
        Dim vs As VehicleSeat
        Dim s As Short

        If DoesEntityExist(occupant) AndAlso DoesEntityExist(CType(occupant, Ped).CurrentVehicle) Then
            ' Seat indices from -1 up to 20 are probed in order, and the first seat holding this
            ' ped wins.
            s = -1
            While s <= 20
                Try
                    If IsEntityValid(CType(occupant, Ped).CurrentVehicle.GetPedOnSeat(CType(CInt(s), VehicleSeat))) Then
                        If GetEntityHandle(GetPedOnSeat3(CType(occupant, Ped).CurrentVehicle, CType(s, VehicleSeat))) = GetEntityHandle(occupant) Then
                            vs = CType(s, VehicleSeat)
                            Return vs
                        End If
                    End If
                Catch ex As Exception
                End Try

                s += 1S
            End While
        End If

        ' Reached when there is no vehicle or no seat matched.
        vs = VehicleSeat.Any
        Return vs
    End Function

End Class
End Namespace
