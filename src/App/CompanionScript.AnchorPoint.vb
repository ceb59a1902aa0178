' Spawns a ped and keeps it attached to the prop of an owning CameraTarget, with its behaviour
' chosen by the owner's Phase. Tick re-arms the object, so the next AttachToProp call runs a
' one-time setup that freezes, places and configures the ped. Later AttachToProp calls keep the
' string-table pair applied and re-attach the ped for each phase. ReleasePed parks the ped and
' blocks AttachToProp until Tick runs again.
Imports System.Math
Imports GTA.Math
Imports GTA
Imports GTA.UI
Imports GTA.Native
Imports System
Imports System.Media

Namespace App
Partial Public Class CompanionScript
	Inherits Script

	Partial Private Class CameraTarget

		Partial Friend Class AnchorPoint
			''' <summary>
			''' Stored as Object and cast to Entity or GTA.Ped at each use.
			''' </summary>
			Public Ped As Object = Nothing
			''' <summary>
			''' The owning CameraTarget, stored as Object. Its Phase decides which branch
			''' AttachToProp takes.
			''' </summary>
			Private _owner As Object = Nothing
			''' <summary>
			''' Offset local to the prop. It is used both for ground placement in Standby and for
			''' attachment.
			''' </summary>
			Public Offset As Vector3 = Nothing
			''' <summary>
			''' When true, the next AttachToProp call runs setup. Tick sets it and that setup clears
			''' it.
			''' </summary>
			Private _isActive As Boolean = True
			''' <summary>
			''' Set by ReleasePed. While true, AttachToProp returns at once, until Tick clears it.
			''' </summary>
			Private _isHeld As Boolean = False

			Public Sub New(model As Model, owner As CameraTarget)
				' Takes a random spawn point from the arguments (25, 15, True) and snaps it to the
				' ground before creating the ped.
				Ped = World.CreatePed(model, Audio.NativeBridge.GetGroundPosition(Audio.NativeBridge.GetRandomSpawnPoint(25, 15, True)))
				_owner = owner
			End Sub

			Public Sub ReleasePed()
				_isHeld = True
				DirectCast(Ped, Entity).Detach()
				DirectCast(Ped, GTA.Ped).Task.ClearAllImmediately()
				' Sets the location to Vector3.WorldDown * 30, which is (0, 0, -30). The ped is
				' then frozen so it stays there.
				Audio.NativeBridge.SetLocation(Ped, Vector3.WorldDown * 30, False)
				DirectCast(Ped, Entity).FreezePosition = True
			End Sub

			Public Sub Tick()
				_isHeld = False
				_isActive = True
			End Sub

			Public Sub AttachToProp(target As GTA.Prop)
				' Stays 0 through the setup branch. Only the later branch sets it.
				Dim speed As Double = 0
				If _isHeld Then Return
				If Not Audio.NativeBridge.IsEntityValid(Ped) Then Return

				If _isActive Then
					_isActive = False
					DirectCast(Ped, Entity).FreezePosition = True
					DirectCast(Ped, Entity).IsInvincible = True
					Audio.NativeBridge.SetEntityFlags(Ped, True, True, True, True, True, False, False, False)

					' Only in Standby is the ped placed at the prop's offset. The point is raised
					' one unit before ground snapping.
					If DirectCast(_owner, CameraTarget).Phase = CarrierMode.Standby Then
						Audio.NativeBridge.SetLocation(Ped, Audio.NativeBridge.GetGroundPosition(target.GetOffsetInWorldCoords(Offset) + Vector3.WorldUp), False)
					End If

					DirectCast(Ped, Entity).Heading = target.Heading
					Audio.NativeBridge.ClearPedTasks(Ped)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Torso, 18, 4, 0)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Legs, 19, 0, 0)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Hands, 3, 0, 0)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Feet, 13, 0, 0)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Accessories, 14, 0, 0)
					Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Jacket, 6, 0, 0)

					' Comes after the Accessories call above, with 1 for Riding or 8 for Marching.
					' Other phases keep only the earlier call.
					If DirectCast(_owner, CameraTarget).Phase = CarrierMode.Riding Then
						Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Accessories, 1, 0, 0)
					ElseIf DirectCast(_owner, CameraTarget).Phase = CarrierMode.Marching Then
						Audio.NativeBridge.DrawMarker(Ped, Audio.NativeBridge.SpeedMode.Accessories, 8, 0, 0)
					End If

					Audio.NativeBridge.SetPedProperty(Ped, 1, 7, 0, True)
					DirectCast(Ped, GTA.Ped).Task.ClearAllImmediately()
					[Function].Call(CType(&H9C720776DAA43E7EUL, Hash), DirectCast(Ped, GTA.Ped))
					' Yields one frame before AttachToProp returns.
					Script.Wait(0)
				Else
					DirectCast(Ped, GTA.Ped).BlockPermanentEvents = True
					If Not DirectCast(Ped, Entity).IsVisible Then
						DirectCast(Ped, Entity).IsVisible = True
					End If

					' With 20, the value passed is 1.5 * 20 = 30 when the pair is already active.
					' Otherwise it is 8 * 20 = 160.
					speed = 20
					If Audio.NativeBridge.IsPedModelAttached(Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752), 1) Then
						Audio.NativeBridge.SetScaledValue(Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752), 1.5 * speed)
					Else
						If Audio.NativeBridge.IsEntityLoadHigh(Ped, 1) Then
							DirectCast(Ped, GTA.Ped).Task.ClearAllImmediately()
						End If
						Audio.NativeBridge.ApplyPedModifier(Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752), 8 * speed, Audio.NativeBridge.CollisionMode.Looped, False, 1, 0, True)
					End If

					Dim owner As CameraTarget = DirectCast(_owner, CameraTarget)
					' In Standby the ped is not attached. It keeps the spot chosen during setup.
					If owner.Phase = CarrierMode.Standby Then Return

					' Carrying and Riding call ApplyEntityEffect with the owner's vehicle before
					' attaching. Marching only attaches.
					If owner.Phase = CarrierMode.Carrying Then
						Audio.NativeBridge.ApplyEntityEffect(Ped, owner.Vehicle, False)
						AttachEntity(Ped, owner.Prop, 0, Offset, Vector3.Zero)
					ElseIf owner.Phase = CarrierMode.Riding Then
						Audio.NativeBridge.ApplyEntityEffect(Ped, owner.Vehicle, False)
						AttachEntity(Ped, owner.Prop, 0, Offset, Vector3.Zero)
					ElseIf owner.Phase = CarrierMode.Marching Then
						AttachEntity(Ped, owner.Prop, 0, Offset, Vector3.Zero)
					ElseIf owner.Phase = CarrierMode.Dancing OrElse owner.Phase = CarrierMode.Lowering OrElse owner.Phase = CarrierMode.Finished Then
						' These phases call Entity.AttachTo directly instead of the AttachEntity
						' helper.
						DirectCast(Ped, Entity).AttachTo(DirectCast(owner.Prop, Entity), 0, Offset, Vector3.Zero)
					End If
				End If
			End Sub

			''' <summary>
			''' Returns GetDistance for the string-table pair when the ped is valid and the pair is
			''' active. In every other case it returns -1.
			''' </summary>
			Public Function MeasureHeight() As Double
				If IsValidEntity(Ped) Then
					If Audio.NativeBridge.IsPedModelAttached(Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752), 1) = True Then
						Return GetDistance(Ped, Localization.StringTable.GetString(28716), Localization.StringTable.GetString(28752))
					Else
						Return -1
					End If
				End If
				Return -1
			End Function

		End Class

	End Class

End Class
End Namespace
