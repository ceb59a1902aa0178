' Sends value and colour updates to integer handles through native game calls, and queries or
' switches player control actions. The handle methods treat any handle above -1 as present. Below
' that, they either do nothing or call a native that takes no handle. The control queries try the
' ordinary native first and the disabled-control native second, so an action still reports input
' while it is disabled. SetOverlayKind and SetInputState switch one action in control groups 0, 1
' and 2 together.
Imports GTA.Math
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms


Namespace Audio
Partial Public Class NativeBridge

    Public Shared Sub PulseHandleValue(handle As Integer, value As Double)
        ' A negative handle makes this a no-op; nothing is sent.
        If handle > -1 Then
            CallNative(CType(&HB44250AAA456492DUL, Hash), New InputArgument() {ToIntArg(handle), DoubleToInputArgument(value)})
        End If
    End Sub

    Public Shared Sub FadeHandleValue(handle As Integer, value As Double)
        If handle > -1 Then
            ' With a valid handle, the handle and value go to one native. Otherwise only the value
            ' goes to a different native, so -1 takes a global path rather than being ignored.
            CallNative(CType(&H726845132380142EUL, Hash), New InputArgument() {handle, DoubleToInputArgument(value)})
        Else
            CallNative(CType(&H77168D722C58B2FCUL, Hash), New InputArgument() {DoubleToInputArgument(value)})
        End If
    End Sub

    Public Shared Sub ApplyColorRaw(handle As Integer, red As Double, green As Double, blue As Double)
        If handle > -1 Then
            ' Channels are passed through unscaled, unlike ApplyColorNormalized. A negative handle
            ' switches to the handle-less native below.
            CallNative(CType(&H7F8F65877F88783BUL, Hash), New InputArgument() {handle, red, DoubleToInputArgument(green), DoubleToInputArgument(blue)})
        Else
            CallNative(CType(&H26143A59EF48B262UL, Hash), New InputArgument() {red, DoubleToInputArgument(green), DoubleToInputArgument(blue)})
        End If
    End Sub

    Public Shared Sub ApplyColorNormalized(handle As Integer, red As Double, green As Double, blue As Double)
        If handle > -1 Then
            ' Each channel is divided by 255 to reach the 0–1 range. For example, 255 gives 1.0
            ' and 128 gives about 0.502. Inputs above 255 are not clamped.
            CallNative(CType(&H7F8F65877F88783BUL, Hash), New InputArgument() {ToIntArg(handle), DoubleToInputArgument(red / 255), DoubleToInputArgument(green / 255), DoubleToInputArgument(blue / 255)})
        Else
            Native.Function.Call(CType(&H26143A59EF48B262UL, Hash), New InputArgument() {red / 255, DoubleToInputArgument(green / 255), DoubleToInputArgument(blue / 255)})
        End If
    End Sub

    Public Shared Sub ApplyCurrentHandleVector(x As Double, y As Double, z As Double)
        ' Reads the shared _currentHandle instead of taking a handle parameter. Whatever handle
        ' was stored last receives the vector, and nothing happens while it is negative.
        If _currentHandle > -1 Then
            CallNative(CType(&H7F8F65877F88783BUL, Hash), New InputArgument() {ToIntArg(_currentHandle), DoubleToInputArgument(x), y, z})
        End If
    End Sub


    Public Shared Sub ReleaseHandle(handle As Integer)
        CallNative(CType(&H8F75998877616996UL, Hash), New InputArgument() {ToIntArg(handle)})
    End Sub

    Public Shared Sub SetHandleFlag(handle As Integer, Optional flag As Boolean = False)
        ' When flag is omitted, False is sent.
        CallNative(CType(&HC401503DFE8D53CFUL, Hash), New InputArgument() {ToIntArg(handle), ToBoolArg(flag)})
    End Sub


    ''' <summary>
    ''' IsDisabledControlPressed runs only when IsControlPressed returns False.
    ''' </summary>
    Public Shared Function IsOverlayVisible(control As ControlId) As Boolean
        If IsControlPressed(control) Then
            Return True
        Else
            Return IsDisabledControlPressed(control)
        End If
    End Function

    Public Shared Function HasOverlayOfKind(control As ControlId) As Boolean
        ' Queries control group 1 only, with no fallback to the disabled-control check.
        Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_PRESSED, New InputArgument() {ToIntArg(1), ToIntArg(CInt(control))})
    End Function

    Public Shared Function IsOverlayLoaded(control As ControlId) As Boolean
        ' Queries the disabled-control state in group 1. This can report a press that
        ' HasOverlayOfKind misses because the action is disabled.
        Return Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_PRESSED, New InputArgument() {ToIntArg(1), ToIntArg(CInt(control))})
    End Function


    Public Shared Function ShowOverlay(control As ControlId, Optional flag As Boolean = False) As Boolean
        ' Short-circuits: the disabled-control check runs only if the enabled check is False. Flag
        ' selects "just released" instead of "just pressed" in both checks.
        If CheckOverlayState(control, flag) Then
            Return True
        Else
            Return CheckOverlayFlag(control, flag)
        End If
    End Function

    Public Shared Function CheckOverlayState(control As ControlId, Optional flag As Boolean = False) As Boolean
        If Not flag Then
            ' Group 2 is used. The "just" natives report only the frame of the transition, so
            ' polling must happen every frame.
            Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_JUST_PRESSED, New InputArgument() {ToIntArg(2), CInt(control)})
        Else
            Return Native.Function.Call(Of Boolean)(Hash.IS_CONTROL_JUST_RELEASED, New InputArgument() {ToIntArg(2), ToIntArg(CInt(control))})
        End If
    End Function

    Public Shared Function CheckOverlayFlag(control As ControlId, Optional flag As Boolean = False) As Boolean
        Dim result As Boolean
        If Not flag Then
            ' Mirrors CheckOverlayState but reads the disabled-control variants. It still detects
            ' presses on actions that were disabled earlier.
            result = Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_PRESSED, New InputArgument() {ToIntArg(2), ToIntArg(CInt(control))})
        Else
            result = Native.Function.Call(Of Boolean)(Hash.IS_DISABLED_CONTROL_JUST_RELEASED, New InputArgument() {2, ToIntArg(CInt(control))})
        End If
        Return result
    End Function

    Public Shared Sub ShowOverlaySequence()
        ' The attack and melee actions are turned off through a mix of SetOverlayKind and
        ' SetControlEnabled. The order of these calls does not affect the result of
        ' SetOverlayKind.
        SetOverlayKind(ControlId.MeleeAttack1, False)
        SetOverlayKind(ControlId.MeleeAttack2, False)
        SetControlEnabled(ControlId.MeleeAttackAlternate, False)
        SetControlEnabled(ControlId.MeleeAttackHeavy, False)
        SetControlEnabled(ControlId.MeleeAttackLight, False)
        SetControlEnabled(ControlId.Attack, False)
        SetOverlayKind(ControlId.Attack2, False)
    End Sub

    Public Shared Function IsInputEnabled() As Boolean
        ' The native's result for group 2 is negated, so a True from the native means input is
        ' reported as not enabled.
        Return Not Native.Function.Call(Of Boolean)(CType(&HA571D46727E2B718UL, Hash), New InputArgument() {ToIntArg(2)})
    End Function

    Public Shared Function FormatDisplayName(id As Short) As String
        ' The control name has two text fragments removed, then a third replaced by a string-table
        ' entry. The removals run before the replacement, so the replacement never sees text that
        ' has already been stripped.
        Return CStr(ReplaceText(ReplaceText(GetControlName(id), GetText(7092), ""), GetText(7108), "")).Replace(CStr(GetText(7124)), Localization.StringTable.GetString(7130))
    End Function


    Public Shared Sub SetInputState(enabled As Boolean)
        If enabled Then
            ' Action 27 is switched in groups 0, 1 and 2 together.
            Native.Function.Call(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(0), 27})
            Native.Function.Call(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(1), 27})
            CallNative(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(2), ToIntArg(27)})
        Else
            Native.Function.Call(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(0), ToIntArg(27)})
            CallNative(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {1, ToIntArg(27)})
            CallNative(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(2), ToIntArg(27)})
        End If
    End Sub

    Public Shared Sub ToggleOverlayMode(enabled As Boolean)
        If enabled Then
            ' Both look axes are switched together so horizontal and vertical look stay in the
            ' same state.
            SetOverlayKind(ControlId.LookLeftRight, True)
            SetControlEnabled(ControlId.LookUpDown, True)
        Else
            SetControlEnabled(ControlId.LookLeftRight, False)
            SetOverlayKind(ControlId.LookUpDown, False)
        End If
    End Sub

    Public Shared Sub SetOverlayKind(control As ControlId, flag As Boolean)
        If flag Then
            ' Enabling or disabling covers groups 0, 1 and 2. A caller needs only this one call
            ' per action.
            CallNative(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(0), CInt(control)})
            CallNative(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {1, ToIntArg(CInt(control))})
            CallNative(Hash.ENABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(2), ToIntArg(CInt(control))})
        Else
            CallNative(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {0, ToIntArg(CInt(control))})
            CallNative(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(1), ToIntArg(CInt(control))})
            CallNative(Hash.DISABLE_CONTROL_ACTION, New InputArgument() {ToIntArg(2), ToIntArg(CInt(control))})
        End If
    End Sub

End Class
End Namespace
