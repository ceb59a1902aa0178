Imports System.Windows.Forms
Imports Xunit

''' <summary>The lock panel and its activation (issue 15), and the message box it answers with (issue 14).</summary>
Public Class LicenceTests

    ''' <summary>
    ''' With no accepted key the panel locks at its trigger, X and the activation key try the server and
    ''' are refused, Backspace hides the panel while the lock stays, and the gated callers stay gated.
    ''' </summary>
    <Fact>
    Public Sub ThePanelLocksAndItsKeysUnlockNothing()
        Dim run As New ModRun()
        Dim hud As Object = ModRun.Field(Nothing, "_hud", GetType(App.CompanionScript))
        ' The mode is on, so each tick asks the panel; a gated caller asks it as HandleTarget does.
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        hud.ShowOverlay = True
        hud.RunTutorial(False, False, False)
        ' The timed trigger, forced through the state the code's timing reads.
        ModRun.SetField(hud, "IsLoaded", True)
        Dim printed As String = run.Run("frames 1")
        Assert.True(CBool(ModRun.Field(hud, "IsLocked")))
        Assert.Contains(GTA.StandIn.Natives, Function(n) CULng(n.Hash) = 13330284274827555877UL)
        Assert.Contains("[drawn] text ""35390""", printed)

        ' X opens the page; the launch fails here and the message box tells it, answered with the phone's cancel.
        printed = run.Run("control down 177", "hold X", "frames 1", "release X", "control up 177")
        Assert.Contains("[drawn] text ""38660", printed)
        Assert.DoesNotContain("[exception]", printed)

        ' The confirm key (the code gives it no key: bound here) checks the key with the server. Its
        ' address is digits here, so the request fails as it is made.
        ModRun.SetField(hud, "_confirmKey", Keys.Return)
        printed = run.Run("press Return", "frames 1")
        Assert.Contains("ActionSettings.DownloadString", printed)

        ' Backspace hides the panel; the lock stays, and a gated caller is refused.
        run.Run("press Back", "frames 1")
        Assert.True(CBool(ModRun.Field(hud, "IsExpanded")))
        Assert.DoesNotContain("text ""35390""", GTA.StandIn.Drawn)
        hud.ShowOverlay = True
        Assert.True(CBool(hud.RunTutorial(False, False, False)))
        Assert.NotEqual(0.0, CDbl(ModRun.Field(hud, "MinScale")))
        ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
    End Sub

    ''' <summary>
    ''' The message box queues its line and draws over the frames that follow until the phone's
    ''' accept or cancel answers it (a control already down when it opens counts from the next
    ''' frame); the Yes/No prompt answers Y or N.
    ''' </summary>
    <Fact>
    Public Sub TheMessageBoxAndThePromptAnswerTheirKeys()
        Dim run As New ModRun()
        GTA.StandIn.InTick = True
        Try
            Dim clock As Integer = GTA.StandIn.Clock
            run.Run("control down 176")
            Assert.True(CBool(Audio.NativeBridge.DrawLabel("line", "title")))
            Assert.Equal("line", CStr(Audio.NativeBridge.EventQueue.Single().Text))
            Assert.Contains("text ""title""", GTA.StandIn.Drawn)
            Assert.Contains("text ""line""", GTA.StandIn.Drawn)
            Assert.True(GTA.StandIn.Clock > clock)
            run.Run("control up 176", "control down 177")
            Assert.False(CBool(Audio.NativeBridge.DrawLabel("other", "title")))
            run.Run("control up 177", "hold Y")
            Assert.True(Audio.NativeBridge.RunColorPrompt("question"))
            run.Run("release Y", "hold N")
            Assert.False(Audio.NativeBridge.RunColorPrompt("question"))
            run.Run("release N")
        Finally
            GTA.StandIn.InTick = False
        End Try
    End Sub

End Class
