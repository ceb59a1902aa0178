' Stand-in for the game's scripting host API: models, the world and its queries, the game
' (player, time scale, screen fade), cameras, blips, ropes and what is shown on the screen.
' Plain: the world has no map but a flat ground at height 0, no physics and no AI.

Imports System.Drawing
Imports GTA.Math
Imports GTA.Native

Namespace GTA

    Public Structure Model

        Private ReadOnly _hash As Integer

        Public Sub New(name As String)
            _hash = StandIn.NameHash(name)
            If name IsNot Nothing Then StandIn.ModelNames(_hash) = name
        End Sub

        Public Sub New(hash As Integer)
            _hash = hash
        End Sub

        Public ReadOnly Property Hash As Integer
            Get
                Return _hash
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return _hash <> 0
            End Get
        End Property

        Public Sub Request()
        End Sub

        Public Function Request(timeout As Integer) As Boolean
            Return IsLoaded
        End Function

        Private Function KindIs(kind As String) As Boolean
            Dim k As String = Nothing
            Return StandIn.ModelKinds.TryGetValue(_hash, k) AndAlso k = kind
        End Function

        ''' <summary>A ped model is one the stand-in made a ped of; it keeps no vehicle classes, so the vehicle kinds are all false but a train's (Models.vb).</summary>
        Public ReadOnly Property IsPed As Boolean
            Get
                Return KindIs("ped")
            End Get
        End Property

        Public ReadOnly Property IsHelicopter As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsPlane As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsBicycle As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsBike As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsTrain As Boolean
            Get
                Return StandIn.TrainModels.Contains(_hash)
            End Get
        End Property

        Public ReadOnly Property IsQuadbike As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsBoat As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>Size of the model: a ped's, a car's or a one-metre box.</summary>
        Public Function GetDimensions() As Vector3
            If KindIs("ped") Then Return New Vector3(0.6F, 0.6F, 1.8F)
            If KindIs("vehicle") Then Return New Vector3(2.0F, 4.5F, 1.5F)
            Return New Vector3(1.0F, 1.0F, 1.0F)
        End Function

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Operator =(left As Model, right As Model) As Boolean
            Return left._hash = right._hash
        End Operator

        Public Shared Operator <>(left As Model, right As Model) As Boolean
            Return left._hash <> right._hash
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Model AndAlso DirectCast(obj, Model)._hash = _hash
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return _hash
        End Function

        Public Overrides Function ToString() As String
            Dim name As String = Nothing
            If StandIn.ModelNames.TryGetValue(_hash, name) Then Return name
            Return "0x" & _hash.ToString("X8")
        End Function

    End Structure

    Public Structure RaycastResult

        Private ReadOnly _hit As Boolean
        Private ReadOnly _entity As Entity
        Private ReadOnly _coords As Vector3

        Friend Sub New(hit As Boolean, entity As Entity, coords As Vector3)
            _hit = hit
            _entity = entity
            _coords = coords
        End Sub

        Public ReadOnly Property DitHitAnything As Boolean
            Get
                Return _hit
            End Get
        End Property

        Public ReadOnly Property DitHitEntity As Boolean
            Get
                Return _entity IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property HitEntity As Entity
            Get
                Return _entity
            End Get
        End Property

        Public ReadOnly Property HitCoords As Vector3
            Get
                Return _coords
            End Get
        End Property

    End Structure

    Public NotInheritable Class World

        Private Sub New()
        End Sub

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            If Not model.IsLoaded Then Return Nothing
            Return New Ped(model, position)
        End Function

        Public Shared Function CreateVehicle(model As Model, position As Vector3, Optional heading As Single = 0.0F) As Vehicle
            Return New Vehicle(model, position, heading)
        End Function

        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If placeOnGround Then position.Z = 0.0F
            Return New Prop(model, position, dynamic)
        End Function

        Public Shared Function CreateCamera(position As Vector3, rotation As Vector3, fov As Single) As Camera
            Return New Camera(position, rotation, fov)
        End Function

        Public Shared Function AddRope(type As RopeType, position As Vector3, rotation As Vector3, length As Single, minLength As Single, breakable As Boolean) As Rope
            Return New Rope()
        End Function

        Public Shared Property RenderingCamera As Camera
            Get
                If StandIn.Rendering IsNot Nothing AndAlso Not StandIn.Cameras.Contains(StandIn.Rendering) Then StandIn.Rendering = Nothing
                Return StandIn.Rendering
            End Get
            Set(value As Camera)
                If value IsNot Nothing AndAlso Not StandIn.Cameras.Contains(value) Then value = Nothing
                If StandIn.Rendering IsNot Nothing Then StandIn.Rendering.Active = False
                StandIn.Rendering = value
                If value IsNot Nothing Then value.Active = True
            End Set
        End Property

        Private Shared Function Near(Of T As Entity)(position As Vector3, radius As Single) As T()
            Return StandIn.Entities.OfType(Of T)().Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetNearbyEntities(position As Vector3, radius As Single) As Entity()
            Return Near(Of Entity)(position, radius)
        End Function

        Public Shared Function GetNearbyPeds(ped As Ped, radius As Single) As Ped()
            If ped Is Nothing Then Return New Ped() {}
            Return Near(Of Ped)(ped.Position, radius).Where(Function(p) p IsNot ped).ToArray()
        End Function

        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Near(Of Ped)(position, radius)
        End Function

        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Near(Of Vehicle)(position, radius)
        End Function

        Public Shared Function GetNearbyProps(position As Vector3, radius As Single, model As Model) As Prop()
            Return Near(Of Prop)(position, radius).Where(Function(p) p.Model = model).ToArray()
        End Function

        Public Shared Function GetAllProps(model As Model) As Prop()
            Return StandIn.Entities.OfType(Of Prop)().Where(Function(p) p.Model = model).ToArray()
        End Function

        Public Shared Function GetDistance(origin As Vector3, destination As Vector3) As Single
            Return origin.DistanceTo(destination)
        End Function

        ''' <summary>The stand-in has no streets: the next position on a street is the point on the ground below.</summary>
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return New Vector3(position.X, position.Y, 0.0F)
        End Function

        Public Shared Function Raycast(source As Vector3, target As Vector3, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Return RaycastCapsule(source, target, 0.0F, options, ignoreEntity)
        End Function

        ''' <summary>
        ''' The nearest hit along the segment: an entity whose position lies within radius + half a metre
        ''' of it (unless the options ask for the map only), or the ground at height 0 (unless the options
        ''' leave the map out).
        ''' </summary>
        Public Shared Function RaycastCapsule(source As Vector3, target As Vector3, radius As Single, options As IntersectOptions, Optional ignoreEntity As Entity = Nothing) As RaycastResult
            Dim d As Vector3 = target - source
            Dim len As Single = d.Length()
            Dim bestT As Single = Single.MaxValue
            Dim bestEntity As Entity = Nothing
            Dim bestCoords As Vector3 = Vector3.Zero
            If len > 0.0F Then
                If options <> IntersectOptions.Map Then
                    For Each e As Entity In StandIn.Entities
                        If e Is ignoreEntity OrElse Not e.Visible Then Continue For
                        Dim w As Vector3 = e.Position - source
                        Dim t As Single = (w.X * d.X + w.Y * d.Y + w.Z * d.Z) / (len * len)
                        If t < 0.0F OrElse t > 1.0F Then Continue For
                        Dim closest As Vector3 = source + d * t
                        If closest.DistanceTo(e.Position) <= radius + 0.5F AndAlso t < bestT Then
                            bestT = t
                            bestEntity = e
                            bestCoords = closest
                        End If
                    Next
                End If
                If options = IntersectOptions.Map OrElse options = IntersectOptions.Everything Then
                    ' A capsule touches the ground when its end comes within its radius of it.
                    Dim reach As Single = If(d.Z < 0.0F, -radius, radius)
                    If (source.Z >= 0.0F) <> (target.Z + reach >= 0.0F) AndAlso d.Z <> 0.0F Then
                        Dim t As Single = System.Math.Min(1.0F, -source.Z / d.Z)
                        If t < bestT Then
                            bestT = t
                            bestEntity = Nothing
                            bestCoords = source + d * t
                        End If
                    End If
                End If
            End If
            If bestT = Single.MaxValue Then Return New RaycastResult(False, Nothing, Vector3.Zero)
            Return New RaycastResult(True, bestEntity, bestCoords)
        End Function

        Public Shared Sub DrawMarker(type As MarkerType, pos As Vector3, dir As Vector3, rot As Vector3, scale As Vector3, color As Color)
            StandIn.Markers.Add("marker " & type.ToString() & " at " & pos.ToString() & " scale " & scale.ToString() & " " & color.ToString())
        End Sub

        Public Shared Sub DrawLightWithRange(position As Vector3, color As Color, range As Single, intensity As Single)
            StandIn.Markers.Add("light at " & position.ToString() & " range " & range & " intensity " & intensity & " " & color.ToString())
        End Sub

    End Class

    Public NotInheritable Class Game

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Player As Player
            Get
                Return StandIn.ThePlayer
            End Get
        End Property

        Public Shared ReadOnly Property ScreenResolution As Size
            Get
                Return New Size(1280, 720)
            End Get
        End Property

        Public Shared ReadOnly Property FPS As Single
            Get
                Return 1000.0F / StandIn.FrameMs
            End Get
        End Property

        Public Shared ReadOnly Property LastFrameTime As Single
            Get
                Return StandIn.FrameMs / 1000.0F
            End Get
        End Property

        Public Shared Property TimeScale As Single
            Get
                Return StandIn.TimeScale
            End Get
            Set(value As Single)
                StandIn.TimeScale = value
            End Set
        End Property

        Public Shared Sub FadeScreenOut(time As Integer)
            StandIn.FadedOut = True
            StandIn.FadeEnd = StandIn.Clock + System.Math.Max(time, 0)
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer)
            StandIn.FadedOut = False
            StandIn.FadeEnd = StandIn.Clock + System.Math.Max(time, 0)
        End Sub

        ''' <summary>The on-screen keyboard: answers what the host queued with its input command, else the default text.</summary>
        Public Shared Function GetUserInput(maxLength As Integer) As String
            Return GetUserInput("", maxLength)
        End Function

        Public Shared Function GetUserInput(defaultText As String, maxLength As Integer) As String
            Dim answer As String = If(StandIn.UserInput.Count > 0, StandIn.UserInput.Dequeue(), If(defaultText, ""))
            If maxLength > 0 AndAlso answer.Length > maxLength Then answer = answer.Substring(0, maxLength)
            StandIn.Show("keyboard", "asked for text (default """ & defaultText & """, max " & maxLength & "), typed """ & answer & """")
            Return answer
        End Function

    End Class

    ''' <summary>The game's own camera: it follows the player's ped from behind.</summary>
    Public NotInheritable Class GameplayCamera

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Rotation As Vector3
            Get
                Return New Vector3(0.0F, 0.0F, StandIn.ThePlayer.Character.Heading + StandIn.GameplayRelativeHeading)
            End Get
        End Property

        Public Shared ReadOnly Property Direction As Vector3
            Get
                Dim a As Double = Rotation.Z * System.Math.PI / 180.0
                Return New Vector3(CSng(-System.Math.Sin(a)), CSng(System.Math.Cos(a)), 0.0F)
            End Get
        End Property

        Public Shared ReadOnly Property Position As Vector3
            Get
                Return StandIn.ThePlayer.Character.Position - Direction * 3.0F + Vector3.WorldUp
            End Get
        End Property

        Public Shared ReadOnly Property FieldOfView As Single
            Get
                Return 50.0F
            End Get
        End Property

        Public Shared Property RelativeHeading As Single
            Get
                Return StandIn.GameplayRelativeHeading
            End Get
            Set(value As Single)
                StandIn.GameplayRelativeHeading = value
            End Set
        End Property

        Public Shared Sub Shake(shakeType As CameraShake, amplitude As Single)
            StandIn.GameplayShake = shakeType.ToString() & " " & amplitude
        End Sub

        Public Shared Sub StopShaking()
            StandIn.GameplayShake = ""
        End Sub

    End Class

    Public NotInheritable Class Camera

        Private ReadOnly _handle As Integer
        Friend Active As Boolean
        Friend Fov As Single
        Friend PointTarget As Entity
        Friend PointOffset As Vector3
        Friend AttachTarget As Entity
        Friend AttachOffset As Vector3
        Friend ShakeState As String = ""
        Private _position As Vector3
        Private _rotation As Vector3

        Friend Sub New(position As Vector3, rotation As Vector3, fov As Single)
            _handle = StandIn.NewHandle()
            _position = position
            _rotation = rotation
            Me.Fov = fov
            StandIn.Cameras.Add(Me)
        End Sub

        Friend ReadOnly Property Handle As Integer
            Get
                Return _handle
            End Get
        End Property

        Public Property IsActive As Boolean
            Get
                Return Active
            End Get
            Set(value As Boolean)
                Active = value
            End Set
        End Property

        Public Property Position As Vector3
            Get
                If AttachTarget IsNot Nothing AndAlso AttachTarget.Exists() Then Return AttachTarget.GetOffsetInWorldCoords(AttachOffset)
                Return _position
            End Get
            Set(value As Vector3)
                _position = value
            End Set
        End Property

        ''' <summary>Where the camera looks: at the entity it points at, else along its rotation (pitch X, heading Z).</summary>
        Public Property Direction As Vector3
            Get
                If PointTarget IsNot Nothing AndAlso PointTarget.Exists() Then Return Vector3.Normalize(PointTarget.GetOffsetInWorldCoords(PointOffset) - Position)
                Dim pitch As Double = _rotation.X * System.Math.PI / 180.0
                Dim yaw As Double = _rotation.Z * System.Math.PI / 180.0
                Return New Vector3(CSng(-System.Math.Sin(yaw) * System.Math.Cos(pitch)), CSng(System.Math.Cos(yaw) * System.Math.Cos(pitch)), CSng(System.Math.Sin(pitch)))
            End Get
            Set(value As Vector3)
                value.Normalize()
                _rotation = New Vector3(CSng(System.Math.Asin(System.Math.Max(-1.0F, System.Math.Min(1.0F, value.Z))) * 180.0 / System.Math.PI), 0.0F, CSng(System.Math.Atan2(-value.X, value.Y) * 180.0 / System.Math.PI))
            End Set
        End Property

        Public Sub PointAt(target As Entity, offset As Vector3)
            PointTarget = target
            PointOffset = offset
        End Sub

        Public Sub StopPointing()
            PointTarget = Nothing
        End Sub

        Public Sub AttachTo(entity As Entity, offset As Vector3)
            AttachTarget = entity
            AttachOffset = offset
        End Sub

        Public Sub Shake(shakeType As CameraShake, amplitude As Single)
            ShakeState = shakeType.ToString() & " " & amplitude
        End Sub

        Public Sub StopShaking()
            ShakeState = ""
        End Sub

        Public Sub Destroy()
            StandIn.Cameras.Remove(Me)
            If StandIn.Rendering Is Me Then StandIn.Rendering = Nothing
            Active = False
        End Sub

        Friend Function Describe() As String
            Dim s As String = String.Format("camera {0} at {1} direction {2} fov {3}{4}", _handle, Position.ToString(), Direction.ToString(), Fov, If(Active, " active", ""))
            If StandIn.Rendering Is Me Then s &= " rendering"
            If PointTarget IsNot Nothing Then s &= " pointing at #" & PointTarget.Handle
            If AttachTarget IsNot Nothing Then s &= " attached to #" & AttachTarget.Handle
            If ShakeState <> "" Then s &= " shaking " & ShakeState
            Return s
        End Function

    End Class

    Public NotInheritable Class Blip

        Private ReadOnly _handle As Integer
        Friend ReadOnly Entity As Entity
        Friend ReadOnly Position As Vector3
        Friend NameValue As String = ""
        Friend ColorValue As BlipColor = BlipColor.White
        Friend SpriteValue As BlipSprite = BlipSprite.Standard
        Friend ScaleValue As Single = 1.0F

        Friend Sub New(entity As Entity, position As Vector3)
            _handle = StandIn.NewHandle()
            Me.Entity = entity
            Me.Position = position
            StandIn.Blips.Add(Me)
        End Sub

        Friend ReadOnly Property Handle As Integer
            Get
                Return _handle
            End Get
        End Property

        Public Property Name As String
            Get
                Return NameValue
            End Get
            Set(value As String)
                NameValue = If(value, "")
            End Set
        End Property

        Public Property Color As BlipColor
            Get
                Return ColorValue
            End Get
            Set(value As BlipColor)
                ColorValue = value
            End Set
        End Property

        Public Property Sprite As BlipSprite
            Get
                Return SpriteValue
            End Get
            Set(value As BlipSprite)
                SpriteValue = value
            End Set
        End Property

        Public Property Scale As Single
            Get
                Return ScaleValue
            End Get
            Set(value As Single)
                ScaleValue = value
            End Set
        End Property

        Public Sub Remove()
            StandIn.Blips.Remove(Me)
        End Sub

        Friend Function Describe() As String
            Dim target As String = If(Entity Is Nothing, "at " & Position.ToString(), "on " & Entity.ToString())
            Return String.Format("blip {0} {1} sprite {2} color {3} scale {4}{5}", _handle, target, SpriteValue, ColorValue, ScaleValue, If(NameValue = "", "", " name " & StandIn.Describe(NameValue)))
        End Function

    End Class

    Public NotInheritable Class Rope

        Private ReadOnly _handle As Integer

        Friend Sub New()
            _handle = StandIn.NewHandle()
            StandIn.Ropes.Add(Me)
        End Sub

        Public ReadOnly Property Handle As Integer
            Get
                Return _handle
            End Get
        End Property

    End Class

    ''' <summary>What the scripts show on the screen; the host prints each as the player would see it.</summary>
    Public NotInheritable Class UI

        Private Sub New()
        End Sub

        Public Shared Function Notify(message As String) As Integer
            StandIn.Show("notify", message)
            Return StandIn.NewHandle()
        End Function

        Public Shared Sub ShowSubtitle(message As String)
            ShowSubtitle(message, 2500)
        End Sub

        Public Shared Sub ShowSubtitle(message As String, duration As Integer)
            StandIn.Show("subtitle", message & " (" & duration & " ms)")
        End Sub

        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As Point, center As PointF, size As Size, rotation As Single, color As Color, aspectRatio As Single)
            StandIn.Drawn.Add(String.Format("texture ""{0}"" at {1},{2} size {3}x{4} for {5} ms", filename, pos.X, pos.Y, size.Width, size.Height, time))
        End Sub

    End Class

End Namespace
