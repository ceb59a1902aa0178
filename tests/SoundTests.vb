Imports System.Threading
Imports GTA
Imports GTA.Math
Imports Xunit
Imports Audio

''' <summary>
''' Sounds through ActorRecord (NativeBridge.AddSound, as the companions' sound asks for one) and their
''' upkeep in OnTick (ReleaseAudioClips). The placeholder sound files are 0.75 s long; the DirectShow
''' stand-in's position moves with the clock.
''' </summary>
Public Class SoundTests

    Private Shared ReadOnly SoundFile As String = NativeBridge.BuildStatusText() & Localization.StringTable.GetString(29122)

    Private Shared Function StartMod() As ModRun
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        run.Run("frames 2")
        Return run
    End Function

    Private Shared Function Graph(record As NativeBridge.ActorRecord) As Object
        Return ModRun.Field(record.Entity, "_graphBuilder")
    End Function

    Private Shared Function Pending() As IList
        Return ModRun.Field(Nothing, "PendingSounds", GetType(NativeBridge))
    End Function

    <Fact>
    Public Sub ASoundPlaysOnTheDirectShowBackEndFollowsThePlayerAndIsReleasedWhenDone()
        Dim run As ModRun = StartMod()
        NativeBridge.SetState(NativeBridge.PlaybackState.ScriptHost)
        Dim player As Ped = Game.Player.Character
        player.Position = New Vector3(0, 0, 1)
        player.Heading = 0
        Dim ped As Ped = World.CreatePed(New Model("a_m_y_test"), New Vector3(10, 0, 1))

        ' A one-off sound (createNew) that ends first must leave the other sound playing.
        Dim oneOff As NativeBridge.ActorRecord = NativeBridge.AddSound(SoundFile, ped.Position, False, 1.0, 50, True)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim sleepUntil As Action(Of Integer) = Sub(ms) Thread.Sleep(System.Math.Max(0, ms - CInt(clock.ElapsedMilliseconds)))
        sleepUntil(375)
        Dim record As NativeBridge.ActorRecord = NativeBridge.GetOrAddSound(SoundFile, ped, True, 0.5, 50)
        Dim host As Scripts2.ScriptHost = DirectCast(record.Entity, Scripts2.ScriptHost)
        Assert.Equal(SoundFile, host.SourceFile)
        Assert.Equal("Running", ModRun.Field(Graph(record), "_state").ToString())
        Assert.Contains(record, NativeBridge.ActiveSounds)

        run.Run("frames 1")
        Dim nearVolume As Double = host.GetVolume()
        Dim nearBalance As Integer = ModRun.Field(Graph(record), "_balance")
        ' Farther, with the sound now on the other side of the camera.
        player.Position = New Vector3(30, 0, 1)
        run.Run("frames 1")
        Assert.True(host.GetVolume() < nearVolume AndAlso host.GetVolume() > 0)
        Assert.True(nearBalance * CInt(ModRun.Field(Graph(record), "_balance")) < 0)

        ' Frames until the one-off has ended and is dropped (bounded), as ReleaseAudioClips drops it.
        Dim framesUntilDropped As Action(Of NativeBridge.ActorRecord) =
            Sub(r)
                Do While NativeBridge.ActiveSounds.Contains(r) AndAlso clock.ElapsedMilliseconds < 5000
                    Thread.Sleep(10)
                    run.Run("frames 1")
                Loop
            End Sub
        framesUntilDropped(oneOff)
        Assert.DoesNotContain(oneOff, NativeBridge.ActiveSounds)
        Assert.Contains(record, NativeBridge.ActiveSounds)

        framesUntilDropped(record)
        Assert.DoesNotContain(record, NativeBridge.ActiveSounds)
        Assert.Equal(1, Pending().Cast(Of Object)().Count(Function(r) r Is record))
        Assert.True(host.GetCurrentPosition() >= host.GetDuration())
    End Sub

    <Fact>
    Public Sub TheSoundSettingsComeFromTheIniAndASwitchedBackEndIsSavedAndUsedForTheNextSound()
        StartMod()
        Dim ini As New App.Ini.IniFile("", NativeBridge.BuildStatusText())
        Dim key As String = Localization.StringTable.GetString(3048), section As String = Localization.StringTable.GetString(23538)
        ' As at a start: the first sound reads the back-end and the master volume from the INI.
        ini.WriteValue(key, section, "2")
        ini.WriteValue(Localization.StringTable.GetString(23794), Localization.StringTable.GetString(1024), "0.5")
        NativeBridge.CurrentState = NativeBridge.PlaybackState.AudioClip
        ModRun.SetField(Nothing, "_actorBusy", True, GetType(NativeBridge))
        ModRun.SetField(Nothing, "IsRunning", True, GetType(NativeBridge))
        Dim record As NativeBridge.ActorRecord = NativeBridge.AddSound(SoundFile, Game.Player.Character.Position, False, 1.0, 50, True, True)
        Assert.Equal(NativeBridge.PlaybackState.ScriptHost, NativeBridge.CurrentState)
        Assert.Equal(0.5, CDbl(ModRun.Field(Nothing, "VolumeScale", GetType(NativeBridge))))
        Assert.Equal(0.5, CDbl(ModRun.Field(record, "_gain")))

        ' The back-end steps on and is saved; the next sound goes to the NAudio clip, not DirectShow.
        NativeBridge.CycleState()
        Assert.Equal("3", ini.ReadValue(key, section, ""))
        Assert.Equal(Localization.StringTable.GetText(23702), NativeBridge.GetStateLabel())
        record = NativeBridge.AddSound(SoundFile, Game.Player.Character.Position, False, 1.0, 50, True)
        Assert.Null(record.Entity)

        NativeBridge.SetState(NativeBridge.PlaybackState.ScriptHost)
        Assert.Equal("2", ini.ReadValue(key, section, ""))
        record = NativeBridge.AddSound(SoundFile, Game.Player.Character.Position, False, 1.0, 50, True)
        Assert.IsType(Of Scripts2.ScriptHost)(record.Entity)
    End Sub

End Class
