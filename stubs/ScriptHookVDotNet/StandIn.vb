' Stand-in for the game's scripting host API: the game itself, kept plain.
' This file holds the in-memory world that the stand-in types read and write (entities, the
' player, blips, cameras, time scale, screen fade, the game clock), the record of the native
' calls of the current frame, and what the player would see (notifications, subtitles, the
' texts and textures drawn this frame). Nothing here is visible to scripts; the host stand-in
' (stubs/Host) reaches it as a friend assembly.

Imports System.Runtime.CompilerServices
Imports GTA.Math
Imports GTA.Native

<Assembly: InternalsVisibleTo("Host")>
<Assembly: InternalsVisibleTo("Tests")>

Namespace GTA

    ''' <summary>One call of a native function, as recorded for the frame.</summary>
    Friend NotInheritable Class NativeCall

        Friend ReadOnly Hash As Hash
        Friend ReadOnly Arguments As Object()

        Friend Sub New(hash As Hash, arguments As Object())
            Me.Hash = hash
            Me.Arguments = arguments
        End Sub

        Public Overrides Function ToString() As String
            Dim name As String = If([Enum].IsDefined(GetType(Hash), Hash), " " & [Enum].GetName(GetType(Hash), Hash), "")
            Return String.Format("0x{0:X16}{1}({2})", CULng(Hash), name, String.Join(", ", Arguments.Select(Function(a) StandIn.Describe(a))))
        End Function

    End Class

    ''' <summary>The plain stand-in of the game's state.</summary>
    Friend NotInheritable Class StandIn

        Private Sub New()
        End Sub

        ''' <summary>Length of one frame on the game clock, in milliseconds.</summary>
        Friend Const FrameMs As Integer = 16

        ''' <summary>A single Tick or key event that waits longer than this (game time) is stopped with an exception, as the stand-in runs scripts one after the other.</summary>
        Friend Const MaxWaitInOneTickMs As Integer = 60000

        Friend Shared ReadOnly Entities As New List(Of Entity)()
        Friend Shared ReadOnly Blips As New List(Of Blip)()
        Friend Shared ReadOnly Cameras As New List(Of Camera)()
        Friend Shared ReadOnly Ropes As New List(Of Rope)()
        Friend Shared ReadOnly ModelKinds As New Dictionary(Of Integer, String)()
        Friend Shared ReadOnly ModelNames As New Dictionary(Of Integer, String)()

        Friend Shared NextHandle As Integer = 1
        Friend Shared Rendering As Camera
        Friend Shared TimeScale As Single = 1.0F

        ''' <summary>Game clock in milliseconds and frame counter.</summary>
        Friend Shared Clock As Integer
        Friend Shared FrameCount As Integer

        ''' <summary>Screen fade: the direction of the last fade and when it ends on the game clock.</summary>
        Friend Shared FadedOut As Boolean
        Friend Shared FadeEnd As Integer

        Friend Shared GameplayRelativeHeading As Single
        Friend Shared GameplayShake As String = ""

        ''' <summary>Native calls of the last frame that called any (cleared by the first call of a new frame), and that frame's number.</summary>
        Friend Shared ReadOnly Natives As New List(Of NativeCall)()
        Friend Shared NativesFrame As Integer
        Private Shared _newFrame As Boolean = True

        ''' <summary>Texts and textures drawn during the current frame.</summary>
        Friend Shared ReadOnly Drawn As New List(Of String)()

        ''' <summary>Markers and lights drawn during the current frame.</summary>
        Friend Shared ReadOnly Markers As New List(Of String)()

        ''' <summary>Answers for Game.GetUserInput, given by the host; an empty queue answers the default text.</summary>
        Friend Shared ReadOnly UserInput As New Queue(Of String)()

        ''' <summary>The game controls the host holds (by number, as the control natives take them), and the frame in which each reads as just pressed, and each let-go one as just released.</summary>
        Friend Shared ReadOnly HeldControls As New HashSet(Of Integer)()
        Friend Shared ReadOnly PressedControls As New Dictionary(Of Integer, Integer)()
        Friend Shared ReadOnly ReleasedControls As New Dictionary(Of Integer, Integer)()

        ''' <summary>Where the lines the player would see go as they happen (the host sets it); Nothing keeps them in Pending.</summary>
        Friend Shared Output As Action(Of String)
        Friend Shared ReadOnly Pending As New List(Of String)()

        ''' <summary>Game time waited inside the Tick or key event being run (see Script.Wait).</summary>
        Friend Shared WaitedInTick As Integer
        Friend Shared InTick As Boolean

        Private Shared _player As Player

        Friend Shared ReadOnly Property ThePlayer As Player
            Get
                If _player Is Nothing Then
                    Dim ped As New Ped(New Model("player"), New Vector3(0.0F, 0.0F, 1.0F))
                    ped.Persistent = True
                    _player = New Player(ped)
                End If
                Return _player
            End Get
        End Property

        Friend Shared Function NewHandle() As Integer
            Dim h As Integer = NextHandle
            NextHandle += 1
            Return h
        End Function

        ''' <summary>Shows a line to the player: "[kind] text".</summary>
        Friend Shared Sub Show(kind As String, text As String)
            Dim line As String = "[" & kind & "] " & text
            If Output Is Nothing Then
                Pending.Add(line)
            Else
                Output(line)
            End If
        End Sub

        ''' <summary>Starts a frame: advances the clock and clears the per-frame records.</summary>
        Friend Shared Sub BeginFrame()
            FrameCount += 1
            Clock += FrameMs
            _newFrame = True
            Drawn.Clear()
            Markers.Clear()
        End Sub

        ''' <summary>Records a native call for the frame.</summary>
        Friend Shared Sub RecordNative(c As NativeCall)
            If _newFrame Then
                Natives.Clear()
                NativesFrame = FrameCount
                _newFrame = False
            End If
            Natives.Add(c)
        End Sub

        ''' <summary>Advances the game clock while a script waits (no other script runs meanwhile).</summary>
        Friend Shared Sub Advance(ms As Integer)
            Dim frames As Integer = System.Math.Max(1, (System.Math.Max(ms, 0) + FrameMs - 1) \ FrameMs)
            FrameCount += frames
            Clock += frames * FrameMs
            If InTick Then
                WaitedInTick += frames * FrameMs
                If WaitedInTick > MaxWaitInOneTickMs Then
                    WaitedInTick = 0
                    Throw New TimeoutException("stand-in host: a script waited more than " & (MaxWaitInOneTickMs \ 1000) & " s of game time inside one Tick or key event")
                End If
            End If
        End Sub

        ''' <summary>
        ''' The answer to a native that asks whether an entity exists or is a ped, vehicle or object,
        ''' whether a ped is human (every ped: the stand-in holds no animals), or whether a blip exists, read from the world, a point given in an entity's own coordinates in the world's
        ''' (GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS), and the ped that CREATE_PED_INSIDE_VEHICLE puts in the world;
        ''' Nothing for every other native (it answers the type's default).
        ''' </summary>
        Friend Shared Function EntityQuery(hash As Hash, args As InputArgument()) As Object
            Dim kind As String
            Select Case CULng(hash)
                Case CULng(Hash.CREATE_PED_INSIDE_VEHICLE)
                    Dim car As Vehicle = TryCast(args(0).Value, Vehicle)
                    If car Is Nothing OrElse Not car.Exists() OrElse Not TypeOf args(2).Value Is Integer OrElse Not TypeOf args(3).Value Is Integer Then Return Nothing
                    Dim ped As New Ped(New Model(CInt(args(2).Value)), car.Position)
                    ped.InVehicle = car
                    ped.Seat = CType(CInt(args(3).Value), VehicleSeat)
                    Return ped
                Case CULng(Hash.DOES_BLIP_EXIST)
                    Return args.Length > 0 AndAlso args(0) IsNot Nothing AndAlso Blips.Contains(TryCast(args(0).Value, Blip))
                Case CULng(Hash.GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS)
                    Dim owner As Entity = TryCast(args(0).Value, Entity)
                    If owner Is Nothing Then Return Nothing
                    Return owner.GetOffsetInWorldCoords(New Vector3(CSng(args(1).Value), CSng(args(2).Value), CSng(args(3).Value)))
                Case &H7239B21A38F536BAUL : kind = "" ' DOES_ENTITY_EXIST
                Case &H524AC5ECEA15343EUL : kind = "Ped" ' IS_ENTITY_A_PED
                Case &H6AC7003FA6E5575EUL : kind = "Vehicle" ' IS_ENTITY_A_VEHICLE
                Case &H8D68C8FD0FACA94EUL : kind = "Prop" ' IS_ENTITY_AN_OBJECT
                Case CULng(Hash.IS_PED_HUMAN) : kind = "Ped" ' the stand-in holds no animals
                Case Else : Return Nothing
            End Select
            If args Is Nothing OrElse args.Length = 0 OrElse args(0) Is Nothing Then Return False
            Dim e As Entity = EntityArg(args)
            Return e IsNot Nothing AndAlso e.Exists() AndAlso (kind = "" OrElse e.Kind = kind)
        End Function

        ''' <summary>
        ''' The answer to a native that asks about a game control (its second argument): pressed while
        ''' the host holds it; just pressed in the frame after it is taken; just released in the frame
        ''' after it is let go; its button text is its number. The last input is keyboard and mouse, as
        ''' the host is one, and the player aims while the Aim control (25) is held. Nothing for every other native.
        ''' </summary>
        Friend Shared Function ControlQuery(hash As Hash, args As InputArgument()) As Object
            Select Case CULng(hash)
                Case &HA571D46727E2B718UL ' the last input was keyboard and mouse
                    Return True
                Case &H388A47C51ABDAC8EUL ' the player is aiming
                    Return HeldControls.Contains(25)
            End Select
            If args Is Nothing OrElse args.Length < 2 OrElse args(1) Is Nothing OrElse Not TypeOf args(1).Value Is Integer Then Return Nothing
            Dim control As Integer = CInt(args(1).Value)
            Select Case CULng(hash)
                Case &H545BC1EA8083799AUL, &HBD10E28F3D5D1609UL ' IS_(DISABLED_)CONTROL_PRESSED
                    Return HeldControls.Contains(control)
                Case &H5E44D250B5A54487UL, &H64919B2949DB0DEAUL ' IS_(DISABLED_)CONTROL_JUST_PRESSED
                    Return PressedControls.ContainsKey(control) AndAlso PressedControls(control) = FrameCount
                Case &H99891A260BC621C0UL, &H695E33E74EC8CA97UL ' IS_(DISABLED_)CONTROL_JUST_RELEASED
                    Return ReleasedControls.ContainsKey(control) AndAlso ReleasedControls(control) = FrameCount
                Case &H499D7B09FC9B407UL ' GET_CONTROL_INSTRUCTIONAL_BUTTON
                    Return CStr(control)
            End Select
            Return Nothing
        End Function

        Friend Shared Sub Remove(entity As Entity)
            Entities.Remove(entity)
            For Each b As Blip In Blips.ToArray()
                If b.Entity Is entity Then Blips.Remove(b)
            Next
            For Each e As Entity In Entities
                If e.AttachedTo Is entity Then e.DetachFrom()
            Next
        End Sub

        ''' <summary>The one-at-a-time hash of the lower-cased name (a public algorithm), as model names are hashed.</summary>
        Friend Shared Function NameHash(name As String) As Integer
            Dim h As UInteger = 0UI
            For Each c As Char In If(name, "").ToLowerInvariant()
                h = CUInt((CULng(h) + CULng(AscW(c) And &HFF)) And &HFFFFFFFFUL)
                h = CUInt((CULng(h) + (CULng(h) << 10)) And &HFFFFFFFFUL)
                h = h Xor (h >> 6)
            Next
            h = CUInt((CULng(h) + (CULng(h) << 3)) And &HFFFFFFFFUL)
            h = h Xor (h >> 11)
            h = CUInt((CULng(h) + (CULng(h) << 15)) And &HFFFFFFFFUL)
            Return BitConverter.ToInt32(BitConverter.GetBytes(h), 0)
        End Function

        Friend Shared Function Describe(value As Object) As String
            If value Is Nothing Then Return "null"
            If TypeOf value Is String Then Return """" & CStr(value) & """"
            If TypeOf value Is Single Then Return CSng(value).ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "f"
            If TypeOf value Is Double Then Return CDbl(value).ToString("0.###", Globalization.CultureInfo.InvariantCulture)
            If TypeOf value Is Entity Then Return DirectCast(value, Entity).ToString()
            If TypeOf value Is Player Then Return "Player"
            If TypeOf value Is Blip Then Return "Blip " & DirectCast(value, Blip).Handle
            If TypeOf value Is Camera Then Return "Camera " & DirectCast(value, Camera).Handle
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function FadeState() As String
            Dim done As Boolean = Clock >= FadeEnd
            If FadedOut Then Return If(done, "faded out", "fading out")
            Return If(done, "faded in", "fading in")
        End Function

        ''' <summary>The world as the host's dump prints it.</summary>
        Friend Shared Function Dump() As List(Of String)
            Dim lines As New List(Of String)()
            lines.Add(String.Format("clock {0} ms, frame {1}, time scale {2}, screen {3}", Clock, FrameCount, TimeScale.ToString(Globalization.CultureInfo.InvariantCulture), FadeState()))
            lines.Add("player ped: " & ThePlayer.Character.Describe() & ", wanted level " & ThePlayer.WantedLevel)
            For Each kind As String In New String() {"Ped", "Vehicle", "Prop"}
                Dim list As List(Of Entity) = Entities.Where(Function(e) e.Kind = kind AndAlso e IsNot ThePlayer.Character).ToList()
                lines.Add(kind.ToLowerInvariant() & "s: " & list.Count)
                For Each e As Entity In list
                    lines.Add("  " & e.Describe())
                Next
            Next
            lines.Add("blips: " & Blips.Count)
            For Each b As Blip In Blips
                lines.Add("  " & b.Describe())
            Next
            lines.Add("cameras: " & Cameras.Count & ", rendering: " & If(Rendering Is Nothing, "gameplay camera", "camera " & Rendering.Handle) & If(GameplayShake <> "", ", gameplay camera shaking " & GameplayShake, ""))
            For Each c As Camera In Cameras
                lines.Add("  " & c.Describe())
            Next
            If Ropes.Count > 0 Then lines.Add("ropes: " & Ropes.Count)
            If Markers.Count > 0 Then
                lines.Add("drawn this frame: " & Markers.Count)
                For Each m As String In Markers
                    lines.Add("  " & m)
                Next
            End If
            lines.Add("natives called in the last frame that called any (frame " & NativesFrame & "): " & Natives.Count)
            For Each n As NativeCall In Natives
                lines.Add("  " & n.ToString())
            Next
            Return lines
        End Function

    End Class

End Namespace
