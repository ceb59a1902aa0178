' Drives vehicles toward a set velocity and snapshots train carriages for rebuilding. Placement
' pushes its vehicle to a target velocity when created and adds itself to the shared _waypoints
' list. On each Run call it reapplies that velocity while the vehicle is slower, and it leaves the
' list by throwing into its own catch on timeout or on any failure. Route records a carriage's
' model, pose, paint and seated occupants. PropExplosion holds blast settings around a bomb prop
' and its owner.
Imports GTA
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class CallSiteCache
        Friend Class Placement
            Public Target As Vehicle = Nothing
            Public TargetVelocity As Vector3
            Private StartTime As DateTime
            Public IsDone As Boolean = False
            Private IsActive As Boolean = True

            ''' <summary>
            ''' The placement is added to _waypoints only after the validity check passes; on
            ''' failure it keeps Target but gets no velocity or start time and is not added.
            ''' </summary>
            Public Sub New(Veh As Vehicle, vel As Vector3)
                MyBase.New()
                Target = Veh
                If Not IsEntityValid(Target) Then Return
                TargetVelocity = vel
                Target.Velocity = TargetVelocity
                StartTime = Now

                _waypoints.Add(Me)
            End Sub

            Public Sub Run()

                Try

                    Dim currentTime As Date = Now
                    Dim elapsed As TimeSpan = currentTime.Subtract(StartTime)

                    ' After 30 seconds the vehicle is handed to TrackEntity once, and IsActive
                    ' stops that from repeating on later calls.
                    If elapsed.TotalSeconds > 30 Then
                        If Not IsEntityValid(Target) Then
                            Throw New Exception("Invalid vehicle")
                        End If
                        If IsActive Then
                            TrackEntity(Target, 20000, False)
                            IsActive = False
                        End If
                    End If

                    ' Target speeds of 0.2 or less skip velocity upkeep and the timeout. For a
                    ' target of (3,4,0), whose length is 5, a current speed of 4 gets the target
                    ' velocity reapplied, while a speed of 5 or more calls IsLedgeReachable
                    ' instead.
                    If TargetVelocity.Length() > 0.2 Then
                        Dim currentVelocity As Vector3 = Target.Velocity

                        If currentVelocity.Length() >= TargetVelocity.Length() Then
                            IsLedgeReachable(Target, 5, IntersectOptions.Everything, 0.5)
                        Else
                            Target.Velocity = TargetVelocity
                        End If

                        ' This is the timeout window in milliseconds since StartTime. With IsDone
                        ' false, 1500 ms elapsed exceeds 1000 and throws, while IsDone true allows
                        ' up to 3000 ms.
                        Dim limit As Integer = 1000
                        If IsDone Then limit = 3000

                        currentTime = Now
                        elapsed = currentTime.Subtract(StartTime)
                        If elapsed.TotalMilliseconds > limit Then
                            Throw New Exception("Timeout")
                        End If
                    End If

                    Target.ApplyForce(Vector3.WorldDown * 0.05F)
                Catch ex As Exception
                    ' Every exception ends here and unregisters the placement, including the
                    ' deliberate timeout and invalid-vehicle throws.
                    _waypoints.Remove(Me)
                End Try
            End Sub
        End Class

        Friend Class Route
            Public Model As Model, Position As Vector3, Heading As Double, Velocity As Vector3, IsFrozen As Boolean
            Public Peds As List(Of Ped), Seats As List(Of VehicleSeat), Livery As Integer, PrimaryColor As VehicleColor, SecondaryColor As VehicleColor, CustomPrimaryColor As System.Drawing.Color, CustomSecondaryColor As System.Drawing.Color

            ''' <summary>
            ''' Records what the rebuild needs before the carriage is deleted. Its occupants are
            ''' recorded with their seats, then frozen, hidden and moved 5 units down, as the older
            ''' ReplaceVehicle does; ArrangeConvoy shows and reseats them in the new carriage.
            ''' </summary>
            Public Sub New(carriage As Vehicle, train As Vehicle)
                Model = GetModel(carriage)
                Position = GetPosition(carriage)
                Heading = GetHeading(carriage)
                Velocity = GetVelocity(carriage)
                ' IsFrozen is true only when the carriage is the train entity itself.
                IsFrozen = AreSameEntity(carriage, train)
                Livery = GetLivery(carriage)
                PrimaryColor = carriage.PrimaryColor
                SecondaryColor = GetSecondaryColor(carriage)
                CustomPrimaryColor = GetCustomPrimaryColor(carriage)
                CustomSecondaryColor = GetCustomSecondaryColor(carriage)
                Peds = New List(Of Ped)
                Seats = New List(Of VehicleSeat)
                ' Scans peds within 100 units of the carriage and keeps only living ones whose
                ' current vehicle has the carriage's handle. Seats and Peds stay index-aligned
                ' because each match is appended to both together.
                For Each occupant As Ped In CType(FindNearbyPedsAt(Position, 100.0F), Ped())
                    ' A failure on one ped is swallowed so the scan goes on with the rest.
                    Try
                        If IsEntityAlive(occupant) AndAlso IsEntityAlive(GetCurrentVehicle(occupant)) AndAlso GetHandle(GetCurrentVehicle(occupant)) = GetHandle(carriage) Then
                            Seats.Add(GetVehicleSeat(occupant))
                            Peds.Add(occupant)
                            CType(GetTask(occupant), Tasks).ClearAllImmediately()
                            SetFreezePosition(occupant, True)
                            SetVisible(occupant, False)
                            occupant.Position = AddVectors(GetPosition(occupant), GetWorldDown() * 5.0F)
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End Sub
        End Class


    End Class


    Partial Public Class PropExplosion
        Public Anchor As Object = Nothing
        Private _bombEntity As Prop = Nothing
        Public Offset As Vector3
        Public Radius As Double = 50
        Public Damage As Double = 1.0
        Public Radius2 As Double = 0.1
        Public Owner As Entity = Nothing
        Public Blast As ExplosionType = ExplosionType.Rocket
        Private _hasDetonated As Boolean = False
        Private _armedAt As DateTime
        Public ExcludedHandles As New List(Of Integer)
        Public IsAudible As Boolean = False
        Private _isActive As Boolean = True

        ''' <summary>
        ''' Only the bomb prop and the owner are set here. Every other field keeps its default, such
        ''' as a radius of 50, damage of 1.0 and a rocket blast, until it is assigned.
        ''' </summary>
        Public Sub New(bomb As Prop, source As Entity)
            _bombEntity = bomb
            Owner = source
        End Sub

    End Class


End Class
End Namespace
