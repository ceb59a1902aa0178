Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>The stand-ins of the Windows DLLs and of DirectShow, as the mod uses them.</summary>
Public Class StandInTests

    <Fact>
    Public Sub TheIniFileRoundTripsThroughRealFiles()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "w8-" & Guid.NewGuid().ToString("N") & ".ini")
        Dim ini As New App.Ini.IniFile(path, "")
        ini.WriteValue("key", "section", "value")
        Assert.Equal("value", New App.Ini.IniFile(path, "").ReadValue("key", "section", "none"))
        Assert.Equal("none", ini.ReadValue("other", "section", "none"))
        Assert.Equal("none", ini.ReadValue("key", "missing", "none"))
        Assert.Equal("seven", ini.ReadStringWithDefault("number", "section", "seven"))
        Assert.Contains("number=seven", File.ReadAllText(path))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub AKeyHeldThroughTheHostIsSeenByIsKeyDown()
        Dim run As New ModRun()
        run.Run("hold F7")
        Assert.True(Audio.NativeBridge.IsKeyDown(Keys.F7))
        run.Run("release F7")
        Assert.False(Audio.NativeBridge.IsKeyDown(Keys.F7))
    End Sub

    <Fact>
    Public Sub AHeldControlIsJustPressedOnlyInItsFirstFrameAndReadAsTheKeyboard()
        Dim run As New ModRun()
        run.Run("control down 47", "frames 1")
        Assert.True(Audio.NativeBridge.CheckOverlayState(Audio.NativeBridge.ControlId.Detonate))
        run.Run("frames 1")
        Assert.False(Audio.NativeBridge.CheckOverlayState(Audio.NativeBridge.ControlId.Detonate))
        Assert.True(Audio.NativeBridge.HasOverlayOfKind(Audio.NativeBridge.ControlId.Detonate))
        Assert.False(Audio.NativeBridge.IsInputEnabled())
        run.Run("control up 47")
    End Sub

    <Fact>
    Public Sub AMediaFileReportsItsLengthAndAMovingPosition()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "w8-" & Guid.NewGuid().ToString("N") & ".wav")
        Using w As New BinaryWriter(File.Create(path))
            ' 2 s of silence, 8 kHz, 8-bit mono.
            w.Write("RIFF".ToCharArray()) : w.Write(36 + 16000) : w.Write("WAVEfmt ".ToCharArray())
            w.Write(16) : w.Write(1S) : w.Write(1S) : w.Write(8000) : w.Write(8000) : w.Write(1S) : w.Write(8S)
            w.Write("data".ToCharArray()) : w.Write(16000) : w.Write(Enumerable.Repeat(CByte(128), 16000).ToArray())
        End Using
        Dim player As New Scripts2.ScriptHost()
        player.LoadMediaFile(path)
        Assert.Equal(2.0, player.GetDuration(), 3)
        player.Play(True)
        Threading.Thread.Sleep(100)
        Dim first As Double = player.GetCurrentPosition()
        Threading.Thread.Sleep(100)
        Assert.True(first > 0 AndAlso player.GetCurrentPosition() > first)
        player.Close2()
        File.Delete(path)
    End Sub

End Class
