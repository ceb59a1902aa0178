Imports System.Threading
Imports GTA
Imports GTA.Math
Imports Xunit
Imports NB = Audio.NativeBridge

''' <summary>NativeBridge's effects and tools, each called through its entry and advanced by the per-frame engine (ReleaseAll, run from OnTick).</summary>
Public Class EffectsTests

    ''' <summary>The mod started behind the licence check, its mode on, so OnTick runs the engine.</summary>
    Private Shared Function Start() As ModRun
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Return run
    End Function

    ''' <summary>Runs frames spread over some wall-clock time (the trackers time themselves by the clock).</summary>
    Private Shared Sub Frames(run As ModRun, count As Integer, Optional waitMs As Integer = 0)
        For i As Integer = 1 To count
            If waitMs > 0 Then Thread.Sleep(waitMs)
            run.Run("frames 1")
        Next
    End Sub

    ''' <summary>Runs single frames until the condition holds after one (at most max frames); whether it came to hold.</summary>
    Private Shared Function FramesUntil(run As ModRun, max As Integer, condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To max
            run.Run("frames 1")
            If condition() Then Return True
        Next
        Return False
    End Function

    Private Shared Function NewPed(x As Single) As Ped
        Return World.CreatePed(New Model("a_m_y_test"), New Vector3(x, 0, 1))
    End Function

    Private Shared Function Tracked(name As String) As IList
        Return DirectCast(ModRun.Field(Nothing, name, GetType(NB)), IList)
    End Function

    ''' <summary>Whether a tracker list holds an item that refers to the entity (or value).</summary>
    Private Shared Function Holds(name As String, subject As Object) As Boolean
        Return Tracked(name).Cast(Of Object)().Any(Function(item) item.GetType().GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Any(Function(f) Object.Equals(f.GetValue(item), subject)))
    End Function

    Private Shared Function Called(hash As ULong, ParamArray args As Object()) As Boolean
        Return StandIn.Natives.Any(Function(n) CULng(n.Hash) = hash AndAlso args.Select(Function(a, i) Object.Equals(n.Arguments(i), a)).All(Function(ok) ok))
    End Function

    <Fact>
    Public Sub ANoCollisionPairIsRestoredAfterItsTime()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), b As Ped = NewPed(6)
        NB.TrackPair(a, b, 400)
        Assert.True(Called(&HA53ED5520C07654AUL, a, b, False))
        Frames(run, 1)
        Assert.True(Holds("_particleEffects", a))
        Frames(run, 1, 450)
        Assert.True(Called(&HA53ED5520C07654AUL, a, b, True))
        Assert.False(Holds("_particleEffects", a))
    End Sub

    <Fact>
    Public Sub AKeptVisibleEntityIsShownEachFrameUntilItsTime()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5)
        NB.TrackRecord(a, 400)
        a.IsVisible = False
        Frames(run, 1)
        Assert.True(a.IsVisible)
        Frames(run, 1, 450)
        a.IsVisible = False
        Frames(run, 1)
        Assert.False(a.IsVisible)
    End Sub

    <Fact>
    Public Sub ATimedPushDecaysAndADeletedEntityIsDropped()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), b As Ped = NewPed(8)
        NB.CreatePlacedEntity(a, New Vector3(0, 10, 0), 1000)
        NB.CreatePlacedEntity(b, New Vector3(0, 10, 0), 1000)
        Assert.Equal(New Vector3(0, 10, 0), a.Velocity)
        b.Delete()
        Frames(run, 1)
        Assert.True(Called(&H513FFE934863066EUL, a, 200.0F))
        Assert.False(Holds("_blipRecords", b))
        Dim item As Object = Tracked("_blipRecords").Cast(Of Object)().Single(Function(x) ModRun.Field(x, "Entity") Is a)
        Frames(run, 1, 600)
        Assert.InRange(DirectCast(ModRun.Field(item, "CurrentVelocity"), Vector3).Y, 1.0F, 8.0F)
        Frames(run, 1, 500)
        Assert.False(Holds("_blipRecords", a))
    End Sub

    <Fact>
    Public Sub AnAutoCleanedEntityIsLetGoOrDeletedOffScreen()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), behind As Ped = World.CreatePed(New Model("a_m_y_test"), GameplayCamera.Position - GameplayCamera.Direction * 5)
        a.Persistent = True
        NB.TrackEntity(a, 100S, False)
        NB.TrackEntity(behind, 100S, True)
        Frames(run, 1, 1100)
        Assert.False(a.Persistent)
        Assert.False(behind.Exists())
        Assert.False(Holds("_taskRecords", a))
    End Sub

    <Fact>
    Public Sub RagdollAndEventBlocksAreLiftedAfterTheirTime()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), b As Ped = NewPed(6)
        NB.TrackRagdoll(a)
        NB.RegisterPed(b)
        Assert.False(a.CanRagdoll)
        Assert.True(b.BlockPermanentEvents)
        Frames(run, 1)
        Assert.False(a.CanRagdoll)
        Frames(run, 1, 1050)
        Assert.True(a.CanRagdoll)
        Assert.False(b.BlockPermanentEvents)
    End Sub

    <Fact>
    Public Sub AFadeLowersTheEffectLevelThenReleasesIt()
        Dim run As ModRun = Start()
        NB.TrackEntity(4242, NewPed(5), 1000S, 1.0, -1, False)
        Frames(run, 1, 700)
        Dim level = StandIn.Natives.Single(Function(n) CULng(n.Hash) = &HB44250AAA456492DUL AndAlso Object.Equals(n.Arguments(0), 4242))
        Assert.InRange(CSng(level.Arguments(1)), 0.05F, 0.95F)
        Assert.True(Holds("TrackedEntries", 4242))
        Frames(run, 1, 400)
        Assert.False(Holds("TrackedEntries", 4242))
    End Sub

    <Fact>
    Public Sub ADamageRecordDamagesItsPedOnceTheAnimRanItsTimeAndGivesUpOnARagdolledPed()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), down As Ped = NewPed(7)
        down.Ragdoll = True
        NB.AddDamageRecord(a, "dict", "anim", 0, 0.5, 100, 10)
        NB.AddDamageRecord(down, "dict", "anim", 0, 0.5, 100, 10)
        Frames(run, 1)
        Assert.True(Called(&HD38A8C7378D43025UL, a, "dict", "anim"))
        Assert.False(Called(&HD38A8C7378D43025UL, down))
        ' The anim has started; 100 ms later the ped is readied (1000, 1000), then damaged by 10.
        Frames(run, 1)
        Frames(run, 1, 110)
        Assert.True(Called(12581363652839441482UL, a, 1000, 1000))
        Frames(run, 1)
        Assert.True(Called(7597950592220076244UL, a, 10, 1))
        ' Past clip time 0.5 (its radius) the record stops the anim and is dropped.
        Assert.True(FramesUntil(run, 40, Function() Not Holds("_damageRecords", a)))
        Assert.True(Called(CULng(Native.Hash.STOP_ANIM_TASK), a, "dict", "anim"))
        Assert.True(Holds("_damageRecords", down))
        Frames(run, 1, 1000)
        Assert.False(Holds("_damageRecords", down))
        down.Ragdoll = False
    End Sub

    <Fact>
    Public Sub ATowPullsOneEntityToTheOtherAndAttachesThem()
        Dim run As ModRun = Start()
        Dim car As Vehicle = World.CreateVehicle(New Model("adder"), New Vector3(30, 0, 1))
        Dim hook As Ped = NewPed(5)
        Activator.CreateInstance(GetType(NB.CheckRecord), New Object() {car, hook, 3.0})
        Frames(run, 1)
        Assert.True(car.Velocity.X < -49)
        car.Position = New Vector3(6, 0, 1)
        Frames(run, 1)
        Assert.True(Called(14080318970639913209UL, car, hook))
        Assert.False(Holds("_checkRecordList", car))
    End Sub

    <Fact>
    Public Sub AHostileVehicleCrewChasesItsTargetAndIsLetGoWhenTheDriverIsGone()
        Dim run As ModRun = Start()
        Dim target As Ped = NewPed(5)
        NB.RegisterTrackedPed(target, target, NB.SpawnMode.Car)
        Dim group As Object = Tracked("_pickupRecords").Cast(Of Object)().Single(Function(g) ModRun.Field(g, "Gunner") Is target)
        Dim car As Vehicle = DirectCast(ModRun.Field(group, "Vehicle"), Vehicle)
        Dim driver As Ped = car.GetPedOnSeat(VehicleSeat.Driver)
        Assert.NotNull(driver)
        Assert.NotNull(car.GetPedOnSeat(CType(7, VehicleSeat)))
        Assert.Contains(StandIn.Blips, Function(b) b.Entity Is car)
        Dim chased As Boolean = False
        For i As Integer = 1 To 101
            run.Run("frames 1")
            chased = chased OrElse Called(10688258585250325882UL, driver, car, target)
        Next
        Assert.True(chased)
        driver.Delete()
        Frames(run, 1)
        Assert.True(Called(17394841866481616004UL, 0, target))
        Assert.False(Holds("_pickupRecords", target))
        Assert.False(car.Persistent)
        Assert.DoesNotContain(StandIn.Blips, Function(b) b.Entity Is car)
    End Sub

    <Fact>
    Public Sub ACrewWatcherShootsAtItsPointASecondLater()
        Dim run As ModRun = Start()
        Dim gunner As Ped = NewPed(5)
        Dim watcher As New NB.PedWatcher(gunner, New Vector3(1, 2, 3))
        Frames(run, 1)
        Assert.True(Holds("_doorRecords", gunner))
        Frames(run, 1, 1050)
        Assert.True(Called(&HB33E291AFA6BD03AUL, gunner, 1.0F, 2.0F, 3.0F))
        Assert.False(Holds("_doorRecords", gunner))
    End Sub

    <Fact>
    Public Sub AChargeHitsThePedItRunsAtInItsImpactPhaseAndStopsWhenItsOwnerFalls()
        Dim run As ModRun = Start()
        Dim owner As Ped = NewPed(20), victim As Ped = NewPed(22)
        Dim charge As New NB.ChargeAttack(owner)
        charge.SetLabel("dict")
        charge.Target = "anim"
        charge.Update(victim, New Vector3(3, 0, 0), owner)
        Assert.Equal(New Vector3(2, 0, 0), owner.Velocity)
        Frames(run, 1)
        Assert.True(Called(&HD38A8C7378D43025UL, owner, "dict", "anim"))
        ' Past its first 100 ms the clip runs and the owner is pulled at the victim (offset x 5).
        Frames(run, 1, 110)
        Assert.Equal(New Vector3(10, 0, 0), owner.Velocity)
        ' Impact at clip time 0.25 (MinHeight): a shot down below the owner, which drops at 5 m/s; the
        ' victim damaged by 150 to 175 and pushed along the normalised Anchor x 10.
        Assert.True(FramesUntil(run, 30, Function() owner.Velocity.Z = -5.0F))
        Assert.True(Called(CULng(Native.Hash.SHOOT_SINGLE_BULLET_BETWEEN_COORDS), 20.0F, 0.0F, -4.0F, 20.0F, 0.0F, -9.0F, 1))
        Dim damage = StandIn.Natives.Single(Function(n) CULng(n.Hash) = 7597950592220076244UL)
        Assert.Same(victim, damage.Arguments(0))
        Assert.InRange(CInt(damage.Arguments(1)), 150, 175)
        Assert.Equal(New Vector3(10, 0, 0), victim.Velocity)
        ' Past clip time 0.6 (Weight) the charge stops its clip.
        Assert.True(FramesUntil(run, 40, Function() Not charge.Enabled))
        Assert.True(Called(CULng(Native.Hash.STOP_ANIM_TASK), owner, "dict", "anim"))
        ' A charge whose owner is knocked down stops at once.
        charge.Update(victim, New Vector3(3, 0, 0), owner)
        owner.Ragdoll = True
        Frames(run, 1)
        Assert.False(charge.Enabled)
        Assert.True(Called(CULng(Native.Hash.STOP_ANIM_TASK), owner, "dict", "anim"))
        owner.Ragdoll = False
    End Sub

    <Fact>
    Public Sub APushStartsWithItsEffectAndEndsAfterItsTime()
        Dim run As ModRun = Start()
        Dim target As Ped = NewPed(5)
        Dim push As New NB.ImpactPush(target) With {._velocity = New Vector3(0, 1, 0)}
        Frames(run, 1)
        Assert.Equal(70.0F, target.Velocity.Y)
        Frames(run, 1, 350)
        Assert.False(Tracked("_brItems").Contains(push))
    End Sub

    <Fact>
    Public Sub ARagdolledPedIsKeptDownAndItsRagdollSwitchedOffOnceUp()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5)
        a.Ragdoll = True
        NB.TrackPed(a, 100)
        Frames(run, 1)
        Assert.True(Called(CULng(Native.Hash.SET_PED_TO_RAGDOLL), a))
        a.Ragdoll = False
        Frames(run, 1)
        Assert.False(a.CanRagdoll)
        NB.UntrackPed(a)
        Assert.True(a.CanRagdoll)
        Assert.False(Holds("_cameraRecords", a))
    End Sub

    <Fact>
    Public Sub ALaunchedBombFliesAlongItsOffsetAndExplodesOnce()
        Dim run As ModRun = Start()
        Dim owner As Ped = NewPed(5)
        Dim bomb As Prop = World.CreateProp(New Model("bomb"), New Vector3(0, 0, 5), True, False)
        Dim boom As New NB.PropExplosion(bomb, owner)
        boom.AttachAt(New Vector3(0, 1, 0))
        boom.RunStateMachine()
        Assert.Equal(New Vector3(0, 50, 0), bomb.Velocity)
        boom.Detonate()
        Assert.True(Called(1669324415570677779UL, owner, 0.0F, 0.0F, 5.0F))
        Assert.False(bomb.Exists())
        Assert.ThrowsAny(Of Exception)(Sub() boom.Detonate())
    End Sub

    <Fact>
    Public Sub AnAnimationControllerStartsItsAnimHoldsItFiresItsMarkerAndStopsIt()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5)
        Dim group As New NB.FollowerGroup With {.FollowPed = a, .EndRef = "dict", .Destination = "anim", .MinDistance = 0.2, .MaxDistance = 0.8, .StepSize = 0.1}
        Dim hit As NB.FollowTarget = group.AddMember("hit", 0.5)
        Assert.Same(hit, group.FindMember("hit"))
        Assert.Same(group, NB.TakeLastQueued())
        Assert.False(group.IsAtFormation(a))
        Assert.True(Called(&HD38A8C7378D43025UL, a, "dict", "anim"))
        ' Once the clip runs (from time 0.2, MinDistance) the group holds it there: speed 0.01, time eased.
        Frames(run, 1)
        Assert.True(group.IsAtFormation(a))
        Assert.True(Called(&H28D1A16553C51776UL, a, "dict", "anim", 0.01F))
        Assert.InRange(group.Evaluate(a), 0.2, 0.22)
        Assert.False(hit.CheckEngaged(False))
        ' Its marker at 0.5 fires once the clip's time passes it.
        group.Refresh(a, 0.6)
        Assert.True(hit.CheckEngaged(False))
        group.UnregisterAll(True)
        Assert.True(Called(CULng(Native.Hash.STOP_ANIM_TASK), a, "dict", "anim"))
        Assert.DoesNotContain(group, DirectCast(ModRun.Field(Nothing, "PendingEntries", GetType(NB)), IEnumerable).Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub AQueuedAnimIsAskedForUntilItRunsAndDroppedForARagdolledPed()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5), down As Ped = NewPed(7)
        NB.AddSetting(a, "dict", "anim", 1, 0.3)
        NB.AddSetting(down, "dict", "anim")
        down.Ragdoll = True
        Frames(run, 1)
        Assert.True(Called(&HD38A8C7378D43025UL, a, "dict", "anim"))
        Assert.True(Holds("_settings", a))
        Assert.False(Holds("_settings", down))
        Frames(run, 1)
        Assert.False(Holds("_settings", a))
        Assert.InRange(NB.GetPedStatValue(a, "dict", "anim"), 0.3, 0.35)
        down.Ragdoll = False
    End Sub

    <Fact>
    Public Sub ATrainIsRebuiltAsNewCarriagesKeptMovingUntilTheirTime()
        Dim run As ModRun = Start()
        Dim cache As NB.CallSiteCache = DirectCast(ModRun.Field(Nothing, "_pending", GetType(App.CompanionScript)), NB.CallSiteCache)
        Dim car As Vehicle = World.CreateVehicle(New Model("car"), New Vector3(40, 0, 1))
        Assert.Null(cache.FindVehicleForPed(car, NewPed(5)))
        ' A train the game runs, moving along Y: an engine and two carriages.
        Dim cars As Vehicle() = {World.CreateVehicle(New Model("engine"), New Vector3(60, 0, 1)), World.CreateVehicle(New Model("wagon"), New Vector3(60, -20, 1)), World.CreateVehicle(New Model("wagon"), New Vector3(60, -40, 1))}
        For Each c As Vehicle In cars
            c.Velocity = New Vector3(0, 5, 0)
        Next
        StandIn.MakeTrain(cars)
        Dim passenger As Ped = Native.Function.Call(Of Ped)(Native.Hash.CREATE_PED_INSIDE_VEHICLE, cars(1), 4, New Model("a_m_y_test").Hash, 0, False, True)
        ' Rebuilt as a chain: the game's train deleted, each carriage made again where it was, linked to the next; its passenger seated again, alive.
        Dim engine As Vehicle = cache.FindVehicleForPed(cars(0), NewPed(60), False, True)
        Assert.True(passenger.IsAlive)
        Assert.DoesNotContain(cars, Function(c) c.Exists())
        Dim made As Vehicle() = StandIn.Entities.OfType(Of Vehicle)().Where(Function(v) v.Position.X = 60).ToArray()
        Assert.Equal({"engine", "wagon", "wagon"}, made.Select(Function(v) StandIn.ModelNames(v.Model.Hash)))
        Assert.Same(made(0), engine)
        Assert.True(Called(&HC3675780C92F90F9UL, made(0), made(1)) AndAlso Called(&HC3675780C92F90F9UL, made(1), made(2)))
        ' Every link puts the carriage on the same side of the next one, so none overlaps another.
        Assert.Single(StandIn.Natives.Where(Function(n) CULng(n.Hash) = &HC3675780C92F90F9UL).Select(Function(n) n.Arguments(5)).Distinct())
        ' Each is kept at the train's speed for a second, then let go.
        engine.Velocity = Vector3.Zero
        Frames(run, 1)
        Assert.Equal(5.0F, engine.Velocity.Y)
        Frames(run, 1, 1050)
        engine.Velocity = Vector3.Zero
        Frames(run, 1)
        Assert.Equal(Vector3.Zero, engine.Velocity)
    End Sub

    <Fact>
    Public Sub TheGoreOptionIsSavedAndSplitsADyingPedUntilShutdown()
        Dim run As ModRun = Start()
        Dim pump As Scripts2.ScriptHost.ActionSettings.EventPump = DirectCast(ModRun.Field(run.Companion, "_fallbackSource"), Scripts2.ScriptHost.ActionSettings.EventPump)
        Dim victim As Ped = NewPed(5)
        victim.Health = 100
        If pump.Flag Then pump.TogglePolling()
        Assert.False(pump.TryRegisterPed(victim))
        pump.TogglePolling()
        Assert.Equal(Localization.StringTable.GetString(26076), New App.Ini.IniFile("", "").ReadValue(Localization.StringTable.GetString(3004), Localization.StringTable.GetString(1024), ""))
        Assert.True(pump.TryRegisterPed(victim))
        Dim half As Ped = DirectCast(pump.Context, Ped)
        Assert.True(half.Exists() AndAlso half IsNot victim)
        Assert.True(victim.IsDead AndAlso half.IsDead)
        Dim other As Ped = NewPed(9)
        Dim head As Prop = World.CreateProp(New Model("head"), New Vector3(9, 0, 2), True, False)
        Dim guard As Scripts2.ScriptHost.ActionSettings.EventPump.PedGuard = pump.GetOrCreateRecord(other)
        guard._decoyPed = head
        guard.OffsetPosition = New Vector3(0, 0, 5)
        Frames(run, 1, 60)
        Assert.False(head.IsVisible)
        Assert.Equal(New Vector3(0, 0, 5), head.Velocity)
        pump.Shutdown()
        Assert.False(victim.Exists() OrElse half.Exists() OrElse other.Exists() OrElse head.Exists())
        pump.TogglePolling()
    End Sub

    <Fact>
    Public Sub TheOrbitCameraFollowsItsTargetAndGivesTheViewBack()
        Dim run As ModRun = Start()
        Dim target As Ped = NewPed(5)
        NB.ReleasePendingObject()
        NB.ZoomStep = 1
        NB.UpdateCamera(target)
        Dim cam As Camera = StandIn.Cameras.Last()
        NB.UpdateCamera(target)
        Dim attach = StandIn.Natives.Last(Function(n) CULng(n.Hash) = CULng(Native.Hash.ATTACH_CAM_TO_ENTITY))
        Assert.Same(cam, attach.Arguments(0))
        Assert.Same(target, attach.Arguments(1))
        ' The orbit offset is the heading times zoom (2 x ZoomStep 1) times 1.75 at level pitch.
        Assert.Equal(3.5, System.Math.Sqrt(CSng(attach.Arguments(2)) ^ 2 + CSng(attach.Arguments(3)) ^ 2), 2)
        Assert.Same(cam, StandIn.Rendering)
        NB.ReleasePendingObject()
        Assert.Null(StandIn.Rendering)
        Assert.DoesNotContain(cam, StandIn.Cameras)
        ' At the camera's own position the shake is at full strength.
        NB.ShakeCameraByDistance(CInt(CameraShake.LargeExplosion), 2.0, GameplayCamera.Position)
        Assert.Equal(CameraShake.LargeExplosion.ToString() & " 2", StandIn.GameplayShake)
    End Sub

    <Fact>
    Public Sub TheScreenFilterAndTimeScaleTakeTheirValues()
        Dim run As ModRun = Start()
        NB.SetMultiplier(0.5)
        Assert.Equal(0.5F, StandIn.TimeScale)
        NB.PulsePed("filter", 0.7)
        Assert.True(Called(3211975551654944577UL, "filter"))
        Assert.True(Called(9432789202013202099UL, 0.7F))
        NB.SetMultiplier(1)
    End Sub

    <Fact>
    Public Sub AHudTextureIsDrawnOnlyWhenItsFileExists()
        Dim run As ModRun = Start()
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "w14-hud.png")
        IO.File.WriteAllBytes(file, New Byte() {0})
        Assert.True(NB.DrawHudTexture(file, New Vector2(0.5, 0.5), New Vector2(0.1, 0.1), 0, Drawing.Color.White))
        Assert.Contains(StandIn.Drawn, Function(d) d.StartsWith("texture """ & file & """ at 640,360"))
        Assert.False(NB.DrawHudTexture(file & ".missing", New Vector2(0.5, 0.5), New Vector2(0.1, 0.1), 0, Drawing.Color.White))
    End Sub

    <Fact>
    Public Sub AnEntityIsBlownAwayAndADecalLaidAtAPoint()
        Dim run As ModRun = Start()
        Dim crate As Prop = World.CreateProp(New Model("crate"), New Vector3(3, 3, 0), True, False)
        NB.ExplodeEntity(crate, New Vector3(0, 0, 4), 2)
        Assert.Equal(New Vector3(0, 0, 8), crate.Velocity)
        NB.SpawnProjectile(New Vector3(1, 2, 3), CType(5000, NB.DecalType))
        Assert.True(Called(&HB302244A1839BDADUL, 5000, 1.0F, 2.0F, 3.0F))
    End Sub

    <Fact>
    Public Sub APedsOutfitAndWeaponsAreSavedAndRestored()
        Dim run As ModRun = Start()
        Dim a As Ped = NewPed(5)
        a.Weapons.Give(Native.WeaponHash.Pistol, 50, True, True)
        NB.RegisterEntityWeapons(a)
        NB.CollectNearbyRecords(a)
        a.Weapons.Owned.Clear()
        NB.ApplyWeaponLoadout(a)
        Assert.Equal(50, a.Weapons(Native.WeaponHash.Pistol).Ammo)
        NB.ClearEntityState(a)
        Assert.True(Called(16728047655949133597UL, a, 20))
    End Sub

    <Fact>
    Public Sub TheSharedMemoryChannelReadsBackWhatWasWritten()
        Dim channel As New NB.SharedMemoryChannel()
        channel.WriteString("play 3")
        Assert.StartsWith("play 3" & ChrW(0), channel.ReadString())
        channel.DisposeFile()
    End Sub

    <Fact>
    Public Sub TheModelLabellerSavesALabelForTheAimedModelAndDeletesTheLast()
        Dim run As ModRun = Start()
        Dim file As String = Localization.StringTable.GetString(24010)
        If IO.File.Exists(file) Then IO.File.Delete(file)
        Dim barrel As Prop = World.CreateProp(New Model("barrel"), GameplayCamera.Position + GameplayCamera.Direction * 6, True, False)
        run.Run("hold NumPad0", "input barrel")
        NB.RunCycle(False)
        run.Run("release NumPad0")
        Assert.StartsWith(barrel.Model.Hash & Localization.StringTable.GetString(24322) & "barrel", IO.File.ReadAllLines(file).Single())
        Assert.Equal("barrel", NB.FindEntry(barrel.Model.Hash).Tag)
        run.Run("hold Delete")
        NB.RunCycle(False)
        run.Run("release Delete")
        Assert.Empty(IO.File.ReadAllLines(file))
        Assert.Null(NB.FindEntry(barrel.Model.Hash))
        barrel.Delete()
        IO.File.Delete(file)
    End Sub

    Private Shared Function DrawnText(text As String) As Boolean
        Return StandIn.Drawn.Any(Function(d) d.Contains("""" & text & """"))
    End Function

    <Fact>
    Public Sub DebugPointsAreLabelledEachFrameUntilCleared()
        Dim run As ModRun = Start()
        NB.DebugEnabled = True
        NB._blockIdShort = 2
        NB.AddEntry(New Vector3(1, 1, 1), "w14point")
        Frames(run, 1)
        Assert.True(DrawnText("w14point"))
        NB.ClearEntries()
        Frames(run, 1)
        Assert.False(DrawnText("w14point"))
    End Sub

    <Fact>
    Public Sub TheOffsetTunerMovesWithItsKeys()
        Dim run As ModRun = Start()
        Dim before As Double = CDbl(ModRun.Field(Nothing, "OffsetX", GetType(NB)))
        run.Run("hold X")
        NB.AdjustOffsetFromInput(NewPed(5))
        run.Run("release X")
        Assert.Equal(before + 0.005, CDbl(ModRun.Field(Nothing, "OffsetX", GetType(NB))), 6)
    End Sub

    <Fact>
    Public Sub TheTextBoxOverlayDrawsItsLines()
        Dim run As ModRun = Start()
        Dim box As New NB.OverlayState()
        box.Labels.Add("w14line")
        box.Paint()
        Assert.True(DrawnText("w14line"))
    End Sub

    <Fact>
    Public Sub EntitiesSortNearestFirstAndEqualDistancesCompareEqual()
        Dim a As Ped = NewPed(3), b As Ped = NewPed(-3), c As Ped = NewPed(9)
        Dim list As New List(Of Entity) From {c, a, b}
        NB.SortEntitiesByDistance(list, Vector3.Zero)
        Assert.Same(c, list(2))
        Assert.Equal(0, New NB.DistanceComparer().Compare(a, b))
    End Sub

    <Fact>
    Public Sub ThePlayerCameraHangsOnAHiddenPropAtTheHead()
        Dim run As ModRun = Start()
        NB.ReleasePendingObject()
        Dim player As Ped = Game.Player.Character
        For i As Integer = 1 To 3
            NB.SetupPlayerCamera(player)
        Next
        Dim prop As Prop = DirectCast(ModRun.Field(Nothing, "PropEntity", GetType(NB)), Prop)
        Assert.True(prop.Exists() AndAlso Not prop.IsVisible)
        Assert.Same(StandIn.Rendering, ModRun.Field(Nothing, "ActiveCamera", GetType(NB)))
        NB.ReleasePendingObject()
    End Sub

    <Fact>
    Public Sub TheControlOverlayListsAHeldControl()
        Dim run As ModRun = Start()
        run.Run("control down 22", "frames 1")
        NB.RefreshLabels()
        run.Run("control up 22")
        Assert.Contains(StandIn.Drawn, Function(d) d.Contains(CType(22, NB.ControlId).ToString() & Localization.StringTable.GetString(23496)))
    End Sub

    <Fact>
    Public Sub TheFlagWatchersListAFlagThatChangedSinceTheirFirstLook()
        Dim run As ModRun = Start()
        Dim player As Ped = Game.Player.Character
        Native.Function.Call(Native.Hash.SET_PED_CONFIG_FLAG, player, 60, 0)
        NB.InitializeState()
        NB.RefreshMenuEntries()
        NB.SetEntityBlipFlash(player)
        NB.InitializeState()
        NB.RefreshMenuEntries()
        ' Each lists the flag (60) with its value now and before, in its menu.
        Dim shown = Function(name As String) DirectCast(ModRun.Field(Nothing, name, GetType(NB)), Overlay.Menu).Pages.SelectMany(Function(p) p.Items).Select(Function(i) CStr(i.Caption)).ToList()
        Assert.Contains("6025022True25032False23504", shown("Renderer"))
        Assert.Contains("6025084True25102False", shown("_menu"))
    End Sub

End Class
