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

    <Fact>
    Public Sub SettingsMenuEditsABoolANumberAndAKeyIntoTheIni()
        Dim section As String = Localization.StringTable.fym(1024)
        Ini.WriteValue("13Bool", section, "False")
        Ini.WriteValue("13Number", section, "7")
        Ini.WriteValue("13Key", section, "F5")
        Dim run As New ModRun()
        Dim source = Register(run)
        Assert.Equal(7, CInt(source.FindEntry("13Number")._value))
        Dim menu As Overlay.Menu = source.GetSettings()
        ' Nothing in the code opens the settings menu: shown through the menu's own call.
        menu.RestoreSelection()
        run.Run("frames 2")

        SelectRow(run, menu, "13Bool", "press Down", "press Up")
        run.Run("press Return")
        Assert.Equal("True", Ini.ReadValue("13Bool", section, ""))

        SelectRow(run, menu, "13Number", "press Down", "press Up")
        run.Run("input 42", "press Return")
        Assert.Equal("42", Ini.ReadValue("13Number", section, ""))
        run.Run("input ", "press Return")
        Assert.Equal("42", Ini.ReadValue("13Number", section, ""))
        Assert.Equal("42", CStr(menu.GetSelectedItem().Detail))

        ' Key capture: the last letter or digit held when Backspace is held.
        SelectRow(run, menu, "13Key", "press Down", "press Up")
        run.Run("press K+Back+Return")
        Assert.Equal(CStr(CInt(Keys.K)), Ini.ReadValue("13Key", section, ""))

        ' A restart reads them back (a Boolean written as "True" reads back False: IniFile.ReadBool).
        source = Register(New ModRun())
        Assert.Equal(42, CInt(source.FindEntry("13Number")._value))
        Assert.Equal(Keys.K, CType(source.FindEntry("13Key")._value, Keys))
    End Sub

    <Fact>
    Public Sub KeyBindingMenuBlocksAControlInTheIniAndReadsItHeld()
        ' The binding's keys: its control's name and the code's ids for the control and the block flag.
        Dim bound As String = "Context", blocked As String = "Context" & Localization.StringTable.fym(47558)
        Ini.WriteValue(bound, "Context", "51")
        Ini.WriteValue(blocked, "Context", "False")
        Dim run As New ModRun()
        run.BeginBehindLicence()
        ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
        Try
            Dim doc As Audio.NativeBridge.ReportDocument = ModRun.Field(run.Companion, "_anchor")
            Dim item As Binding = ModRun.Field(run.Companion, "_conditionData")
            Assert.Equal(Audio.NativeBridge.EntityKind.Context, item.Mode)
            ' Nothing in the code opens the binding menu (Export): opened through its entry.
            doc.Export(DirectCast(ModRun.Field(run.Companion, "Context"), Overlay.Menu))
            run.Run("frames 2")
            SelectRow(run, ModRun.Field(doc, "_exportCanvas"), "Context", "press Down", "press Up")

            run.Run("press T")
            Assert.True(item.Changed)
            Assert.Equal("True", Ini.ReadValue(blocked, "Context", ""))

            ' The bound control (51) is read while held. (Rebinding waits in a message box, which
            ' late-binds a member by a hidden name and cannot draw here.)
            run.Run("control down 51", "frames 1")
            Assert.True(CBool(item.CheckAnyReady()) AndAlso CBool(item.CheckPrimaryReady()))
            run.Run("control up 51", "frames 1")
            Assert.False(CBool(item.CheckAnyReady()))
        Finally
            GTA.StandIn.HeldControls.Clear()
            Ini.WriteValue(bound, "Context", "51")
            ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
        End Try
    End Sub

    <Fact>
    Public Sub OffsetEditorOpensWithXYEditsThroughThePromptAndSavesAfterTheQuietPeriod()
        Dim section As String = Localization.StringTable.fym(32480)
        Dim minX As String = Localization.StringTable.fym(32464)
        Ini.WriteValue(minX, section, "5")
        ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
        Audio.NativeBridge.DebugEnabled = True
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

            ' Ctrl+S: the report asks for a note, writes the INI and the log.
            run.Run("input note", "hold Ctrl", "press S", "release Ctrl")
            Assert.Contains("Find Rotation = (X: 42", File.ReadAllText(Localization.StringTable.fym(33454)))

            ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
            Dim again As New ModRun()
            again.BeginBehindLicence()
            ModRun.SetField(Nothing, "_isActive", True, GetType(App.CompanionScript))
            again.Run("frames 1")
            Assert.Equal(42.0, DirectCast(ModRun.Field(Nothing, "_spawnService", GetType(App.CompanionScript)), Audio.NativeBridge.ScanState).MinX)
        Finally
            GTA.StandIn.HeldControls.Clear()
            Audio.NativeBridge.DebugEnabled = False
            ModRun.SetField(Nothing, "_isActive", False, GetType(App.CompanionScript))
            ModRun.SetField(Nothing, "_spawnService", Nothing, GetType(App.CompanionScript))
        End Try
    End Sub

End Class
