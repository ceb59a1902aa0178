' Each method here does one cast-and-call: arguments typed as Object are cast with CType or
' DirectCast to the game, list, IO, media or string type the body needs, and a single member or
' operator on that type runs with its result returned unchanged. Every method carries
' MethodImplOptions.NoInlining, so the JIT keeps it as its own call and loads the types it
' references when the wrapper is first compiled, not when its caller is. No body reads or writes a
' field; the methods that take no object forward to other Shared members of NativeBridge. A
' runtime type other than the one cast to throws InvalidCastException inside the method, and
' Nothing reaching a member call throws NullReferenceException.
Imports System.Runtime.CompilerServices

Namespace Audio
Partial Public Class NativeBridge


    ''' <summary>
    ''' The cast is to GTA.Ped, so a non-ped Entity such as a vehicle throws InvalidCastException
    ''' before Accuracy is written.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetPedAccuracy(ByVal target As Object, ByVal value As Integer)
        CType(target, GTA.Ped).Accuracy = value
    End Sub


    ''' <summary>
    ''' Reads IsDead; IsEntityAlive2 further down reads IsAlive on the same Entity type as a
    ''' separate property, not as this result negated.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsEntityDead3(ByVal target As Object) As Boolean
        Return CType(target, GTA.Entity).IsDead
    End Function


    ''' <summary>
    ''' RemoveAt shifts every later ped down one slot. With five peds, removing index 2 moves the
    ''' ped at index 3 into index 2, so a loop counting upward that removes skips it. An index at or
    ''' past Count throws ArgumentOutOfRangeException. The same rules hold for every RemoveXxxAt
    ''' method in this class.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemovePedAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of GTA.Ped)).RemoveAt(index)
    End Sub


    ''' <summary>
    ''' Count is read fresh on each call, so a loop bound captured once goes stale when a
    ''' RemoveXxxAt call on the same list shortens it during the loop.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountCueItems(ByVal list As Object) As Integer
        Return CType(list, List(Of PedGroup)).Count
    End Function


    ''' <summary>
    ''' CInt rounds halves to even, so 2.5 gives 2 and 3.5 gives 4. A numeric string such as "7"
    ''' converts to 7, and Nothing gives 0. Non-numeric text throws InvalidCastException, and a
    ''' value beyond the Integer range throws OverflowException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ConvertToInt(ByVal value As Object) As Integer
        Return CInt(value)
    End Function


    ''' <summary>
    ''' Invokes PedGroup.UpdateCrowd with no arguments; any exception from it reaches the caller
    ''' unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub TriggerCueItem(ByVal item As Object)
        CType(item, PedGroup).UpdateCrowd()
    End Sub


    ''' <summary>
    ''' Message comes back typed as Object, so a caller joining it into text must pass it through a
    ''' String cast, for example ConcatThreeStrings, which DirectCasts each part.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetExceptionMessage(ByVal ex As Object) As Object
        Return CType(ex, Exception).Message
    End Function


    ''' <summary>
    ''' DirectCast demands an actual String. A boxed Integer or other value throws
    ''' InvalidCastException instead of converting, while Nothing reaches PedGroup.Run as Nothing.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetCueItemText(ByVal item As Object, ByVal text As Object)
        CType(item, PedGroup).Run(DirectCast(text, String))
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveCueItemAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of PedGroup)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountTimedItems(ByVal list As Object) As Integer
        Return CType(list, List(Of PedWatcher)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RunTimedItem(ByVal item As Object)
        CType(item, PedWatcher).Tick()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsEntityAlive2(ByVal target As Object) As Boolean
        Return CType(target, GTA.Entity).IsAlive
    End Function


    ''' <summary>
    ''' The argument is the GTA.Tasks object itself, not the Ped that owns it; passing the Ped
    ''' throws InvalidCastException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ClearAllTasks(ByVal tasks As Object)
        CType(tasks, GTA.Tasks).ClearAll()
    End Sub


    ''' <summary>
    ''' Goes through the library's implicit Vehicle-to-InputArgument conversion so the vehicle can
    ''' be handed to a native call. The result is typed as Object, so the caller casts it back to
    ''' InputArgument.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function VehicleToInputArgument(ByVal vehicle As Object) As Object
        Return CType(CType(vehicle, GTA.Vehicle), GTA.Native.InputArgument)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetPedCanRagdoll(ByVal target As Object, ByVal value As Boolean)
        CType(target, GTA.Ped).CanRagdoll = value
    End Sub


    ''' <summary>
    ''' Parameterless methods like this one forward to another Shared member of NativeBridge and
    ''' return its value unchanged; NoInlining keeps that extra frame in place.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ResetCachedState()
        ResetTimer()
    End Sub


    ''' <summary>
    ''' CStr formats with the current culture, so 1.5 becomes "1.5" where the decimal separator is a
    ''' period and "1,5" where it is a comma. Text produced here must be parsed back with that same
    ''' culture.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FormatDouble(ByVal value As Double) As Object
        Return CStr(value)
    End Function


    ''' <summary>
    ''' The Single overload formats the Single itself, so 0.1F yields "0.1" rather than the longer
    ''' digits of the value widened to Double.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FormatFloat(ByVal value As Single) As Object
        Return CStr(value)
    End Function


    ''' <summary>
    ''' VB's &amp; treats Nothing as an empty string, so ConcatThreeStrings("a", Nothing, "c")
    ''' yields "ac". A non-String argument such as a boxed Integer throws InvalidCastException at
    ''' DirectCast.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ConcatThreeStrings(ByVal first As Object, ByVal second As Object, ByVal third As Object) As Object
        Return DirectCast(first, String) & DirectCast(second, String) & DirectCast(third, String)
    End Function


    ''' <summary>
    ''' Split keeps empty pieces: "a,,b" split on {","c} gives {"a", "", "b"}. A Nothing or empty
    ''' separator array splits on white space instead, and Nothing text throws
    ''' NullReferenceException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function SplitString(ByVal text As Object, ByVal separators As Object) As Object
        Return DirectCast(text, String).Split(DirectCast(separators, Char()))
    End Function


    ''' <summary>
    ''' The result is ActorRecord.IsFinished(), returned as is.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsAudioTrackReady(ByVal track As Object) As Boolean
        Return CType(track, ActorRecord).IsFinished()
    End Function


    ''' <summary>
    ''' The Global. prefix makes Scripts2.ScriptHost resolve from the root namespace, not against
    ''' any Scripts2 nested under Audio; the call made is Close2.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RunDataTableStep(ByVal host As Object)
        CType(host, Global.Scripts2.ScriptHost).Close2()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RunStepItem(ByVal clip As Object)
        CType(clip, AudioClip).Release()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RunAudioTrackUpdate(ByVal track As Object)
        CType(track, ActorRecord).DetachAll()
    End Sub


    ''' <summary>
    ''' This removes one ActorRecord and shifts the rest, while ClearAudioTracks removes all of
    ''' them. Neither one calls DetachAll or any other member on the records it drops.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveAudioTrackAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of ActorRecord)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ActivateAudioTrack(ByVal track As Object)
        CType(track, ActorRecord).UpdatePosition()
    End Sub


    ''' <summary>
    ''' Stop halts playback on this SoundPlayer instance whether it was started by PlaySoundPlayer
    ''' or by PlaySoundLooping.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub StopSoundPlayer(ByVal player As Object)
        CType(player, Media.SoundPlayer).Stop()
    End Sub


    ''' <summary>
    ''' Play returns at once and plays on another thread, loading the sound first if it is not
    ''' loaded yet; a missing file throws.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub PlaySoundPlayer(ByVal player As Object)
        CType(player, Media.SoundPlayer).Play()
    End Sub


    ''' <summary>
    ''' PlayLooping repeats the sound until StopSoundPlayer is called on the same instance.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub PlaySoundLooping(ByVal player As Object)
        CType(player, Media.SoundPlayer).PlayLooping()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountAudioTracks(ByVal list As Object) As Integer
        Return CType(list, List(Of ActorRecord)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CloseMediaPlayer(ByVal player As Object)
        CType(player, Windows.Media.MediaPlayer).Close()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ClearAudioTracks(ByVal list As Object)
        CType(list, List(Of ActorRecord)).Clear()
    End Sub


    ''' <summary>
    ''' Returns whatever BuildStatusText produces, typed as Object.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetSettingsFolder() As Object
        Return BuildStatusText()
    End Function


    ''' <summary>
    ''' All three strings are DirectCast, so a Nothing section, key or value reaches
    ''' IniFile.WriteValue as Nothing rather than as an empty string.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub WriteIniValue(ByVal iniFile As Object, ByVal section As Object, ByVal key As Object, ByVal value As Object)
        CType(iniFile, Global.App.Ini.IniFile).WriteValue(DirectCast(section, String), DirectCast(key, String), DirectCast(value, String))
    End Sub


    ''' <summary>
    ''' Directory.GetFiles searches only the top directory and returns paths prefixed with the path
    ''' given. A pattern with a three-letter extension also matches longer ones, so "*.wav" matches
    ''' "x.wave". No match yields an empty array, and a missing directory throws
    ''' DirectoryNotFoundException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetFilesMatching(ByVal path As Object, ByVal pattern As Object) As Object
        Return IO.Directory.GetFiles(DirectCast(path, String), DirectCast(pattern, String))
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub LoadVolumeScale()
        UpdateVolume()
    End Sub


    ''' <summary>
    ''' Reads ActorRecord.ComputeAttenuation as a Double; SetAudioTrackLevel below passes a Double
    ''' into ApplyVolume on the same record type.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetAudioTrackLevel(ByVal track As Object) As Double
        Return CType(track, ActorRecord).ComputeAttenuation()
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetAudioTrackLevel(ByVal track As Object, ByVal level As Double)
        CType(track, ActorRecord).ApplyVolume(level)
    End Sub


    ''' <summary>
    ''' WorldDown is (0, 0, -1), the negative Z axis of the game world.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetWorldDownVector() As GTA.Math.Vector3
        Return GTA.Math.Vector3.WorldDown
    End Function


    ''' <summary>
    ''' RaycastCapsule sweeps a sphere of the given radius from source to target rather than a thin
    ''' ray, so radius 0.5 also hits geometry up to half a unit off the line. Hits on ignoreEntity
    ''' are left out.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CastCapsuleRay(ByVal source As GTA.Math.Vector3, ByVal target As GTA.Math.Vector3, ByVal radius As Single, ByVal options As GTA.IntersectOptions, ByVal ignoreEntity As Object) As GTA.RaycastResult
        Return GTA.World.RaycastCapsule(source, target, radius, options, CType(ignoreEntity, GTA.Entity))
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsEntityInWater(ByVal target As Object) As Boolean
        Return CType(target, GTA.Entity).IsInWater
    End Function


    ''' <summary>
    ''' GetBoneCoord gives the bone's position in world coordinates, not relative to the ped.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPedBoneCoord(ByVal target As Object, ByVal bone As GTA.Bone) As GTA.Math.Vector3
        Return CType(target, GTA.Ped).GetBoneCoord(bone)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountRagdollHolds(ByVal list As Object) As Integer
        Return CType(list, List(Of RagdollHold)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub MonitorRagdollHold(ByVal item As Object)
        CType(item, RagdollHold).Monitor()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveRagdollHoldAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of RagdollHold)).RemoveAt(index)
    End Sub


    ''' <summary>
    ''' The value from FindEntityRecord is returned typed as Object, without a check on its type.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FindAnimRecord(ByVal target As Object) As Object
        Return FindEntityRecord(target)
    End Function


    ''' <summary>
    ''' Both foot checks cast to AnimRecord, and any other type throws InvalidCastException. This
    ''' one returns CheckGround; the next returns CheckSettled on the same record.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function HasLeftFootLanded(ByVal record As Object) As Boolean
        Return CType(record, AnimRecord).CheckGround()
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function HasRightFootLanded(ByVal record As Object) As Boolean
        Return CType(record, AnimRecord).CheckSettled()
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEntityRotation(ByVal target As Object) As GTA.Math.Vector3
        Return CType(target, GTA.Entity).Rotation
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ProjectToVector2(ByVal position As GTA.Math.Vector3) As GTA.Math.Vector2
        Return ProjectToGroundPosition(position)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDirectionHeading(ByVal direction As GTA.Math.Vector3) As Double
        Return GetHeading(direction)
    End Function


    ''' <summary>
    ''' Math.Round uses round-half-to-even, so RoundDouble(0.125, 2) gives 0.12 and
    ''' RoundDouble(0.375, 2) gives 0.38. A digits value outside 0 to 15 throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function RoundDouble(ByVal value As Double, ByVal digits As Integer) As Double
        Return Math.Round(value, digits)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetSignedAngleDifference(ByVal first As Double, ByVal second As Double) As Double
        Return GetAngleDifference(first, second)
    End Function


    ''' <summary>
    ''' This is the same implicit InputArgument conversion as VehicleToInputArgument, applied to a
    ''' Blip.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function BlipToInputArgument(ByVal blip As Object) As Object
        Return CType(CType(blip, GTA.Blip), GTA.Native.InputArgument)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDamageTier(ByVal item As Object) As Integer
        Return CType(item, DamageTier).ComputePriority()
    End Function


    ''' <summary>
    ''' Maps an entity-relative offset into world space. With the (0, 1, 0) from
    ''' GetRelativeFrontVector the result is one unit ahead of the entity along its facing.
    ''' GetEntityOffsetFromWorld further down does the reverse mapping.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEntityOffsetInWorld(ByVal target As Object, ByVal offset As GTA.Math.Vector3) As GTA.Math.Vector3
        Return CType(target, GTA.Entity).GetOffsetInWorldCoords(offset)
    End Function


    ''' <summary>
    ''' RelativeFront is (0, 1, 0), the positive Y axis in entity space.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetRelativeFrontVector() As GTA.Math.Vector3
        Return GTA.Math.Vector3.RelativeFront
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetPedOnSeat3(ByVal vehicle As Object, ByVal seat As GTA.VehicleSeat) As Object
        Return CType(vehicle, GTA.Vehicle).GetPedOnSeat(seat)
    End Function


    ''' <summary>
    ''' ReadLine strips the line terminator and returns Nothing at end of stream, so test the result
    ''' for Nothing or check IsEndOfStream first.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ReadLineFromStream(ByVal reader As Object) As Object
        Return CType(reader, IO.StreamReader).ReadLine()
    End Function


    ''' <summary>
    ''' CInt on a String parses it: "42" gives 42 and "2.5" gives 2 by half-to-even rounding.
    ''' Nothing gives 0, and non-numeric text throws InvalidCastException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ParseIntFromString(ByVal text As Object) As Integer
        Return CInt(DirectCast(text, String))
    End Function


    ''' <summary>
    ''' Close disposes the StreamReader and its underlying stream, so a later DisposeTextReader on
    ''' the same reader does nothing more.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub CloseStreamReader(ByVal reader As Object)
        CType(reader, IO.StreamReader).Close()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DisposeTextReader(ByVal reader As Object)
        CType(reader, IO.TextReader).Dispose()
    End Sub


    ''' <summary>
    ''' The entity array is returned typed as Object and must be cast back to the entity array
    ''' before iterating.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetNearbyEntities(ByVal position As GTA.Math.Vector3, ByVal radius As Single) As Object
        Return GTA.World.GetNearbyEntities(position, radius)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsEntityOnScreen2(ByVal target As Object) As Boolean
        Return CType(target, GTA.Entity).IsOnScreen
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ResetEntityAlpha(ByVal target As Object)
        CType(target, GTA.Entity).ResetAlpha()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function FindCacheEntry(ByVal index As Integer) As Object
        Return FindEntry(index)
    End Function


    ''' <summary>
    ''' The result comes from IsOverlayVisible for the given ControlId.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsControlHeld(ByVal control As ControlId) As Boolean
        Return IsOverlayVisible(control)
    End Function


    ''' <summary>
    ''' This parameterless overload reads the gameplay camera. The overload further down that takes
    ''' a camera object reads that camera's Direction instead.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCameraDirection() As GTA.Math.Vector3
        Return GTA.GameplayCamera.Direction
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetRedColor() As Drawing.Color
        Return Drawing.Color.Red
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ReleaseResource(ByVal resource As Object)
        ReleaseName(resource)
    End Sub


    ''' <summary>
    ''' Math.Max returns NaN when either argument is NaN; MinDouble below behaves the same way.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function MaxDouble(ByVal first As Double, ByVal second As Double) As Double
        Return Math.Max(first, second)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsKeyPressed(ByVal key As System.Windows.Forms.Keys) As Boolean
        Return IsKeyDown(key)
    End Function


    ''' <summary>
    ''' Duration is in milliseconds. A Nothing text passes through DirectCast unchanged.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ShowSubtitle(ByVal text As Object, ByVal duration As Integer)
        GTA.UI.ShowSubtitle(DirectCast(text, String), duration)
    End Sub


    ''' <summary>
    ''' Opens the game's on-screen keyboard capped at maxLength characters and returns its text
    ''' typed as Object.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetUserInput(ByVal maxLength As Integer) As Object
        Return GTA.Game.GetUserInput(maxLength)
    End Function


    ''' <summary>
    ''' Trim removes only leading and trailing white space, so "  a b  " becomes "a b". Nothing
    ''' input throws NullReferenceException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function TrimString(ByVal text As Object) As Object
        Return DirectCast(text, String).Trim()
    End Function


    ''' <summary>
    ''' Nothing counts as an empty string here, as in ConcatThreeStrings, so ("a", Nothing, "b",
    ''' Nothing) gives "ab".
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ConcatFourStrings(ByVal first As Object, ByVal second As Object, ByVal third As Object, ByVal fourth As Object) As Object
        Return DirectCast(first, String) & DirectCast(second, String) & DirectCast(third, String) & DirectCast(fourth, String)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DrawOverlayMenu(ByVal menu As Object)
        CType(menu, Global.Overlay.Menu).DrawMenu()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountCacheEntries(ByVal list As Object) As Integer
        Return CType(list, List(Of CacheEntry)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveCacheEntryAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of CacheEntry)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsEndOfStream(ByVal reader As Object) As Boolean
        Return CType(reader, IO.StreamReader).EndOfStream
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveStringAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of String)).RemoveAt(index)
    End Sub


    ''' <summary>
    ''' File.Delete throws nothing when the file is already gone, but throws
    ''' DirectoryNotFoundException when its folder does not exist.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DeleteFile(ByVal path As Object)
        IO.File.Delete(DirectCast(path, String))
    End Sub


    ''' <summary>
    ''' The sum is taken component by component, so (1, 2) plus (3, 4) is (4, 6).
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AddVector2(ByVal first As GTA.Math.Vector2, ByVal second As GTA.Math.Vector2) As GTA.Math.Vector2
        Return first + second
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub LoadDebugFlag()
        LoadDebugSetting()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetBlackColor() As Drawing.Color
        Return Drawing.Color.Black
    End Function


    ''' <summary>
    ''' FromArgb keeps the base color's RGB and replaces only its alpha, so ColorFromArgb(128,
    ''' Color.Red) gives ARGB (128, 255, 0, 0). An alpha outside 0 to 255 throws ArgumentException.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ColorFromArgb(ByVal alpha As Integer, ByVal baseColor As Drawing.Color) As Drawing.Color
        Return Drawing.Color.FromArgb(alpha, baseColor)
    End Function


    ''' <summary>
    ''' The parameter is written [end] because End is a VB keyword.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DrawSegment(ByVal start As GTA.Math.Vector3, ByVal [end] As GTA.Math.Vector3, ByVal color As Drawing.Color)
        DrawLineWithColor(start, [end], color)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function OffsetVector3(ByVal position As GTA.Math.Vector3, ByVal amount As Double) As GTA.Math.Vector3
        Return JitterPositionZ(position, amount)
    End Function


    ''' <summary>
    ''' DrawLightWithRange lights only the current frame, so it must run every tick for the light to
    ''' stay visible.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DrawLightWithRange(ByVal position As GTA.Math.Vector3, ByVal color As Drawing.Color, ByVal range As Single, ByVal intensity As Single)
        GTA.World.DrawLightWithRange(position, color, range, intensity)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountMenuItems(ByVal list As Object) As Integer
        Return CType(list, List(Of Global.Overlay.Menu.MenuItem)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function SampleFrameDelta() As Double
        Return MeasureFrameDelta()
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub AdvanceThrottleTime()
        UpdateThrottle()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub UpdatePedEntries()
        PruneEntries()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DrawDebugOverlay()
        RenderDebugOverlay()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub MonitorRagdollPeds()
        ReleaseTrackedPeds()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountRagdollBlocks(ByVal list As Object) As Integer
        Return CType(list, List(Of RagdollBlock)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveRagdollBlockAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of RagdollBlock)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveDamageRecordAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of DamageRecord)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountCheckRecords(ByVal list As Object) As Integer
        Return CType(list, List(Of CheckRecord)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ApplyCheckRecordForces(ByVal record As Object)
        CType(record, CheckRecord).ApplyForces()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveCheckRecordAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of CheckRecord)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub RemoveEntityCleanupAt(ByVal list As Object, ByVal index As Integer)
        CType(list, List(Of EntityCleanup)).RemoveAt(index)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub UpdateTimedPush(ByVal item As Object)
        CType(item, TimedPush).UpdateMovement()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountAtItems(ByVal list As Object) As Integer
        Return CType(list, List(Of ActionStep)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub MonitorVisibilityHold(ByVal item As Object)
        CType(item, VisibilityHold).MonitorVisibility()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountMenus(ByVal list As Object) As Integer
        Return CType(list, List(Of Global.Overlay.Menu)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DrawDebugEntries()
        ProcessEntries()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub StartSpawnSequence()
        PlaySpawnSequence()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub UpdatePedGroups(ByVal target As Object)
        RefreshTrackedPeds(target)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub LoadStoredPositions()
        LoadVectors()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub EnsureScaleSettingsLoaded()
        LoadScaleSettings()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountChargeAttacks(ByVal list As Object) As Integer
        Return CType(list, List(Of ChargeAttack)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetChargeAttackTurnLimit(ByVal item As Object, ByVal limit As Double)
        CType(item, ChargeAttack).SetTurnLimit(limit)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CountImpactPushes(ByVal list As Object) As Integer
        Return CType(list, List(Of ImpactPush)).Count
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub UpdateImpactPush(ByVal item As Object)
        CType(item, ImpactPush).Update()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AreEntitiesDifferent(ByVal first As Object, ByVal second As Object) As Boolean
        Return CType(first, GTA.Entity) <> CType(second, GTA.Entity)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub DeleteEntity(ByVal target As Object)
        CType(target, GTA.Entity).Delete()
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub FadeScreenIn(ByVal duration As Integer)
        GTA.Game.FadeScreenIn(duration)
    End Sub


    ''' <summary>
    ''' The Rope comes back typed as Object; GetRopeHandle below casts it back to GTA.Rope to read
    ''' its handle.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AddRope(ByVal ropeType As GTA.RopeType, ByVal position As GTA.Math.Vector3, ByVal rotation As GTA.Math.Vector3, ByVal length As Single, ByVal minLength As Single, ByVal breakable As Boolean) As Object
        Return GTA.World.AddRope(ropeType, position, rotation, length, minLength, breakable)
    End Function


    ''' <summary>
    ''' amount is narrowed to Single by CSng before multiplying, so (1, 2, 3) scaled by 0.5 gives
    ''' (0.5, 1, 1.5). A Double beyond the Single range becomes infinity.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function ScaleVector(ByVal vector As GTA.Math.Vector3, ByVal amount As Double) As GTA.Math.Vector3
        Return vector * CSng(amount)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetRopeHandle(ByVal rope As Object) As Integer
        Return CType(rope, GTA.Rope).Handle
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetEntityHealth(ByVal target As Object, ByVal health As Integer)
        CType(target, GTA.Entity).Health = health
    End Sub


    ''' <summary>
    ''' Both flags are forwarded in their given order to SetEntityFlags.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub ApplyBarSetting(ByVal target As Object, ByVal first As Boolean, ByVal second As Boolean)
        SetEntityFlags(target, first, second)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function AreVectorsEqual(ByVal first As GTA.Math.Vector3, ByVal second As GTA.Math.Vector3) As Boolean
        Return first = second
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function MinDouble(ByVal first As Double, ByVal second As Double) As Double
        Return Math.Min(first, second)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetDefaultVector() As GTA.Math.Vector3
        Return GetCameraRotation()
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCameraDirection(ByVal camera As Object) As GTA.Math.Vector3
        Return CType(camera, GTA.Camera).Direction
    End Function


    ''' <summary>
    ''' RenderingCamera is typed as Object here; IsCameraActive, GetCameraPosition and the camera
    ''' overload of GetCameraDirection each cast it back to GTA.Camera.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetRenderingCamera() As Object
        Return GTA.World.RenderingCamera
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function IsCameraActive(ByVal camera As Object) As Boolean
        Return CType(camera, GTA.Camera).IsActive
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetCameraPosition(ByVal camera As Object) As GTA.Math.Vector3
        Return CType(camera, GTA.Camera).Position
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetGameplayFieldOfView() As Single
        Return GTA.GameplayCamera.FieldOfView
    End Function


    ''' <summary>
    ''' fieldOfView is in degrees. The camera is returned as Object, and PointCameraAt,
    ''' StopCameraPointing and CameraToInputArgument each cast it back to GTA.Camera.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CreateCamera(ByVal position As GTA.Math.Vector3, ByVal rotation As GTA.Math.Vector3, ByVal fieldOfView As Single) As Object
        Return GTA.World.CreateCamera(position, rotation, fieldOfView)
    End Function


    ''' <summary>
    ''' This is the inverse of GetEntityOffsetInWorld: a world point one unit ahead of the entity
    ''' comes back as (0, 1, 0).
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEntityOffsetFromWorld(ByVal target As Object, ByVal worldCoords As GTA.Math.Vector3) As GTA.Math.Vector3
        Return CType(target, GTA.Entity).GetOffsetFromWorldCoords(worldCoords)
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function GetEntityHeading(ByVal target As Object) As Single
        Return CType(target, GTA.Entity).Heading
    End Function


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Function CameraToInputArgument(ByVal camera As Object) As Object
        Return CType(CType(camera, GTA.Camera), GTA.Native.InputArgument)
    End Function


    ''' <summary>
    ''' PointAt keeps the camera aimed at the entity plus offset until StopCameraPointing is called
    ''' on that camera.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub PointCameraAt(ByVal camera As Object, ByVal target As Object, ByVal offset As GTA.Math.Vector3)
        CType(camera, GTA.Camera).PointAt(CType(target, GTA.Entity), offset)
    End Sub


    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub StopCameraPointing(ByVal camera As Object)
        CType(camera, GTA.Camera).StopPointing()
    End Sub


    ''' <summary>
    ''' RelativeHeading is in degrees relative to the player's facing, so 0 looks straight along it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Friend Shared Sub SetRelativeHeading(ByVal heading As Single)
        GTA.GameplayCamera.RelativeHeading = heading
    End Sub


End Class
End Namespace
