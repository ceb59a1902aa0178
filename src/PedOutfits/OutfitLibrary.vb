' Loads outfit definitions from ini files into OutfitEntry objects and applies them to game peds.
' Applying an outfit can swap the player's model to one the entry names, spawn and attach prop
' entities, and set component variations. RefreshPed undoes this by restoring the model and
' deleting props. ApplyOutfit sets TargetPed, which ApplyComponents, ResetPedState, HideProps and
' RefreshPed all cast and use, so it must run first. The shared OriginalPlayerModel is written by
' the constructor and by ApplyOutfit before a model swap, and RefreshPed reads it to swap back.
Namespace PedOutfits
Partial Public Class OutfitLibrary
    ''' <summary>
    ''' Filled in load order by LoadEntriesFromDirectory; each entry's Priority and StoredHash equal
    ''' its 1-based position when it was added.
    ''' </summary>
    Public Entries As List(Of OutfitEntry)
    ''' <summary>
    ''' Shared by every OutfitLibrary instance, so constructing another library overwrites it.
    ''' ApplyOutfit also overwrites it just before swapping the player model.
    ''' </summary>
    Private Shared OriginalPlayerModel As GTA.Model
    ''' <summary>
    ''' The constructor requests this model and the next two, and compares them with the player's
    ''' model when choosing OriginalPlayerModel.
    ''' </summary>
    Private Shared FirstDefaultModel As GTA.Model
    Private Shared SecondDefaultModel As GTA.Model
    Private Shared ThirdDefaultModel As GTA.Model
    ''' <summary>
    ''' File names without extension that were already turned into entries; the loader skips files
    ''' whose base name is listed here, with a case-sensitive match.
    ''' </summary>
    Public LoadedNames As List(Of String)

    ''' <summary>
    ''' How OutfitEntry.ReadValue reads a value; Text reads it as it stands.
    ''' </summary>
    Public Enum ValueKind
        Text
        Int
        Float
        ''' <summary>
        ''' ReadValue returns a Keys value as its integer text, for example Keys.F5 becomes "116".
        ''' </summary>
        Keys
    End Enum

    Partial Public Class OutfitEntry

        ''' <summary>
        ''' One variation triple from the ini. ApplyComponents passes the three fields after the
        ''' ped, in this order, to the variation natives, with 0 as the last argument.
        ''' </summary>
        Public Class ComponentData

            Public Drawable As Integer
            Public Texture As Integer
            Public Palette As Integer

            Public Sub New(ByVal drawableId As Integer, ByVal textureId As Integer, ByVal paletteId As Integer)
                Drawable = drawableId
                Texture = textureId
                Palette = paletteId
            End Sub

        End Class

        ''' <summary>
        ''' A prop to spawn and attach. ModelName comes from the ini, Model is built from it in
        ''' ApplyOutfit, and PropEntity holds the spawned entity until RefreshPed deletes it.
        ''' </summary>
        Public Class PropData

            Public PropName
            Public ModelName
            Public Model As GTA.Model
            Public PropEntity
            Public Position As GTA.Math.Vector3
            Public Rotation As GTA.Math.Vector3
            ''' <summary>
            ''' Passed with the ped to NativeBridge.GetPedFlag; the result is the fourth argument of
            ''' the attach call.
            ''' </summary>
            Public Slot As Integer
            Public AttachedPed
            ''' <summary>
            ''' Read from and saved to the ini only; AttachTo does not change it.
            ''' </summary>
            Public IsAttached As Boolean

            ''' <summary>
            ''' PropEntity must already be a valid entity; both callers in ApplyOutfit check this
            ''' first. Position and Rotation are copied into new vectors as the attach offsets, and
            ''' the prop's motion blur is turned off afterwards.
            ''' </summary>
            Public Sub AttachTo(ByVal ped As GTA.Ped)

                AttachedPed = ped

                Audio.NativeBridge.AttachEntityToEntity(PropEntity, AttachedPed, 0, Audio.NativeBridge.GetPedFlag(AttachedPed, Slot), New GTA.Math.Vector3(Position.X, Position.Y, Position.Z), New GTA.Math.Vector3(Rotation.X, Rotation.Y, Rotation.Z), False, False, False, False, True)

                GTA.Native.Function.Call(GTA.Native.Hash.SET_ENTITY_MOTION_BLUR, CType(PropEntity, GTA.Prop), False)

            End Sub

            ''' <summary>
            ''' ModelName and Model keep their defaults here; AddProp and ApplyOutfit set them.
            ''' </summary>
            Public Sub New()
                PropName = ""
                PropEntity = Nothing
                AttachedPed = Nothing
                IsAttached = False
            End Sub

        End Class

        ''' <summary>
        ''' Set once by LoadModel, while it is still Nothing, or by ResolveModel for player-model or
        ''' unavailable entries. It is never cleared, so changing ModelName later does not reload
        ''' it.
        ''' </summary>
        Private CachedModel As GTA.Model
        ''' <summary>
        ''' Empty, or the player-model marker string, means the entry keeps the player's own model
        ''' (see UsesPlayerModel).
        ''' </summary>
        Public ModelName
        ''' <summary>
        ''' The loader sets it to the entry's 1-based position; GetModelHash returns it instead of a
        ''' real model hash for player-model entries.
        ''' </summary>
        Public StoredHash As Integer
        Public Notes
        Public IsSelected As Boolean
        Public Components As List(Of ComponentData)
        ''' <summary>
        ''' Set by ApplyOutfit and replaced with the new player character after a model swap.
        ''' </summary>
        Public TargetPed
        Public IsFavorite As Boolean
        ''' <summary>
        ''' FindEntryByKey returns the first entry whose value equals the pressed key.
        ''' </summary>
        Public HotKey As System.Windows.Forms.Keys
        ''' <summary>
        ''' When True, ResetPedState restores default components before the outfit's own components
        ''' are set.
        ''' </summary>
        Public IsPinned As Boolean
        Public Library
        ''' <summary>
        ''' ApplyToPed does nothing while this is empty.
        ''' </summary>
        Public Label
        Public IniFile
        Public Props As List(Of PropData)
        ''' <summary>
        ''' When True, ApplyOutfit and HideProps make the ped invisible with alpha 0 while its props
        ''' stay visible.
        ''' </summary>
        Public IsActive As Boolean
        Public Priority As Integer
        ''' <summary>
        ''' Required by ReadValue and SaveToIni, which throw when it is empty. FindEntryByName
        ''' compares against this full path.
        ''' </summary>
        Public FilePath

        ''' <summary>
        ''' name is the outfit's display name (saved back from Notes) and index its 1-based load
        ''' position.
        ''' </summary>
        Public Sub New(ByVal model As String, ByVal name As String, ByVal index As Integer)
            ModelName = model
            Notes = name
            Priority = index
            Label = ""
            ' Both lists start empty; LoadEntriesFromDirectory fills them from numbered ini keys.
            Components = New List(Of ComponentData)
            Props = New List(Of PropData)
        End Sub

        ''' <summary>
        ''' Passes Label to a NativeBridge release call, then yields one frame with Wait(0) before
        ''' pairing the ped with Label using value 1. Keep this order.
        ''' </summary>
        Public Sub ApplyToPed(ByVal ped As GTA.Ped)
            If CStr(Label) = "" Then Exit Sub

            Audio.NativeBridge.ReleaseEntityHandle(Label)

            GTA.Script.Wait(0)

            Audio.NativeBridge.SetEntityPairValue(ped, Label, 1)

        End Sub

        ''' <summary>
        ''' For player-model entries, or when the named model is not in the game data, CachedModel
        ''' becomes the player's current model. LoadModel then exits early or skips loading because
        ''' CachedModel is already set, so only an available named model is requested. The delay
        ''' runs before returning.
        ''' </summary>
        Public Function ResolveModel(Optional ByVal delay As Short = 0) As GTA.Model

            If UsesPlayerModel() OrElse Not IsValidPed() Then
                CachedModel = GTA.Game.Player.Character.Model
            End If

            LoadModel()

            GTA.Script.Wait(delay)

            Return CachedModel

        End Function


        ''' <summary>
        ''' Does nothing when there are no components. Otherwise it runs ResetPedState, waits 100
        ''' ms, then sets each triple only if the validity native accepts it; invalid triples are
        ''' skipped without a message.
        ''' </summary>
        Public Sub ApplyComponents()

            If Components.Count > 0 Then

                ResetPedState()

                GTA.Script.Wait(100)

                For Each component As ComponentData In Components

                    If GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.IS_PED_COMPONENT_VARIATION_VALID, CType(TargetPed, GTA.Ped), component.Drawable, component.Texture, component.Palette) Then
                        GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_COMPONENT_VARIATION, CType(TargetPed, GTA.Ped), component.Drawable, component.Texture, component.Palette, 0)
                    End If

                Next

            End If

        End Sub

        ''' <summary>
        ''' Only acts when IsPinned is True. ApplyOutfit calls it directly and again through
        ''' ApplyComponents, so a pinned entry with components is reset twice.
        ''' </summary>
        Public Sub ResetPedState()

            If IsPinned Then
                GTA.Script.Wait(100)

                GTA.Native.Function.Call(GTA.Native.Hash.SET_PED_DEFAULT_COMPONENT_VARIATION, CType(TargetPed, GTA.Ped))
            End If

        End Sub

        Public Function HasProps() As Boolean
            Return Props.Count > 0
        End Function

        ''' <summary>
        ''' Only records data; no entity is created and Model stays unset until ApplyOutfit builds
        ''' it from ModelName.
        ''' </summary>
        Public Sub AddProp(ByVal propModelName As String, ByVal propSlot As Integer, ByVal propPosition As GTA.Math.Vector3, ByVal propRotation As GTA.Math.Vector3)

            Dim prop As New PropData
            prop.ModelName = propModelName
            prop.Slot = propSlot
            prop.Position = propPosition
            prop.Rotation = propRotation
            Props.Add(prop)

        End Sub

        ''' <summary>
        ''' True for player-model entries; otherwise whether the named model exists in the game's
        ''' archives.
        ''' </summary>
        Public Function IsValidPed() As Boolean

            If Not UsesPlayerModel() Then Return IsModelAvailable()

            Return True

        End Function

        ''' <summary>
        ''' Returns False when the model is unavailable, after a 10 s subtitle and a 2 s wait, or
        ''' when the ped is not valid. Otherwise it returns True, even if the prop or component
        ''' steps threw, since those errors are only logged. The ped is made visible and its alpha
        ''' reset first, so an earlier IsActive hiding is undone before anything else.
        ''' </summary>
        Public Function ApplyOutfit(ByVal ped As GTA.Ped, Optional ByVal recreateProps As Boolean = False, Optional ByVal fadeOut As Boolean = False, Optional ByVal fadeIn As Boolean = False) As Boolean

            GTA.Script.Wait(100)

            If Not IsValidPed() Then
                GTA.UI.ShowSubtitle(Localization.StringTable.GetString(34528) & CStr(ModelName) & Localization.StringTable.GetString(34592), 10000)

                GTA.Script.Wait(2000)

                Return False
            End If

            TargetPed = ped

            If Not Audio.NativeBridge.IsEntityValid(TargetPed) Then Return False

            CType(TargetPed, GTA.Entity).IsVisible = True

            CType(TargetPed, GTA.Entity).ResetAlpha()

            If fadeOut Then
                GTA.Game.FadeScreenOut(100)

                GTA.Script.Wait(200)
            End If

            ' The model swap happens only when the target is the player's character and the entry
            ' names its own model. The current model is saved for RefreshPed, and the character
            ' and its model hash go to two NativeBridge calls before the swap.
            If CType(TargetPed, GTA.Entity).Handle = GTA.Game.Player.Character.Handle Then

                If IsNotPedNamed() Then

                    OutfitLibrary.OriginalPlayerModel = GTA.Game.Player.Character.Model

                    Audio.NativeBridge.CollectNearbyRecords(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)

                    Audio.NativeBridge.RegisterEntityWeapons(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)

                    GTA.Script.Wait(100)

                    GTA.Native.Function.Call(GTA.Native.Hash.SET_PLAYER_MODEL, GTA.Game.Player, GetModelHash())

                    GTA.Script.Wait(100)

                    ' SET_PLAYER_MODEL replaces the player's ped, so TargetPed is read again;
                    ' otherwise props and components would go to the old handle.
                    TargetPed = GTA.Game.Player.Character

                    GTA.Game.Player.Character.SetDefaultClothes()

                End If

            End If

            Try

                Dim missingProps As New List(Of String)

                ' This branch deletes any existing prop entity and spawns a new one from
                ' prop.Model without requesting it. It relies on Model having been built by an
                ' earlier call without recreateProps.
                If recreateProps Then

                    For Each prop As PropData In Props

                        If Audio.NativeBridge.IsEntityValid(prop.PropEntity) Then
                            CType(prop.PropEntity, GTA.Entity).Detach()

                            CType(prop.PropEntity, GTA.Entity).Delete()

                            prop.PropEntity = Nothing
                        End If

                        prop.PropEntity = GTA.World.CreateProp(prop.Model, Audio.NativeBridge.GetRandomSpawnPoint(15, 15, True), False, False)

                        If Audio.NativeBridge.IsEntityValid(prop.PropEntity) Then
                            prop.AttachTo(CType(TargetPed, GTA.Ped))
                        End If

                    Next

                Else

                    ' First pass: build and request each model (up to 500 ms each), then clear
                    ' props of that model within 1.5 units of the ped. A failure in the clear step
                    ' is ignored for that prop only.
                    For Each prop As PropData In Props

                        prop.Model = New GTA.Model(CStr(prop.ModelName))

                        prop.Model.Request(500)

                        Try
                            Dim pedPosition As GTA.Math.Vector3 = CType(TargetPed, GTA.Entity).Position

                            Audio.NativeBridge.ClearPropsNearPosition(prop.Model, pedPosition, 1.5, Nothing)
                        Catch

                        End Try

                    Next

                    GTA.Script.Wait(10)

                    ' Second pass: spawn every prop, even one whose model did not load, at the
                    ' point NativeBridge.GetRandomSpawnPoint returns; a message is added to
                    ' missingProps for each model that is not loaded.
                    For Each prop As PropData In Props

                        If Not prop.Model.IsLoaded Then
                            missingProps.Add(Localization.StringTable.GetString(34656) & CStr(prop.ModelName))
                        End If

                        prop.PropEntity = GTA.World.CreateProp(prop.Model, Audio.NativeBridge.GetRandomSpawnPoint(15, 15, True), False, False)

                    Next

                    GTA.Script.Wait(10)

                    ' Third pass: attach each prop whose spawn produced a valid entity; for each
                    ' other prop a message is added to missingProps.
                    For Each prop As PropData In Props

                        If Audio.NativeBridge.IsEntityValid(prop.PropEntity) Then
                            prop.AttachTo(CType(TargetPed, GTA.Ped))
                        Else
                            missingProps.Add(Localization.StringTable.GetString(34696) & CStr(prop.ModelName))
                        End If

                    Next

                End If

                ' With IsActive the ped is hidden again after the props are attached, and
                ' HideProps then makes each valid prop visible.
                If IsActive Then
                    CType(TargetPed, GTA.Entity).IsVisible = False

                    GTA.Native.Function.Call(GTA.Native.Hash.SET_ENTITY_ALPHA, CType(TargetPed, GTA.Ped), 0, 0)

                    HideProps()
                End If

                ResetPedState()

                ApplyComponents()

            Catch ex As Exception

                Audio.NativeBridge.WriteLog(Localization.StringTable.GetString(34732) & ex.Message, True, True, True, "", 0)

            End Try

            ' Waits 200 ms, fades in over 100 ms, then waits 200 ms more.
            If fadeIn Then

                GTA.Script.Wait(200)

                GTA.Game.FadeScreenIn(100)

                GTA.Script.Wait(200)

            End If

            Return True

        End Function

        ''' <summary>
        ''' Needs TargetPed from an earlier ApplyOutfit. For a player target with a named model, it
        ''' swaps back to OriginalPlayerModel, waits 500 ms, then passes the new character and its
        ''' model hash to two NativeBridge calls.
        ''' </summary>
        Public Sub RefreshPed(Optional ByVal fadeOut As Boolean = False, Optional ByVal fadeIn As Boolean = False)

            If fadeOut Then
                GTA.Game.FadeScreenOut(100)

                GTA.Script.Wait(200)
            End If

            If CType(TargetPed, GTA.Entity).Handle = GTA.Game.Player.Character.Handle Then

                If IsNotPedNamed() Then

                    GTA.Native.Function.Call(GTA.Native.Hash.SET_PLAYER_MODEL, GTA.Game.Player, OutfitLibrary.OriginalPlayerModel.Hash)

                    GTA.Script.Wait(500)

                    Audio.NativeBridge.ClearEntityState(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)

                    Audio.NativeBridge.ApplyWeaponLoadout(GTA.Game.Player.Character, GTA.Game.Player.Character.Model.Hash)

                End If

            End If

            Try

                ' Each prop is detached, hidden and deleted in its own Try, so one failure does
                ' not stop the rest. PropEntity keeps its old value, and later validity checks
                ' skip it.
                For Each prop As PropData In Props

                    Try

                        If Audio.NativeBridge.IsEntityValid(prop.PropEntity) Then

                            CType(prop.PropEntity, GTA.Entity).Detach()

                            CType(prop.PropEntity, GTA.Entity).IsVisible = False

                            CType(prop.PropEntity, GTA.Entity).Delete()

                        End If

                    Catch

                    End Try

                Next

            Catch ex As Exception

                GTA.UI.ShowSubtitle(Localization.StringTable.GetString(34772) & ex.Message, 10000)

            End Try

            ' Visibility and alpha are restored even when prop cleanup failed.
            CType(TargetPed, GTA.Entity).IsVisible = True

            CType(TargetPed, GTA.Entity).ResetAlpha()

            If fadeIn Then
                GTA.Script.Wait(200)

                GTA.Game.FadeScreenIn(100)

                GTA.Script.Wait(200)
            End If

        End Sub


        ''' <summary>
        ''' The comparison lowercases ModelName but not the table string, so a match needs that
        ''' string to be lowercase already.
        ''' </summary>
        Private Function UsesPlayerModel() As Boolean

            If CStr(ModelName) = "" Then Return True

            Return CStr(ModelName).ToLower() = Localization.StringTable.GetString(27868)

        End Function

        ''' <summary>
        ''' ModelName is converted by NativeBridge.GetEntityValue before the archive check.
        ''' </summary>
        Private Function IsModelAvailable() As Boolean

            If UsesPlayerModel() Then Return True

            Return GTA.Native.Function.Call(Of Boolean)(GTA.Native.Hash.IS_MODEL_IN_CDIMAGE, Audio.NativeBridge.GetEntityValue(ModelName))

        End Function

        ''' <summary>
        ''' Parameters are untyped; a Nothing entry counts as valid. The model is resolved and
        ''' requested for up to 500 ms, and IsModelReady may wait another second. If the model is
        ''' still not ready, a prompt is shown through DrawLabel. A False result from it makes this
        ''' return False; otherwise it returns True. Either way the menu's OpenedAt is stamped with
        ''' the current time.
        ''' </summary>
        Public Shared Function ValidateEntry(ByVal entry, ByVal caption, ByVal menu)

            If entry Is Nothing Then Return True

            Dim model As GTA.Model = CType(entry, OutfitEntry).ResolveModel(0)

            model.Request(500)

            If CType(entry, OutfitEntry).IsModelReady() Then Return True

            If Not Audio.NativeBridge.DrawLabel(Localization.StringTable.GetString(3142) & CStr(CType(entry, OutfitEntry).ModelName) & Localization.StringTable.GetString(3196), CStr(caption), True, Localization.StringTable.GetString(3370), True, 0.3, 0, 80) Then

                If menu IsNot Nothing Then
                    CType(menu, Overlay.Menu).OpenedAt = Now()
                End If

                Return False

            End If

            If menu IsNot Nothing Then
                CType(menu, Overlay.Menu).OpenedAt = Now()
            End If

            Return True

        End Function

        ''' <summary>
        ''' No-op for player-model entries. Loads only while CachedModel is Nothing, requesting up
        ''' to 1000 ms; an unavailable model falls back to the player's current model, so later
        ''' calls never retry it.
        ''' </summary>
        Private Sub LoadModel()

            If UsesPlayerModel() Then
                Exit Sub
            End If

            If CachedModel = Nothing Then

                If IsModelAvailable() Then
                    CachedModel = New GTA.Model(Audio.NativeBridge.GetEntityValue(ModelName))

                    CachedModel.Request(1000)
                Else
                    CachedModel = GTA.Game.Player.Character.Model
                End If

            End If

        End Sub

        ''' <summary>
        ''' For player-model entries this returns StoredHash, the entry's position, rather than a
        ''' model hash. ApplyOutfit calls it only when the entry names a model.
        ''' </summary>
        Public Function GetModelHash() As Integer

            LoadModel()

            If UsesPlayerModel() Then

                Return StoredHash

            Else

                Return CachedModel.Hash

            End If

        End Function

        ''' <summary>
        ''' Checks readiness, and if not ready waits one second and checks once more, so a missing
        ''' model blocks the script for about a second.
        ''' </summary>
        Public Function IsModelReady() As Boolean

            LoadModel()

            Dim ready As Boolean = If(UsesPlayerModel(), True, If(IsValidPed(), CachedModel.IsLoaded, False))

            If Not ready Then

                GTA.Script.Wait(1000)

                ready = If(UsesPlayerModel(), True, If(IsValidPed(), CachedModel.IsLoaded, False))

            End If

            Return ready

        End Function

        Public Function IsNotPedNamed() As Boolean

            Return Not UsesPlayerModel()

        End Function

        ''' <summary>
        ''' Hides the ped when IsActive, and makes each valid prop visible with motion blur off; an
        ''' error on one prop is ignored.
        ''' </summary>
        Public Sub HideProps()

            If IsActive Then
                CType(TargetPed, GTA.Entity).IsVisible = False

                CType(TargetPed, GTA.Entity).Alpha = 0
            End If

            For Each prop As PropData In Props

                Try

                    If Audio.NativeBridge.IsEntityValid(prop.PropEntity) Then

                        CType(prop.PropEntity, GTA.Entity).IsVisible = True

                        GTA.Native.Function.Call(GTA.Native.Hash.SET_ENTITY_MOTION_BLUR, CType(prop.PropEntity, GTA.Prop), False)

                    End If

                Catch

                End Try

            Next

        End Sub


        ''' <summary>
        ''' Opens a new IniFile from FilePath on every call. For Int, Float and Keys the default
        ''' text is converted with CInt or CDbl first, so non-numeric default text throws before
        ''' anything is read.
        ''' </summary>
        Public Function ReadValue(ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal kind As ValueKind) As String

            If CStr(FilePath) = "" Then Throw New Exception(Localization.StringTable.GetString(34830))

            Dim ini As New App.Ini.IniFile(CStr(FilePath), "")

            Select Case kind

                Case ValueKind.Int

                    Return CStr(ini.ReadInt(section, key, CInt(defaultValue), True))

                Case ValueKind.Float

                    Return CStr(ini.ReadDouble(section, key, CDbl(defaultValue), True))

                Case ValueKind.Keys

                    Return CStr(CInt(ini.ReadKeys(section, key, CType(CInt(defaultValue), System.Windows.Forms.Keys), True)))

                Case Else

                    Return ini.ReadStringWithDefault(section, key, defaultValue, True)

            End Select

        End Function

        ''' <summary>
        ''' Writes the entry's top-level values, then each prop under keys made of the prop prefix
        ''' and its 1-based list position, for example the third prop gets suffix "3". This matches
        ''' the numbering the loader reads. An empty ModelName is saved as the player-model marker
        ''' so it loads back as empty.
        ''' </summary>
        Public Sub SaveToIni()

            If CStr(FilePath) = "" Then Throw New Exception(Localization.StringTable.GetString(34930))

            Dim ini As New App.Ini.IniFile(CStr(FilePath), "")

            ini.WriteString(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(1024), If(CStr(ModelName) = "", Localization.StringTable.GetString(27868), CStr(ModelName)))

            ini.WriteString(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(1024), CStr(Notes))

            ini.WriteBool(Localization.StringTable.GetString(27996), Localization.StringTable.GetString(1024), IsFavorite)

            ini.WriteBool(Localization.StringTable.GetString(28038), Localization.StringTable.GetString(1024), IsPinned)

            ini.WriteString(Localization.StringTable.GetString(28102), Localization.StringTable.GetString(1024), CStr(Label))

            For Each prop As PropData In Props

                ini.WriteString(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.PropName))

                ini.WriteString(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.ModelName))

                ini.WriteString(Localization.StringTable.GetString(28154), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Slot))

                ini.WriteBool(Localization.StringTable.GetString(28338), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), prop.IsAttached)

                ini.WriteString(Localization.StringTable.GetString(28170), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Position.X))

                ini.WriteString(Localization.StringTable.GetString(28198), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Position.Y))

                ini.WriteString(Localization.StringTable.GetString(28226), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Position.Z))

                ini.WriteString(Localization.StringTable.GetString(28254), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Rotation.X))

                ini.WriteString(Localization.StringTable.GetString(28282), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Rotation.Y))

                ini.WriteString(Localization.StringTable.GetString(28310), Localization.StringTable.GetString(28138) & CStr(Props.IndexOf(prop) + 1), CStr(prop.Rotation.Z))

            Next

            ini.WriteBool(Localization.StringTable.GetString(28378), Localization.StringTable.GetString(1024), IsActive)

        End Sub

    End Class

    ''' <summary>
    ''' Requests three default models and keeps the player's current model as OriginalPlayerModel
    ''' only if it equals one of them. Any other model is replaced by the second default model.
    ''' </summary>
    Public Sub New()
        Entries = New List(Of OutfitEntry)

        LoadedNames = New List(Of String)

        FirstDefaultModel = New GTA.Model(Localization.StringTable.GetString(27678))

        FirstDefaultModel.Request()

        SecondDefaultModel = New GTA.Model(Localization.StringTable.GetString(190))

        SecondDefaultModel.Request()

        ThirdDefaultModel = New GTA.Model(Localization.StringTable.GetString(27704))

        ThirdDefaultModel.Request()

        OriginalPlayerModel = GTA.Game.Player.Character.Model

        If OriginalPlayerModel.Hash = FirstDefaultModel.Hash Then Exit Sub

        If OriginalPlayerModel.Hash = SecondDefaultModel.Hash Then Exit Sub

        If OriginalPlayerModel.Hash = ThirdDefaultModel.Hash Then Exit Sub

        OriginalPlayerModel = SecondDefaultModel

    End Sub

    ''' <summary>
    ''' Returns the first match in load order, or Nothing.
    ''' </summary>
    Public Function FindEntryByKey(ByVal key As System.Windows.Forms.Keys) As OutfitEntry

        For Each entry As OutfitEntry In Entries

            If entry.HotKey = key Then
                Return entry
            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Compares name with each entry's full FilePath, ignoring case, so a bare file name does not
    ''' match; a Nothing name throws.
    ''' </summary>
    Public Function FindEntryByName(ByVal name As String) As OutfitEntry

        For Each entry As OutfitEntry In Entries
            If CStr(entry.FilePath).ToLower() = name.ToLower() Then
                Return entry
            End If
        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Creates the folder if needed and lists matching files. With createTemplate and no files, it
    ''' writes a template file, named by replacing part of pattern, and reads three keys with the
    ''' last argument True. It then lists the folder again. Errors on one file are shown and the
    ''' loop moves on; errors outside the loop end the load.
    ''' </summary>
    Public Sub LoadEntriesFromDirectory(ByVal folder As String, ByVal pattern As String, ByVal tag As String, Optional ByVal createTemplate As Boolean = True, Optional ByVal searchOption As IO.SearchOption = IO.SearchOption.TopDirectoryOnly)

        Try

            If Not IO.Directory.Exists(folder) Then

                IO.Directory.CreateDirectory(folder)

            End If

            Dim folderInfo As New IO.DirectoryInfo(folder)

            Dim files As New List(Of IO.FileInfo)

            files.AddRange(folderInfo.GetFiles(pattern, searchOption))

            If createTemplate Then

                If files.Count = 0 Then

                    Dim templatePath As String = folder

                    If Not templatePath.EndsWith(CStr(IO.Path.DirectorySeparatorChar)) Then

                        templatePath = templatePath & CStr(IO.Path.DirectorySeparatorChar)

                    End If

                    templatePath = templatePath & pattern.Replace(Localization.StringTable.GetString(25268), Localization.StringTable.GetString(27728))

                    Dim writer As New IO.StreamWriter(templatePath)

                    writer.Write(Localization.StringTable.GetString(27764))

                    writer.Close()

                    writer.Dispose()

                    Dim template As New App.Ini.IniFile(templatePath, "")

                    template.ReadStringWithDefault(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(27798), True)

                    template.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(27868), True)

                    template.ReadStringWithDefault(Localization.StringTable.GetString(27884), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(3958), True)

                    files.AddRange(folderInfo.GetFiles(pattern, searchOption))

                End If

            End If

            ' The timer is reset before the loop; HasTickTimedOut is called once per file and its
            ' result is not used.
            Audio.NativeBridge.ResetTickTimer()

            For Each file As IO.FileInfo In files

                Try

                    Audio.NativeBridge.HasTickTimedOut(250)

                    ' Files already loaded by base name are skipped, so calling this again on the
                    ' same folder adds no duplicates.
                    If LoadedNames.Contains(IO.Path.GetFileNameWithoutExtension(file.FullName)) Then Continue For

                    Dim ini As New App.Ini.IniFile(file.FullName, "")

                    Dim modelName As String = ini.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(1024), "", True)

                    ' If the primary model key is empty, an alternative section and key are tried.
                    ' A value found there is written back as both the model and the name, and the
                    ' hotkey key is read with the last argument True.
                    If modelName = "" Then

                        modelName = ini.ReadStringWithDefault(Localization.StringTable.GetString(27900), Localization.StringTable.GetString(27912), "", False)

                        If modelName <> "" Then

                            ini.WriteString(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(1024), modelName)

                            ini.WriteString(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(1024), modelName)

                            ini.ReadStringWithDefault(Localization.StringTable.GetString(27884), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(3958), True)

                        End If

                    End If

                    If modelName = "" Then Continue For

                    ' Files are skipped when the hotkey value read equals its own fallback text,
                    ' or when the name is empty. Such files are not added to LoadedNames, so a
                    ' later load tries them again.
                    If ini.ReadStringWithDefault(Localization.StringTable.GetString(27884), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(27940), False) = Localization.StringTable.GetString(27940) Then Continue For

                    If ini.ReadStringWithDefault(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(1024), "", False) = "" Then Continue For

                    LoadedNames.Add(IO.Path.GetFileNameWithoutExtension(file.FullName))

                    If modelName = Localization.StringTable.GetString(27868) Then

                        modelName = ""

                    End If

                    ' The default name gets the next position as suffix; with three entries loaded
                    ' it ends in "4". Priority and StoredHash use the same Count+1 because Add has
                    ' not run yet.
                    Dim entry As New OutfitEntry(modelName, ini.ReadStringWithDefault(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(27966) & CStr(Entries.Count + 1), True), Entries.Count + 1)

                    entry.IniFile = ini

                    entry.Library = Me

                    entry.StoredHash = Entries.Count + 1

                    Entries.Add(entry)

                    entry.FilePath = file.FullName

                    entry.IsFavorite = ini.ReadBool(Localization.StringTable.GetString(27996), Localization.StringTable.GetString(1024), entry.IsFavorite, True)

                    entry.IsPinned = ini.ReadBool(Localization.StringTable.GetString(28038), Localization.StringTable.GetString(1024), entry.IsPinned, True)

                    entry.HotKey = ini.ReadKeys(Localization.StringTable.GetString(27884), Localization.StringTable.GetString(1024), entry.HotKey, True)

                    entry.Label = ini.ReadStringWithDefault(Localization.StringTable.GetString(28102), Localization.StringTable.GetString(1024), CStr(entry.Label), True)

                    Dim index As Short = 1

                    ' Props are read from index 1 upward and stop at the first empty model key or
                    ' at 99. With keys 1, 2 and 4 present, only 1 and 2 are loaded.
                    Do While index < 100 AndAlso ini.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(28138) & CStr(index), "", True) <> ""

                        entry.AddProp(ini.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(28138) & CStr(index), "", True), ini.ReadInt(Localization.StringTable.GetString(28154), Localization.StringTable.GetString(28138) & CStr(index), 0, True), New GTA.Math.Vector3(CSng(ini.ReadDouble(Localization.StringTable.GetString(28170), Localization.StringTable.GetString(28138) & CStr(index), 0, True)), CSng(ini.ReadDouble(Localization.StringTable.GetString(28198), Localization.StringTable.GetString(28138) & CStr(index), 0, True)), CSng(ini.ReadDouble(Localization.StringTable.GetString(28226), Localization.StringTable.GetString(28138) & CStr(index), 0, True))), New GTA.Math.Vector3(CSng(ini.ReadDouble(Localization.StringTable.GetString(28254), Localization.StringTable.GetString(28138) & CStr(index), 0, True)), CSng(ini.ReadDouble(Localization.StringTable.GetString(28282), Localization.StringTable.GetString(28138) & CStr(index), 0, True)), CSng(ini.ReadDouble(Localization.StringTable.GetString(28310), Localization.StringTable.GetString(28138) & CStr(index), 0, True))))

                        entry.Props(entry.Props.Count - 1).IsAttached = ini.ReadStringWithDefault(Localization.StringTable.GetString(28338), Localization.StringTable.GetString(28138) & CStr(index), Localization.StringTable.GetString(992), True) = Localization.StringTable.GetString(998)

                        entry.Props(entry.Props.Count - 1).PropName = ini.ReadStringWithDefault(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(28138) & CStr(index), "", True)

                        index += 1S

                    Loop

                    ' When no prop was found, the first prop's keys are read again with the last
                    ' argument True and the results discarded.
                    If index = 1 Then

                        If ini.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(28138) & CStr(index), "", True) = "" Then

                            ini.ReadStringWithDefault(Localization.StringTable.GetString(27854), Localization.StringTable.GetString(28138) & CStr(index), "", True)

                            ini.ReadInt(Localization.StringTable.GetString(28154), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28170), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28198), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28226), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28254), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28282), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadDouble(Localization.StringTable.GetString(28310), Localization.StringTable.GetString(28138) & CStr(index), 0, True)

                            ini.ReadStringWithDefault(Localization.StringTable.GetString(28338), Localization.StringTable.GetString(28138) & CStr(index), Localization.StringTable.GetString(992), True)

                            ini.ReadStringWithDefault(Localization.StringTable.GetString(27786), Localization.StringTable.GetString(28138) & CStr(index), "", True)

                        End If

                    End If

                    ' IsActive is True only when the stored text equals the table's true string
                    ' exactly; any other value, including the default, gives False.
                    entry.IsActive = ini.ReadStringWithDefault(Localization.StringTable.GetString(28378), Localization.StringTable.GetString(1024), Localization.StringTable.GetString(992), True) = Localization.StringTable.GetString(998)

                    index = 1

                    ' Components use the same numbering and stop rule as props, with three keys
                    ' per index read as integers.
                    Do While index < 100 AndAlso ini.ReadStringWithDefault(Localization.StringTable.GetString(28412), Localization.StringTable.GetString(28434) & CStr(index), "", True) <> ""

                        Dim component As New OutfitEntry.ComponentData(ini.ReadInt(Localization.StringTable.GetString(28412), Localization.StringTable.GetString(28434) & CStr(index), 0, True), ini.ReadInt(Localization.StringTable.GetString(28454), Localization.StringTable.GetString(28434) & CStr(index), 0, True), ini.ReadInt(Localization.StringTable.GetString(28476), Localization.StringTable.GetString(28434) & CStr(index), 0, True))

                        entry.Components.Add(component)

                        index += 1S

                    Loop

                    ' When no component was found, the first component's three keys are read again
                    ' with the last argument True and the results discarded.
                    If index = 1 Then

                        If ini.ReadStringWithDefault(Localization.StringTable.GetString(28412), Localization.StringTable.GetString(28434) & CStr(index), "", True) = "" Then

                            ini.ReadInt(Localization.StringTable.GetString(28412), Localization.StringTable.GetString(28434) & CStr(index), 0, True)

                            ini.ReadInt(Localization.StringTable.GetString(28454), Localization.StringTable.GetString(28434) & CStr(index), 0, True)

                            ini.ReadInt(Localization.StringTable.GetString(28476), Localization.StringTable.GetString(28434) & CStr(index), 0, True)

                        End If

                    End If

                Catch ex As Exception

                    ' A failing file shows the message both as a notification and as a subtitle,
                    ' and loading continues with the next file.
                    GTA.UI.Notify(Localization.StringTable.GetString(28504) & ex.Message)

                    GTA.UI.ShowSubtitle(Localization.StringTable.GetString(28504) & ex.Message)

                End Try

            Next

        Catch ex As Exception

            GTA.UI.Notify(Localization.StringTable.GetString(28504) & ex.Message)

            GTA.UI.ShowSubtitle(Localization.StringTable.GetString(28504) & ex.Message)

        End Try

    End Sub

End Class
End Namespace
