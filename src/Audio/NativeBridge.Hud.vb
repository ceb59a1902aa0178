' Draws textured HUD elements by turning screen fractions into pixel positions on a 1920x1080
' base, and also holds the mod's shared toggles, a time-scale multiplier, a control-label overlay
' and a timed routine that arms nearby police. The two pixel-based wrappers divide by 1920 and
' 1080 and hand the fractions to the drawing methods, which then multiply by `_baseResolution`.
' `SetMultiplier` raises `_flushPending` so that the next `ApplyPending` call resets the time
' scale once. `RefreshLabels` keeps its lines in `_animNames` between calls, and
' `GiveWeaponsToPeds` records the peds it arms in `_crowdPeds` and prunes them later, using the
' lazily created `Random` from `GetRandom`.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

    ''' <summary>
    ''' Position and dimensions are fractions of `_baseResolution`, so `position.X` 0.5 on a 1920
    ''' base gives pixel x 960. The texture is centred on that point through the (0.5, 0.5) pivot.
    ''' Nothing is drawn when `CheckModelAllowed` rejects the texture.
    ''' </summary>
    Shared Sub DrawHudElement(ByVal texture As Object, ByVal position As Vector2, ByVal dimensions As Vector2, ByVal rotation As Double, ByVal tint As Color, Optional ByVal alpha As Short = 100, Optional ByVal index As Short = 0, Optional ByVal level As Short = 0, Optional ByVal aspectRatio As Double = 1.0, Optional ByVal offset As Vector2 = Nothing)
        If Not CheckModelAllowed(texture) Then Return
        ' While `_isCursorVisible` is set, the first draw clears it and fixes the base at
        ' 1920x1080; later calls keep whatever `_baseResolution` then holds.
        If _isCursorVisible Then
            _isCursorVisible = False
            _baseResolution = New Vector2(1920, 1080)
        End If
        Dim ratio As Double = GetScreenResolution().Width / Game.ScreenResolution.Height
        ' An `aspectRatio` of 0 is replaced by the computed screen width/height ratio.
        If aspectRatio = 0 Then
            aspectRatio = ratio
        End If
        If offset = Nothing Then
            offset = New Vector2(0, 0)
        End If
        ' Rotation is converted from degrees to radians, so 90 becomes about 1.5708. Width and
        ' height go through `RoundValue` before the integer conversion, and the element is drawn
        ' on layer 50.
        DrawTextureAt(texture, index, level, 50, New Point(CInt(RoundValue(_baseResolution.X * position.X)), CInt(_baseResolution.Y * position.Y)), New PointF(0.5F, 0.5F), New Size(CInt(RoundValue(_baseResolution.X * dimensions.X)), CInt(RoundValue(_baseResolution.Y * dimensions.Y))), CSng(rotation * 0.0174532925), tint, CSng([Function].Call(Of Double)(CType(&HF1307EF624A80D87UL, Hash))))
    End Sub
    ''' <summary>
    ''' Works like `DrawHudElement`, but returns `False` without drawing when `CachedFileExists`
    ''' fails and `True` after drawing. Positions and sizes are also shrunk by 0.667, so
    ''' `position.X` 0.5 gives 1920 × 0.5 × 0.667 = 640.32, which becomes pixel 640.
    ''' </summary>
    Shared Function TryDrawHudElement(ByVal texture As Object, ByVal position As Vector2, ByVal dimensions As Vector2, ByVal rotation As Double, ByVal tint As Color, Optional ByVal alpha As Short = 100, Optional ByVal index As Short = 0, Optional ByVal level As Short = 0, Optional ByVal aspectRatio As Double = 1.0, Optional ByVal offset As Vector2 = Nothing) As Object
        If Not CachedFileExists(texture) Then Return False
        If _isCursorVisible Then
            _isCursorVisible = False
            _baseResolution = New Vector2(1920, 1080)
        End If
        Dim ratio As Double = GetScreenResolution().Width / GetScreenResolution().Height
        If aspectRatio = 0 Then aspectRatio = ratio
        If offset = Nothing Then offset = New Vector2(0, 0)
        Dim a As Vector2 = New Vector2(0.667, 0.667)
        Dim b As Vector2 = New Vector2(0.667, 0.667)
        DrawTextureAt(texture, index, level, 50, New Point(CInt(RoundValue(_baseResolution.X * position.X * a.X)), CInt(_baseResolution.Y * position.Y * a.Y)), New PointF(0.5F, 0.5F), New Size(CInt(RoundValue(_baseResolution.X * dimensions.X * b.X)), CInt(RoundValue(_baseResolution.Y * dimensions.Y * b.Y))), CSng(rotation * 0.0174532925), tint, CSng([Function].Call(Of Double)(CType(&HF1307EF624A80D87UL, Hash))))
        Return True
    End Function
    ''' <summary>
    ''' Takes pixel values in 1920x1080 space and converts them to fractions, so x 960 becomes 0.5,
    ''' before passing them to `DrawHudTexture`. A default tint becomes `GetWhiteColor()`.
    ''' </summary>
    Shared Sub DrawScaledElement(ByVal texture As Object, ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal rotation As Double, Optional ByVal tint As Color = Nothing, Optional ByVal alpha As Short = 100, Optional ByVal index As Short = 0,
                   Optional ByVal level As Short = 0, Optional ByVal aspectRatio As Double = 1.0, Optional ByVal offset As Vector2 = Nothing)
        If tint = Nothing Then tint = GetWhiteColor()
        DrawHudTexture(texture, New Vector2(x / 1920.0, y / 1080.0), New Vector2(width / 1920.0, height / 1080.0), rotation, tint, alpha, index, level, aspectRatio, offset)
        Return
    End Sub
    ''' <summary>
    ''' Uses the same pixel-to-fraction conversion but draws through `TryDrawHudElement` and ignores
    ''' its True/False result; a default tint becomes `Color.White`.
    ''' </summary>
    Shared Sub DrawScaledElementWhite(ByVal texture As Object, ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal rotation As Double, Optional ByVal tint As Color = Nothing, Optional ByVal alpha As Short = 100, Optional ByVal index As Short = 0,
                   Optional ByVal level As Short = 0, Optional ByVal aspectRatio As Double = 1.0, Optional ByVal offset As Vector2 = Nothing)
        If ColorsEqual(tint, Nothing) Then tint = Color.White
        TryDrawHudElement(texture, New Vector2(x / 1920.0, y / 1080.0), New Vector2(width / 1920.0, height / 1080.0), rotation, tint, alpha, index, level, aspectRatio, offset)
    End Sub
    ''' <summary>
    ''' These setters store the value as given; no range check or side effect happens here.
    ''' </summary>
    Shared Sub SetScaleX(ByVal value As Double)
        _baseWidthScale = value
    End Sub
    Shared Function GetScaleX() As Double
        Return _baseWidthScale
    End Function
    Shared Sub SetScaleY(ByVal value As Double)
        _baseHeightScale = value
    End Sub
    Shared Function GetScaleY() As Double
        Return _baseHeightScale
    End Function
    Shared Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
    End Sub
    Shared Function IsEnabled2() As Boolean
        Return _enabled
    End Function
    ''' <summary>
    ''' Matches on entity `Handle`. An item whose `_target` cannot be cast or read throws, is
    ''' skipped by the empty `Catch`, and the scan goes on. An empty list returns `False`.
    ''' </summary>
    Shared Function ContainsEntity(ByVal items As List(Of ImpactPush), ByVal target As Object) As Boolean
        For Each item As ImpactPush In items
            Try
                If CType(item._target, Entity).Handle = CType(target, Entity).Handle Then
                    Return True
                End If
            Catch ex As Exception
            End Try
        Next
        Return False
    End Function
    ''' <summary>
    ''' Two model checks short-circuit, to 0.5 and then 0.1. Otherwise the radius is half the
    ''' model's horizontal diagonal, with Z zeroed, and the result is min(1, 3/radius). For example,
    ''' 8x6 bounds give a diagonal of 10 and a radius of 5, which returns 0.6, while 4x2 bounds give
    ''' a radius of about 2.24, which is capped at 1.
    ''' </summary>
    Shared Function GetEntityScreenScale(ByVal target As Object) As Double
        Dim entityModel As Model = CType(target, Entity).Model
        If entityModel.Hash = ToInt(GetText(23452)) Then Return 0.5
        If [Function].Call(Of Boolean)(CType(12363314968004559403UL, Hash), New InputArgument() {ToIntArg(GetEntityModel(target).Hash)}) Then Return 0.1
        entityModel = GetEntityModel(target)
        Dim bounds As Vector3 = entityModel.GetDimensions()
        bounds.Z = 0
        Dim radius As Double = bounds.Length() * 0.5
        Return System.Math.Min(1, 3 / radius)
    End Function
    Shared Sub RemoveInvalid(ByVal items As List(Of ImpactPush))
        ' Walking backwards keeps `RemoveAt` from shifting entries that have not been visited yet.
        ' The `Short` counter limits the list to 32768 items. Every entry with a nonzero
        ' `_targetBone` is dropped.
        For i As Short = CShort(items.Count - 1) To 0 Step -1
            If items(i)._targetBone <> 0 Then
                items.RemoveAt(i)
            End If
        Next
    End Sub
    Shared Function GetMultiplier() As Double
        Return _multiplier
    End Function
    ''' <summary>
    ''' Applies the value as the game time scale right away but stores 2 − value, so 0.5 makes
    ''' `GetMultiplier` return 1.5. It also arms a one-off reset for `ApplyPending`.
    ''' </summary>
    Shared Sub SetMultiplier(ByVal value As Double)
        SetGameTimeScale(CSng(value))
        _multiplier = 2 - value
        _flushPending = True
    End Sub
    ''' <summary>
    ''' Clearing the flag first means only one `ApplyTimeScale(1)` call follows each `SetMultiplier`
    ''' call.
    ''' </summary>
    Shared Sub ApplyPending()
        If _flushPending Then
            _flushPending = False
            ApplyTimeScale(1)
        End If
    End Sub
    Shared Sub SetPedPropertyInt(ByVal ped As Object, ByVal id As Integer, Optional ByVal value As Integer = 1)
        [Function].Call(CType(7597950592220076244UL, Hash), New InputArgument() {ToPedArg(ped), id, ToIntArg(value)})
    End Sub
    ''' <summary>
    ''' The ped is passed through `StringToInputArgument` for the native call, and then `amount` is
    ''' applied with `SetTimecycleStrength`.
    ''' </summary>
    Shared Sub PulsePed(ByVal ped As Object, Optional ByVal amount As Double = 1.0)
        CallNative(CType(3211975551654944577UL, Hash), New InputArgument() {StringToInputArgument(ped)})
        SetTimecycleStrength(amount)
    End Sub
    Shared Sub ApplyMultiplier(ByVal value As Double)
        [Function].Call(CType(9432789202013202099UL, Hash), New InputArgument() {DoubleToInputArgument(value)})
    End Sub
    Shared Sub ResetPedSettings()
        [Function].Call(CType(1083088722320385809UL, Hash))
    End Sub
    ''' <summary>
    ''' Scans control ids 0–338, and checks the overlay flag only when a control is not active. The
    ''' list is cleared only once a first match is found, so a pass with no matches redraws the
    ''' previous lines.
    ''' </summary>
    Shared Sub RefreshLabels()
        Dim first As Boolean = True
        For index As Short = 0 To 338
            Dim active As Boolean = CheckOverlayState(CType(index, ControlId), False)
            Dim flagged As Boolean = False
            If Not active Then flagged = CheckOverlayFlag(CType(index, ControlId), False)
            If active OrElse flagged Then
                If first Then
                    ClearStringList(_animNames)
                    first = False
                End If
                Dim prefix As String = ""
                If flagged Then prefix = Localization.StringTable.GetString(23474)
                Dim text As String = prefix & GetControlIdName(index) & GetText(23496) & LookupDisplayName(CType(index, ControlId), IsUsingGamepad()) & GetText(23504)
                ' Duplicate labels are skipped. Past 24 entries the oldest line is dropped, so the
                ' list stays a rolling window.
                If Not _animNames.Contains(text) Then _animNames.Add(text)
                If StringListCount(_animNames) > 24 Then _animNames.RemoveAt(0)
            End If
        Next
        RenderOverlay(0.9, 0.5, 0.22, 1.0, Color.FromArgb(100, 0, 0, 0))
        Dim y As Double = 0.015
        ' Lines start at y 0.015 and step 0.025, so 24 lines end at 0.015 + 23 × 0.025 = 0.59.
        For Each name As String In _animNames
            Overlay.Menu.DrawText(name, 0.8, y, GetWhiteColor(), False, True, 0.225, 0, True, 80)
            y += 0.025
        Next
    End Sub
    ''' <summary>
    ''' A single `Random` is created lazily and shared, and it is seeded only from the current
    ''' millisecond (0–999).
    ''' </summary>
    Shared Function GetRandom() As Random
        If _crowdLeader Is Nothing Then
            Dim now As DateTime = GetNow()
            _crowdLeader = New Random(now.Millisecond)
        End If
        Return CType(_crowdLeader, Random)
    End Function
    ''' <summary>
    ''' The routine runs only when `tick` is a multiple of 1000, including 0. The ped count is
    ''' checked once before the scan, so one pass can add every qualifying cop or SWAT ped within 35
    ''' units, even beyond `maxPeds`. The outer `Try` swallows any failure.
    ''' </summary>
    Shared Sub GiveWeaponsToPeds(ByVal tick As Integer, ByVal minWantedLevel As Short, ByVal maxPeds As Short)
        Try
            If tick Mod 1000 = 0 Then
                If CType(GetPlayer(), Player).WantedLevel >= minWantedLevel Then
                    If PedListCount(_crowdPeds) < maxPeds Then
                        For Each ped As Ped In CType(GetNearbyPedsOfPed(CType(GetPlayer(), Player).Character, 35.0F), Ped())
                            Try
                                If DoesEntityExist(ped) Then
                                    If GetPedType(ped) = PedAttribute.Cop OrElse GetPedType(ped) = PedAttribute.Swat Then
                                        ' A draw of 0.5 or more gives a homing launcher and a
                                        ' lower draw gives an RPG, each with 100 ammo. Accuracy is
                                        ' then set to 90.
                                        If NextRandomDouble(GetRandom()) >= 0.5 Then
                                            GiveWeapon(GetPedWeapons(ped), WeaponHash.HomingLauncher, 100, True, True)
                                            SelectWeapon(ped.Weapons, GetWeaponByHash(GetPedWeapons(ped), WeaponHash.HomingLauncher))
                                        Else
                                            GiveWeapon(ped.Weapons, WeaponHash.RPG, 100, True, True)
                                            SelectWeapon(GetPedWeapons(ped), GetWeaponByHash(GetPedWeapons(ped), WeaponHash.RPG))
                                        End If
                                        SetPedAccuracy(ped, 90)
                                        _crowdPeds.Add(ped)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End If
                ' Pruning runs on each 1000th tick whatever the wanted level. It walks backwards
                ' so that `RemovePedAt` does not skip entries, and drops peds that are invalid or
                ' dead.
                For i As Short = CShort(PedListCount(_crowdPeds) - 1) To 0 Step -1
                    Try
                        If Not IsEntityValid(_crowdPeds(i)) OrElse IsEntityDead3(_crowdPeds(i)) Then
                            RemovePedAt(_crowdPeds, i)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
