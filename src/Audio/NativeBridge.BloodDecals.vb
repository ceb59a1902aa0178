' Wraps hash-addressed native game calls in shared helpers that turn loosely typed Object
' arguments into Ped, Entity and typed InputArgument values. Two sequence routines first call
' PlayPedAnimation with strings fetched by numeric id, then repeat one native call over a grid of
' coordinate pairs. FindPedByName keeps a shared list of MenuItem entries that it searches and
' grows. The two attach helpers check ragdoll state in opposite directions, and
' ProjectToGroundPosition reads its results through shared output argument fields. Angle
' arithmetic and a guarded prop-clearing loop finish the set.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
    Partial Public Class NativeBridge

        ''' <summary>
        ''' Shared cache that FindPedByName searches by label and appends to. Nothing here removes
        ''' entries, so a name added once resolves to the same entry for the rest of the process.
        ''' </summary>
        Private Shared api As List(Of MenuItem)

        Public Shared Sub ApplyEntityImpulse(entity As Object, amount As Double)
            ' The entity and amount vary per call. Every argument after amount is fixed at -1, so
            ' callers cannot change those values.
            CallNative(CType(17789058621623892239UL, Hash), New InputArgument() {ToEntityArg(entity), amount, -1.0F, -1.0F, ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F), ToFloatArg(-1.0F)})
        End Sub

        Public Shared Sub SetEntityVisibility(entity As Object, Optional toggle As Boolean = True, Optional flag As Boolean = True)
            CallNative(CType(1914599121192125055UL, Hash), New InputArgument() {ToEntityArg(entity), toggle, ToBoolArg(flag)})
        End Sub

        Public Shared Sub ResetPedState2(character As Object)
            CallNative(CType(10367891578892343319UL, Hash), New InputArgument() {CType(character, Ped)})
        End Sub

        Public Shared Sub PlayPedAnimation(character As Object, animation As Object, Optional speed As Double = 1, Optional blendRate As Double = 1)
            Native.Function.Call(CType(5106960513763051839UL, Hash), CType(character, Ped), CStr(animation), speed, blendRate)
        End Sub

        Public Shared Sub PlayPedAnimationSequence(character As Object)
            Dim progressY As Double
            Dim progressX As Double

            ' The five animations are requested one after another with no wait between them,
            ' before the grid pass begins.
            Call PlayPedAnimation(character, GetText(23200), 1, 1)
            Call PlayPedAnimation(character, GetText(23222), 1, 1)
            Call PlayPedAnimation(character, GetText(23266), 1, 1)
            Call PlayPedAnimation(character, GetText(23292), 1, 1)
            Call PlayPedAnimation(character, GetText(23330), 1, 1)

            ' Do...Loop While runs each body at least once. Rows step from 0.4 by 0.03 while at
            ' most 0.6, which gives 0.4 through 0.58, or 7 rows. Columns step from 0.65 by 0.03
            ' while at most 0.865, which gives 0.65 through 0.86, or 8 columns. That makes 56
            ' candidate points.
            progressY = 0.4
            Do
                progressX = 0.65
                Do
                    ' Each grid point is issued independently with probability 0.7, so a typical
                    ' run hits about 39 of the 56 points, and the pattern differs between calls.
                    If CType(GetSharedRandom(), Random).NextDouble() < 0.7 Then
                        Native.Function.Call(CType(17225521098971257615UL, Hash), ToPedArg(character), 0, DoubleToInputArgument(progressX), DoubleToInputArgument(progressY), DoubleToInputArgument(279.33099365234375), DoubleToInputArgument(1), 6, DoubleToInputArgument(0), StringToInputArgument(GetText(23370)))
                    End If
                    progressX += 0.03
                Loop While progressX <= 0.865
                progressY += 0.03
            Loop While progressY <= 0.6
        End Sub

        Public Shared Sub PlayPedBlendSequence(character As Object)
            Dim offsetY As Double
            Dim offsetX As Double
            Dim shift As Double
            Dim weight As Double

            Call PlayPedAnimation(character, GetText(23398), 1, 1)

            ' The first grid passes 1 as the second argument and covers x from 0.3 in 0.04 steps
            ' and y from 0 in 0.05 steps. Because the steps are accumulated as doubles, whether
            ' the boundary values 0.7 and 0.2 are reached depends on rounding.
            offsetY = 0
            Do
                offsetX = 0.3
                Do
                    Native.Function.Call(CType(17225521098971257615UL, Hash), ToPedArg(character), ToIntArg(1), DoubleToInputArgument(offsetX), DoubleToInputArgument(offsetY), DoubleToInputArgument(279.33099365234375), DoubleToInputArgument(1), ToIntArg(6), DoubleToInputArgument(0), StringToInputArgument(Localization.StringTable.GetString(23370)))
                    offsetX += 0.04
                Loop While offsetX <= 0.7
                offsetY += 0.05
            Loop While offsetY <= 0.2

            ' The second grid passes 0 as the second argument. It centres x on 0.73 with shift
            ' running from -0.13 to about 0.13, so x spans roughly 0.6 to 0.86. Its y value weight
            ' runs downward from 1 toward 0.8 in steps of 0.05.
            weight = 1
            Do
                shift = -0.13
                Do
                    CallNative(CType(17225521098971257615UL, Hash), New InputArgument() {CType(character, Ped), ToIntArg(0), DoubleToInputArgument(0.73 + shift), DoubleToInputArgument(weight), 279.33099365234375, DoubleToInputArgument(1), 6, DoubleToInputArgument(0), Localization.StringTable.GetString(23370)})
                    shift += 0.03
                Loop While shift <= 0.13
                weight += -0.05
            Loop While weight >= 0.8
        End Sub

        Public Shared Sub SetEntityStringProperty(character As Object, component As PedComponent, value As Object)
            Native.Function.Call(CType(5925745001967143466UL, Hash), ToPedArg(character), ToIntArg(CInt(component)), CStr(value))
        End Sub

        Public Shared Sub SetPedComponentVariation(character As Object, component As PedComponent, value As Object, Optional x As Double = 0.5, Optional y As Double = 0.5, Optional z As Double = 0.0, Optional scale As Double = 1.0, Optional alpha As Double = 1.0, Optional flags As Integer = 0, Optional mode As Integer = 1)
            Native.Function.Call(CType(4142248062138081155UL, Hash), CType(character, Ped), ToIntArg(CInt(component)), DoubleToInputArgument(x), DoubleToInputArgument(y), z, scale, DoubleToInputArgument(alpha), ToIntArg(flags), ToIntArg(mode), StringToInputArgument(value))
        End Sub

        ''' <summary>
        ''' Lookup is a linear scan that stops at the first label match. On a miss, a new entry
        ''' built from source and name is cached, so later calls with the same name ignore whatever
        ''' source they pass.
        ''' </summary>
        Public Shared Function FindPedByName(source As Object, name As Object) As Ped
            Dim entry As MenuItem = Nothing

            For Each item As MenuItem In api
                If CompareStrings(item.Label, name, False) = 0 Then
                    entry = item
                    Exit For
                End If
            Next

            If entry Is Nothing Then
                entry = New MenuItem(CType(source, Ped), CStr(name))
                api.Add(entry)
            End If

            ' Entries flagged as the player resolve to the current player character at call time
            ' rather than to the stored ped, so the result follows the player's ped when it
            ' changes.
            If entry.IsPlayerPed Then
                Return CType(GetPlayerCharacter(GetPlayer()), Ped)
            End If

            Return CType(entry.Ped, Ped)
        End Function

        Public Shared Function ProjectToGroundPosition(position As Vector3) As Vector2
            Dim screen As Vector2

            ' _outputX and _hoverItem are shared output arguments that are reused on every call.
            ' When the native returns False, the result is the sentinel (-1, -1), which callers
            ' can test for.
            If Native.Function.Call(Of Boolean)(CType(3812348786834502901UL, Hash), ToFloatArg(position.X), ToFloatArg(position.Y), position.Z, _outputX, _hoverItem) Then
                screen.X = CSng(CType(_outputX, OutputArgument).GetResult(Of Double)())
                screen.Y = CSng(CType(_hoverItem, OutputArgument).GetResult(Of Double)())
            Else
                screen.X = -1.0F
                screen.Y = -1.0F
            End If

            Return screen
        End Function

        Public Shared Sub AttachEntityToEntity(entity As Object, target As Object, boneIndex As Integer, targetBone As Integer, offset As Vector3, rotation As Vector3, Optional softPinning As Boolean = False, Optional useCollision As Boolean = False, Optional isPed As Boolean = False, Optional keepRotation As Boolean = False, Optional fixedRotation As Boolean = True)
            If IsEntityAPed(entity) Then
                ' When IsEntityAPed holds for the entity, a ragdolling ped is never attached here.
                If IsPedRagdoll(CType(entity, Ped)) Then
                    Exit Sub
                End If
            End If

            ' targetBone follows the two entities directly, while boneIndex is placed near the end
            ' of the argument list, after keepRotation.
            Native.Function.Call(CType(7753999234533660383UL, Hash), ToEntityArg(entity), ToEntityArg(target), ToIntArg(targetBone), ToFloatArg(offset.X), ToFloatArg(offset.Y), offset.Z, ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), ToBoolArg(softPinning), ToBoolArg(useCollision), isPed, ToBoolArg(keepRotation), boneIndex, fixedRotation)
        End Sub

        Public Shared Sub AttachEntityAtOffset(entity As Object, target As Object, boneIndex As Integer, targetBone As Integer, offset As Vector3, rotation As Vector3, direction As Vector3, Optional fixedRotation As Boolean = False, Optional strength As Double = 0.0, Optional useCollision As Boolean = False, Optional flag1 As Boolean = False, Optional flag2 As Boolean = False, Optional mode As Integer = 0)
            If IsEntityAPed(entity) Then
                ' This is the reverse of AttachEntityToEntity: when IsEntityAPed holds, the attach
                ' runs only while the ped is ragdolling.
                If Not IsPedRagdoll(CType(entity, Ped)) Then
                    Exit Sub
                End If
            End If

            CallNative(CType(14080318970639913209UL, Hash), New InputArgument() {ToEntityArg(entity), CType(target, Entity), ToIntArg(boneIndex), ToIntArg(targetBone), ToFloatArg(offset.X), ToFloatArg(offset.Y), ToFloatArg(offset.Z), ToFloatArg(rotation.X), ToFloatArg(rotation.Y), rotation.Z, ToFloatArg(direction.X), ToFloatArg(direction.Y), ToFloatArg(direction.Z), strength, fixedRotation, ToBoolArg(useCollision), flag1, flag2, ToIntArg(mode)})
        End Sub

        ''' <summary>
        ''' Both angles are first shifted from the 0..360 range into -180..180, and the difference
        ''' is then wrapped back into that range. For example, 350 and 10 become -10 and 10, giving
        ''' -20. For 170 and -170 the raw difference is 340, and 360 - 340 = 20 is negated to -20.
        ''' </summary>
        Public Shared Function GetAngleDifference(first As Double, second As Double) As Double
            Dim difference As Double

            If first > 180 Then
                first -= 360
            End If

            If second > 180 Then
                second -= 360
            End If

            difference = first - second

            If difference < -180 Then
                difference = 360 + difference
            ElseIf difference > 180 Then
                difference = 360 - difference
                If difference > 0 Then
                    difference *= -1
                End If
            End If

            Return difference
        End Function

        ''' <summary>
        ''' Worked case by case, every branch computes first - second, so the result is the absolute
        ''' difference. For example, -3 and 5 give 8, and 4 and -2 give 6.
        ''' </summary>
        Public Shared Function GetAbsoluteDifference(first As Double, second As Double) As Double
            Dim result As Double

            If first < 0 AndAlso second >= 0 Then
                first *= -1
                result = second + first
            ElseIf second >= 0 Then
                result = first - second
            ElseIf first < 0 Then
                result = first - second
            Else
                second *= -1
                result = first + second
            End If

            Return System.Math.Abs(result)
        End Function

        ''' <summary>
        ''' The profile is created only when the reference is Nothing, and the caller's variable
        ''' receives it through ByRef. The dictionary load request is checked on every call, so
        ''' repeated calls are cheap once the dictionary has loaded.
        ''' </summary>
        Public Shared Sub EnsureNamedHandle(ByRef profile As CrowdProfile, name As Object)
            If profile Is Nothing Then
                profile = New CrowdProfile(CStr(name), True)
            End If

            If Not IsAnimDictLoaded(name) Then
                Call RequestAnimationDict(name, True, False)
            End If
        End Sub

        Public Shared Sub ClearPropsNearPosition(propModel As Model, center As Vector3, Optional radius As Double = 25.0, Optional attachedTo As Entity = Nothing)
            Dim index As Integer
            Dim itemPosition As Vector3
            Dim item As Prop

            Try
                ' The outer Try swallows a failure to fetch or cast the prop list. The inner Try
                ' keeps one failing prop from stopping the rest of the loop.
                Dim props As Prop() = CType(GetAllPropsOfModel(propModel), Prop())
                For index = 0 To props.Length - 1
                    item = props(index)
                    Try
                        If DoesEntityExist(item) Then
                            itemPosition = GetEntityPosition(item)
                            ' The distance test is strict, so a prop exactly at radius is kept.
                            If itemPosition.DistanceTo(center) < radius Then
                                ' When attachedTo does not exist, every prop of the model within
                                ' range is cleared. Otherwise, only props that attachedTo is
                                ' attached to are cleared.
                                If Not DoesEntityExist(attachedTo) OrElse attachedTo.IsAttachedTo(item) Then
                                    Call DetachEntity(item)
                                    ' The prop is detached and moved to the world origin before
                                    ' being released, so it leaves the area even if release takes
                                    ' effect later.
                                    item.Position = Vector3.Zero
                                    Call MarkEntityNoLongerNeeded(item)
                                End If
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
            End Try
        End Sub

    End Class
End Namespace
