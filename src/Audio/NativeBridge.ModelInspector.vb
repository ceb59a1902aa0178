' Draws labels over nearby on-screen entities, picks one target entity under the camera's aim
' line, and keeps an in-memory list of tagged models that mirrors a semicolon-separated text file.
' RunCycle loads that file into _checkRecords once each time _checkPassed is set. It then draws
' overlays and a menu of the records. NumPad0 adds the target's model to the list and appends it
' to the file, and Delete removes the last record from both. FindEntry looks up the same list by
' slot, and SpawnProp creates an object and can wait for it to exist.
Imports System.Windows.Forms
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

	''' <summary>
	''' Throttles CreateEffectAt in RunCycle to at most one call per 250 ms.
	''' </summary>
	Private Shared _lastEffectTime As DateTime

	''' <summary>
	''' When onlyNew is true, NumPad0 saves a model only if it is not already in the list.
	''' </summary>
	Public Shared Sub RunCycle(ByVal onlyNew As Boolean)
		' The flag is cleared before reading, so later calls skip the file until it is set again.
		' Clearing the list first keeps a reload from duplicating records.
		If _checkPassed Then
			_checkPassed = False
			_checkRecords.Clear()
			If FileExists(GetText(24010)) Then
				Dim reader As New IO.StreamReader(CStr(GetText(24010)))
				While Not reader.EndOfStream
					Dim fields As String() = CType(SplitString(ReadLineFromStream(reader), New Char() {";"c}), String())
					' Only lines with exactly three fields are kept: the first is parsed as an
					' integer, the second is kept as text, and the third is ignored.
					If fields.Count() = 3 Then
						_checkRecords.Add(New CacheEntry(ParseIntFromString(fields(0)), fields(1)))
					End If
				End While
				CloseStreamReader(reader)
				DisposeTextReader(reader)
			End If
		End If
		' Any exception that escapes the per-entity handlers ends this call silently.
		Try
			Dim cameraPosition As Vector3 = GetCameraRotation()
			' The aim point lies 50 units from GetCameraRotation's position along
			' GameplayCamera.Direction.
			Dim aimPoint As Vector3 = AddVectors(GetCameraRotation(), GameplayCamera.Direction * 50.0F)
			Dim screenPoint As Vector2 = ProjectToVector2(aimPoint)
			Dim scale As Double = 1.0
			Dim entityModel As Model
			Overlay.Menu.DrawText(GetText(24054), screenPoint.X, screenPoint.Y, New Color(), False, True, 0.3, 0, True, 80)

			Dim nearbyEntities As Entity() = CType(GetNearbyEntities(GetEntityPosition(GetPlayerCharacter(GetPlayer())), 50.0F), Entity())
			For Each nearby As Entity In nearbyEntities
				' Each entity has its own handler, so one failure does not stop labels for the
				' rest.
				Try
					If IsEntityOnScreen2(nearby) Then
						scale = System.Math.Min(15.0F, nearby.Position.DistanceTo(cameraPosition))
						' The distance is capped at 15, so scale runs from 1.1 down to 0.35. For
						' example, at distance 10 scale is 0.6 and the text size is 0.18.
						scale = 1.1 - scale / 20.0
						ResetEntityAlpha(nearby)
						screenPoint = ProjectToVector2(AddVectors(nearby.Position, ScaleVector(Vector3.WorldUp, 0.53F)))
						entityModel = nearby.Model
						' Models found in the list are drawn in cyan with their tag and slot, and
						' unknown models in red with their hash.
						Dim entry As CacheEntry = CType(FindCacheEntry(entityModel.Hash), CacheEntry)
						If entry IsNot Nothing Then
							Overlay.Menu.DrawText(ConcatThreeStrings(entry.Tag, GetText(1658), IntToText(entry.Slot)), screenPoint.X, screenPoint.Y, Color.FromArgb(200, 0, 255, 255), True, True, 0.3 * scale, 0, True, 80)
						Else
							entityModel = GetEntityModel(nearby)
							Overlay.Menu.DrawText(IntToText(entityModel.Hash), screenPoint.X, screenPoint.Y, Color.FromArgb(150, 255, 0, 0), True, True, 0.3 * scale, 0, True, 80)
						End If
					End If
				Catch ex As Exception
				End Try
			Next

			' The ray runs from the camera to the aim point and skips the player character.
			Dim hit As RaycastResult = RaycastIgnoringEntity(cameraPosition, aimPoint, IntersectOptions.Everything, GetPlayerCharacter(Game.Player))
			Dim target As Entity = Nothing
			If hit.DitHitEntity Then
				target = hit.HitEntity
			ElseIf IsControlHeld(ControlId.Aim) Then
				' This fallback applies only while aiming and nothing was hit. It takes the first
				' non-player entity within 10 units whose position lies within 0.25 of the point
				' at the same distance along the camera direction. For an entity 8 units away, the
				' probe is 8 units along that direction.
				Dim closeEntities As Entity() = World.GetNearbyEntities(GetCameraRotation(), 10.0F)
				For Each candidate As Entity In closeEntities
					Try
						If DoesEntityExist(candidate) AndAlso Not ObjectsEqual(candidate, GetPlayerCharacter(GetPlayer())) Then
							Dim probe As Vector3 = AddVectors(GetCameraRotation(), GetCameraDirection() * GetCameraRotation().DistanceTo(GetEntityPosition(candidate)))
							If probe.DistanceTo(GetEntityPosition(candidate)) < 0.25 Then
								target = candidate
								Exit For
							End If
						End If
					Catch ex As Exception
					End Try
				Next
			End If

			If IsEntityValid(target) Then
				Dim heightOffset As Double = 0.0
				' Offsets 0, 0.13, 0.26 and 0.39 are drawn. The next offset, 0.52, exceeds 0.45,
				' so four stacked labels appear.
				Do
					screenPoint = ProjectToVector2(AddVectors(GetEntityPosition(target), Vector3.WorldUp * CSng(heightOffset)))
					Overlay.Menu.DrawText(Localization.StringTable.GetString(24060), screenPoint.X, screenPoint.Y, GetRedColor(), False, True, 0.3, 0, True, 80)
					heightOffset += 0.13
				Loop While heightOffset <= 0.45
				screenPoint = ProjectToGroundPosition(AddVectors(target.Position, ScaleVector(Vector3.WorldUp, 0.53F)))
				entityModel = target.Model
				Overlay.Menu.DrawText(ConcatThreeStrings(IntToText(entityModel.Hash), GetText(24068), FormatFloat(GetEntityPosition(target).DistanceTo(GetEntityPosition(GetPlayerCharacter(Game.Player))))), screenPoint.X, screenPoint.Y, Color.White, True, True, 0.3, 0, True, 80)
				If GetNow().Subtract(_lastEffectTime).TotalMilliseconds > 250.0 Then
					_lastEffectTime = Now
					If Not IsEffectAssetLoaded(GetText(24090)) Then
						ReleaseResource(GetText(24090))
					End If
					' Effect size is 0.2 times the length of the model's dimensions, with a floor
					' of 0.1. A length of 3 gives 0.6, and a length of 0.3 gives 0.1.
					CreateEffectAt(target, GetText(24118), GetText(24090), GetZeroVector(), GetZeroVector(), MaxDouble(0.1, 0.2 * GetEntityModel(target).GetDimensions().Length()), 1.0)
				End If
				target.Alpha = 200
				ShowSubtitleText(GetText(24158))
				If IsKeyPressed(Keys.NumPad0) Then
					' With onlyNew set, a model is saved only when FindCacheEntry returns Nothing
					' for its hash.
					If Not onlyNew OrElse FindCacheEntry(GetEntityModel(target).Hash) Is Nothing Then
						ShowSubtitle(Localization.StringTable.GetString(24238), 15000)
						WaitFrames(200)
						Dim label As String = CStr(GetUserInput(32))
						' An empty or whitespace-only label is replaced by a default text.
						If GetStringLength(TrimString(label)) = 0 Then
							label = CStr(GetText(24290))
						End If
						' The record goes into memory before the file is opened in append mode.
						_checkRecords.Add(New CacheEntry(GetEntityModel(target).Hash, label))
						label = CStr(ConcatStrings(GetText(24322), label))
						UI.ShowSubtitle(CStr(GetText(24328)))
						Dim writer As New IO.StreamWriter(CStr(GetText(24010)), True)
						entityModel = GetEntityModel(target)
						writer.WriteLine(CStr(ConcatFourStrings(CStr(entityModel.Hash), label, Localization.StringTable.GetString(24322), GetNow().ToString())))
						CloseStreamWriter(writer)
						DisposeTextWriter(writer)
						Script.Wait(500)
					End If
				End If
			End If

			' The menu is rebuilt from _checkRecords on every call.
			Dim recordMenu As New Overlay.Menu(CStr(GetText(24350)), False, False)
			For Each record As CacheEntry In _checkRecords
				recordMenu.AddOption("", CStr(ConcatThreeStrings(record.Tag, GetText(24384), IntToText(record.Slot))), "", -1, False, Nothing)
			Next
			recordMenu.IsSelectionSaved = True
			recordMenu.IsMuted = False
			DrawOverlayMenu(recordMenu)

			' Only the last record and the last file line are removed, so both must stay in the
			' same order for them to match.
			If CountCacheEntries(_checkRecords) > 0 AndAlso IsKeyPressed(Keys.Delete) Then
				RemoveCacheEntryAt(_checkRecords, CountCacheEntries(_checkRecords) - 1)
				Dim reader As New IO.StreamReader(CStr(GetText(24010)))
				Dim lines As New List(Of String)()
				While Not IsEndOfStream(reader)
					lines.Add(CStr(ReadLineFromStream(reader)))
				End While
				If StringListCount(lines) > 0 Then
					RemoveStringAt(lines, StringListCount(lines) - 1)
				End If
				CloseStreamReader(reader)
				DisposeTextReader(reader)
				' Errors from the delete are ignored, and the writer below opens with append set
				' to False either way.
				Try
					If FileExists(GetText(24010)) Then
						DeleteFile(GetText(24010))
					End If
				Catch ex As Exception
				End Try
				Dim writer As New IO.StreamWriter(CStr(GetText(24010)), False)
				For Each line As String In lines
					' Every remaining line is written back with extra text and the current time
					' added to its end.
					WriteTextLine(writer, ConcatThreeStrings(line, GetText(1658), GetNow().ToString()))
				Next
				CloseStreamWriter(writer)
				DisposeTextWriter(writer)
				ShowSubtitle(GetText(24392), 500)
				WaitFrames(500)
			End If
		Catch ex As Exception
		End Try
	End Sub

	''' <summary>
	''' Searches the list in order and returns the first entry whose Slot equals slot, or Nothing if
	''' none match.
	''' </summary>
	Public Shared Function FindEntry(ByVal slot As Integer) As CacheEntry
		Dim result As CacheEntry = Nothing
		For Each entry As CacheEntry In _checkRecords
			Select Case entry.Slot
				Case slot
					result = entry
					Exit For
			End Select
		Next
		Return result
	End Function

	Public Shared Function SpawnProp(ByVal modelHash As Integer, ByVal position As Vector3, Optional ByVal isDynamic As Boolean = False, Optional ByVal missionEntity As Boolean = True, Optional ByVal isNetwork As Boolean = False, _
			Optional ByVal timeoutMs As Short = 0, Optional ByVal delayMs As Short = 0) As Prop
		' Arguments go to CREATE_OBJECT as model, x, y, z, isNetwork, missionEntity, then
		' isDynamic.
		Dim result As Prop = GTA.Native.Function.Call(Of Prop)(Hash.CREATE_OBJECT, New InputArgument() {ToIntArg(modelHash), position.X, position.Y, ToFloatArg(position.Z), isNetwork, missionEntity, ToBoolArg(isDynamic)})
		' timeoutMs is a Short, so the longest wait is 32767 ms, and zero or a negative value
		' skips polling.
		If timeoutMs > 0 Then
			Dim started As DateTime = GetNow()
			' Polls every 5 frames until DoesEntityExist succeeds or timeoutMs passes. The prop is
			' returned either way.
			While Not DoesEntityExist(result)
				Dim elapsed As TimeSpan = GetNow().Subtract(started)
				If elapsed.TotalMilliseconds >= timeoutMs Then
					Exit While
				End If
				WaitFrames(5)
			End While
		End If
		' delayMs adds a fixed wait after any polling.
		If delayMs > 0 Then
			Script.Wait(delayMs)
		End If
		Return result
	End Function

End Class
End Namespace
