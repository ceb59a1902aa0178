Imports OverlayMenu = Overlay.Menu
Imports OutfitEntry = PedOutfits.OutfitLibrary.OutfitEntry

Namespace App
    Partial Public Class CompanionScript

        ''' <summary>
        ''' The outfits, loaded once at the start; FindEntryByKey serves their hotkeys (HandleScriptKey).
        ''' </summary>
        Private Shared _outfits As PedOutfits.OutfitLibrary

        ''' <summary>
        ''' Loads the outfit files (one INI file each, matched by the wildcard and the settings
        ''' file's suffix) from the settings folder, where the library writes its template when
        ''' none is there, and fills the main menu: the mode switch, labelled with its setting's key
        ''' and repeated on every page (the label the licence panel renames and the menu checks
        ''' look for), the settings and key-binding items, the carrier's mode, then one item per
        ''' outfit, named as the outfit, which opens the outfit's menu.
        ''' The outfit's menu (_activityTimer) is drawn while there are outfits (_hasSettings).
        ''' </summary>
        Private Sub LoadOutfits()
            _outfits = New PedOutfits.OutfitLibrary()
            _outfits.LoadEntriesFromDirectory(Audio.NativeBridge.BuildStatusText(), Localization.StringTable.GetString(25268) & Localization.StringTable.GetString(25950), Audio.NativeBridge.GetScriptName())

            DirectCast(Context, OverlayMenu).AddItem(CStr(LookupHandle(1004)), CStr(LookupHandle(1004)), CStr(_isActive))
            ' The settings menu and the key-binding menu, each labelled with its own title.
            DirectCast(Context, OverlayMenu).AddOption(CStr(ReadHandleName(_source).PageName), CStr(ReadHandleName(_source).PageName)).Tag = ReadHandleName(_source)
            DirectCast(Context, OverlayMenu).AddOption(CStr(LookupHandle(30034)), CStr(LookupHandle(30034)))
            ' The carrier job's mode, which each new job is made with.
            DirectCast(Context, OverlayMenu).AddOption("", GetOverlayText()).Tag = _overlayState
            For Each o As OutfitEntry In _outfits.Entries
                DirectCast(Context, OverlayMenu).AddOption("", CStr(o.Notes)).Tag = o
            Next

            DirectCast(_activityTimer, OverlayMenu).SourceName = Context
            _hasSettings = _outfits.Entries.Count > 0
        End Sub

        ''' <summary>
        ''' The main menu's selected item: an outfit opens its menu; the mode switch (before or after
        ''' the licence panel renamed it) turns the mode off or on; the settings and key-binding items
        ''' open their menus in its place (Back returns to it); the carrier's mode steps to the next.
        ''' </summary>
        Private Sub SelectMainItem()
            Dim item As OverlayMenu.MenuItem = DirectCast(Context, OverlayMenu).GetSelectedItem()

            If item Is Nothing Then
                Return
            End If

            If TypeOf item.Tag Is OutfitEntry Then
                OpenOutfitMenu(DirectCast(item.Tag, OutfitEntry))
            ElseIf CStr(item.Label) = CStr(LookupHandle(1004)) OrElse CStr(item.Label) = CStr(LookupHandle(4202)) Then
                ClearOverlay()
                item.Detail = CStr(_isActive)
            ElseIf item.Tag Is ReadHandleName(_source) Then
                StopChannel(Context)
                ResumeChannel(item.Tag)
            ElseIf CStr(item.Label) = CStr(LookupHandle(30034)) Then
                StopChannel(Context)
                DirectCast(_anchor, Audio.NativeBridge.ReportDocument).Export(DirectCast(Context, OverlayMenu))
            ElseIf TypeOf item.Tag Is CameraTarget.CarrierMode Then
                ' The next mode its text covers; after the last, the first.
                _overlayState = CType((_overlayState + 1) Mod (CameraTarget.CarrierMode.Finished + 1), CameraTarget.CarrierMode)
                item.Caption = GetOverlayText()
            End If
        End Sub

        ''' <summary>
        ''' The outfit's menu, in place of the main menu (Back returns to it): wear it, and spawn it
        ''' in each of the three roles, each item labelled with the text its action announces.
        ''' </summary>
        Private Sub OpenOutfitMenu(ByVal o As OutfitEntry)
            Dim menu As OverlayMenu = DirectCast(_activityTimer, OverlayMenu)

            menu.PageName = o.Notes
            menu.AddPage()
            menu.AddOption("", CStr(o.Notes)).Tag = o
            menu.AddOption(CStr(LookupHandle(3428)), ConcatNoteText(LookupHandle(3428), o.Notes)).Tag = o
            menu.AddOption(CStr(LookupHandle(3454)), ConcatNoteText(LookupHandle(3454), o.Notes)).Tag = o
            menu.AddOption(CStr(LookupHandle(3482)), ConcatNoteText(LookupHandle(3482), o.Notes)).Tag = o

            StopChannel(Context)
            ResumeChannel(menu)
            menu.OpenedAt = Now
        End Sub

        Private Sub SelectOutfitItem()
            Dim item As OverlayMenu.MenuItem = DirectCast(_activityTimer, OverlayMenu).GetSelectedItem()

            If item Is Nothing OrElse Not TypeOf item.Tag Is OutfitEntry Then
                Return
            End If

            Select Case CStr(item.Label)
                Case CStr(LookupHandle(3428))
                    AnnounceTarget(DirectCast(item.Tag, OutfitEntry))
                Case CStr(LookupHandle(3454))
                    AnnounceRelease(DirectCast(item.Tag, OutfitEntry))
                Case CStr(LookupHandle(3482))
                    AnnounceRecall(DirectCast(item.Tag, OutfitEntry))
                Case Else
                    HandleTarget(DirectCast(item.Tag, OutfitEntry))
            End Select
        End Sub

    End Class
End Namespace
