Imports System.IO
Imports GTA
Imports Xunit
Imports S = Localization.StringTable

''' <summary>
''' The main menu and the outfits, through the keys the host presses: the menu key (F5)
''' shows the main menu.
''' </summary>
Public Class MenuTests
    Implements IDisposable

    ''' <summary>The world as the test found it: what the test adds to it, and its outfit file, go at its end.</summary>
    Private ReadOnly _before As New List(Of Entity)(StandIn.Entities)

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(OutfitFile)
        For Each e As Entity In StandIn.Entities.Except(_before).Where(Function(x) x IsNot StandIn.ThePlayer.Character).ToList()
            e.Delete()
        Next
    End Sub

    Private Const Model As String = "mp_outfit_test"

    ''' <summary>The outfit folder (the settings folder), its one outfit file and the template's path.</summary>
    Private Shared ReadOnly Folder As String = Audio.NativeBridge.BuildStatusText()
    Private Shared ReadOnly OutfitFile As String = Path.Combine(Folder, S.GetString(25268) & S.GetString(25950))
    Private Shared ReadOnly TemplateFile As String = Path.Combine(Folder, S.GetString(27728) & S.GetString(25950))

    ''' <summary>An outfit: its model, name, hotkey F9 and one component (slot 11, drawable 5, texture 2).</summary>
    Private Shared Function Start() As ModRun
        Directory.CreateDirectory(Folder)
        File.WriteAllText(OutfitFile, String.Format("[{0}]{1}{2}={3}{1}{4}=Tester{1}{5}=F9{1}[{6}1]{1}{7}=11{1}{8}=5{1}{9}=2{1}",
            S.GetString(1024), vbLf, S.GetString(27854), Model, S.GetString(27786), S.GetString(27884), S.GetString(28434), S.GetString(28412), S.GetString(28454), S.GetString(28476)))
        Dim run As New ModRun()
        run.BeginBehindLicence()
        Return run
    End Function

    Private Shared Function Menu(run As ModRun, name As String) As Overlay.Menu
        Return ModRun.Field(run.Companion, name)
    End Function

    Private Shared Sub OpenMainMenu(run As ModRun)
        run.Run("press F5", "frames 2")
    End Sub

    ''' <summary>Moves the shown menu's selection with the arrow keys to the item with that caption.</summary>
    Private Shared Sub MoveTo(run As ModRun, menu As Overlay.Menu, caption As String)
        Dim page As Overlay.Menu.MenuPage = menu._currentPage
        Dim target As Integer = page.Items.FindIndex(Function(i) CStr(i.Caption) = caption)
        Assert.True(target >= 0, "no item " & caption)
        For n As Integer = 1 To 10
            If page.SelectedIndex = target Then Exit For
            run.Run(If(page.SelectedIndex < target, "press Down", "press Up"))
        Next
        Assert.Equal(target, page.SelectedIndex)
    End Sub

    ''' <summary>Selects the item with Return; the menus drop keys for 200 ms (of the clock) after an action.</summary>
    Private Shared Sub Pick(run As ModRun, menu As Overlay.Menu, caption As String)
        MoveTo(run, menu, caption)
        run.Run("press Return", "frames 2")
        Threading.Thread.Sleep(250)
    End Sub

    Private Shared Function Component(ped As Ped) As Object
        Dim value As Object = Nothing
        ped.Settings.TryGetValue("component 11", value)
        Return value
    End Function

    <Fact>
    Public Sub PickingAnOutfitInTheMenuDressesThePlayerAndPickingItAgainReverts()
        Dim run As ModRun = Start()
        Dim player As Ped = Game.Player.Character
        Dim before As Integer = player.Model.Hash
        Assert.NotEqual(New Model(Model).Hash, before)
        OpenMainMenu(run)
        Pick(run, Menu(run, "Context"), "Tester")
        Assert.False(Menu(run, "Context").IsSelectionSaved)
        Pick(run, Menu(run, "_activityTimer"), "Tester")
        Assert.Equal(New Model(Model).Hash, player.Model.Hash)
        Assert.Equal("5/2", Component(player))
        Pick(run, Menu(run, "_activityTimer"), "Tester")
        Assert.Equal(before, player.Model.Hash)
        Assert.Null(Component(player))
        Assert.DoesNotContain("[exception]", run.Output)
    End Sub

    <Fact>
    Public Sub TheOutfitsMenuSpawnsACompanionInEachRoleWithItsBlipColour()
        Dim run As ModRun = Start()
        OpenMainMenu(run)
        If Not CBool(ModRun.Field(Nothing, "_isActive", GetType(App.CompanionScript))) Then Pick(run, Menu(run, "Context"), S.GetString(1004))
        Pick(run, Menu(run, "Context"), "Tester")
        Dim roles As New Dictionary(Of Integer, BlipColor) From {{3428, BlipColor.Blue}, {3454, BlipColor.Red}, {3482, BlipColor.Yellow}}
        For Each role In roles
            ' The blip the pick adds (earlier tests' companions tick in the same frames).
            Dim blips As New List(Of Blip)(StandIn.Blips)
            Pick(run, Menu(run, "_activityTimer"), S.GetString(role.Key) & "Tester")
            Dim blip As Blip = StandIn.Blips.Except(blips).Single()
            Assert.Equal(role.Value, blip.Color)
            Assert.Equal(New Model(Model).Hash, blip.Entity.Model.Hash)
        Next
        Assert.DoesNotContain("[exception]", run.Output)
    End Sub

    <Fact>
    Public Sub TheMenuKeyShowsAndHidesTheMainMenu()
        Dim run As ModRun = Start()
        OpenMainMenu(run)
        Assert.True(Menu(run, "Context").IsSelectionSaved)
        Assert.Contains("text ""Tester""", StandIn.Drawn)
        OpenMainMenu(run)
        Assert.False(Menu(run, "Context").IsSelectionSaved)
    End Sub

    <Fact>
    Public Sub TheModeSwitchTurnsTheModeOffAndOnAndARestartStartsAsSaved()
        Dim run As ModRun = Start()
        OpenMainMenu(run)
        Dim wasActive As Boolean = ModRun.Field(Nothing, "_isActive", GetType(App.CompanionScript))
        For Each saved As Boolean In {Not wasActive, wasActive}
            Pick(run, Menu(run, "Context"), S.GetString(1004))
            ' Started again, from the other state, the mode is as saved.
            ModRun.SetField(Nothing, "_isActive", Not saved, GetType(App.CompanionScript))
            run = Start()
            Assert.Equal(saved, ModRun.Field(Nothing, "_isActive", GetType(App.CompanionScript)))
            OpenMainMenu(run)
        Next
    End Sub

    <Fact>
    Public Sub AnEmptyOutfitFolderGetsTheTemplate()
        Directory.CreateDirectory(Folder)
        File.Delete(OutfitFile)
        File.Delete(TemplateFile)
        Dim run As New ModRun()
        Assert.True(File.Exists(TemplateFile))
        Assert.Equal(S.GetString(27798), New App.Ini.IniFile(TemplateFile, "").ReadValue(S.GetString(27786), S.GetString(1024), ""))
    End Sub

    <Fact>
    Public Sub AnOutfitsHotkeyPicksIt()
        Dim run As ModRun = Start()
        Dim player As Ped = Game.Player.Character
        Dim before As Integer = player.Model.Hash
        Assert.NotEqual(New Model(Model).Hash, before)
        run.Run("press F9", "frames 2")
        Assert.Equal(New Model(Model).Hash, player.Model.Hash)
        run.Run("press F9", "frames 2")
        Assert.Equal(before, player.Model.Hash)
    End Sub

    ''' <summary>The menu remembers its item across a restart: what it writes is what it reads.</summary>
    <Fact>
    Public Sub TheMainMenuReopensOnTheItemLastSelected()
        Dim run As ModRun = Start()
        OpenMainMenu(run)
        For Each caption As String In {"Tester", S.GetString(1004)}
            MoveTo(run, Menu(run, "Context"), caption)
            Threading.Thread.Sleep(250)
            run.Run("frames 2")
            Dim index As Integer = Menu(run, "Context")._currentPage.SelectedIndex
            run = Start()
            OpenMainMenu(run)
            Assert.Equal(index, CInt(Menu(run, "Context")._currentPage.SelectedIndex))
        Next
    End Sub

End Class
