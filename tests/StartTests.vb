Imports GTA
Imports Xunit

Public Class StartTests

    ''' <summary>With the mode on behind the licence check, hundreds of frames and keys run without an
    ''' exception from OnTick, OnKeyDown or NativeBridge's per-frame engine, which now advances.</summary>
    <Fact>
    Public Sub TheModRunsFramesWithItsEngineWhenActive()
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Audio.NativeBridge.TrackEntity(-1, Nothing, 1S)
        Dim entry = Audio.NativeBridge.GetTrackedEntries().Last()
        Threading.Thread.Sleep(10)
        Dim printed As String = run.Run("frames 200", "press F5", "press Ctrl+NumPad0", "hold E", "frames 50", "release E", "press NumPad5", "press Back", "frames 200")
        ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
        Assert.DoesNotContain("[exception]", printed)
        Assert.True(Host.Program.Scripts.All(Function(s) s.LastTick.HasValue))
        ' The test's own entry: an earlier test's may still run (the gore guard's effects last 1 s).
        Assert.DoesNotContain(entry, Audio.NativeBridge.GetTrackedEntries())
    End Sub

    ''' <summary>README's start command: the start program run as a process on the laid-out game folder.</summary>
    <Fact>
    Public Sub TheStartProgramRunsAsAProcess()
        Dim game As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "game"))
        Dim info As New Diagnostics.ProcessStartInfo("mono", "Host.exe") With {
            .WorkingDirectory = game, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using host As Diagnostics.Process = Diagnostics.Process.Start(info)
            host.StandardInput.Write("frames 100" & vbLf & "press F5" & vbLf & "dump" & vbLf & "quit" & vbLf)
            Dim printed As String = host.StandardOutput.ReadToEnd()
            Assert.True(host.WaitForExit(60000))
            Assert.Contains("[host] created script App.CompanionScript", printed)
            Assert.Contains("[dump] ", printed)
            Assert.DoesNotContain("[exception]", printed)
        End Using
    End Sub

End Class
