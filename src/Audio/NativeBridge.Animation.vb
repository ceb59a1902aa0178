' Helpers that wrap script-host native calls: drawing a spinning marker on an entity or point,
' building a script name and appending log lines to a file, setting entity proofs, loading and
' releasing animation dictionaries and clip sets, switching a ped's ambient behaviour off and back
' on, and running an animation while the entity is held frozen. The marker spin angle, its
' timestamp and the cached assembly names are shared fields, so each call builds on what earlier
' calls stored. Player variants resolve the player character and delegate to the entity versions.
Imports System.Drawing
Imports System.IO
Imports GTA
Imports GTA.Math
Imports GTA.Native

Namespace Audio
Partial Public Class NativeBridge

	''' <summary>
	''' The size starts at width 1 and height 2. An explicit position, or a non-ped entity, widens
	''' it to 2. For a vehicle with useModelSize, the model bounds times 1.2 replace both, so a 4 by
	''' 1.5 (Y by Z) model gives width 4.8 and height 1.8. Both are then multiplied by scale.
	''' </summary>
	Public Shared Sub DrawEntityMarker(ByVal target As Object, Optional ByVal useModelSize As Boolean = False, Optional ByVal markerColor As Color = Nothing, Optional ByVal position As Vector3 = Nothing, Optional ByVal scale As Double = 1.0)
		Dim width As Double
		Dim center As Vector3
		Dim targetModel As Model
		Dim currentTime As DateTime
		Dim elapsed As TimeSpan
		Dim height As Double
		width = 1.0
		height = 2.0
		If ColorsEqual(markerColor, Nothing) Then
			markerColor = GetWhiteColor()
		End If
		If VectorsNotEqual(position, Nothing) Then
			center = position
			width = 2.0
		ElseIf DoesEntityExist(target) Then
			If IsEntityAPed(target) Then
				' Peds are centred on the coordinates of bone index 0 rather than on the entity
				' origin.
				center = Native.Function.Call(Of Vector3)(Hash.GET_PED_BONE_COORDS, CType(target, Entity), ToIntArg(0))
			Else
				center = GetEntityPosition(target)
				width = 2.0
			End If
		Else
			' Nothing is drawn when there is no position and the target fails DoesEntityExist.
			Return
		End If
		If DoesEntityExist(target) Then
			If useModelSize Then
				If IsEntityAVehicle(target) Then
					targetModel = CType(target, Entity).Model
					Dim dimensions As Vector3 = targetModel.GetDimensions()
					height = dimensions.Z * 1.2
					width = dimensions.Y * 1.2
				End If
			End If
		End If
		currentTime = GetNow()
		elapsed = currentTime.Subtract(_lastInputStamp)
		' The angle advances 5 degrees only when more than 10 ms have passed since the last
		' advance, so its speed depends on how often this is called. An angle of 365 wraps to 5,
		' while exactly 360 is kept.
		If elapsed.TotalMilliseconds > 10.0 Then
			_lastInputStamp = GetNow()
			_spinAngle += 5.0
			If _spinAngle > 360.0 Then
				_spinAngle = _spinAngle Mod 360.0
			End If
		End If
		height *= scale
		width *= scale
		' Two markers share one centre and size, and the second is turned 90 degrees further than
		' the first.
		CallNative(Hash.DRAW_MARKER, New InputArgument() {25, ToFloatArg(center.X), center.Y, ToFloatArg(center.Z), ToFloatArg(center.X), ToFloatArg(center.Y), ToFloatArg(center.Z), _spinAngle, DoubleToInputArgument(90.0), 0.0, DoubleToInputArgument(width), width, height, ByteToInputArgument(markerColor.R), ByteToInputArgument(markerColor.G), markerColor.B, ByteToInputArgument(markerColor.A), 0, 0, ToIntArg(2), ToIntArg(0), 0, ToIntArg(0), ToIntArg(0)})
		CallNative(Hash.DRAW_MARKER, New InputArgument() {ToIntArg(25), ToFloatArg(center.X), ToFloatArg(center.Y), ToFloatArg(center.Z), ToFloatArg(center.X), ToFloatArg(center.Y), center.Z, _spinAngle + 90.0, DoubleToInputArgument(90.0), DoubleToInputArgument(0.0), DoubleToInputArgument(width), DoubleToInputArgument(width), DoubleToInputArgument(height), ByteToInputArgument(markerColor.R), ByteToInputArgument(markerColor.G), ByteToInputArgument(markerColor.B), ByteToInputArgument(markerColor.A), 0, ToIntArg(0), ToIntArg(2), 0, 0, 0, 0})
	End Sub

	''' <summary>
	''' The name is cached in _assemblyFileName, and later calls return it unchanged. It is rebuilt
	''' only while the cached value is empty.
	''' </summary>
	Public Shared Function GetScriptName() As String
		If DirectCast(_assemblyFileName, String) = "" Then
			_assemblyFileName = Path.GetFileName(DirectCast(GetAssemblyName(GetExecutingAssemblyObject()), System.Reflection.AssemblyName).Name)
			' Each suffix check that matches, done on a lowercased copy, removes the last four
			' characters, so both can apply in turn.
			If StringEndsWith(DirectCast(_assemblyFileName, String).ToLower(), GetText(6700)) Then
				_assemblyFileName = SubstringOf(_assemblyFileName, 0, GetStringLength(_assemblyFileName) - 4)
			End If
			If DirectCast(ToLowerText(_assemblyFileName), String).EndsWith(DirectCast(GetText(6712), String)) Then
				_assemblyFileName = SubstringOf(_assemblyFileName, 0, GetStringLength(_assemblyFileName) - 4)
			End If
		End If
		Return DirectCast(_assemblyFileName, String)
	End Function

	''' <summary>
	''' WriteLog writes only while _isPaused is True, and this is the only setter shown for it.
	''' </summary>
	Public Shared Sub SetLoggingEnabled(ByVal enabled As Boolean)
		_isPaused = enabled
	End Sub

	Public Shared Sub WriteLog(ByVal message As Object, Optional ByVal append As Boolean = True, Optional ByVal addTimestamp As Boolean = True, Optional ByVal showOnScreen As Boolean = True, Optional ByVal filePath As String = "", Optional ByVal waitAfter As Integer = 0)
		Dim logFile As String
		Dim stamp As DateTime
		If Not _isPaused Then
			Return
		End If
		If addTimestamp Then
			stamp = GetNow()
			' The timestamp prefix joins the date-time text, a string-table piece, the millisecond
			' count and another text piece ahead of the message, which must cast to String.
			message = ConcatStringArray(New String() {stamp.ToString(), Localization.StringTable.GetString(6724), CStr(stamp.Millisecond), DirectCast(GetText(6730), String), DirectCast(message, String)})
		End If
		If showOnScreen Then
			ShowSubtitleText(message)
		End If
		' The title is built once: it is the assembly name minus its last four characters when
		' longer than four, plus a fixed suffix text.
		If CompareStrings(_assemblyTitle, "", False) = 0 Then
			_assemblyTitle = GetFileNameOf(DirectCast(GetExecutingAssemblyObject(), System.Reflection.Assembly).GetName().Name)
			If GetStringLength(_assemblyTitle) > 4 Then
				_assemblyTitle = SubstringOf(_assemblyTitle, 0, GetStringLength(_assemblyTitle) - 4)
			End If
			_assemblyTitle = ConcatStrings(_assemblyTitle, GetText(6744))
		End If
		logFile = DirectCast(ConcatStrings(GetText(6764), _assemblyTitle), String)
		' A non-empty filePath takes priority. Otherwise a non-empty LogPath is used. Otherwise
		' the default folder text plus the cached title.
		If CompareStrings(filePath, "", False) <> 0 Then
			logFile = filePath
		ElseIf CompareStrings(LogPath, "", False) <> 0 Then
			logFile = DirectCast(LogPath, String)
		End If
		' A failure to create the folder is ignored here, and the write attempt below then reports
		' any resulting error.
		Try
			If Not Directory.Exists(DirectCast(GetDirectoryNameOf(logFile), String)) Then
				CreateDirectory(GetDirectoryNameOf(logFile))
			End If
		Catch ex As Exception
		End Try
		Try
			' With append False the file is overwritten. The frame wait runs only after a
			' successful write.
			Dim writer As New StreamWriter(logFile, append)
			WriteTextLine(writer, message)
			CloseStreamWriter(writer)
			DisposeTextWriter(writer)
			If waitAfter > 0 Then
				WaitFrames(waitAfter)
			End If
		Catch ex As Exception
			ShowSubtitleText(GetText(6798))
		End Try
	End Sub

	Public Shared Sub SetEntityFlags(ByVal target As Object, ByVal bulletProof As Boolean, ByVal fireProof As Boolean, ByVal explosionProof As Boolean, ByVal collisionProof As Boolean, ByVal meleeProof As Boolean, Optional ByVal steamProof As Boolean = False, Optional ByVal smokeProof As Boolean = False, Optional ByVal drownProof As Boolean = False)
		' The eight flags go to SET_ENTITY_PROOFS in parameter order, and the last three default
		' to False.
		CallNative(Hash.SET_ENTITY_PROOFS, New InputArgument() {CType(target, Entity), ToBoolArg(bulletProof), ToBoolArg(fireProof), ToBoolArg(explosionProof), ToBoolArg(collisionProof), ToBoolArg(meleeProof), ToBoolArg(steamProof), ToBoolArg(smokeProof), ToBoolArg(drownProof)})
	End Sub

	''' <summary>
	''' A request is issued only for what is not already loaded. The result reflects the dictionary
	''' when requestDictionary is True and the clip set otherwise, so callers poll this until it
	''' returns True.
	''' </summary>
	Public Shared Function RequestAnimationDict(ByVal dictionary As Object, Optional ByVal requestDictionary As Boolean = True, Optional ByVal requestClipSet As Boolean = False) As Boolean
		Dim loaded As Boolean
		If requestDictionary Then
			If Not IsAnimDictLoaded(dictionary) Then
				CallNative(Hash.REQUEST_ANIM_DICT, New InputArgument() {StringToInputArgument(dictionary)})
			End If
		End If
		If requestClipSet Then
			If Not IsEntityAlive(dictionary) Then
				CallNative(Hash.REQUEST_CLIP_SET, New InputArgument() {DirectCast(dictionary, String)})
			End If
		End If
		If requestDictionary Then
			loaded = IsAnimDictLoaded(dictionary)
		Else
			loaded = IsEntityAlive(dictionary)
		End If
		Return loaded
	End Function

	Public Shared Function IsEntityDead(ByVal name As Object) As Boolean
		Return Native.Function.Call(Of Boolean)(Hash.HAS_ANIM_DICT_LOADED, StringToInputArgument(name))
	End Function

	''' <summary>
	''' Reports whether the clip set with this name is loaded, and RequestAnimationDict uses it for
	''' clip-set checks.
	''' </summary>
	Public Shared Function IsEntityAlive(ByVal name As Object) As Boolean
		Return Native.Function.Call(Of Boolean)(Hash.HAS_CLIP_SET_LOADED, StringToInputArgument(name))
	End Function

	Public Shared Sub ClearEntityTasks(ByVal name As Object)
		CallNative(Hash.REMOVE_ANIM_DICT, New InputArgument() {StringToInputArgument(name)})
	End Sub

	''' <summary>
	''' Turns off evasive dives and ambient, base, gesture and viseme animations and blocks
	''' non-temporary events. SetPedDefaults applies the opposite value to each setting.
	''' </summary>
	Public Shared Sub ResetPedState(ByVal target As Object)
		Native.Function.Call(Hash.SET_PED_CAN_EVASIVE_DIVE, ToPedArg(target), ToBoolArg(False))
		Native.Function.Call(Hash.SET_BLOCKING_OF_NON_TEMPORARY_EVENTS, ToPedArg(target), ToBoolArg(True))
		CallNative(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, New InputArgument() {ToPedArg(target), False})
		CallNative(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, New InputArgument() {CType(target, Ped), ToBoolArg(False)})
		Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, ToPedArg(target), False)
		Native.Function.Call(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, ToPedArg(target), ToBoolArg(False), ToIntArg(0))
	End Sub

	Public Shared Sub SetPedDefaults(ByVal target As Object)
		CallNative(Hash.SET_PED_CAN_EVASIVE_DIVE, New InputArgument() {ToPedArg(target), ToBoolArg(True)})
		CallNative(Hash.SET_BLOCKING_OF_NON_TEMPORARY_EVENTS, New InputArgument() {ToPedArg(target), ToBoolArg(False)})
		CallNative(Hash.SET_PED_CAN_PLAY_AMBIENT_ANIMS, New InputArgument() {CType(target, Ped), ToBoolArg(True)})
		Native.Function.Call(Hash.SET_PED_CAN_PLAY_AMBIENT_BASE_ANIMS, ToPedArg(target), ToBoolArg(True))
		Native.Function.Call(Hash.SET_PED_CAN_PLAY_GESTURE_ANIMS, ToPedArg(target), ToBoolArg(True))
		CallNative(Hash.SET_PED_CAN_PLAY_VISEME_ANIMS, New InputArgument() {ToPedArg(target), ToBoolArg(True), ToIntArg(0)})
	End Sub

	Public Shared Sub PlayEntityAnimation(ByVal target As Object, ByVal dictionary As Object, ByVal animationName As Object, Optional ByVal speed As Double = 2.0)
		' EffectScale starts at 1 (the shared constructor), so the speed is sent as given.
		CallNative(Hash.STOP_ANIM_TASK, New InputArgument() {ToPedArg(target), DirectCast(dictionary, String), StringToInputArgument(animationName), speed * EffectScale})
	End Sub

	Public Shared Sub PlayAnimationForPlayer(ByVal dictionary As Object, ByVal animationName As Object, Optional ByVal speed As Double = 2.0)
		PlayEntityAnimation(GetPlayerCharacter(GetPlayer()), dictionary, animationName, speed)
	End Sub

	Public Shared Sub PlayEffectOnEntity(ByVal target As Object, ByVal dictionary As Object, ByVal animationName As Object, Optional ByVal duration As Double = 8.0, Optional ByVal mode As CollisionMode = CollisionMode.None, Optional ByVal holdLastFrame As Boolean = False)
		Dim velocity As Vector3
		' Tasks are cleared and the velocity saved before the entity is frozen, so the motion it
		' had can be restored once the animation has been applied.
		ClearAllTasksImmediately(GetPedTask(target))
		velocity = GetEntityVelocity(target)
		SetEntityFrozen2(target, True)
		' Waits five frames while frozen before applying, then waits 5 ms through Script.Wait
		' before unfreezing.
		WaitFrames(5)
		ApplyPedModifier(target, dictionary, animationName, duration, mode, holdLastFrame, 1.0, 0.0, True)
		Script.Wait(5)
		SetEntityFrozen2(target, False)
		SetEntityVelocity(target, velocity)
	End Sub

	Public Shared Sub PlayEffectOnPlayer(ByVal dictionary As Object, ByVal animationName As Object, Optional ByVal duration As Double = 8.0, Optional ByVal mode As CollisionMode = CollisionMode.None, Optional ByVal holdLastFrame As Boolean = False)
		PlayEffectOnEntity(GetPlayerCharacter(GetPlayer()), dictionary, animationName, duration, mode, holdLastFrame)
	End Sub

	Public Shared Sub SetEntityBlipFlash(ByVal target As Object)
		' Sets ped config flag 60 to 1 on the target.
		CallNative(Hash.SET_PED_CONFIG_FLAG, New InputArgument() {ToPedArg(target), ToIntArg(60), ToIntArg(1)})
	End Sub

	Public Shared Sub SetEntityDrawFlags(ByVal target As Object, Optional ByVal firstValue As Integer = 0, Optional ByVal secondValue As Integer = 0)
		' Forwards the two integers unchanged with the ped to the native.
		CallNative(Hash._0xEE08C992D238C5D1, New InputArgument() {ToPedArg(target), ToIntArg(firstValue), ToIntArg(secondValue)})
	End Sub

	Public Shared Sub SetEntityOpacityLevel(ByVal target As Object, ByVal level As Double, Optional ByVal firstValue As Integer = 0, Optional ByVal secondValue As Integer = 0)
		Native.Function.Call(Hash._0x032D49C5E359C847, ToPedArg(target), level, firstValue, secondValue)
	End Sub
End Class
End Namespace
