' Stand-in for the game's scripting host API: the clips peds play, kept plain. The stand-in keeps
' no clip lengths: every clip lasts ClipMs of game time at speed 1. TASK_PLAY_ANIM starts a clip
' on an entity at its start phase; its phase (0 to 1) runs with the game clock times its speed
' (SET_ENTITY_ANIM_SPEED) and is what GET_ENTITY_ANIM_CURRENT_TIME answers (SET_ENTITY_ANIM_CURRENT_TIME
' moves it); IS_ENTITY_PLAYING_ANIM is true until a clip ends: a looped clip (flag 1) or one held on
' its last frame (flag 2) does not end. STOP_ANIM_TASK, ClearAnimation and clearing a ped's tasks stop it.

Imports GTA.Native

Namespace GTA

    Partial Friend NotInheritable Class StandIn

        Friend Const ClipMs As Integer = 1000

        Friend NotInheritable Class Clip
            Friend Dict As String
            Friend Name As String
            Friend Flag As Integer
            Friend StartPhase As Double
            Friend StartedAt As Integer
            Friend Speed As Double = 1.0

            ''' <summary>The phase the clip has run to, not yet wrapped or capped at its end.</summary>
            Private Function Progress() As Double
                Return StartPhase + (Clock - StartedAt) * Speed / ClipMs
            End Function

            Friend Function Phase() As Double
                Dim p As Double = Progress()
                If (Flag And 1) <> 0 Then Return p - System.Math.Floor(p)
                Return System.Math.Min(p, 1.0)
            End Function

            Friend Function Playing() As Boolean
                Return (Flag And 3) <> 0 OrElse Progress() < 1.0
            End Function

            ''' <summary>Starts the clip again from the given phase now, at the given speed.</summary>
            Friend Sub Rebase(phase As Double, newSpeed As Double)
                StartPhase = phase
                StartedAt = Clock
                Speed = newSpeed
            End Sub
        End Class

        Friend Shared ReadOnly Clips As New Dictionary(Of Entity, List(Of Clip))()

        ''' <summary>The entity a native's first argument names, as an entity or by its handle.</summary>
        Private Shared Function EntityArg(args As InputArgument()) As Entity
            Dim v As Object = Arg(args, 0)
            If TypeOf v Is Integer Then Return Entities.FirstOrDefault(Function(x) x.Handle = CInt(v))
            Return TryCast(v, Entity)
        End Function

        Private Shared Function FindClip(args As InputArgument()) As Clip
            Dim e As Entity = EntityArg(args)
            If e Is Nothing OrElse Not Clips.ContainsKey(e) Then Return Nothing
            Return Clips(e).FirstOrDefault(Function(c) c.Dict = CStr(Arg(args, 1)) AndAlso c.Name = CStr(Arg(args, 2)))
        End Function

        Friend Shared Sub StopClips(e As Entity, Optional dict As String = Nothing, Optional name As String = Nothing)
            If Clips.ContainsKey(e) Then Clips(e).RemoveAll(Function(c) dict Is Nothing OrElse (c.Dict = dict AndAlso c.Name = name))
        End Sub

        ''' <summary>The answer to a native that asks about a clip; Nothing for every other native.</summary>
        Friend Shared Function ClipQuery(hash As Hash, args As InputArgument()) As Object
            Dim c As Clip
            Select Case CULng(hash)
                Case CULng(Hash.IS_ENTITY_PLAYING_ANIM)
                    c = FindClip(args)
                    Return c IsNot Nothing AndAlso c.Playing()
                Case CULng(Hash.GET_ENTITY_ANIM_CURRENT_TIME), &H346D81500D088F42UL
                    c = FindClip(args)
                    Return If(c Is Nothing, 0.0, c.Phase())
            End Select
            Return Nothing
        End Function

        ''' <summary>What a native that starts, changes or stops a clip does.</summary>
        Friend Shared Sub ClipNative(hash As Hash, args As InputArgument())
            Dim c As Clip
            Select Case CULng(hash)
                Case CULng(Hash.TASK_PLAY_ANIM)
                    Dim e As Entity = EntityArg(args)
                    If e Is Nothing Then Return
                    If Not Clips.ContainsKey(e) Then Clips(e) = New List(Of Clip)()
                    c = FindClip(args)
                    If c Is Nothing Then
                        c = New Clip With {.Dict = CStr(Arg(args, 1)), .Name = CStr(Arg(args, 2))}
                        Clips(e).Add(c)
                    End If
                    c.Flag = CInt(If(Arg(args, 6), 0))
                    c.Rebase(CDbl(If(Arg(args, 7), 0)), 1.0)
                Case &H28D1A16553C51776UL ' SET_ENTITY_ANIM_SPEED
                    c = FindClip(args)
                    If c IsNot Nothing Then c.Rebase(c.Phase(), CDbl(Arg(args, 3)))
                Case CULng(Hash.SET_ENTITY_ANIM_CURRENT_TIME), &H4487C259F0F70977UL
                    c = FindClip(args)
                    If c IsNot Nothing Then c.Rebase(CDbl(Arg(args, 3)), c.Speed)
                Case CULng(Hash.STOP_ANIM_TASK)
                    c = FindClip(args)
                    If c IsNot Nothing Then Clips(EntityArg(args)).Remove(c)
            End Select
        End Sub

    End Class

End Namespace
