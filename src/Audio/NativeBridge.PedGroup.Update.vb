' UpdateCrowd is one repeated tick for a PedGroup. It first throws when Vehicle, Pedestrian, every
' member of Members or Gunner fails its check, which cuts the tick short. It then runs up to three
' stages: a Pedestrian task refresh when Phase lands on 0 or 1000; a pass over Members, paced by
' MinWaitMs since LastCheck, that feeds natives a target derived from a drifting Offset near
' Gunner; and, in the esperando_o_player_entrar_no_veiculo mode, a 200 ms re-issue for members and
' Pedestrian. Offset, MemberFlags and the timestamps carry state between calls, so the method
' depends on being called over and over.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        Partial Public Class PedGroup
            ''' <summary>
            ''' Start of the current window in the LastIndex gate below. As a Date field it starts
            ''' at the Date default, so the first gated calls already find the window expired.
            ''' </summary>
            Private PauseTime As Date

            Public Sub UpdateCrowd()
                Dim aliveCount As Short
                Dim position As Vector3
                Dim entityModel As Model
                Dim height As Double
                Dim elapsed As TimeSpan
                Dim current As Date
                Dim distance As Double
                Dim target As Vector3
                Dim destination As Vector3

                ' Phase moves by MaxAttempts per call and wraps to 0 once it passes 1000. With
                ' MaxAttempts = 100 it goes 100, 200 … 1000, then 1100 becomes 0.
                Phase += MaxAttempts
                If Phase > 1000 Then
                    Phase = 0
                End If
                ' A tick goes ahead only when Phase is a multiple of MaxAttempts.
                If Phase Mod MaxAttempts <> 0 Then
                    Exit Sub
                End If

                ' Vehicle failures throw ToText(4), a missing or dead Pedestrian throws CStr(1),
                ' an empty crowd throws ToText(2) and Gunner failures throw ToText(3). Each throw
                ' skips the rest of the tick.
                If Not IsEntityValid(Vehicle) Then Throw New Exception(ToText(4))
                If GetPetrolTankHealth(Vehicle) < 0 Then Throw New Exception(ToText(4))
                If GetHealth(Vehicle) < 0 Then Throw New Exception(ToText(4))
                If Not NativeBridge.IsEntityValid(Pedestrian) OrElse IsEntityDead(Pedestrian) Then
                    Throw New Exception(CStr(1))
                End If

                ' Counts members that are valid and not dead. A member whose checks raise an
                ' exception is not counted and does not stop the loop.
                aliveCount = 0
                For Each member As Ped In Members
                    Try
                        If IsEntityValid(member) Then
                            If Not IsEntityDead(member) Then
                                aliveCount = CShort(aliveCount + 1)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
                If aliveCount = 0 Then Throw New Exception(ToText(2))

                ' Gunner must be valid. Only when it is a ped must it also be alive.
                If Not IsEntityValid(Gunner) Then Throw New Exception(ToText(3))
                If NativeBridge.IsPedEntity(Gunner) Then
                    If Not IsEntityAlive(Gunner) Then Throw New Exception(ToText(3))
                End If

                ' Runs when Phase is 0 or 1000. With MaxAttempts = 100 that is the 10th and 11th
                ' call of each 11-call cycle, two ticks in a row.
                If Phase Mod 1000 = 0 Then
                    position = GetPosition(Gunner)
                    ' A Gunner more than 500 units from Vehicle ends the group just like a dead
                    ' Gunner does.
                    If position.DistanceTo(CType(Vehicle, Entity).Position) > 500.0F Then
                        Throw New Exception(ToText(3))
                    End If
                    entityModel = GetModel(Gunner)
                    If entityModel.IsPed Then
                        If CType(Gunner, Entity).Health < 0 Then Throw New Exception(ToText(3))
                    End If
                    ' Resets Pedestrian and marks its task to be kept before either native call
                    ' below gives it a new task.
                    NativeBridge.ResetPedState(Pedestrian)
                    SetAlwaysKeepTask(Pedestrian, True)
                    entityModel = GetModel(Vehicle)
                    If entityModel.IsHelicopter Then
                        ' Height of Gunner above the ground point found from one unit over its
                        ' position. Under 30 the value becomes _fadeRatio; otherwise it becomes 5.
                        height = GetPosition(Gunner).Z - DropToGround(GetPosition(Gunner) + GetWorldUp()).Z
                        If height < 30 Then
                            height = NativeBridge._fadeRatio
                        Else
                            height = 5
                        End If
                        GTA.Native.Function.Call(CType(12430974951581855136UL, Hash), ToPedArg(Pedestrian), CType(Gunner, Entity),
                                                 ToDoubleArg(25.0), ToDoubleArg(25.0), ToDoubleArg(height))
                    ElseIf Mode <> NativeBridge.SpawnMode.esperando_o_player_entrar_no_veiculo Then
                        ' For vehicles that are not helicopters, the waiting-for-vehicle mode gets
                        ' no task here. The 200 ms stage below issues the same hash for it
                        ' instead.
                        CallNative(CType(10688258585250325882UL, Hash), New InputArgument() {ToPedArg(Pedestrian), ToVehicleArg(Vehicle),
                                   ToEntityArg(Gunner), 6, ToDoubleArg(40.0), ToIntArg(262144), ToDoubleArg(40.0), ToDoubleArg(40.0), ToIntArg(1)})
                    End If
                End If

                ' A LastIndex of -1 turns the gate off. A LastIndex of 0 blocks every tick past
                ' this point. A positive LastIndex lets ticks through only within LastIndex ms of
                ' PauseTime.
                If LastIndex <> -1 Then
                    Dim paused As Boolean = True
                    If LastIndex > 0 Then
                        current = GetNow()
                        elapsed = current.Subtract(PauseTime)
                        paused = elapsed.TotalMilliseconds >= LastIndex
                    End If
                    ' While blocked, PauseTime reopens the window only after ActionStartTime is
                    ' more than Duration ms old. With LastIndex 3000 and Duration 5000, ticks run
                    ' for 3 s, then stop for about 5 s.
                    If paused Then
                        current = GetNow()
                        elapsed = current.Subtract(ActionStartTime)
                        If elapsed.TotalMilliseconds > Duration Then
                            PauseTime = GetNow()
                        End If
                        Exit Sub
                    End If
                End If

                ' Each tick that gets through the gate stamps ActionStartTime, which the Duration
                ' test above measures from.
                ActionStartTime = GetNow()
                current = GetNow()
                elapsed = current.Subtract(LastCheck)
                If elapsed.TotalMilliseconds > MinWaitMs Then
                    ' Stamping DeadlineTime here leaves the 200 ms stage below no time to fire on
                    ' the same tick.
                    DeadlineTime = GetNow()
                    For Each member As Ped In Members
                        Try
                            If IsEntityValid(member) Then
                                If IsEntityAlive(member) Then
                                    position = GetPosition(member)
                                    ' A member qualifies when it is within 150 units of
                                    ' TargetEntity and the first check passes. In the
                                    ' waiting-for-vehicle mode, the second check can also pass it.
                                    If position.DistanceTo(GetPosition(TargetEntity)) < 150.0F AndAlso
                                       (GTA.Native.Function.Call(Of Boolean)(CType(173335856089985402UL, Hash), ToPedArg(member), CType(TargetEntity, Entity)) OrElse
                                        (Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_no_veiculo AndAlso
                                         GTA.Native.Function.Call(Of Boolean)(CType(18221554983472701868UL, Hash), ToPedArg(member), CType(TargetEntity, Entity)))) Then
                                        ' A set flag means the member had dropped out, so Offset
                                        ' restarts from a point Around Gunner at radius 5.
                                        ' MemberFlags shares indexes with Members, and IndexOf
                                        ' finds the first slot if a ped appears twice.
                                        If MemberFlags(Members.IndexOf(member)) Then
                                            MemberFlags(Members.IndexOf(member)) = False
                                            position = GetPosition(Gunner)
                                            Offset = position.Around(5.0F)
                                        End If
                                        If Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_no_veiculo Then
                                            CallNative(CType(11152451949107533993UL, Hash), New InputArgument() {ToPedArg(member), ToIntArg(1566631136)})
                                        ElseIf Mode = NativeBridge.SpawnMode.NONE Then
                                            CallNative(CType(11152451949107533993UL, Hash), New InputArgument() {ToPedArg(member), -1857128337})
                                        Else
                                            CallNative(CType(11152451949107533993UL, Hash), New InputArgument() {ToPedArg(member), ToIntArg(-1857128337)})
                                        End If
                                        GTA.Native.Function.Call(CType(10888921553773003503UL, Hash), ToPedArg(member), ToIntArg(1))
                                        ' Offset closes the fraction Chance of its gap to Gunner.
                                        ' With Chance 0.25, an Offset 8 units away ends up 6 units
                                        ' away. Because Offset is shared, every qualifying member
                                        ' moves it again in the same pass.
                                        Offset += ScaleVector(SubtractVectors(GetPosition(Gunner), Offset), CSng(Chance))
                                        target = Offset.Around(0.2F)
                                        GTA.Native.Function.Call(CType(5877331030622116717UL, Hash), ToPedArg(member), target.X,
                                                                 ToFloatArg(target.Y), ToFloatArg(target.Z), ToDoubleArg(100.0))
                                        If Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_na_area_para_defender OrElse
                                           Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_a_distancia_para_atirar Then
                                            ' direction is the unit vector from Vehicle toward
                                            ' Gunner, and origin lies 2 units along it from
                                            ' Vehicle.
                                            Dim direction As Vector3 = NormalizeVector(SubtractVectors(GetPosition(Gunner), GetPosition(Vehicle)))
                                            Dim forward As Vector3 = GetForwardVector(CType(Vehicle, Entity).Rotation)
                                            ' Both vectors are unit length, so difference.Length()
                                            ' equals sqrt(2 − 2cosθ) for the angle θ between them.
                                            Dim difference As Vector3 = SubtractVectors(direction, forward)
                                            Dim origin As Vector3 = AddVectors(GetPosition(Vehicle), ScaleVector(direction, 2.0F))
                                            If Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_na_area_para_defender Then
                                                ' A length under 0.65 means Gunner is within about
                                                ' 38° of Vehicle's forward. Only then does LastCheck
                                                ' advance, holding off the next pass for MinWaitMs.
                                                If difference.Length() < 0.65 Then
                                                    LastCheck = GetNow()
                                                    GTA.Native.Function.Call(CType(9689024882534281004UL, Hash), ToFloatArg(origin.X), ToFloatArg(origin.Y),
                                                                             ToFloatArg(origin.Z), target.X, ToFloatArg(target.Y), ToFloatArg(target.Z),
                                                                             ToIntArg(1), ToIntArg(1), ToIntArg(FormationSlot), member, 1, ToIntArg(1),
                                                                             ToDoubleArg(2000.0))
                                                End If
                                            ElseIf Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_a_distancia_para_atirar Then
                                                ' The stricter 0.3 bound means an angle of about
                                                ' 17°.
                                                If difference.Length() < 0.3 Then
                                                    LastCheck = GetNow()
                                                    CallNative(CType(8416553235441156842UL, Hash), New InputArgument() {ToPedArg(member), ToIntArg(0),
                                                               ToFloatArg(target.X), ToFloatArg(target.Y), target.Z})
                                                End If
                                            End If
                                        Else
                                            ' In the other modes LastCheck always advances. The
                                            ' waiting-for-vehicle mode skips this native because
                                            ' the 200 ms stage handles those members.
                                            LastCheck = GetNow()
                                            If Mode <> NativeBridge.SpawnMode.esperando_o_player_entrar_no_veiculo Then
                                                CallNative(CType(8416553235441156842UL, Hash), New InputArgument() {ToPedArg(member), ToIntArg(0),
                                                           target.X, ToFloatArg(target.Y), ToFloatArg(target.Z)})
                                            End If
                                        End If
                                    Else
                                        ' A member that fails the range or the checks gets its
                                        ' flag set, so the next time it qualifies its Offset
                                        ' restarts near Gunner.
                                        MemberFlags(Members.IndexOf(member)) = True
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If

                current = Now
                elapsed = current.Subtract(DeadlineTime)
                ' This stage runs only when at least 200 ms have passed since DeadlineTime and the
                ' mode is the waiting-for-vehicle one. It restamps DeadlineTime each time it runs.
                If elapsed.TotalMilliseconds > 200 Then
                    DeadlineTime = GetNow()
                    If Mode = NativeBridge.SpawnMode.esperando_o_player_entrar_no_veiculo Then
                        position = GetPosition(Gunner)
                        distance = position.DistanceTo(GetPosition(Vehicle))
                        ' Members are re-issued only when Gunner is within 50 units of Vehicle.
                        ' The Pedestrian check below runs at any distance.
                        If distance < 50 Then
                            For Each member As Ped In Members
                                Try
                                    If NativeBridge.IsEntityValid(member) Then
                                        If IsEntityAlive(member) Then
                                            If MemberFlags(Members.IndexOf(member)) Then
                                                MemberFlags(Members.IndexOf(member)) = False
                                                position = GetPosition(Gunner)
                                                Offset = position.Around(5.0F)
                                            End If
                                            CallNative(CType(10888921553773003503UL, Hash), New InputArgument() {member, ToIntArg(1)})
                                            ' Here Offset always closes half its gap to Gunner. An
                                            ' Offset 8 units away ends up 4 units away.
                                            Offset = AddVectors(Offset, ScaleVector(SubtractVectors(CType(Gunner, Entity).Position, Offset), 0.5F))
                                            destination = Offset.Around(0.2F)
                                            ' A Gunner that is a ped is passed as an entity.
                                            ' Otherwise the native gets the destination point
                                            ' raised by one unit.
                                            If NativeBridge.IsPedEntity(Gunner) Then
                                                CallNative(CType(16436033458109198487UL, Hash), New InputArgument() {ToPedArg(member), ToEntityArg(Gunner)})
                                            Else
                                                CallNative(CType(4934852959810141199UL, Hash), New InputArgument() {member, ToFloatArg(destination.X),
                                                           ToFloatArg(destination.Y), destination.Z + 1.0F})
                                            End If
                                        End If
                                    End If
                                Catch ex As Exception
                                End Try
                            Next
                        End If
                        ' Pedestrian is re-tasked whenever Gunner lies outside 15–30 units from
                        ' Vehicle or Pedestrian fails the second check against TargetEntity.
                        If distance < 15 OrElse distance > 30 OrElse
                           Not GTA.Native.Function.Call(Of Boolean)(CType(18221554983472701868UL, Hash), CType(Pedestrian, Ped), ToEntityArg(TargetEntity)) Then
                            CallNative(CType(10688258585250325882UL, Hash), New InputArgument() {ToPedArg(Pedestrian), ToVehicleArg(Vehicle),
                                       ToEntityArg(Gunner), ToIntArg(6), ToDoubleArg(40.0), ToIntArg(262144), ToDoubleArg(20.0), ToDoubleArg(20.0), ToIntArg(1)})
                        End If
                    End If
                End If
            End Sub
        End Class
    End Class
End Namespace
