Imports System.Windows.Forms
Imports Xunit

''' <summary>The lock panel and its activation, and the Yes/No prompt.</summary>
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

        ' X tries to open the page (subtitle 38594); the launch fails here, and the message box that
        ' would tell it late-binds a member by a hidden name (24876), which is not found.
        printed = run.Run("hold X", "frames 1", "release X")
        Assert.Contains("[subtitle] 38594", printed)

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
    ''' The Yes/No prompt answers Y or N. (The message box, DrawLabel, late-binds a member by a
    ''' hidden name, so it cannot draw here.)
    ''' </summary>
    <Fact>
    Public Sub ThePromptAnswersYOrN()
        Dim run As New ModRun()
        GTA.StandIn.InTick = True
        Try
            run.Run("hold Y")
            Assert.True(Audio.NativeBridge.RunColorPrompt("question"))
            run.Run("release Y", "hold N")
            Assert.False(Audio.NativeBridge.RunColorPrompt("question"))
            run.Run("release N")
        Finally
            GTA.StandIn.InTick = False
        End Try
    End Sub

End Class
