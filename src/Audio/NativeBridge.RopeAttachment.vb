' Wraps game native calls, made by hash through Function.Call and CallNative, into static helpers.
' They attach a rope between two entities, probe for a ground position, draw world markers, show a
' blocking yes/no prompt, test whether one entity reaches another and read camera state. Object
' arguments are converted with the class's To*Arg helpers or a DirectCast to Entity, so callers
' must pass entities, or peds where a ped argument is built. CreateRope prepares any ped end
' first, then fixes the rope length, then resolves anchors, and only then attaches.
' GetCameraPosition keeps _cachedPosition between calls and reuses it inside a timeout window.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Namespace Audio
Partial Public Class NativeBridge

	''' <summary>
	''' Attaches the rope held by ropeObject between targetEntity and otherEntity, then returns
	''' ropeObject cast to Rope. Anchors start at each entity's position, are replaced for peds by
	''' the native position below, and are replaced again by localA or localB when those offsets are
	''' non-zero.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function CreateRope(ropeObject As Object, targetEntity As Object, otherEntity As Object,
	                                  Optional swingRangeMult As Double = 1, Optional distance As Double = 0,
	                                  Optional localA As Vector3 = Nothing, Optional localB As Vector3 = Nothing) As Rope
		Dim posA As Vector3
		Dim posB As Vector3
		Dim ropeLength As Double
		Dim argA As InputArgument
		Dim argB As InputArgument
		posA = GetEntityPosition(targetEntity)
		posB = GetEntityPosition(otherEntity)
		' Before attaching, targetEntity gets this preparation only when IsEntityAPed is true.
		' otherEntity gets it only when it is a ped. Its anchor point is also replaced by the
		' native position.
		If IsEntityAPed(targetEntity) Then
			posA = [Function].Call(Of Vector3)(CType(1711508347870014286UL, Hash), New InputArgument() {ToEntityArg(targetEntity), 0, ToIntArg(0), ToIntArg(0), ToIntArg(0)})
			CallNative(CType(12581363652839441482UL, Hash), New InputArgument() {ToEntityArg(targetEntity), ToIntArg(-1), -1, 0, ToIntArg(0), 0})
			CallNative(CType(6604407477447426083UL, Hash), New InputArgument() {DirectCast(targetEntity, Entity), ToBoolArg(False)})
			CallNative(CType(16994173916529397932UL, Hash), New InputArgument() {ToEntityArg(targetEntity), ToBoolArg(False)})
			CallNative(CType(12498487530917625361UL, Hash), New InputArgument() {ToEntityArg(targetEntity), ToBoolArg(True), True})
			[Function].Call(CType(9201271453299690075UL, Hash), New InputArgument() {DirectCast(targetEntity, Entity), ToBoolArg(False)})
			' Only health below zero triggers the extra native call and the reset to 100. Health
			' of exactly zero is left untouched.
			If GetEntityHealth(targetEntity) < 0 Then
				CallNative(CType(10199190270953494990UL, Hash), New InputArgument() {ToEntityArg(targetEntity)})
				SetEntityHealth(targetEntity, 100)
			End If
		End If
		If IsPedEntity(otherEntity) Then
			posB = [Function].Call(Of Vector3)(CType(1711508347870014286UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToIntArg(0), ToIntArg(0), ToIntArg(0), 0})
			CallNative(CType(12581363652839441482UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToIntArg(-1), -1, ToIntArg(0), 0, ToIntArg(0)})
			CallNative(CType(6604407477447426083UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToBoolArg(False)})
			[Function].Call(CType(16994173916529397932UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToBoolArg(False)})
			CallNative(CType(12498487530917625361UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToBoolArg(True), ToBoolArg(True)})
			CallNative(CType(9201271453299690075UL, Hash), New InputArgument() {ToEntityArg(otherEntity), ToBoolArg(False)})
			If GetEntityHealth(otherEntity) < 0 Then
				CallNative(CType(10199190270953494990UL, Hash), New InputArgument() {DirectCast(otherEntity, Entity)})
				SetEntityHealth(otherEntity, 100)
			End If
		End If
		' Both trailing arguments of the attach call are zero.
		argA = New InputArgument(0)
		argB = New InputArgument(0)
		' The length is the anchor distance times swingRangeMult. For example, anchors 8 apart
		' with multiplier 1.5 give 12. A positive distance replaces this outright, even one below
		' 10, so 4 stays 4. Otherwise any result not above 10, including NaN, is raised to 10, so
		' anchors 8 apart with multiplier 1 become 10.
		ropeLength = GetDistance(posA, posB) * swingRangeMult
		If distance > 0 Then
			ropeLength = distance
		ElseIf Not (ropeLength > 10) Then
			ropeLength = 10
		End If
		' The offsets are applied after the length is fixed, so anchors moved by localA or localB
		' never change the rope length. A zero vector, which is the default, keeps the anchor from
		' above.
		If localA <> New Vector3() Then
			posA = [Function].Call(Of Vector3)(CType(1772715284438788168UL, Hash), New InputArgument() {ToEntityArg(targetEntity), ToFloatArg(localA.X), ToFloatArg(localA.Y), ToFloatArg(localA.Z)})
		End If
		If VectorsNotEqual(localB, New Vector3()) Then
			posB = [Function].Call(Of Vector3)(CType(1772715284438788168UL, Hash), New InputArgument() {DirectCast(otherEntity, Entity), ToFloatArg(localB.X), ToFloatArg(localB.Y), ToFloatArg(localB.Z)})
		End If
		IsEntityAPed(targetEntity)
		IsEntityAPed(otherEntity)
		CallNative(CType(4437713091426519747UL, Hash), New InputArgument() {ToIntArg(GetRopeHandle(ropeObject)), DirectCast(targetEntity, Entity), ToEntityArg(otherEntity), ToFloatArg(posA.X), ToFloatArg(posA.Y), ToFloatArg(posA.Z), posB.X, posB.Y, ToFloatArg(posB.Z), DoubleToInputArgument(ropeLength), ToBoolArg(False), ToBoolArg(False), argA, argB})
		ApplyBarSetting(targetEntity, True, True)
		SetEntityFlags(otherEntity, True, True)
		' DirectCast throws InvalidCastException if ropeObject is not a Rope, and by then the
		' attach and entity settings have already run.
		Return DirectCast(ropeObject, Rope)
	End Function

	''' <summary>
	''' Reads a position near pos from the native's output argument. When the native returns False,
	''' pos comes back unchanged, so a failed probe looks the same as a result equal to pos. The
	''' mode defaults to the value 1 of GroundProbeMode.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function GetGroundPosition(pos As Vector3, Optional safe As GroundProbeMode = CType(1, GroundProbeMode), Optional clearance As Double = 0, Optional vehDirectionClearance As Double = 0) As Vector3
		Dim tempPos As Vector3
		Dim resOutput As New OutputArgument()
		If [Function].Call(Of Boolean)(CType(2596914974566212883UL, Hash), New InputArgument() {pos.X, pos.Y, ToFloatArg(pos.Z), resOutput, ToIntArg(CInt(safe)), DoubleToInputArgument(clearance), DoubleToInputArgument(vehDirectionClearance)}) Then
			tempPos = resOutput.GetResult(Of Vector3)()
		Else
			tempPos = pos
		End If
		Return tempPos
	End Function

	''' <summary>
	''' Blocks the calling script until Y or N is pressed, redrawing a box at the screen centre and
	''' two text lines on every pass. It returns True for Y and False for N. Y is tested first, so
	''' if both keys are held in the same pass the answer is True.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function RunColorPrompt(obj As Object, Optional startColor As Color = Nothing, Optional endColor As Color = Nothing) As Boolean
		Dim res As Boolean
		res = False
		' Color.Empty stands for an omitted colour, so passing it explicitly also gets the
		' defaults: translucent black (alpha 150) for the box and opaque white for the text.
		If ColorsEqual(startColor, Color.Empty) Then
			startColor = Color.FromArgb(150, 0, 0, 0)
		End If
		If endColor = Color.Empty Then
			endColor = Color.FromArgb(255, 255, 255, 255)
		End If
		While True
			RenderOverlay(0.5, 0.5, 0.5, 0.35, startColor)
			Overlay.Menu.DrawText(obj, 0.5, 0.5, endColor, True, True, 0.3, 0, True, 80)
			Overlay.Menu.DrawText(Localization.StringTable.GetString(24704), 0.5, 0.55, endColor, True, True, 0.3, 0, True, 80)
			If IsKeyPressed(Keys.Y) Then
				res = True
				Exit While
			End If
			If IsKeyPressed(Keys.N) Then
				Exit While
			End If
			' Each pass waits five frames before redrawing and testing the keys again.
			WaitFrames(5)
		End While
		Return res
	End Function

	''' <summary>
	''' Returns True as soon as any check reaches obj2 from obj1. The checks run in order: the
	''' native line-of-sight test with mask 17, then a ray that ignores obj1 and must hit obj2,
	''' then, if safetyRadius is positive, a capsule sweep of that radius that must hit obj2. It
	''' returns False only when every check that runs fails.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function IsObstructed(obj1 As Object, obj2 As Object, Optional safetyRadius As Double = 0.15) As Boolean
		Dim hitResult As RaycastResult
		Dim res As Boolean
		If HasClearLineOfSight(obj1, obj2, 17) Then
			res = True
			Return res
		End If
		hitResult = RaycastIgnoringEntity(DirectCast(obj1, Entity).Position, GetEntityPosition(obj2), IntersectOptions.Everything, obj1)
		If hitResult.DitHitEntity AndAlso ObjectsEqual(hitResult.HitEntity, obj2) Then
			res = True
			Return res
		End If
		' A zero or negative radius skips the capsule sweep, leaving the result to the first two
		' checks.
		If Not (safetyRadius <= 0) Then
			hitResult = World.RaycastCapsule(GetEntityPosition(obj1), GetEntityPosition(obj2), CSng(safetyRadius), IntersectOptions.Everything, DirectCast(obj1, Entity))
			If hitResult.DitHitEntity AndAlso IsSameEntity(hitResult.HitEntity, obj2) Then
				res = True
				Return res
			End If
		End If
		res = False
		Return res
	End Function

	''' <summary>
	''' Passes both entities and the mask straight to one native. IsObstructed calls it with 17, the
	''' same value as the default.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function HasClearLineOfSight(obj As Object, id As Object, Optional mask As Integer = 17) As Boolean
		Return [Function].Call(Of Boolean)(CType(18221554983472701868UL, Hash), New InputArgument() {ToEntityArg(obj), ToEntityArg(id), ToIntArg(mask)})
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function IsAttachedTo4(obj As Object, targetEntity As Object) As Boolean
		Return [Function].Call(Of Boolean)(CType(173335856089985402UL, Hash), New InputArgument() {ToEntityArg(obj), DirectCast(targetEntity, Entity)})
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub SetPosition(obj As Object, newPos As Vector3)
		' Three trailing zero integers are always sent after the coordinates.
		CallNative(CType(2565419363613909893UL, Hash), New InputArgument() {ToEntityArg(obj), newPos.X, ToFloatArg(newPos.Y), newPos.Z, ToIntArg(0), ToIntArg(0), ToIntArg(0)})
	End Sub

	''' <summary>
	''' A zero scale, including the default, becomes 0.2 on every axis. Colour parts are Shorts, but
	''' Color.FromArgb throws ArgumentException unless each one is within 0 to 255.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub DrawMarkerAt(pos As Vector3, Optional scale As Vector3 = Nothing, Optional type As MarkerType = MarkerType.UpsideDownCone,
	                               Optional red As Short = 200, Optional green As Short = 0, Optional blue As Short = 0,
	                               Optional alpha As Short = 150)
		If AreVectorsEqual(scale, New Vector3()) Then
			scale = New Vector3(0.2F, 0.2F, 0.2F)
		End If
		World.DrawMarker(type, pos, GetZeroVector(), GetZeroVector(), scale, Color.FromArgb(alpha, red, green, blue))
	End Sub

	''' <summary>
	''' Marker size grows at 0.025 per unit of camera distance, is clamped to the range 0.1 to 1,
	''' and is then multiplied. At 20 units this gives 0.5. At 2 units, 0.05 is raised to 0.1. At 60
	''' units, 1.5 is cut to 1. A multiplier of 2 then doubles the clamped value.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub DrawEntityMarker(target As Object, Optional multiplier As Double = 1, Optional type As MarkerType = MarkerType.UpsideDownCone,
	                                   Optional red As Short = 200, Optional green As Short = 0, Optional blue As Short = 0,
	                                   Optional alpha As Short = 150)
		Dim distancePos As Vector3 = DirectCast(target, Entity).Position
		Dim distCamVeh As Double = distancePos.DistanceTo(GameplayCamera.Position)
		Dim baseScale As Double = MaxDouble(0.1, MinDouble(1, distCamVeh * 0.025)) * multiplier
		Dim scale As Vector3 = ScaleVector(New Vector3(1, 1, 1), CSng(baseScale))
		Dim entityModel As Model = DirectCast(target, Entity).Model
		Dim dimensions As Vector3 = entityModel.GetDimensions()
		Dim dimensionBase As Vector3 = GetEntityPosition(target)
		' Height above the base is 0.5 for peds (measured from a bone position), 1.5 when IsEntityAVehicle
		' is false, and otherwise the model's own Z dimension.
		If IsPedEntity(target) Then
			dimensions.Z = 0.5F
			dimensionBase = [Function].Call(Of Vector3)(CType(1711508347870014286UL, Hash), New InputArgument() {ToEntityArg(target), ToIntArg(31086), ToIntArg(0), ToIntArg(0), ToIntArg(0)})
		ElseIf Not IsEntityAVehicle(target) Then
			dimensions.Z = 1.5F
		End If
		' The marker is drawn at the base minus GetCameraDirection(), lifted along world up by the
		' height chosen above. A vehicle keeps its model's full Z dimension as that height.
		dimensionBase = SubtractVectors(dimensionBase, GetCameraDirection())
		DrawMarkerAt(dimensionBase + ScaleVector(Vector3.WorldUp, dimensions.Z), scale, type, red, green, blue, alpha)
	End Sub

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub DrawPointMarker(pos As Vector3, Optional multiplier As Double = 1, Optional type As MarkerType = MarkerType.UpsideDownCone,
	                                  Optional red As Short = 200, Optional green As Short = 0, Optional blue As Short = 0,
	                                  Optional alpha As Short = 150)
		' Uses the same 0.1 to 1 clamp as DrawEntityMarker, but measures distance to
		' GetDefaultVector() instead of the gameplay camera.
		Dim distCam As Double = pos.DistanceTo(GetDefaultVector())
		Dim baseScale As Double = MaxDouble(0.1, System.Math.Min(1, distCam * 0.025)) * multiplier
		Dim scale As Vector3 = ScaleVector(New Vector3(1, 1, 1), CSng(baseScale))
		Dim markerOffset As New Vector3(0, 0, 0.5F)
		' The point is shifted by GetCameraPosition(False), which may return the cached value, and
		' is then raised 0.5 along world up.
		DrawMarkerAt(AddVectors(pos - GetCameraPosition(False), Vector3.WorldUp * markerOffset.Z), scale, type, red, green, blue, alpha)
	End Sub

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub SetSpeed(obj As Object, speed As Double)
		' The speed goes to the native as a Double, without conversion to a float argument.
		CallNative(CType(12275263158295789168UL, Hash), New InputArgument() {ToPedArg(obj), speed})
	End Sub

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Sub SetEntityRotation(obj As Object, newRot As Vector3, Optional rotationOrder As Short = 0, Optional p3 As Boolean = True)
		[Function].Call(CType(9593978580461510151UL, Hash), New InputArgument() {ToEntityArg(obj), ToFloatArg(newRot.X), ToFloatArg(newRot.Y), ToFloatArg(newRot.Z), ToShortArg(rotationOrder), ToBoolArg(p3)})
	End Sub

	''' <summary>
	''' ShowOverlay is called for SecondaryCameraKind only when input is enabled and the
	''' PrimaryCameraKind overlay is visible, and its result is then returned. Every other path
	''' returns False without calling it.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function IsCameraModeActive() As Boolean
		Dim res As Boolean
		If Not IsInputEnabled() Then
			res = False
		ElseIf IsOverlayVisible(PrimaryCameraKind) Then
			res = ShowOverlay(SecondaryCameraKind, False)
		Else
			res = False
		End If
		Return res
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function IsControlActive() As Boolean
		' Control 21 counts as active if either test passes. CheckOverlayFlag runs only when
		' ShowOverlay returned False.
		If ShowOverlay(CType(21, ControlId), False) Then
			Return True
		End If
		Return CheckOverlayFlag(CType(21, ControlId), False)
	End Function

	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function GetCameraPosition(Optional clone As Boolean = False) As Vector3
		' This answers the camera's direction (GetCameraRotation answers its position). Within the
		' timeout the cached value is returned without looking at any camera. Pass clone = True to
		' force a refresh.
		If IsWithinTimeout(200) AndAlso Not clone Then
			Return _cachedPosition
		End If
		' Sources are tried in order: ActiveCamera if set and active, then the rendering camera if
		' active, then the parameterless GetCameraDirection. Whichever wins is stored for reuse
		' within the timeout.
		If ActiveCamera IsNot Nothing AndAlso DirectCast(ActiveCamera, Camera).IsActive Then
			_cachedPosition = GetCameraDirection(ActiveCamera)
		ElseIf GetRenderingCamera() IsNot Nothing AndAlso DirectCast(GetRenderingCamera(), Camera).IsActive Then
			_cachedPosition = GetCameraDirection(GetRenderingCamera())
		Else
			_cachedPosition = GetCameraDirection()
		End If
		Return _cachedPosition
	End Function

	''' <summary>
	''' Tries sources in the same order as GetCameraPosition, but reads them afresh on every call
	''' and caches nothing. The final fallback is GameplayCamera.Position.
	''' </summary>
	<MethodImpl(MethodImplOptions.NoInlining)>
	Public Shared Function GetCameraRotation() As Vector3
		Dim res As Vector3
		If ActiveCamera IsNot Nothing AndAlso IsCameraActive(ActiveCamera) Then
			res = GetCameraPosition(ActiveCamera)
		ElseIf World.RenderingCamera IsNot Nothing AndAlso IsCameraActive(GetRenderingCamera()) Then
			res = GetCameraPosition(GetRenderingCamera())
		Else
			res = GameplayCamera.Position
		End If
		Return res
	End Function

End Class
End Namespace
