Imports System.Threading
Imports GTA
Imports Xunit

''' <summary>
''' The carrier job (CameraTarget): bearers and the carried prop, slow motion, the cinematic camera.
''' It starts and ends with Ctrl and the control bound to _targetData, with the models its constructor names.
''' </summary>
Public Class CarrierJobTests

    ''' <summary>Runs frames until the script has ticked n times (its Interval may skip frames).</summary>
    Private Shared Sub Ticks(run As ModRun, n As Integer)
        For i As Integer = 1 To n
            Dim last As Integer? = run.Companion.LastTick
            Do
                run.Run("frames 1")
            Loop While run.Companion.LastTick.Equals(last)
        Next
    End Sub

    ''' <summary>Ticks until the condition holds; real time passes, as the job times itself by the clock.</summary>
    Private Shared Sub TickUntil(run As ModRun, condition As Func(Of Boolean), seconds As Integer)
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(Now < deadline, "timed out")
            Ticks(run, 1)
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Ctrl and the binding's control for one tick: the keyboard control, or the gamepad one while its document reads that input.</summary>
    Private Shared Sub PressBinding(run As ModRun)
        Dim binding As Object = ModRun.Field(run.Companion, "_targetData")
        Dim control As Integer = CInt(ModRun.Field(binding, If(CBool(ModRun.Field(ModRun.Field(binding, "Context"), "Enabled")), "Mode", "Category")))
        run.Run("hold Ctrl", "control down " & control)
        Ticks(run, 1)
        run.Run("control up " & control, "release Ctrl")
    End Sub

    Private Shared Function StartJob(run As ModRun) As Object
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        PressBinding(run)
        Return ModRun.Field(run.Companion, "_currentJob")
    End Function

    Private Shared Function Stage(job As Object) As Integer
        Return CInt(ModRun.Field(job, "_stage"))
    End Function

    <Fact>
    Public Sub TheJobRunsThroughItsStagesAndItsEndRemovesItsEntities()
        Dim run As New ModRun()
        Dim job As Object = StartJob(run)
        ' The tick that makes the job runs its first stage.
        Dim stages As New List(Of Integer) From {Stage(job)}
        For i As Integer = 1 To 12
            Ticks(run, 1)
            If stages.Count = 0 OrElse stages.Last() <> Stage(job) Then stages.Add(Stage(job))
        Next
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 101, 201}, stages.ToArray())
        Dim anchors As IList = DirectCast(ModRun.Field(job, "_anchorPoints"), IList)
        Dim made As New List(Of Entity) From {DirectCast(ModRun.Field(job, "PrimaryEntity"), Entity), DirectCast(ModRun.Field(job, "Prop"), Entity)}
        made.AddRange(anchors.Cast(Of Object)().Select(Function(a) DirectCast(ModRun.Field(a, "Ped"), Entity)))
        Assert.Equal(9, made.Count)
        Assert.All(made, Sub(e) Assert.Contains(e, GTA.StandIn.Entities))
        Assert.Equal(0.05F, GTA.StandIn.TimeScale)

        ' After 3.9 s the scripted camera is created and rendered; after 8 s time runs at 1 again
        ' and the camera cuts to the player.
        TickUntil(run, Function() GTA.StandIn.Rendering IsNot Nothing, 15)
        Dim camera As Camera = GTA.StandIn.Rendering
        TickUntil(run, Function() GTA.StandIn.TimeScale = 1.0F AndAlso GTA.StandIn.Rendering Is Nothing, 15)
        Assert.Equal(201, Stage(job))
        Assert.Contains(camera, GTA.StandIn.Cameras)

        PressBinding(run)
        Ticks(run, 1)
        ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
        Assert.Null(ModRun.Field(run.Companion, "_currentJob"))
        Assert.All(made, Sub(e) Assert.DoesNotContain(e, GTA.StandIn.Entities))
        Assert.DoesNotContain(camera, GTA.StandIn.Cameras)
        Assert.Equal(1.0F, GTA.StandIn.TimeScale)
    End Sub

    ''' <summary>The main menu's carrier item steps the mode; in the Car phase the job makes the hearse, its driver, and the coffin on it.</summary>
    <Fact>
    Public Sub TheMenusModeItemPicksTheVehiclePhaseOfTheNextJob()
        Dim run As New ModRun()
        Dim main As Overlay.Menu = ModRun.Field(run.Companion, "Context")
        run.Run("press F5", "frames 1")
        Dim page As Overlay.Menu.MenuPage = main._currentPage
        Dim item As Overlay.Menu.MenuItem = page.Items.Single(Function(i) TypeOf i.Tag Is [Enum])
        Dim steps As Integer = page.Items.IndexOf(item) - page.SelectedIndex
        For i As Integer = 1 To System.Math.Abs(steps)
            run.Run(If(steps > 0, "press Down", "press Up"))
        Next
        Dim mode As Integer = CInt(ModRun.Field(Nothing, "_overlayState", GetType(App.CompanionScript)))
        Do Until mode = 2
            run.Run("press Return")
            Thread.Sleep(210)
            Assert.Equal((mode + 1) Mod 8, CInt(ModRun.Field(Nothing, "_overlayState", GetType(App.CompanionScript))))
            mode = (mode + 1) Mod 8
        Loop
        Assert.Equal(Localization.StringTable.GetString(3988), CStr(item.Caption))
        run.Run("press F5")
        Dim job As Object = StartJob(run)
        TickUntil(run, Function() Stage(job) = 8, 2)
        ' A bearer gone holds the job at stage 8, run again each tick: the driver is made once.
        DirectCast(ModRun.Field(DirectCast(ModRun.Field(job, "_anchorPoints"), IList)(3), "Ped"), Entity).Delete()
        Ticks(run, 5)
        Dim car As Vehicle = DirectCast(ModRun.Field(job, "Vehicle"), Vehicle)
        Dim driver As Ped = DirectCast(ModRun.Field(job, "Pedestrian"), Ped)
        Assert.Equal(New Model("romero"), car.Model)
        Assert.Same(car, driver.CurrentVehicle)
        Assert.Single(GTA.StandIn.Entities.Where(Function(e) TypeOf e Is Ped AndAlso e.Model = driver.Model))
        Assert.Same(car, DirectCast(ModRun.Field(job, "Prop"), Entity).AttachedTo)
        job.GetType().GetMethod("ReleaseEntities").Invoke(job, Nothing)
        Assert.DoesNotContain(car, GTA.StandIn.Entities)
        Assert.DoesNotContain(driver, GTA.StandIn.Entities)
        ModRun.SetField(Nothing, "_overlayState", 0, GetType(App.CompanionScript))
        ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
    End Sub

    ''' <summary>
    ''' Setup waits tick by tick for what it needs and restarts when it takes more than 2 s: a job
    ''' whose bearer model stops loading stays at its stage, quietly until then; a bearer gone before
    ''' the job is placed holds it at stage 8.
    ''' </summary>
    <Fact>
    Public Sub SetupWaitsForItsEntitiesAndRestartsAfterTwoSeconds()
        Dim run As New ModRun()
        Dim first As Object = StartJob(run)
        ModRun.SetField(first, "_carModelSecondary", New Model())
        Dim printed As String = run.Output
        Dim at As Integer = Stage(first)
        Ticks(run, 10)
        Assert.Equal(at, Stage(first))
        Thread.Sleep(2100)
        Ticks(run, 1)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(run.Output.Substring(printed.Length), "\[subtitle\] 28652").Count)

        run = New ModRun()
        Dim job As Object = StartJob(run)
        TickUntil(run, Function() Stage(job) = 8, 2)
        DirectCast(ModRun.Field(DirectCast(ModRun.Field(job, "_anchorPoints"), IList)(3), "Ped"), Entity).Delete()
        Ticks(run, 5)
        Assert.Equal(8, Stage(job))
        For Each o As Object In {first, job}
            o.GetType().GetMethod("ReleaseEntities").Invoke(o, Nothing)
        Next
        ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
    End Sub

End Class
