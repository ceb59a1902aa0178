' Nested helper types of NativeBridge that wrap ped, animation, sound and log operations. Each
' FollowerGroup method first adopts the ped it is given if that ped is valid, otherwise it falls
' back to the FollowPed stored by an earlier call. MessageLog gathers strings and shows them in
' pages through DrawLabel. SoundRecord and PedRecoveryTask register themselves in the shared
' _soundRecords and _settings lists when constructed, while the remaining classes mostly hold ped,
' dictionary or weapon data.
Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class FollowerGroup
        ''' <summary>
        ''' Duration is updated only when a valid ped is available, so a call with no valid ped
        ''' leaves the previous Duration and applies nothing.
        ''' </summary>
        Public Sub Begin(ByVal ped As GTA.Ped, ByVal value As Double)
            If IsEntityValid(ped) Then
                Me.FollowPed = ped
            End If
            If IsEntityValid(Me.FollowPed) Then
                Me.Duration = value
                SetScaledValue(Me.FollowPed, Me.EndRef, Me.Destination, Me.Duration)
            End If
        End Sub
        ''' <summary>
        ''' Returns the value last stored by Begin; Refresh never changes it.
        ''' </summary>
        Public Function GetDuration() As Double
            Return Me.Duration
        End Function
        ''' <summary>
        ''' Unlike Begin, the value goes straight to SetPedStat and is not kept on the instance.
        ''' </summary>
        Public Sub Refresh(ByVal ped As GTA.Ped, ByVal value As Double)
            If IsEntityValid(ped) Then
                Me.FollowPed = ped
            End If
            If IsEntityValid(Me.FollowPed) Then
                SetPedStat(Me.FollowPed, Me.EndRef, Me.Destination, value)
            End If
        End Sub
        ''' <summary>
        ''' Gives 0 when neither the argument nor the stored FollowPed is valid, so 0 cannot be told
        ''' apart from a real zero reading.
        ''' </summary>
        Public Function Evaluate(ByVal ped As GTA.Ped) As Double
            Dim result As Double
            If IsEntityValid(ped) Then
                Me.FollowPed = ped
            End If
            If IsEntityValid(Me.FollowPed) Then
                result = GetPedStatValue(Me.FollowPed, Me.EndRef, Me.Destination)
            Else
                result = 0
            End If
            Return result
        End Function
    End Class
    Public Class MessageLog
        Private Messages As List(Of String)
        Public Sub New()
            Me.Messages = New List(Of String)
        End Sub
        Public Sub Add(ByVal message As String)
            Me.Messages.Add(message)
        End Sub
        Public Sub ShowAll()
            For Each message As String In Me.Messages
                ' Messages are trimmed here but written untrimmed by ShowMatching's Control-key
                ' branch.
                WriteLog(message.Trim, True, False, False, "", 0)
            Next
        End Sub
        Public Sub ShowMatching(ByVal title As String)
            Dim text As String = ""
            Dim found As Boolean = False
            ' Holding Control also dumps every message to the log and shows a subtitle; the paged
            ' display below still runs afterwards.
            If IsKeyDown(System.Windows.Forms.Keys.ControlKey) Then
                For Each message As String In Me.Messages
                    WriteLog(message, True, False, False, "", 0)
                Next
                GTA.UI.ShowSubtitle(CStr(Localization.StringTable.GetString(31928)))
            End If
            For Each line As String In Me.Messages
                text = text & line & CStr(Localization.StringTable.GetString(3134))
                ' Lines build up until the wrapped text exceeds 18 lines. For example, with short
                ' messages the nineteenth wrapped line triggers a page, and the buffer is then
                ' cleared to start the next one.
                If Overlay.Menu.WrapTextLines(text, False) > 18 Then
                    ' A False result from DrawLabel stops paging and sets found, which also
                    ' suppresses the final partial page.
                    If Not DrawLabel(text, title, True, CStr(Localization.StringTable.GetString(31996)), False, 0.3, 0, 80) Then
                        found = True
                        Exit For
                    End If
                    text = ""
                End If
            Next
            If Not found Then
                If text <> "" Then
                    ' The leftover page is drawn with False as the third argument and a different
                    ' caption string from the full pages.
                    DrawLabel(text, title, False, CStr(Localization.StringTable.GetString(1556)), False, 0.3, 0, 80)
                End If
            End If
        End Sub
    End Class
    Public Class PedCommand
        Public Target
        Public Name
        Public Label
        Public [Option] As CollisionMode
        Public Sub New(ByVal ped As GTA.Ped, ByVal animName As String, ByVal animLabel As String, ByVal kind As CollisionMode)
            Me.Target = Nothing
            Me.Target = ped
            Me.Name = animName
            Me.Label = animLabel
            Me.[Option] = kind
        End Sub
        ''' <summary>
        ''' Speed defaults to 2 when no speed is given.
        ''' </summary>
        Public Sub Execute(Optional ByVal speed As Double = 2)
            PlayEntityAnimation(Me.Target, Me.Name, Me.Label, speed)
        End Sub
    End Class
    Public Class SoundRecord
        Public Id As Integer
        Public Timestamp As Date
        ''' <summary>
        ''' If a record with this id already exists, only that record's timestamp is refreshed and
        ''' this instance is not added, so its own Timestamp keeps its default value. Constructing
        ''' SoundRecord(5) twice leaves one list entry, dated by the second call.
        ''' </summary>
        Public Sub New(ByVal soundId As Integer)
            Me.Id = 0
            Me.Id = soundId
            For Each record As SoundRecord In _soundRecords
                Try
                    If record.Id = Me.Id Then
                        record.Timestamp = Now
                        Exit Sub
                    End If
                Catch ex As Exception
                End Try
            Next
            Me.Timestamp = Now
            _soundRecords.Add(Me)
        End Sub
        ''' <summary>
        ''' Measures against the local clock, e.g. a record stamped 1.5 seconds ago gives 1500.
        ''' </summary>
        Public Function GetElapsedMilliseconds() As Double
            Dim current As Date
            Dim elapsed As TimeSpan
            current = Now
            elapsed = current.Subtract(Me.Timestamp)
            Return elapsed.TotalMilliseconds
        End Function
    End Class
    Public Class PedRecoveryTask
        Public Target
        Public Name
        Public Text
        Private Strength As Double
        Private Delay As Double
        Private IsForced As Boolean
        Public Mode As CollisionMode
        Public Speed As Double
        ''' <summary>
        ''' Every construction appends to _settings, so building two tasks for the same ped and clip
        ''' adds two entries. Mode and Speed always start at 8 and can only be changed afterwards
        ''' through their public fields.
        ''' </summary>
        Public Sub New(ByVal ped As GTA.Ped, ByVal dictionary As String, ByVal clip As String, Optional ByVal weight As Double = 1, Optional ByVal startDelay As Double = 0, Optional ByVal forced As Boolean = False)
            Me.Target = Nothing
            Me.Name = ""
            Me.Text = ""
            Me.Strength = 1
            Me.Delay = 0
            Me.IsForced = False
            Me.Mode = CType(8, CollisionMode)
            Me.Speed = 8
            Me.Target = ped
            Me.Name = dictionary
            Me.Text = clip
            Me.Strength = weight
            Me.Delay = startDelay
            Me.IsForced = forced
            _settings.Add(Me)
        End Sub
        Public Sub Apply()
            ' Apply refuses to run if IsPedModelAttached reports true, and it also throws below
            ' for a ragdolled ped.
            If IsPedModelAttached(Me.Target, Me.Name, Me.Text, Me.Strength) Then
                Throw New Exception(CStr(Localization.StringTable.GetString(24492)))
            End If
            If Me.IsForced Then
                ' The flag is cleared before the ped's tasks are cleared, so the forced clear
                ' happens on the first Apply only.
                Me.IsForced = False
                DirectCast(Me.Target, GTA.Ped).Task.ClearAllImmediately()
            End If
            If DirectCast(Me.Target, GTA.Ped).IsRagdoll Then
                Throw New Exception(CStr(Localization.StringTable.GetString(32008)))
            End If
            ApplyPedModifier(Me.Target, Me.Name, Me.Text, Me.Speed, Me.Mode, False, 1, Me.Delay, True)
        End Sub
    End Class
    Private Class MenuItem
        Public Ped
        Public IsPlayerPed As Boolean
        Public Label
        Public Sub New(ByVal target As GTA.Ped, ByVal caption As String)
            Me.Ped = Nothing
            Me.IsPlayerPed = False
            Me.Label = ""
            Me.Ped = target
            Me.Label = caption
            ' Checked once at construction, so the flag does not follow later changes to the
            ' player's character.
            Me.IsPlayerPed = IsSameEntity(Me.Ped, GTA.Game.Player.Character)
        End Sub
    End Class
    Public Class CrowdProfile
        Public ScriptName
        Public Sub New(ByVal dictionary As String, Optional ByVal loadNow As Boolean = True)
            Me.ScriptName = dictionary
            ' With loadNow False the dictionary is only stored, and Load must be called later to
            ' request it.
            If Not loadNow Then
                Exit Sub
            End If
            Me.Load()
        End Sub
        Public Function Load() As Boolean
            Return RequestAnimationDict(Me.ScriptName, True, False)
        End Function
    End Class
    Public Class SavedWeapon
        Public Weapon As GTA.Native.WeaponHash
        Public Slot As Integer
        Public Tint As Integer
    End Class
End Class
End Namespace
