Imports System.IO
Imports System.Reflection
Imports GTA
Imports GTA.Math
Imports Xunit

''' <summary>
''' The companions' per-frame life: spawned as the main menu's items spawn them
''' (RegisterTarget), worn as its outfit items wear them (HandleTarget), then driven by frames.
''' </summary>
Public Class CompanionTests

    Private Shared ReadOnly Script As Type = GetType(App.CompanionScript)

    ''' <summary>The mod started, the try begun behind the licence check and the mode on.</summary>
    Private Shared Function Start() As ModRun
        ' Other tests leave peds, crews and effects around the player: the companions start in a clear world.
        For Each e As Entity In StandIn.Entities.ToArray()
            If e IsNot Game.Player.Character Then e.Delete()
        Next
        Game.Player.Character.Position = New Vector3(0, 0, 1)
        Game.Player.Character.Velocity = Vector3.Zero
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, Script)
        Return run
    End Function

    ''' <summary>An outfit of the player's model whose INI holds the given tuning keys (section 29840), as the library loads it.</summary>
    Private Shared Function Outfit(ParamArray tuning As String()) As PedOutfits.OutfitLibrary.OutfitEntry
        Dim file As String = Path.Combine(Path.GetTempPath(), "outfit_" & Guid.NewGuid().ToString("N") & ".ini")
        Dim o As New PedOutfits.OutfitLibrary.OutfitEntry(Localization.StringTable.GetString(27868), "Test", 1)
        o.FilePath = file
        o.IniFile = New App.Ini.IniFile(file, "")
        For i As Integer = 0 To tuning.Length - 1 Step 2
            DirectCast(o.IniFile, App.Ini.IniFile).WriteValue(tuning(i), "29840", tuning(i + 1))
        Next
        Return o
    End Function

    Private Shared Sub CallScript(run As ModRun, name As String, ParamArray args As Object())
        Script.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(run.Companion, args)
    End Sub

    ''' <summary>Spawns a companion of the outfit in a role and answers its PedState.</summary>
    Private Shared Function Spawn(run As ModRun, o As Object, Optional leader As Boolean = False) As Object
        CallScript(run, "RegisterTarget", o, leader, False)
        Dim spawned As IList = ModRun.Field(Nothing, "_spawnedCompanions", Script)
        Return spawned(spawned.Count - 1)
    End Function

    Private Shared Function PedOf(state As Object) As Ped
        Return DirectCast(ModRun.Field(state, "Target"), Ped)
    End Function

    Private Shared Function TaskOf(ped As Ped) As String
        Return CStr(ModRun.Field(ped.Task, "Current"))
    End Function

    <Fact>
    Public Sub ASpawnedCompanionFollowsThePlayerFrameByFrame()
        Dim run As ModRun = Start()
        Dim player As Ped = Game.Player.Character
        Dim ped As Ped = PedOf(Spawn(run, Outfit()))
        Assert.Contains(StandIn.Blips, Function(b) b.Entity Is ped AndAlso b.Color = BlipColor.Blue)
        ' The stand-in has no physics to bring it down from its spawn height: it stands 12 m away.
        ped.Position = player.Position + New Vector3(12, 0, 0)
        run.Run("frames 3")
        Assert.StartsWith("RunTo", TaskOf(ped))
        ' The followers' handles are shared through the session's file (named from the script, beside the game).
        Assert.Contains(ped.Handle & "24322", File.ReadAllText("App47374"))
        ' The run task is renewed at most once a second, toward 2 m short of where the player now is.
        player.Position += New Vector3(0, 8, 0)
        Threading.Thread.Sleep(1100)
        run.Run("frames 3")
        Assert.Equal("RunTo " & (player.Position - Vector3.Normalize(player.Position - ped.Position) * 2).ToString(), TaskOf(ped))
        Assert.Empty(run.Output.Split(ControlChars.Lf).Where(Function(l) l.StartsWith("[exception]")))
    End Sub

    <Fact>
    Public Sub AnOutfitWithoutAModelSpawnsTheDefaultPedModel()
        Dim run As ModRun = Start()
        Dim o As PedOutfits.OutfitLibrary.OutfitEntry = Outfit()
        o.ModelName = ""
        Dim ped As Ped = PedOf(Spawn(run, o))
        Dim cargo As Type = Script.GetNestedType("CargoItem", BindingFlags.NonPublic)
        Dim expected As New Model(CStr(ModRun.Field(Nothing, "DefaultPedModel", cargo)))
        Assert.Equal(expected.Hash, ped.Model.Hash)
        Assert.Contains(StandIn.Blips, Function(b) b.Entity Is ped)
    End Sub

    <Fact>
    Public Sub ACompanionTurnsOnAHostilePedNearby()
        Dim run As ModRun = Start()
        Dim player As Ped = Game.Player.Character
        Dim ped As Ped = PedOf(Spawn(run, Outfit()))
        ped.Position = player.Position + New Vector3(12, 0, 0)
        Dim hostile As Ped = World.CreatePed(New Model("hostile"), player.Position + New Vector3(13, 0, 0))
        hostile.Task.FightAgainst(player, -1)
        Threading.Thread.Sleep(1100)
        run.Run("frames 3")
        Assert.Equal("FightAgainst #" & hostile.Handle & " for 20000 ms", TaskOf(ped))
        hostile.Delete()
    End Sub

    <Fact>
    Public Sub ACompanionsTuningComesFromItsOutfitsIni()
        Dim run As ModRun = Start()
        ' A companion heals by 10 x Intensity x 0.8 while below 90% of RetryDelayMs.
        Dim ped As Ped = PedOf(Spawn(run, Outfit("29856", "1000", "29972", "5")))
        ped.Position = Game.Player.Character.Position + New Vector3(3, 0, 0)
        ped.Health = 100
        ' The heal runs on every 100th tick.
        ModRun.SetField(Nothing, "_tickCount", CShort(0), Script)
        run.Run("frames 1")
        Assert.Equal(140, ped.Health)
    End Sub

    <Fact>
    Public Sub TheWheelsChoiceBecomesTheBehaviourAndIsSaved()
        Dim run As ModRun = Start()
        CallScript(run, "HandleTarget", Outfit())
        Dim own As Object = ModRun.Field(run.Companion, "_currentCcompanion")
        Dim before As Integer = CInt(ModRun.Field(own, "Stage2"))
        ' A tap of the wheel's binding (its keyboard control, SelectNextWeapon 16) picks the next cell.
        run.Run("frames 2", "control down 16", "frames 1", "control up 16", "frames 2")
        Dim chosen As Integer = (before + 1) Mod 5
        Assert.Equal(chosen, CInt(ModRun.Field(own, "Stage2")))
        Assert.Equal(chosen, New App.Ini.IniFile("", "").ReadInt("33734", "336983362833742", -1, False))
        Assert.Contains("[subtitle] 33778Behavior" & chosen, run.Output)
        CallScript(run, "HandleTarget", New Object() {Nothing})
    End Sub

    <Fact>
    Public Sub AGrabCarriesTheTargetAndAThrowLaunchesIt()
        Dim run As ModRun = Start()
        Dim state As Object = Spawn(run, Outfit())
        Dim ped As Ped = PedOf(state)
        Dim grab As Scripts.PedInteraction = DirectCast(ModRun.Field(state, "Target2"), Scripts.PedInteraction)
        ped.Position = Game.Player.Character.Position + New Vector3(3, 0, 0)
        ' The grab controller first readies its hidden helper prop (ready 10 ms after it is placed).
        run.Run("frames 3")
        Threading.Thread.Sleep(20)
        run.Run("frames 1")
        Dim victim As Ped = World.CreatePed(New Model("victim"), ped.Position + New Vector3(0, 10, 0))
        ' The code names no key for the grab or the throw: their entries are called as a binding would call them.
        grab.BeginInteraction(victim, False, True)
        run.Run("frames 2")
        ' Per frame, its grab controller drives it toward the target.
        Assert.True(ped.Velocity.Y > 0)
        Assert.False(victim.CanRagdoll)
        ' Reached, both stop, the carry clip plays and lifts the target toward the hands, then it is carried.
        victim.Position = ped.Position + New Vector3(0, 0.5F, 0)
        run.Run("frames 1")
        Assert.Equal(Vector3.Zero, ped.Velocity)
        run.Run("frames 12")
        Assert.Equal(3, CInt(ModRun.Field(grab, "Stage")))
        Assert.True(victim.Velocity.Z > 0)
        run.Run("frames 20")
        Assert.Equal(4, CInt(ModRun.Field(grab, "Stage")))
        ' The throw's swing starts 100 ms (real time) after the last clip the ped was given; past its release phase the target flies at the aim.
        grab.MoveTowardTarget(ped.Position + New Vector3(0, 20, 0), 1.0)
        Threading.Thread.Sleep(150)
        run.Run("frames 15")
        Assert.True(victim.Velocity.Y > 50 AndAlso System.Math.Abs(victim.Velocity.X) < 1)
    End Sub

    <Fact>
    Public Sub TheWornPedRunsOnItsBindingsOnceItsLoopedClipPlays()
        Dim run As ModRun = Start()
        CallScript(run, "HandleTarget", Outfit())
        Dim player As Ped = Game.Player.Character
        ' The forward binding (Attack2 257) held while the build-up binding (17) is tapped: each tap raises the
        ' build-up; at the second the looped clip is started, and once it plays each tap drives the ped 20 m/s faster.
        Dim tap As String() = {"control down 17", "frames 1", "control up 17", "frames 1"}
        ' A ped's clip starts no sooner than 100 ms (wall clock) after its last one.
        Threading.Thread.Sleep(150)
        run.Run("control down 257")
        run.Run(tap)
        run.Run(tap)
        Dim speed As Single = player.Velocity.Length()
        ' The clip is the run clip its constructor names.
        Dim own As Object = ModRun.Field(run.Companion, "_currentCcompanion")
        Assert.True(Native.Function.Call(Of Boolean)(Native.Hash.IS_ENTITY_PLAYING_ANIM, player, CStr(ModRun.Field(own, "Anchor")), CStr(ModRun.Field(own, "Bone")), 3))
        run.Run(tap)
        run.Run("control up 257")
        Assert.True(speed > 0 AndAlso System.Math.Abs(player.Velocity.Length() - speed - 20) < 1)
        ' The build-up count is a byte: past 255 taps it stays at its top, the frame goes on.
        For i As Integer = 1 To 256
            run.Run(tap)
        Next
        Assert.DoesNotContain("[exception]", run.Output)
        CallScript(run, "HandleTarget", New Object() {Nothing})
    End Sub

    <Fact>
    Public Sub TheWornPedsFlightBuildsUpToItsClamps()
        Dim run As ModRun = Start()
        CallScript(run, "HandleTarget", Outfit())
        Dim own As Object = ModRun.Field(run.Companion, "_currentCcompanion")
        ' A tap of Attack (24) turns flight on; then forward (257), the side step (141) and the lift (263) are held.
        run.Run("control down 24", "frames 1", "control up 24", "frames 1")
        Assert.True(CBool(ModRun.Field(own, "IsActive2")))
        run.Run("control down 257", "control down 141", "control down 263", "frames 5")
        Dim values = Function() {"Distance", "Height", "Bank"}.Select(Function(n) CDbl(ModRun.Field(own, n))).ToArray()
        Dim early As Double() = values()
        Assert.All(early, Sub(v) Assert.InRange(v, 0.001, 9.999))
        run.Run("frames 150")
        Dim clamps As Double() = {"MaxMomentum", "MaxTilt", "MaxBank"}.Select(Function(n) CDbl(ModRun.Field(own, n))).ToArray()
        Assert.Equal(clamps, values())
        run.Run("control up 257", "control up 141", "control up 263", "control down 24", "frames 1", "control up 24", "frames 1")
        CallScript(run, "HandleTarget", New Object() {Nothing})
    End Sub

    <Fact>
    Public Sub TheWornPedLocksOnToAPedInSight()
        Dim run As ModRun = Start()
        CallScript(run, "HandleTarget", Outfit())
        Dim own As Object = ModRun.Field(run.Companion, "_currentCcompanion")
        Dim foe As Ped = World.CreatePed(New Model("foe"), Game.Player.Character.Position + GameplayCamera.Direction * 10)
        run.Run("frames 3")
        ' The lock-on takes the ped the camera looks at, and its marker's pulse rises while it holds.
        Assert.Same(foe, ModRun.Field(own, "Blip"))
        Assert.True(CDbl(ModRun.Field(run.Companion, "_pulsePhase")) > 0.1)
        ' Its marker and the target's are the shipped HUD textures.
        Assert.Contains(StandIn.Drawn, Function(d) d.StartsWith("texture ""558App4414/4224"""))
        Assert.Contains(StandIn.Drawn, Function(d) d.StartsWith("texture ""558App4414/4268"""))
        CallScript(run, "HandleTarget", New Object() {Nothing})
        foe.Delete()
    End Sub

    <Fact>
    Public Sub DyingAndRespawningClearsTheCompanions()
        Dim run As ModRun = Start()
        Dim follower As Ped = PedOf(Spawn(run, Outfit()))
        Dim leader As Ped = PedOf(Spawn(run, Outfit(), True))
        CallScript(run, "HandleTarget", Outfit())
        Dim player As Ped = Game.Player.Character
        player.Health = 0
        run.Run("frames 2")
        player.Health = 200
        run.Run("frames 2")
        Assert.Empty(DirectCast(ModRun.Field(Nothing, "_markers", Script), IList))
        Assert.Null(ModRun.Field(run.Companion, "_currentCcompanion"))
        Assert.DoesNotContain(StandIn.Blips, Function(b) b.Entity Is follower OrElse b.Entity Is leader)
        Assert.True(follower.IsDead AndAlso leader.IsDead)
    End Sub

End Class
