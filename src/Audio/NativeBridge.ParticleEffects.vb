' Shared helpers that pass arguments by hash to game natives through CallNative or
' Native.Function.Call, converting object parameters with helpers such as ToEntityArg,
' StringToInputArgument and ToFloatArg. The effect-creating methods follow one order: the asset is
' requested through RequestEffectAsset or TrackName, a native taking the asset name runs when that
' name is not empty, then the creation native runs and an optional fade follows. Handle-returning
' creators record their result in the shared _currentHandle, while _textNames and _pageSize keep
' state across calls for TrackName and CreateEffectWithRetry.
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio

    Partial Public Class NativeBridge

        Public Shared Sub SetScaledValue(target As Object, dictionary As Object, name As Object, value As Double)

            ' A zero value becomes 0.0001 before scaling, so the native receives 0.0001 *
            ' EffectScale rather than exactly 0. The same hash is used unscaled by SetEntityValue.
            If value = 0 Then

                value = 0.0001

            End If

            CallNative(CType(&H28D1A16553C51776UL, Hash), New InputArgument() {ToEntityArg(target), CStr(dictionary), StringToInputArgument(name), DoubleToInputArgument(value * EffectScale)})

        End Sub

        ''' <summary>
        ''' The 0.0 call through SetEntityAnimSpeed comes before SetEntityAnimTime, so the requested value is applied
        ''' after it.
        ''' </summary>
        Public Shared Sub ResetAndSetValue(target As Object, dictionary As Object, name As Object, value As Double)

            SetEntityAnimSpeed(target, dictionary, name, 0.0)

            SetEntityAnimTime(target, dictionary, name, value)

        End Sub

        Public Shared Sub SetPlayerValue(dictionary As Object, name As Object, value As Double)

            ' The target is the character of the current player, so this is SetEntityAnimSpeed
            ' with a fixed target.
            SetEntityAnimSpeed(GetPlayerCharacter(GetPlayer()), dictionary, name, value)

        End Sub

        Public Shared Function GetEntityFloat(target As Object, dictionary As Object, name As Object) As Double

            ' The arguments are forwarded as given and the native's result is returned as a
            ' Double.
            Return Native.Function.Call(Of Double)(CType(&H346D81500D088F42UL, Hash), ToEntityArg(target), StringToInputArgument(dictionary), StringToInputArgument(name))

        End Function

        Public Shared Sub SetEntityText(target As Object, dictionary As Object, name As Object, value As Double)

            ' The value goes through as given, with no zero substitution or EffectScale factor.
            CallNative(CType(&H4487C259F0F70977UL, Hash), New InputArgument() {ToEntityArg(target), StringToInputArgument(dictionary), CStr(name), DoubleToInputArgument(value)})

        End Sub

        Public Shared Sub SetEntityValue(target As Object, dictionary As Object, name As Object, value As Double)

            ' Same hash and argument layout as SetScaledValue, but the value is neither replaced
            ' when zero nor multiplied by EffectScale.
            CallNative(CType(&H28D1A16553C51776UL, Hash), New InputArgument() {ToEntityArg(target), CStr(dictionary), StringToInputArgument(name), DoubleToInputArgument(value)})

        End Sub

        Public Shared Sub StartAnimationTask(soundId As Integer, soundName As Object, target As Object, soundSet As Object)

            ' With an empty soundSet the fourth argument is an integer 0 instead of a string;
            ' otherwise the set name takes that slot and target is cast straight to Entity.
            If CompareStrings(soundSet, "", False) = 0 Then
                Native.Function.Call(CType(&HE65F427EB70AB1EDUL, Hash), ToIntArg(soundId), StringToInputArgument(soundName), ToEntityArg(target), ToIntArg(0), ToIntArg(0), 0)
            Else
                Native.Function.Call(CType(&HE65F427EB70AB1EDUL, Hash), ToIntArg(soundId), StringToInputArgument(soundName), CType(target, Entity), StringToInputArgument(soundSet), ToIntArg(0), ToIntArg(0))
            End If

        End Sub

        Public Shared Sub SetPositionTask(soundId As Integer, soundName As Object, position As Vector3, soundSet As Object)

            ' The argument order is sound id, sound name, the three position components, the set
            ' name, then fixed zeros.
            CallNative(CType(&H8D8686B622B88120UL, Hash), New InputArgument() {ToIntArg(soundId), StringToInputArgument(soundName), ToFloatArg(position.X), position.Y, ToFloatArg(position.Z), StringToInputArgument(soundSet), ToIntArg(0), 0, ToIntArg(0)})

        End Sub

        ''' <summary>
        ''' A name is added at most once, and only when IsEffectAssetLoaded is false. Because ReleaseName also
        ''' checks IsEffectAssetLoaded, its native runs once per new name.
        ''' </summary>
        Public Shared Sub TrackName(name As Object)

            ' An already tracked name returns at once, so neither IsEffectAssetLoaded nor the
            ' native in ReleaseName is reached.
            If Not _textNames.Contains(CStr(name)) Then

                If Not IsEffectAssetLoaded(name) Then

                    ReleaseName(name)

                    ' The entry is stored as CStr(name), so later Contains checks compare the
                    ' string form.
                    _textNames.Add(CStr(name))

                End If

            End If

        End Sub

        Public Shared Sub ReleaseName(name As Object)

            ' The native is skipped for a name IsEffectAssetLoaded already reports as loaded.
            If Not IsEffectAssetLoaded(name) Then
                Native.Function.Call(CType(&HB80D8756B4668AB6UL, Hash), CStr(name))
            End If

        End Sub

        Public Shared Function HasLoadedName(name As Object) As Boolean

            ' An empty name counts as loaded without any native query.
            If CompareStrings(name, "", False) = 0 Then
                Return True
            End If

            Return Native.Function.Call(Of Boolean)(CType(&H8702416E512EC454UL, Hash), CStr(name))

        End Function

        Public Shared Sub CreateEffectAt(target As Object, effectName As Object, assetName As Object, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1, Optional fade As Double = 1)

            RequestEffectAsset(assetName)

            ' The asset-name native is skipped for an empty asset name, but RequestEffectAsset
            ' above has already been called with it.
            If CompareStrings(assetName, "", False) <> 0 Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(assetName)})

            End If

            ' The creation native's result is not kept, so no handle is available after this call.
            CallNative(CType(&HD53A3B8DA0809D2UL, Hash), New InputArgument() {StringToInputArgument(effectName), ToEntityArg(target), ToFloatArg(offset.X), offset.Y, offset.Z, ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), scale, 0, 0, ToIntArg(0)})

            ' A fade of 1 leaves the effect as created. Other values go to SetEffectAlpha with -1 as the
            ' handle, since this call keeps no handle.
            If fade <> 1 Then

                SetEffectAlpha(-1, fade)

            End If

        End Sub

        Public Shared Function CreateEffectWithRetry(target As Object, effectName As Object, assetName As Object, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1, Optional fade As Double = 1, Optional showMessage As Boolean = False) As Integer

            Dim handle As Integer

            ' TrackName is used here instead of RequestEffectAsset, so an asset name already in
            ' _textNames is not checked again.
            TrackName(assetName)

            If CompareStrings(assetName, "", False) <> 0 Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {CStr(assetName)})

            End If

            handle = Native.Function.Call(Of Integer)(CType(&H1AE42C1660FD6517UL, Hash), StringToInputArgument(effectName), CType(target, Entity), ToFloatArg(offset.X), ToFloatArg(offset.Y), offset.Z, ToFloatArg(rotation.X), rotation.Y, ToFloatArg(rotation.Z), scale, ToIntArg(0), ToIntArg(0), ToIntArg(0))

            ' The fade is applied before the zero check, so FadeHandleValue also receives a handle
            ' of 0.
            If fade <> 1 Then

                FadeHandleValue(handle, fade)

            End If

            ' _currentHandle is overwritten even when the native returns 0.
            _currentHandle = handle

            ' _pageSize counts zero handles and is not reset by a nonzero one. Example: at 10, one
            ' more zero handle makes it 11, which is over 10, so it returns to 0 and the subtitle
            ' shows if showMessage is set.
            If handle = 0 Then

                _pageSize += 1
                If _pageSize > 10 Then
                    ' The counter resets whether or not showMessage is true, so a message only
                    ' appears on the eleventh zero result counted since the last reset.
                    _pageSize = 0
                    If showMessage Then
                        ShowSubtitleText(GetText(6850))
                    End If
                End If

            End If

            Return handle

        End Function

        Public Shared Sub PlaySpawnSequence()

            ' The asset text is fetched through GetText both for the request and for the
            ' asset-name native.
            RequestEffectAsset(GetText(7028))

            CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(GetText(7028))})

            ' The arguments follow the CreateEffectWithRetry layout: the player's character as
            ' target, an offset of 0, 0, -10, zero rotation and a scale of 0.1. A nonzero result
            ' ends the method, so the camera step runs only when the native returns 0.
            If Native.Function.Call(Of Integer)(CType(&H1AE42C1660FD6517UL, Hash), StringToInputArgument(GetText(7056)), ToPedArg(GetPlayerCharacter(Game.Player)), ToIntArg(0), 0, -10, ToIntArg(0), 0, 0, DoubleToInputArgument(0.1), ToIntArg(0), ToIntArg(0), ToIntArg(0)) <> 0 Then Exit Sub

            Dim cameraPosition As Vector3 = GetCameraPosition()

            ' This is the same hash and layout as SetPositionDelayed, so it matches
            ' SetPositionDelayed(GetCameraPosition(), 1000.0).
            Native.Function.Call(CType(&HDD19FA1C6D657305UL, Hash), ToFloatArg(cameraPosition.X), ToFloatArg(cameraPosition.Y), ToFloatArg(cameraPosition.Z), DoubleToInputArgument(1000.0))

        End Sub

        Public Shared Sub SetPositionDelayed(position As Vector3, radius As Double)

            ' Position components and radius are forwarded unchanged.
            CallNative(CType(&HDD19FA1C6D657305UL, Hash), New InputArgument() {ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), radius})

        End Sub

        Public Shared Function LoadAndCreate(target As Object, effectName As Object, assetName As Object, boneIndex As Integer, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1) As Integer

            RequestEffectAsset(assetName)

            ' Emptiness is tested with CStr(assetName) <> "" rather than CompareStrings, as in the
            ' other creators.
            If CStr(assetName) <> "" Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {CStr(assetName)})

            End If

            ' The caller's bone index is passed without any range check, and the result becomes
            ' the shared _currentHandle.
            _currentHandle = Native.Function.Call(Of Integer)(CType(&HC6EB449E33977F0BUL, Hash), StringToInputArgument(effectName), ToEntityArg(target), ToFloatArg(offset.X), offset.Y, ToFloatArg(offset.Z), ToFloatArg(rotation.X), rotation.Y, ToFloatArg(rotation.Z), ToIntArg(boneIndex), scale, ToIntArg(0), ToIntArg(0), 0)

            Return _currentHandle

        End Function

        Public Shared Function FindOrCreate(target As Object, effectName As Object, assetName As Object, boneName As Object, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1) As Integer

            Dim boneIndex, result As Integer

            RequestEffectAsset(assetName)

            If CompareStrings(assetName, "", False) <> 0 Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {CStr(assetName)})

            End If

            ' The bone is looked up only after the asset steps, so those run even when the bone is
            ' not found.
            boneIndex = GetBoneIndexByName(target, boneName)

            ' A bone index of -1 or less returns -1 without calling the creation native and leaves
            ' _currentHandle unchanged.
            If boneIndex <= -1 Then

                result = -1

            Else

                _currentHandle = Native.Function.Call(Of Integer)(CType(&HC6EB449E33977F0BUL, Hash), CStr(effectName), ToEntityArg(target), offset.X, offset.Y, ToFloatArg(offset.Z), ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), ToIntArg(boneIndex), DoubleToInputArgument(scale), ToIntArg(0), ToIntArg(0), ToIntArg(0))
                result = _currentHandle

            End If

            Return result

        End Function

        Public Shared Sub ApplyEffect(target As Object, boneIndex As Integer, effectName As Object, assetName As Object, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1, Optional fade As Double = 1)

            ' Like CreateEffectWithRetry, this relies on TrackName rather than RequestEffectAsset
            ' to prepare the asset.
            TrackName(assetName)

            If CompareStrings(assetName, "", False) <> 0 Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(assetName)})

            End If

            ' No handle is returned by this call, so a fade other than 1 is sent to SetEffectAlpha
            ' with -1, as in CreateEffectAt.
            CallNative(CType(&HE7E72961BA18619UL, Hash), New InputArgument() {StringToInputArgument(effectName), ToEntityArg(target), ToFloatArg(offset.X), ToFloatArg(offset.Y), ToFloatArg(offset.Z), ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), boneIndex, DoubleToInputArgument(scale), ToIntArg(0), ToIntArg(0), 0})

            If fade <> 1 Then
                SetEffectAlpha(-1, fade)
            End If

        End Sub

        Public Shared Function ApplyEffectValue(target As Object, boneIndex As Integer, effectName As Object, assetName As Object, Optional offset As Vector3 = Nothing, Optional rotation As Vector3 = Nothing, Optional scale As Double = 1, Optional fade As Double = 1) As Integer

            Dim handle As Integer

            RequestEffectAsset(assetName)

            If CompareStrings(assetName, "", False) <> 0 Then

                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(assetName)})
            End If

            handle = Native.Function.Call(Of Integer)(CType(&HF28DA9F38CD1787CUL, Hash), CStr(effectName), ToEntityArg(target), ToFloatArg(offset.X), ToFloatArg(offset.Y), ToFloatArg(offset.Z), rotation.X, ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), ToIntArg(boneIndex), DoubleToInputArgument(scale), ToIntArg(0), ToIntArg(0), ToIntArg(0))

            ' Unlike ApplyEffect, the fade goes to the returned handle, so it targets this effect
            ' even when the handle is 0.
            If fade <> 1 Then
                SetEffectAlpha(handle, fade)
            End If

            _currentHandle = handle

            Return handle

        End Function

        Public Shared Sub SetEntityVector(position As Vector3, effectName As Object, assetName As Object, Optional rotation As Vector3 = Nothing, Optional axis As Vector3 = Nothing, Optional scale As Double = 1)

            RequestEffectAsset(assetName)

            If CStr(assetName) <> "" Then
                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(assetName)})
            End If

            ' This creator takes a world position, rotation and axis instead of a target entity
            ' and keeps no handle.
            CallNative(CType(&H25129531F77B9ED3UL, Hash), New InputArgument() {CStr(effectName), ToFloatArg(position.X), position.Y, position.Z, ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), ToFloatArg(axis.X), ToFloatArg(axis.Y), ToFloatArg(axis.Z), DoubleToInputArgument(scale), ToIntArg(0), 0, ToIntArg(0)})

        End Sub

        Public Shared Function GetEntityVectorResult(position As Vector3, effectName As Object, assetName As Object, Optional rotation As Vector3 = Nothing, Optional axis As Vector3 = Nothing, Optional scale As Double = 1) As Integer

            RequestEffectAsset(assetName)

            If CompareStrings(assetName, "", False) <> 0 Then
                CallNative(CType(&H6C38AF3693A69A91UL, Hash), New InputArgument() {StringToInputArgument(assetName)})
            End If

            ' The world-position counterpart of SetEntityVector whose result is stored in
            ' _currentHandle and returned.
            _currentHandle = Native.Function.Call(Of Integer)(CType(&HE184F4F0DC5910E7UL, Hash), StringToInputArgument(effectName), ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z), ToFloatArg(axis.X), ToFloatArg(axis.Y), ToFloatArg(axis.Z), DoubleToInputArgument(scale), 0, ToIntArg(0), ToIntArg(0))

            Return _currentHandle

        End Function

        Public Shared Sub SetVectorsTask(handle As Integer, offset As Vector3, rotation As Vector3)

            ' Applies a new offset and rotation to an existing handle, such as one returned by the
            ' creators above.
            CallNative(CType(&HF7DDEBEC43483C43UL, Hash), New InputArgument() {handle, ToFloatArg(offset.X), ToFloatArg(offset.Y), ToFloatArg(offset.Z), ToFloatArg(rotation.X), ToFloatArg(rotation.Y), ToFloatArg(rotation.Z)})

        End Sub

    End Class

End Namespace
