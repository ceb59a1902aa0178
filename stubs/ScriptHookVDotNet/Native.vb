' Stand-in for the game's scripting host API: the native-call interface (GTA.Native).
' Function.Call records each call (hash and arguments) for the frame and answers the default of
' the asked type. It implements only these natives, on the stand-in world: DOES_ENTITY_EXIST,
' IS_ENTITY_A_PED, IS_ENTITY_A_VEHICLE, IS_ENTITY_AN_OBJECT, IS_PED_HUMAN, DOES_BLIP_EXIST,
' GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS and CREATE_PED_INSIDE_VEHICLE (StandIn.EntityQuery); IS_(DISABLED_)CONTROL_PRESSED,
' IS_(DISABLED_)CONTROL_JUST_PRESSED, IS_(DISABLED_)CONTROL_JUST_RELEASED and
' GET_CONTROL_INSTRUCTIONAL_BUTTON, from the controls the host holds, keyboard-and-mouse input (0xA571D46727E2B718)
' and aiming (0x388A47C51ABDAC8E, control 25 held) (StandIn.ControlQuery);
' GET_HASH_KEY, IS_MODEL_IN_CDIMAGE, IS_PED_COMPONENT_VARIATION_VALID, SET_PLAYER_MODEL and
' SET_PED_COMPONENT_VARIATION, SET_/GET_PED_CONFIG_FLAG, IS_THIS_MODEL_A_TRAIN, GET_TRAIN_CARRIAGE and DELETE_ALL_TRAINS
' (StandIn.ModelQuery, ModelNative, Models.vb); TASK_PLAY_ANIM,
' IS_ENTITY_PLAYING_ANIM, GET_/SET_ENTITY_ANIM_CURRENT_TIME, SET_ENTITY_ANIM_SPEED and STOP_ANIM_TASK
' (StandIn.ClipQuery, ClipNative, Animations.vb). String arguments are
' also kept as the frame's drawn texts, as the game's text natives take the text that way.

Namespace GTA.Native

    Public NotInheritable Class [Function]

        Private Sub New()
        End Sub

        Private Shared Sub Record(hash As Hash, args As InputArgument())
            Dim values As Object() = If(args Is Nothing, New Object() {}, args.Select(Function(a) If(a Is Nothing, Nothing, a.Value)).ToArray())
            StandIn.RecordNative(New NativeCall(hash, values))
            For Each v As Object In values
                If TypeOf v Is String Then StandIn.Drawn.Add("text """ & CStr(v) & """")
            Next
        End Sub

        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            Record(hash, arguments)
            StandIn.ModelNative(hash, arguments)
            StandIn.ClipNative(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Record(hash, arguments)
            Dim answer As Object = StandIn.EntityQuery(hash, arguments)
            If answer Is Nothing Then answer = StandIn.ControlQuery(hash, arguments)
            If answer Is Nothing Then answer = StandIn.ModelQuery(hash, arguments)
            If answer Is Nothing Then answer = StandIn.ClipQuery(hash, arguments)
            If TypeOf answer Is T Then Return DirectCast(answer, T)
            Return Nothing
        End Function

    End Class

    Public Class InputArgument

        Friend ReadOnly Value As Object

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return StandIn.Describe(Value)
        End Function

        Public Shared Widening Operator CType(value As Integer) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Byte) As InputArgument
            Return New InputArgument(CInt(value))
        End Operator

        Public Shared Widening Operator CType(value As Single) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Double) As InputArgument
            Return New InputArgument(CSng(value))
        End Operator

        Public Shared Widening Operator CType(value As Boolean) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As String) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Entity) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Player) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Blip) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Camera) As InputArgument
            Return New InputArgument(value)
        End Operator

    End Class

    ''' <summary>A place a native writes a result to; in the stand-in it holds the default of each type.</summary>
    Public Class OutputArgument
        Inherits InputArgument

        Public Sub New()
            MyBase.New("(out)")
        End Sub

        Public Function GetResult(Of T)() As T
            Return Nothing
        End Function

    End Class

End Namespace
