' Restores saved weapon sets to a ped, spawns single or ringed decal patterns, recycles integer
' handles, caches lookup lists and file checks, and draws textures scaled from a fixed base
' resolution. The spawning methods share the _projectileKinds pool: AddProjectileKind fills it,
' SpawnRadialProjectiles draws from it at random and empties it at the end of each call.
' NextPooledHandle and TrackEntity cooperate through _pooledHandles, so handles released by
' TrackEntity come back out of NextPooledHandle first-in, first-out. GetWeaponHashes,
' CheckModelAllowed and DrawHudTexture each fill shared state on first use and reuse it
' afterwards.
Option Strict Off
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Drawing

Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' Queue of released handles; TrackEntity adds to the back and NextPooledHandle takes from the
    ''' front.
    ''' </summary>
    Private Shared _pooledHandles As List(Of Integer)

    ''' <summary>
    ''' With slot left at 0, records match only by owner; with a nonzero slot, a record also matches
    ''' when its _retryCount equals slot, and the first match in registry order wins.
    ''' </summary>
    Public Shared Sub ApplyWeaponLoadout(owner As Object, Optional slot As Integer = 0)
        Dim found As PropRecord = Nothing
        For Each record As PropRecord In _propRegistry
            If (record._retryCount = slot AndAlso slot <> 0) OrElse AreSameEntity(record._owner, owner) Then
                found = record
                Exit For
            End If
        Next

        If found Is Nothing Then
            Return
        End If

        ' The equipped weapon is saved before the loop, because giving weapons can change it, and
        ' it is re-selected at the end.
        Dim current As Weapon = CType(GetPedWeapons(owner), WeaponCollection).Current

        ' Each entry's Slot value goes to GiveWeapon and SetWeaponAmmo, and its Tint value goes to
        ' SetWeaponAmmoInClip.
        For Each entry As SavedWeapon In found._history
            GiveWeapon(GetPedWeapons(owner), entry.Weapon, entry.Slot, False, False)
            SetWeaponAmmo(DirectCast(owner, Ped).Weapons(entry.Weapon), entry.Slot)
            SetWeaponAmmoInClip(GetWeaponByHash(DirectCast(owner, Ped).Weapons, entry.Weapon), entry.Tint)
        Next

        SelectWeapon(GetPedWeapons(owner), current)
    End Sub

    Public Shared Function GetWeaponHashes() As List(Of WeaponHash)
        ' The list is filled only while empty, so the first call adds 53 hashes and later calls
        ' return the same shared list; a caller that clears it causes a refill on the next call.
        If _weaponHashes.Count = 0 Then
            _weaponHashes.Add(WeaponHash.AdvancedRifle)
            _weaponHashes.Add(WeaponHash.APPistol)
            _weaponHashes.Add(WeaponHash.AssaultRifle)
            _weaponHashes.Add(WeaponHash.AssaultShotgun)
            _weaponHashes.Add(WeaponHash.AssaultSMG)
            _weaponHashes.Add(WeaponHash.Bat)
            _weaponHashes.Add(WeaponHash.BullpupRifle)
            _weaponHashes.Add(WeaponHash.BullpupShotgun)
            _weaponHashes.Add(WeaponHash.BZGas)
            _weaponHashes.Add(WeaponHash.CarbineRifle)
            _weaponHashes.Add(WeaponHash.CombatMG)
            _weaponHashes.Add(WeaponHash.CombatPDW)
            _weaponHashes.Add(WeaponHash.CombatPistol)
            _weaponHashes.Add(WeaponHash.Crowbar)
            _weaponHashes.Add(WeaponHash.Dagger)
            _weaponHashes.Add(WeaponHash.FireExtinguisher)
            _weaponHashes.Add(WeaponHash.Firework)
            _weaponHashes.Add(WeaponHash.GolfClub)
            _weaponHashes.Add(WeaponHash.Grenade)
            _weaponHashes.Add(WeaponHash.GrenadeLauncher)
            _weaponHashes.Add(WeaponHash.GrenadeLauncherSmoke)
            _weaponHashes.Add(WeaponHash.Gusenberg)
            _weaponHashes.Add(WeaponHash.Hammer)
            _weaponHashes.Add(WeaponHash.Hatchet)
            _weaponHashes.Add(WeaponHash.HeavyPistol)
            _weaponHashes.Add(WeaponHash.HeavyShotgun)
            _weaponHashes.Add(WeaponHash.HeavySniper)
            _weaponHashes.Add(WeaponHash.HomingLauncher)
            _weaponHashes.Add(WeaponHash.Knife)
            _weaponHashes.Add(WeaponHash.MarksmanRifle)
            _weaponHashes.Add(WeaponHash.MG)
            _weaponHashes.Add(WeaponHash.MicroSMG)
            _weaponHashes.Add(WeaponHash.Minigun)
            _weaponHashes.Add(WeaponHash.Molotov)
            _weaponHashes.Add(WeaponHash.Musket)
            _weaponHashes.Add(WeaponHash.Nightstick)
            _weaponHashes.Add(WeaponHash.PetrolCan)
            _weaponHashes.Add(WeaponHash.Pistol)
            _weaponHashes.Add(WeaponHash.Pistol50)
            _weaponHashes.Add(WeaponHash.ProximityMine)
            _weaponHashes.Add(WeaponHash.PumpShotgun)
            _weaponHashes.Add(WeaponHash.Railgun)
            _weaponHashes.Add(WeaponHash.RPG)
            _weaponHashes.Add(WeaponHash.SawnOffShotgun)
            _weaponHashes.Add(WeaponHash.SMG)
            _weaponHashes.Add(WeaponHash.SmokeGrenade)
            _weaponHashes.Add(WeaponHash.SniperRifle)
            _weaponHashes.Add(WeaponHash.Snowball)
            _weaponHashes.Add(WeaponHash.SNSPistol)
            _weaponHashes.Add(WeaponHash.SpecialCarbine)
            _weaponHashes.Add(WeaponHash.StickyBomb)
            _weaponHashes.Add(WeaponHash.StunGun)
            _weaponHashes.Add(WeaponHash.VintagePistol)
        End If

        Return _weaponHashes
    End Function

    Public Shared Sub EnsureRandomGenerator()
        Dim seedTime As DateTime
        ' The generator is created once; because its seed is the millisecond part of the time,
        ' only 1000 distinct seeds are possible.
        If _crowdLeader Is Nothing Then
            seedTime = GetNow()
            _crowdLeader = New Random(seedTime.Millisecond)
        End If
    End Sub

    Public Shared Function SpawnProjectile(position As Vector3, kind As DecalType, Optional width As Double = 1.0, Optional height As Double = 1.0, Optional timeout As Double = 20.0, Optional opacity As Double = 1.0, Optional red As Double = 0.1, Optional green As Double = 0.1, Optional blue As Double = 0.1) As Integer
        ' Returns the integer the native gives back; the kind, position, width, height, colour,
        ' opacity and timeout are passed through, and every other argument is fixed.
        Return [Function].Call(Of Integer)(CType(&HB302244A1839BDADUL, Hash), ToIntArg(CInt(kind)), ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), ToIntArg(0), ToIntArg(0), DoubleToInputArgument(-1.0), ToIntArg(0), DoubleToInputArgument(1.0), ToIntArg(0), width, DoubleToInputArgument(height), red, DoubleToInputArgument(green), DoubleToInputArgument(blue), DoubleToInputArgument(opacity), DoubleToInputArgument(timeout), ToIntArg(0), ToIntArg(0), 0)
    End Function

    ''' <summary>
    ''' Queued kinds replace the kind argument of the next SpawnRadialProjectiles call, which picks
    ''' among them at random and then clears them.
    ''' </summary>
    Public Shared Sub AddProjectileKind(kind As DecalType)
        _projectileKinds.Add(kind)
    End Sub

    Public Shared Sub SpawnRadialProjectiles(position As Vector3, kind As DecalType, Optional width As Double = 1.0, Optional height As Double = 1.0, Optional timeout As Double = 20.0, Optional opacity As Double = 1.0, Optional red As Double = 0.1, Optional green As Double = 0.1, Optional blue As Double = 0.1)
        Dim average As Double = (width + height) / 2.0

        ' The passed kind is used only when nothing was queued beforehand.
        If CountDecalTypes(_projectileKinds) = 0 Then
            _projectileKinds.Add(kind)
        End If

        ' Below an average size of 3 a single decal is placed; from 3 up, a half-size centre decal
        ' is surrounded by rings.
        If average >= 3.0 Then
            Dim halfSize As Double = average / 2.0
            SpawnProjectile(SnapPointToGround(AddVectors(position, ScaleVector(Vector3.WorldUp, 0.5F))), _projectileKinds(NextRandomInt(GetSharedRandom(), 0, CountDecalTypes(_projectileKinds))), width / 2.0, height / 2.0, timeout, opacity, red, green, blue)

            Dim maxRadius As Double = average
            ' Ring radii run 1, 3, 5 and so on up to the average. For width = height = 4 the
            ' average is 4, so rings sit at radius 1 and 3, with an angle step of CInt(2 * 8) = 16
            ' degrees.
            For radius As Double = 1.0 To maxRadius Step 2.0
                Dim stepSize As Integer = CInt(halfSize * 8.0)
                For angle As Integer = 0 To 360 Step stepSize
                    ' Changing the loop variable adds 0 to 2 degrees of jitter, which carries into
                    ' every later angle, so the real step is 16 to 18 for the example above.
                    angle += GetRandom().Next(0, 3)
                    ' Ring decals are 1.2 times the requested size plus up to 0.3 extra, picked
                    ' separately for width and height.
                    SpawnProjectile(DropToGround(AddVectors(AddVectors(position, DirectionFromHeading(angle) * CSng(radius)), GetWorldUp() * 0.5F)), _projectileKinds(CType(GetSharedRandom(), Random).Next(0, CountDecalTypes(_projectileKinds))), width * 1.2 + NextRandomDouble(GetSharedRandom()) * 0.3, height * 1.2 + CType(GetSharedRandom(), Random).NextDouble() * 0.3, timeout, opacity, red, green, blue)
                Next
            Next
        Else
            SpawnProjectile(SnapPointToGround(AddVectors(position, ScaleVector(GetWorldUp(), 0.5F))), _projectileKinds(NextRandomInt(GetSharedRandom(), 0, CountDecalTypes(_projectileKinds))), width, height, timeout, opacity, red, green, blue)
        End If

        ' Clearing here makes the next call start with an empty pool unless kinds are queued
        ' again.
        ClearDecalTypes(_projectileKinds)
    End Sub

    ''' <summary>
    ''' Same ring layout as SpawnRadialProjectiles, but each point is itself a
    ''' SpawnRadialProjectiles call. Because that method empties the pool, the kind chosen here is
    ''' the one actually used.
    ''' </summary>
    Private Sub SpawnRingBurst(position As Vector3, size As Double)
        Dim kinds As List(Of DecalType) = New List(Of DecalType)
        kinds.Add(CType(5000, DecalType))
        kinds.Add(CType(5001, DecalType))
        kinds.Add(CType(4310, DecalType))

        ' Nested patterns appear. For size 4, halfSize is 2: the centre call (size 2) is a single
        ' decal, but each ring point passes 3 by 3, which averages 3, so each ring point draws its
        ' own centre and rings.
        If size >= 3.0 Then
            Dim halfSize As Double = size / 2.0
            SpawnRadialProjectiles(DropToGround(AddVectors(position, ScaleVector(GetWorldUp(), 0.5F))), kinds(NextRandomInt(GetSharedRandom(), 0, CountDecalTypes(kinds))), halfSize, halfSize, 20.0, 1.0, 0.1, 0.1, 0.1)

            Dim maxRadius As Double = size
            For radius As Double = 1.0 To maxRadius Step 2.0
                ' Unlike SpawnRadialProjectiles, the step is rounded and no angle jitter is added.
                Dim stepSize As Integer = CInt(RoundValue(halfSize * 8.0))
                For angle As Integer = 0 To 360 Step stepSize
                    SpawnRadialProjectiles(SnapPointToGround(AddVectors(AddVectors(position, ScaleVector(DirectionFromHeading(angle), CSng(radius))), ScaleVector(GetWorldUp(), 0.5F))), kinds(NextRandomInt(GetSharedRandom(), 0, kinds.Count)), halfSize * 1.5, halfSize * 1.5, 20.0, 1.0, 0.1, 0.1, 0.1)
                Next
            Next
        Else
            SpawnRadialProjectiles(DropToGround(AddVectors(position, ScaleVector(GetWorldUp(), 0.5F))), kinds(NextRandomInt(GetSharedRandom(), 0, CountDecalTypes(kinds))), size, size, 20.0, 1.0, 0.1, 0.1, 0.1)
        End If
    End Sub

    Public Shared Sub CreateExplosion(position As Vector3, radius As Double)
        ' Passes the position and radius to the native identified by this hash, with no other
        ' arguments.
        [Function].Call(CType(6731523856112450658UL, Hash), ToFloatArg(position.X), ToFloatArg(position.Y), ToFloatArg(position.Z), DoubleToInputArgument(radius))
    End Sub

    Public Shared Function NextPooledHandle(ByRef handle As Integer) As Integer
        ' A new handle is requested from the native only when the pool is empty; otherwise the
        ' oldest released handle is reused.
        If CountIntList(_pooledHandles) = 0 Then
            _pooledHandles.Add([Function].Call(Of Integer)(CType(4828851653567843141UL, Hash), New InputArgument() {}))
        End If

        ' The handle is both written to the ByRef argument and returned.
        handle = _pooledHandles(0)
        _pooledHandles.RemoveAt(0)
        Return handle
    End Function

    Public Shared Sub DeleteEntity(handle As Integer)
        ' Negative handles are ignored, so -1 can be passed safely as "no handle".
        If handle <= -1 Then
            Return
        End If

        CallNative(CType(&HA3B0C41BA5CC0BB5UL, Hash), New InputArgument() {ToIntArg(handle)})
    End Sub

    ''' <summary>
    ''' callFirst matters only when skipPool is true; the pooled branch always makes the first
    ''' native call.
    ''' </summary>
    Public Shared Sub TrackEntity(handle As Integer, Optional callFirst As Boolean = True, Optional skipPool As Boolean = False)
        If handle <= -1 Then
            Return
        End If

        If skipPool Then
            If callFirst Then
                CallNative(CType(&HA3B0C41BA5CC0BB5UL, Hash), New InputArgument() {ToIntArg(handle)})
            End If
            CallNative(CType(3837005861822892282UL, Hash), New InputArgument() {ToIntArg(handle)})
        Else
            CallNative(CType(&HA3B0C41BA5CC0BB5UL, Hash), New InputArgument() {ToIntArg(handle)})
            ' The Contains check stops a handle released twice from being queued twice and then
            ' given out to two callers.
            If Not _pooledHandles.Contains(handle) Then
                _pooledHandles.Add(handle)
            End If
        End If
    End Sub

    Private Shared Sub UpdateThrottle()
        Dim current As DateTime = Now
        ' Elapsed time is measured with Now, but the stamp is reset with GetNow once more than one
        ' second has passed.
        Dim elapsed As TimeSpan = current.Subtract(_lastUpdateTime2)

        If elapsed.TotalMilliseconds > 1000.0 Then
            _lastUpdateTime2 = GetNow()
        End If
    End Sub

    Public Shared Function CheckModelAllowed(name As Object) As Boolean
        ' Each name is checked on disk only the first time it is seen. A file that appears later
        ' stays disallowed, and name must be a String or DirectCast throws.
        If Not _routeNames.Contains(DirectCast(name, String)) Then
            _routeNames.Add(DirectCast(name, String))
            If FileExists(name) Then
                _allowedModels.Add(DirectCast(name, String))
            End If
        End If

        Return _allowedModels.Contains(DirectCast(name, String))
    End Function

    Public Shared Function DrawHudTexture(path As Object, position As Vector2, dimensions As Vector2, rotation As Double, tintColor As Color, Optional duration As Short = 100, Optional index As Short = 0, Optional level As Short = 0, Optional aspectScale As Double = 1.0, Optional center As Vector2 = Nothing) As Boolean
        Dim result As Boolean
        Dim aspect As Double
        Dim screenSize As Size
        Dim sizeScale As Vector2
        Dim positionScale As Vector2

        ' The result is false only when CachedFileExists rejects the path. Otherwise it is true, even if
        ' nothing is drawn because _isAltScale is off.
        If Not CachedFileExists(path) Then
            result = False
            Return result
        End If

        ' _isCursorVisible works as a first-call flag here: the 1920x1080 base is set once and the
        ' flag is turned off.
        If _isCursorVisible Then
            _isCursorVisible = False
            _baseResolution = New Vector2(1920.0F, 1080.0F)
        End If

        screenSize = Game.ScreenResolution
        Dim screenWidth As Double = screenSize.Width
        screenSize = GetScreenResolution()
        ' The width comes from Game.ScreenResolution and the height from GetScreenResolution.
        aspect = screenWidth / screenSize.Height

        ' An aspectScale of 0 means "use the screen aspect", but the alt-scale branch below
        ' overwrites aspectScale with 1.
        If aspectScale = 0.0 Then
            aspectScale = aspect
        End If

        ' center defaults to the origin when not given.
        If Vector2sEqual(center, Nothing) Then
            center = New Vector2(0.0F, 0.0F)
        End If

        If _isAltScale Then
            ' Pixel position is the fraction times the base resolution times 0.667; position.X =
            ' 0.5 gives 0.5 * 1920 * 0.667 = 640.3, rounded to 640.
            positionScale = New Vector2(0.667F, 0.667F)
            sizeScale = New Vector2(0.667F, 0.667F)
            _baseWidthScale = 1.0
            _baseHeightScale = 1.0
            aspectScale = 1.0

            ' Width is scaled by _baseHeightScale and height by aspectScale, both just set to 1;
            ' dimensions of 0.1 by 0.1 give 128 by 72 pixels.
            UI.DrawTexture(DirectCast(path, String), CInt(index), CInt(level), CInt(duration), New Point(CInt(RoundValue(position.X * _baseResolution.X * positionScale.X)), CInt(RoundValue(position.Y * _baseResolution.Y * positionScale.Y))), New PointF(center.X, center.Y), New Size(CInt(RoundValue(dimensions.X * _baseResolution.X * sizeScale.X * _baseHeightScale)), CInt(RoundValue(dimensions.Y * _baseResolution.Y * sizeScale.Y * aspectScale))), CSng(rotation), tintColor, CSng(aspectScale))
        End If

        result = True
        Return result
    End Function

End Class

End Namespace
