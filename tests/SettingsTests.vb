Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports Binding = Audio.NativeBridge.ReportDocument.ReportItem
Imports Kind = Scripts2.ScriptHost.SettingKind

''' <summary>The three INI-backed editors: the settings menu, the key-binding menu and the offset editor.</summary>
Public Class SettingsTests

    Private Shared ReadOnly Ini As New App.Ini.IniFile("", "")

    ''' <summary>Registers a bool, a number and a key through the controller's entry (the program registers none); each starts as the INI holds it.</summary>
    Private Shared Function Register(run As ModRun) As Scripts2.ScriptHost.BindingController
        Dim source As Scripts2.ScriptHost.BindingController = ModRun.Field(run.Companion, "_source")
        For Each s As Object() In New Object()() {New Object() {"13Bool", Kind.BoolValue, True}, New Object() {"13Number", Kind.IntValue, 0}, New Object() {"13Key", Kind.KeyValue, Keys.None}}
            source.SetValue(CStr(s(0)), CStr(s(0)), s(2), CType(s(1), Kind))
        Next
        Return source
    End Function

    ''' <summary>Moves the menu's selection to the row with the commands the editor reads (keys through OnKeyDown, or game controls).</summary>
    Private Shared Sub SelectRow(run As ModRun, menu As Overlay.Menu, label As String, down As String, up As String)
        Dim page As Overlay.Menu.MenuPage = menu._currentPage
        Dim steps As Integer = page.Items.IndexOf(page.FindChildByName(label)) - page.SelectedIndex
        For i As Integer = 1 To System.Math.Abs(steps)
            run.Run(If(steps > 0, down, up).Split("|"c))
        Next
        Assert.Equal(label, CStr(menu.GetSelectedItem().Label))
    End Sub

    ''' <summary>The main menu shown with its key, and its item with this label picked: the menu that opens in its place.</summary>
    Private Shared Sub OpenFromMainMenu(run As ModRun, label As String)
        Dim main As Overlay.Menu = ModRun.Field(run.Companion, "Context")
        run.Run("press F5", "frames 1")
        SelectRow(run, main, label, "press Down", "press Up")
        run.Run("press Return", "frames 2")
        Assert.False(main.IsSelectionSaved)
    End Sub

    <Fact>
    Public Sub SettingsMenuEditsABoolANumberAndAKeyIntoTheIni()
        Dim section As String = Localization.StringTable.GetString(1024)
        Ini.WriteValue("13Bool", section, "False")
        Ini.WriteValue("13Number", section, "7")
        Ini.WriteValue("13Key", section, "F5")
        Dim run As New ModRun()
        Dim source = Register(run)
        Assert.Equal(7, CInt(source.FindEntry("13Number")._value))
        Dim menu As Overlay.Menu = source.GetSettings()
        OpenFromMainMenu(run, CStr(menu.PageName))
        Assert.True(menu.IsSelectionSaved)

        SelectRow(run, menu, "13Bool", "press Down", "press Up")
        run.Run("press Return")
        Assert.Equal(Localization.StringTable.GetString(26076), Ini.ReadValue("13Bool", section, ""))

        SelectRow(run, menu, "13Number", "press Down", "press Up")
        run.Run("input 42", "press Return")
        Assert.Equal("42", Ini.ReadValue("13Number", section, ""))
        run.Run("input ", "press Return")
        Assert.Equal("42", Ini.ReadValue("13Number", section, ""))
        Assert.Equal("42", CStr(menu.GetSelectedItem().Detail))

        ' Key capture: the last letter or digit held when Backspace is held.
        SelectRow(run, menu, "13Key", "press Down", "press Up")
        run.Run("press Z+Back+Return")
        Assert.Equal(CStr(CInt(Keys.Z)), Ini.ReadValue("13Key", section, ""))
        run.Run("press K+Back+Return")
        Assert.Equal(CStr(CInt(Keys.K)), Ini.ReadValue("13Key", section, ""))

        ' A restart reads them back.
        source = Register(New ModRun())
        Assert.True(CBool(source.FindEntry("13Bool")._value))
        Assert.Equal(42, CInt(source.FindEntry("13Number")._value))
        Assert.Equal(Keys.K, CType(source.FindEntry("13Key")._value, Keys))
    End Sub

    <Fact>
    Public Sub TheDebugSwitchTurnedOnInTheSettingsMenuIsSavedAndTheCloneKeyActs()
        Dim section As String = Localization.StringTable.GetString(1024)
        Ini.WriteBool("DebugEnabled", section, False)
        For Each e As GTA.Entity In GTA.StandIn.Entities.ToArray()
            If e IsNot GTA.Game.Player.Character Then e.Delete()
        Next
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Dim settings As Overlay.Menu = DirectCast(ModRun.Field(run.Companion, "_source"), Scripts2.ScriptHost.BindingController).GetSettings()
        Dim near As GTA.Ped = GTA.World.CreatePed(New GTA.Model("w20_near"), GTA.Game.Player.Character.Position + New GTA.Math.Vector3(3, 0, 0))
        Try
            OpenFromMainMenu(run, CStr(settings.PageName))
            Assert.NotNull(settings._currentPage.FindChildByName("MenuKey"))
            SelectRow(run, settings, "DebugEnabled", "press Down", "press Up")
            run.Run("press Return", "press Back", "frames 1", "press F5")
            Assert.Equal(Localization.StringTable.GetString(26076), Ini.ReadValue("DebugEnabled", section, ""))
            ' Ctrl+NumPad0 makes a ped of the nearby ped's model, with 1000 health.
            run.Run("hold Ctrl+NumPad0", "frames 2", "release Ctrl+NumPad0")
            Assert.Contains(GTA.StandIn.Entities, Function(e) e IsNot near AndAlso e.Model.Hash = near.Model.Hash AndAlso e.Health = 1000)
        Finally
            Ini.WriteBool("DebugEnabled", section, False)
            Audio.NativeBridge.DebugEnabled = False
            ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
            For Each e As GTA.Entity In GTA.StandIn.Entities.ToArray()
                If e IsNot GTA.Game.Player.Character Then e.Delete()
            Next
        End Try
    End Sub

    <Fact>
    Public Sub OnAFreshGameFolderABindingHoldsItsControls()
        ' The carrier binding's section taken out of the INI file, as a first start finds it.
        Dim file As String = Audio.NativeBridge.BuildStatusText() & Audio.NativeBridge.GetScriptName() & Localization.StringTable.GetString(25950)
        Dim lines As List(Of String) = IO.File.ReadAllLines(file).ToList()
        Dim first As Integer = lines.IndexOf("[Detonate]")
        If first >= 0 Then
            Dim after As Integer = lines.FindIndex(first + 1, Function(l) l.StartsWith("["))
            lines.RemoveRange(first, If(after < 0, lines.Count, after) - first)
            IO.File.WriteAllLines(file, lines)
        End If
        Dim item As Binding = ModRun.Field(New ModRun().Companion, "_targetData")
        Assert.Equal(Audio.NativeBridge.ControlId.Detonate, item.Category)
        Assert.Equal(Audio.NativeBridge.EntityKind.Context, item.Mode)
        Assert.Equal("47", Ini.ReadValue("Detonate", "Detonate", ""))
    End Sub

    <Fact>
    Public Sub KeyBindingMenuBlocksAControlInTheIniAndReadsItHeld()
        ' The binding's keys: its control's name and the code's ids for the control and the block flag.
        Dim bound As String = "Context", blocked As String = "Context" & Localization.StringTable.GetString(47558)
        Ini.WriteValue(bound, "Context", "51")
        Ini.WriteValue(blocked, "Context", "False")
        ' Not the first start: the one-time blocking of the attack controls is done.
        Ini.WriteBool(Localization.StringTable.GetString(47622), "Context", False)
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Try
            Dim doc As Audio.NativeBridge.ReportDocument = ModRun.Field(run.Companion, "_anchor")
            Dim item As Binding = ModRun.Field(run.Companion, "_conditionData")
            Assert.Equal(Audio.NativeBridge.EntityKind.Context, item.Mode)
            OpenFromMainMenu(run, Localization.StringTable.GetString(30034))
            Dim menu As Overlay.Menu = ModRun.Field(doc, "_exportCanvas")
            SelectRow(run, menu, "Context", "press Down", "press Up")

            run.Run("press T")
            Assert.True(item.Changed)
            Assert.Equal(Localization.StringTable.GetString(26076), Ini.ReadValue(blocked, "Context", ""))
            ' Each row shows its own binding's lines: a row left as it was reads otherwise than the one toggled.
            Dim toggled As String = menu.GetSelectedItem().Lines(1)
            Assert.True(DirectCast(menu._currentPage, Overlay.Menu.MenuPage).Items.Any(Function(r) r.Lines.Count > 1 AndAlso CStr(r.Lines(1)) <> toggled))

            ' The bound control (51) is read while held. (Rebinding waits in a message box, which
            ' late-binds a member by a hidden name and cannot draw here.)
            run.Run("control down 51", "frames 1")
            Assert.True(CBool(item.CheckAnyReady()) AndAlso CBool(item.CheckPrimaryReady()))
            run.Run("control up 51", "frames 1")
            Assert.False(CBool(item.CheckAnyReady()))

            ' Back returns to the main menu.
            run.Run("press Back", "frames 1")
            Assert.False(menu.IsSelectionSaved)
            Assert.True(DirectCast(ModRun.Field(run.Companion, "Context"), Overlay.Menu).IsSelectionSaved)
        Finally
            GTA.StandIn.HeldControls.Clear()
            Ini.WriteValue(bound, "Context", "51")
            ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
        End Try
    End Sub

    <Fact>
    Public Sub OffsetEditorOpensWithXYEditsThroughThePromptAndSavesAfterTheQuietPeriod()
        Dim section As String = Localization.StringTable.GetString(32480)
        Dim minX As String = Localization.StringTable.GetString(32464)
        Ini.WriteValue(minX, section, "5")
        ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
        ' The debug switch, as the settings menu saves it on.
        Ini.WriteBool("DebugEnabled", Localization.StringTable.GetString(1024), True)
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Try
            run.Run("frames 1")
            Dim scan As Audio.NativeBridge.ScanState = ModRun.Field(Nothing, "_spawnService", GetType(App.CompanionScript))
            Assert.Equal(5.0, scan.MinX)
            Dim menu As Overlay.Menu = scan.Target
            Assert.False(menu.IsSelectionSaved)
            run.Run("press X+Y", "frames 1")
            Assert.True(menu.IsSelectionSaved)
            SelectRow(run, menu, minX, "control down 187|frames 1|control up 187", "control down 188|frames 1|control up 188")

            run.Run("input 42", "control down 201", "frames 1", "control up 201")
            Assert.Equal(42.0, scan.MinX)
            run.Run("input ", "control down 201", "frames 1", "control up 201")
            Assert.Equal(42.0, scan.MinX)
            Assert.Equal("5", Ini.ReadValue(minX, section, ""))
            Thread.Sleep(300)
            run.Run("frames 1")
            Assert.Equal("42", Ini.ReadValue(minX, section, ""))
            ' Sprint held with the step control adds ten, saved the same way.
            run.Run("control down 21", "control down 184", "frames 1", "control up 184", "control up 21")
            Assert.Equal(52.0, scan.MinX)
            Thread.Sleep(300)
            run.Run("frames 1")
            Assert.Equal("52", Ini.ReadValue(minX, section, ""))

            ' Ctrl+S: the report asks for a note, writes the INI and the log.
            run.Run("input note", "hold Ctrl", "press S", "release Ctrl")
            Assert.Contains("Find Rotation = (X: 52", File.ReadAllText(Localization.StringTable.GetString(33454)))

            ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
            Dim again As New ModRun()
            again.BeginBehindLicence()
            ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
            again.Run("frames 1")
            Assert.Equal(52.0, DirectCast(ModRun.Field(Nothing, "_spawnService", GetType(App.CompanionScript)), Audio.NativeBridge.ScanState).MinX)
        Finally
            GTA.StandIn.HeldControls.Clear()
            Ini.WriteBool("DebugEnabled", Localization.StringTable.GetString(1024), False)
            Audio.NativeBridge.DebugEnabled = False
            ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
            ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
        End Try
    End Sub

End Class
