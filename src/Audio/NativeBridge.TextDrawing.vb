' Draws game-screen text overlays and answers small entity and bone queries for the audio bridge.
' DrawTextBlock joins the text of every EventQueue entry into a boxed panel and blocks, redrawing
' every five frames, until the cancel or select control is pressed. DrawRotatedText places a
' string one character at a time along a heading. TrackedEntries holds FadeController entries that
' the slot helpers read or update. InitializeState must run once to snapshot the player's ped
' config flags and build Renderer; each later call lists the flags that differ from that snapshot.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Microsoft.VisualBasic.CompilerServices

Namespace Audio
Partial Public Class NativeBridge

#Region "Variables"

#End Region

#Region "Methods"

#Region "Others"

    Public Shared Function DrawTextBlock(ByVal text As Object, ByVal showAlternate As Boolean, Optional ByVal position As Vector2 = Nothing, Optional ByVal size As Vector2 = Nothing, Optional ByVal background As Color = Nothing, Optional ByVal foreground As Color = Nothing, Optional ByVal buttonText As String = "Ok", Optional ByVal maxLines As Short = 19, Optional ByVal noWait As Boolean = False, Optional ByVal alpha As Short = 80) As Boolean

        Dim result As Boolean
        Dim offset As Double
        Dim firstLine As Integer
        Dim cancelHeld, acceptHeld As Boolean
        Dim measureText As String
        Dim lineLimit As Integer
        Dim lineCount As Integer
        Dim allText As String
        Dim args As Object()
        Dim copyBack As Boolean()

        ' Missing arguments fall back to defaults: a centred panel, a height from the wrapped line
        ' count, and a translucent black background.
        If Vector2sEqual(position, Nothing) Then
            position = New Vector2(0.5F, 0.5F)
        End If
        If size = Nothing Then
            measureText = ""
            lineLimit = 19
            For Each entry As EffectDescriptor In EventQueue
                measureText = CStr(ConcatThreeStrings(measureText, entry.Text, GetText(24870)))
            Next
            If StringEndsWith(measureText, GetText(24870)) Then
                measureText = measureText.Substring(0, measureText.Count() - 2)
            End If
            ' Height grows in steps of 19 wrapped lines with a floor of 0.5; for example, 10 lines
            ' gives max(1, 10/19) * 0.5 = 0.5, and 38 lines gives 2 * 0.5 = 1.0.
            lineCount = ConvertToInt(Overlay.Menu.WrapTextLines(measureText, True))
            size = New Vector2(0.55F, CSng(MaxDouble(1, MaxInt(1, lineCount) / lineLimit) * 0.5))
        End If
        If ColorsEqual(background, Nothing) Then
            background = Color.FromArgb(150, 0, 0, 0)
        End If
        result = False
        offset = 0
        allText = ""
        For Each entry As EffectDescriptor In EventQueue
            allText = CStr(ConcatThreeStrings(allText, entry.Text, GetText(3134)))
        Next

        ' maxLines is passed by reference, so the callee may change it, and the first copy-back
        ' flag writes that change back into maxLines. The returned value becomes firstLine, which
        ' sets the vertical start of the body text.
        args = New Object() {maxLines, Overlay.Menu.WrapTextLines(allText, False)}
        copyBack = New Boolean() {True, False}
        Dim lineResult As Object = NewLateBinding.LateGet(Nothing, GetTypeFromHandle(GetTypeHandleFromToken(16777309)), CStr(GetText(24876)), args, Nothing, Nothing, copyBack)
        If copyBack(0) Then
            maxLines = CShort(ChangeObjectType(GetObjectValueCopy(args(0)), Type.GetTypeFromHandle(GetTypeHandleFromToken(16777257))))
        End If
        firstLine = ConvertToInt(lineResult)

        ' These read whether each control is already down when the panel opens. A press held from
        ' before is ignored once, so the key that opened the panel doesn't close it at once.
        cancelHeld = ShowOverlay(ControlId.PhoneCancel, False)
        acceptHeld = ShowOverlay(ControlId.PhoneSelect, False)
        Do
            RenderOverlay(position.X, position.Y, size.X, size.Y, background)
            Overlay.Menu.DrawText(text, position.X, position.Y - size.Y * 0.45, foreground, True, True, 0.4, 0, True, 80)
            ' The body is shifted down 0.011 screen units for each line of difference; with
            ' maxLines 19 and firstLine 9 it starts 0.11 lower. Each later entry then sits another
            ' 0.03 below.
            offset = (maxLines - firstLine) * 0.011
            For Each entry As EffectDescriptor In EventQueue
                ' Repeat entries are drawn centred on the panel, and the others are left-aligned
                ' at 45% of the width from the centre. Duration and Priority are passed to the
                ' draw call in its scale and font positions.
                If entry.Repeat Then
                    Overlay.Menu.DrawText(entry.Text, position.X, position.Y - size.Y * 0.4 + offset, foreground, True, True, entry.Duration, entry.Priority, False, alpha)
                Else
                    Overlay.Menu.DrawText(entry.Text, position.X - size.X * 0.45, position.Y - size.Y * 0.4 + offset, foreground, False, True, entry.Duration, entry.Priority, False, alpha)
                End If
                offset += 0.03
            Next
            ' Cancel returns False and select returns True. Both are checked before the noWait
            ' exit, so a noWait call still reports a press made on that frame.
            If ShowOverlay(ControlId.PhoneCancel, False) Then
                If Not cancelHeld Then
                    Return result
                End If
                cancelHeld = False
            ElseIf ShowOverlay(ControlId.PhoneSelect, False) Then
                If Not acceptHeld Then
                    result = True
                    Return result
                End If
                acceptHeld = False
            End If
            If noWait Then
                Return result
            End If
            ' The hint with buttonText goes at a fixed offset when showAlternate is set, and
            ' otherwise near the bottom edge of the panel.
            If showAlternate Then
                Overlay.Menu.DrawText(ConcatThreeStrings(GetText(24886), buttonText, Localization.StringTable.GetString(24904)), position.X, position.Y - size.Y * 0.4 + 0.4, foreground, True, True, 0.3, 0, False, 80)
            Else
                Overlay.Menu.DrawText(ConcatThreeStrings(GetText(24952), buttonText, GetText(23504)), position.X, position.Y + size.Y * 0.425, foreground, True, True, 0.3, 0, False, 80)
            End If
            WaitFrames(5)
        Loop
    End Function

    ''' <summary>
    ''' The two arguments are checked with different helpers, and the second is then cast to Entity.
    ''' The result is True only when both pass and their handles match.
    ''' </summary>
    Public Shared Function IsSameEntity(ByVal first As Object, ByVal second As Object) As Boolean

        If Not DoesEntityExist(first) Then
            Return False
        End If
        If Not IsEntityValid(second) Then
            Return False
        End If
        Return GetEntityHandle(first) = CType(second, Entity).Handle
    End Function

    ''' <summary>
    ''' Each id is checked with its own validity helper before the plain integer comparison.
    ''' </summary>
    Public Shared Function IsSameId(ByVal first As Integer, ByVal second As Integer) As Boolean

        If Not IsHandleValid2(first) Then
            Return False
        End If
        If Not IsHandleValid3(second) Then
            Return False
        End If
        Return first = second
    End Function

    ''' <summary>
    ''' Checks 19 fixed head, arm, spine and leg bones and returns the one whose world position is
    ''' nearest to target. It returns IK_Root if none is closer than 1000 units. The comparison is
    ''' strict, so on a tie the bone earlier in the list wins.
    ''' </summary>
    Public Shared Function FindClosestBone(ByVal ped As Object, ByVal target As Vector3) As Bone

        Dim bones As New List(Of Bone)
        bones.Add(Bone.IK_Head)
        bones.Add(Bone.SKEL_R_UpperArm)
        bones.Add(Bone.SKEL_L_UpperArm)
        bones.Add(Bone.SKEL_R_Forearm)
        bones.Add(Bone.SKEL_L_Forearm)
        bones.Add(Bone.IK_R_Hand)
        bones.Add(Bone.IK_L_Hand)
        bones.Add(Bone.SKEL_Spine3)
        bones.Add(Bone.SKEL_Spine2)
        bones.Add(Bone.SKEL_Spine1)
        bones.Add(Bone.SKEL_Spine0)
        bones.Add(Bone.SKEL_R_Thigh)
        bones.Add(Bone.SKEL_L_Thigh)
        bones.Add(Bone.MH_R_Knee)
        bones.Add(Bone.MH_L_Knee)
        bones.Add(Bone.SKEL_R_Calf)
        bones.Add(Bone.SKEL_L_Calf)
        bones.Add(Bone.IK_R_Foot)
        bones.Add(Bone.IK_L_Foot)
        Dim closest As Bone = Bone.IK_Root
        Dim best As Double = 1000
        Dim coord As Vector3
        Dim distance As Double
        For Each candidate As Bone In bones
            coord = GetPedBoneCoord(ped, candidate)
            distance = coord.DistanceTo(target)
            If distance < best Then
                closest = candidate
                best = distance
            End If
        Next
        Return closest
    End Function

    Public Shared Function GetTrackedEntries() As List(Of FadeController)
        Return TrackedEntries
    End Function

    ''' <summary>
    ''' Walks from the last index down to zero, which keeps the indices still to visit valid if an
    ''' update takes its entry out of the list.
    ''' </summary>
    Private Shared Sub RemoveAllEntries()
        For index As Integer = CountFadeControllers(TrackedEntries) - 1 To 0 Step -1
            UpdateFadeController(TrackedEntries(index))
        Next
    End Sub

    ''' <summary>
    ''' Builds a FadeController for the target cast to Entity and sets its Persistent flag. It
    ''' returns the id it was given, not a value taken from the controller.
    ''' </summary>
    Public Shared Function TrackEntity(ByVal id As Integer, ByVal target As Object, Optional ByVal duration As Short = 5000, Optional ByVal fadeIn As Double = -1, Optional ByVal fadeOut As Double = -1, Optional ByVal persistent As Boolean = True) As Integer
        Dim entry As New FadeController(id, CType(target, Entity), duration, fadeIn, fadeOut)
        entry.Persistent = persistent
        Return id
    End Function

    ''' <summary>
    ''' Returns -1 for an empty list; otherwise it returns the EntityId of the last tracked entry.
    ''' </summary>
    Public Shared Function GetLastSlot() As Integer
        If CountFadeControllers(TrackedEntries) <= 0 Then
            Return -1
        End If
        Return TrackedEntries(CountFadeControllers(TrackedEntries) - 1).EntityId
    End Function

    Public Shared Sub DrawRotatedText(ByVal text As Object, ByVal x As Double, ByVal y As Double, ByVal angle As Double, Optional ByVal textColor As Color = Nothing, Optional ByVal centered As Boolean = False, Optional ByVal shadow As Boolean = True, Optional ByVal scale As Double = 0.3, Optional ByVal font As Short = 4, Optional ByVal alpha As Short = 255)

        Dim stepX, stepY As Double
        Dim leading As Boolean
        Dim baseAlpha, lastIndex, index As Short
        Dim direction As Vector3

        ' The heading is turned by 90 degrees and negated before being made into a direction, so
        ' an angle of 0 walks along heading -90.
        angle += 90
        angle *= -1
        direction = DirectionFromHeading(angle)
        ' Each character moves 0.0125 * scale along the direction; at the default scale of 0.3
        ' that is 0.00375 per character.
        stepX = direction.X * 0.0125 * scale
        stepY = direction.Y * 0.0125 * scale
        leading = True
        If ColorsEqual(textColor, Nothing) Then
            textColor = Color.White
        End If
        baseAlpha = textColor.A
        lastIndex = CShort(GetStringLength(text) - 1)
        For index = 0 To lastIndex
            ' Leading characters that match the table string are drawn with the alpha argument.
            ' From the first character that doesn't match, every character uses the colour's own
            ' alpha.
            If leading Then
                If CStr(CStr(text)(index)) <> Localization.StringTable.GetString(992) Then
                    leading = False
                    textColor = Color.FromArgb(baseAlpha, textColor.R, textColor.G, textColor.B)
                Else
                    textColor = Color.FromArgb(alpha, textColor.R, textColor.G, textColor.B)
                End If
            Else
                textColor = Color.FromArgb(baseAlpha, textColor.R, textColor.G, textColor.B)
            End If
            Overlay.Menu.DrawText(CharToString(CStr(text)(index)), x, y, textColor, centered, shadow, scale, font, True, 80)
            x += stepX
            y += stepY
        Next
    End Sub

    ''' <summary>
    ''' Repeats padding at the end or the start until the length reaches width. Empty padding, or
    ''' text already as long as width, returns the text unchanged.
    ''' </summary>
    Public Shared Function FitText(ByVal text As Object, ByVal padding As Object, ByVal width As Short, ByVal atEnd As Boolean) As String

        Dim current As String = CStr(text)
        If GetStringLength(padding) = 0 Then
            Return current
        End If
        If GetStringLength(current) >= width Then
            Return current
        End If
        ' A padding longer than one character can overshoot width; "ab" with "--" and width 5
        ' gives "ab----", which is six characters long.
        Do While GetStringLength(current) < width
            If atEnd Then
                current = CStr(ConcatStrings(current, padding))
            Else
                current = CStr(ConcatStrings(padding, current))
            End If
        Loop
        Return current
    End Function

    Public Shared Sub InitializeState()

        Dim current As List(Of Boolean)
        Dim changes As List(Of String)
        Dim flag, index, configFlag As Integer
        Dim anyChanged As Boolean

        ' The first call only records the 1025 config flags (0 to 1024 inclusive) of the player's
        ' ped and creates an empty menu. It returns without drawing anything.
        If GetBoolListCount(ToggleStates) = 0 Then
            For configFlag = 0 To 1024
                ToggleStates.Add([Function].Call(Of Boolean)(Hash.GET_PED_CONFIG_FLAG, New InputArgument() {CType(ToPedArg(Game.Player.Character), InputArgument), CType(ToIntArg(configFlag), InputArgument), CType(ToIntArg(1), InputArgument)}))
            Next
            Renderer = New Overlay.Menu(CStr(GetText(24982)), False, False)
            CType(Renderer, Overlay.Menu).LabelOffset = 0.7
            Return
        End If

        current = New List(Of Boolean)
        For flag = 0 To 1024
            current.Add([Function].Call(Of Boolean)(Hash.GET_PED_CONFIG_FLAG, New InputArgument() {CType(ToPedArg(Game.Player.Character), InputArgument), flag, CType(ToIntArg(1), InputArgument)}))
        Next
        changes = New List(Of String)
        anyChanged = False
        ' This method doesn't refresh ToggleStates, so every later call compares against that
        ' first snapshot. Each differing flag becomes one text line holding its index, its current
        ' value and its recorded value.
        For index = 0 To 1024
            If current(index) <> ToggleStates(index) Then
                anyChanged = True
                changes.Add(CStr(ConcatStringArray(New String() {CStr(IntToText(index)), CStr(GetText(25022)), CStr(BoolToString(current(index))), Localization.StringTable.GetString(25032), CStr(BoolToString(ToggleStates(index))), CStr(GetText(23504))})))
            End If
        Next
        ' When nothing differs, Renderer stays as built by an earlier call, so the last list of
        ' changes, or the empty menu, is drawn again.
        If anyChanged Then
            Renderer = New Overlay.Menu(CStr(GetText(24982)), False, False)
            CType(Renderer, Overlay.Menu).LabelOffset = 0.7
            For Each line As String In changes
                CType(Renderer, Overlay.Menu).AddOption(line, line, "", -1, False, Nothing)
            Next
        End If
        ' The saved selection is put back only when the menu reports that it isn't saved. The menu
        ' is then drawn on every call after the first.
        If Not CType(Renderer, Overlay.Menu).IsSelectionSaved Then
            RestoreMenuSelection(Renderer)
        End If
        DrawOverlayMenu(Renderer)
    End Sub

#End Region

#End Region

End Class
End Namespace
