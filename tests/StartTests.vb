Imports GTA
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub TheHostCreatesTheModsScriptsAndTicksThem()
        Dim run As New ModRun()
        Assert.Contains("[host] created script App.CompanionScript", run.Output)
        Dim printed As String = run.Run("frames 300", "press F5", "press Ctrl+NumPad0", "frames 100")
        Assert.DoesNotContain("[exception]", run.Output)
        Assert.True(Host.Program.Scripts.All(Function(s) s.LastTick.HasValue))
    End Sub

End Class
