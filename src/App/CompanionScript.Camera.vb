Imports GTA
Imports GTA.Math

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Private Shared _random As Object
    Private _camera As Object
    Private _cameraPosition As Vector3
    Private _stateStart As DateTime
    Private _phaseStart As DateTime
    Private _smoothedDistance As Double
    Private _mode As Byte
    Private _state As Byte
    Private _retryCount As Byte

#Region "Camera"

    Private Sub UpdateCamera()
        Dim elapsed As TimeSpan
        Dim phaseTime As Double
        Dim switched As Boolean
        Dim turn As Double
        Dim distance As Double
        Dim current As DateTime

        ' Clearing the field lets the next valid job create a fresh camera on the idle check.
        If _currentJob Is Nothing OrElse Not IsJobReady(_currentJob, True) Then
            If _camera IsNot Nothing Then
                RenderJobCamera(Nothing)
                DestroyJobCamera(_camera)
                _camera = Nothing
            End If
            Return
        End If

        current = GetCurrentTime()
        elapsed = current.Subtract(DirectCast(_currentJob, CameraTarget)._lastUpdate)
        ' The camera logic runs only once the job's last update is more than 3938 ms old; while
        ' the group is active, nothing here runs.
        If elapsed.TotalMilliseconds <= 3938 Then Return

        If _camera Is Nothing Then
            _smoothedDistance = Audio.NativeBridge.GetHeading(DirectionOfRotation(GetEntityRotationOf(DirectCast(_currentJob, CameraTarget).PrimaryEntity)))
            _cameraPosition = SumVectors(GetJobAnchorPosition(_currentJob) + ScaleBy(DirectionOfHeading(_smoothedDistance + 20 * DirectCast(_random, Random).NextDouble()), CSng(3 + NextRandomFraction(_random))), ScaleBy(GetUpDirection(), CSng(NextRandomFraction(_random))))
            _cameraPosition = CType(PullInFromMap(_cameraPosition, GetJobAnchorPosition(_currentJob)), Vector3)
            _camera = World.CreateCamera(_cameraPosition, GetGameplayCameraRotation(), 50)
            _mode = 0
            _state = 0
            _retryCount = 0
            _phaseStart = GetCurrentTime()
            _stateStart = Now
            ' The creation frame ends here; aiming and shot changes start on the next call.
            Return
        End If

        SetCameraPosition(_camera, _cameraPosition)

        current = GetCurrentTime()
        elapsed = current.Subtract(DirectCast(_currentJob, CameraTarget)._lastUpdate)
        If elapsed.TotalMilliseconds < 2443.5 Then
            _state = 0
            _phaseStart = GetCurrentTime()
            _stateStart = Now
        End If

        current = GetCurrentTime()
        elapsed = current.Subtract(DirectCast(_currentJob, CameraTarget)._lastUpdate)
        ' While the last update is under 7000 ms old, the phase timer restarts every frame, so the
        ' phase timeouts below cannot elapse.
        If elapsed.TotalMilliseconds < 7000 Then
            _phaseStart = Now
        End If

        current = GetCurrentTime()
        elapsed = current.Subtract(_phaseStart)
        phaseTime = elapsed.TotalMilliseconds
        switched = False

        ' After four switches the count stops growing, because this branch wins, and the shot
        ' stays in state 1 for good.
        If _retryCount > 3 Then
            _state = 1
            PointJobCameraAt(_camera, DirectCast(_currentJob, CameraTarget).PrimaryEntity)
        ElseIf _state = 0 Then
            PointJobCameraAt(_camera, DirectCast(_currentJob, CameraTarget).PrimaryEntity)
            ' State 0 runs once for 1556 ms. After that, states 1 (778 ms) and 2 (1089.2 ms)
            ' alternate.
            If Not (phaseTime <= 1556) Then
                _phaseStart = GetCurrentTime()
                _stateStart = GetCurrentTime()
                _state = 1
                _retryCount += CByte(1)
                StopJobCameraPointing(_camera)
            End If
        ElseIf _state = 1 Then
            RenderJobCamera(Nothing)
            PointJobCameraAt(_camera, DirectCast(GetGamePlayer(), Player).Character)
            If Not (phaseTime <= 778) Then
                _phaseStart = GetCurrentTime()
                _stateStart = GetCurrentTime()
                switched = True
                _state = 2
                _retryCount += CByte(1)
                StopJobCameraPointing(_camera)
            End If
        Else
            PointJobCameraAt(_camera, DirectCast(_currentJob, CameraTarget).PrimaryEntity)
            If Not (phaseTime <= 1089.2) Then
                _phaseStart = Now
                _stateStart = GetCurrentTime()
                switched = True
                _state = 1
                _retryCount += CByte(1)
                StopJobCameraPointing(_camera)
            End If
        End If

        current = GetCurrentTime()
        elapsed = current.Subtract(_stateStart)
        ' After the first turn, modes 1 and 2 alternate. From a value of 100, the turns give 55,
        ' 145, 10, then 100 again, before jitter.
        If elapsed.TotalMilliseconds > 2000 OrElse switched Then
            _stateStart = GetCurrentTime()
            _phaseStart = Now

            If _mode = 0 Then
                _mode = 1
                turn = 45
            ElseIf _mode = 1 Then
                _mode = 2
                turn = -90
            ElseIf _mode = 2 Then
                _mode = 1
                turn = 135
            End If

            _smoothedDistance -= turn + DirectCast(_random, Random).Next(-10, 11) * NextRandomFraction(_random) * 0.2

            ' The distance is 4 unless the group is walking or running (10) or driving or flying
            ' (15).
            distance = 4
            Select Case DirectCast(_currentJob, CameraTarget).Phase
                Case CameraTarget.CarrierMode.Walking, CameraTarget.CarrierMode.Running
                    distance = 10
                Case CameraTarget.CarrierMode.Driving, CameraTarget.CarrierMode.Flying
                    distance = 15
            End Select

            _cameraPosition = SumVectors(SumVectors(GetEntityPositionOf(DirectCast(_currentJob, CameraTarget).PrimaryEntity), ScaleBy(DirectionOfHeading(_smoothedDistance), CSng(distance + NextRandomFraction(_random)))), ScaleBy(ScaleBy(ScaleBy(GetUpDirection(), RandomBetween(_random, -1, 2)), CSng(NextRandomFraction(_random))), 0.5F))
            _cameraPosition = CType(PullInFromMap(_cameraPosition, GetJobAnchorPosition(_currentJob)), Vector3)
        End If

        ' State 1 returns before the final call, so that call runs only in states 0 and 2.
        If _state = 1 Then Return
        RenderJobCamera(_camera)
    End Sub

#End Region

    Friend Shared Sub RenderJobCamera(ByVal camera As Object)
        World.RenderingCamera = DirectCast(camera, Camera)
    End Sub

    Friend Shared Sub DestroyJobCamera(ByVal camera As Object)
        DirectCast(camera, Camera).Destroy()
    End Sub

    Friend Shared Function GetEntityRotationOf(ByVal entity As Object) As Vector3
        Return GetEntityRotation(entity)
    End Function

    Friend Shared Function DirectionOfRotation(ByVal rotation As Vector3) As Vector3
        Return Audio.NativeBridge.RotationToDirection(rotation)
    End Function

    Friend Shared Function GetJobAnchorPosition(ByVal job As Object) As Vector3
        Return DirectCast(job, CameraTarget).GetFirstAnchorPosition()
    End Function

    Friend Shared Function ScaleBy(ByVal vector As Vector3, ByVal factor As Single) As Vector3
        Return ScaleVector(vector, factor)
    End Function

    Friend Shared Function DirectionOfHeading(ByVal heading As Double) As Vector3
        Return Audio.NativeBridge.FromHeading(heading)
    End Function

    Friend Shared Function NextRandomFraction(ByVal generator As Object) As Double
        Return DirectCast(generator, Random).NextDouble()
    End Function

    Friend Shared Function GetUpDirection() As Vector3
        Return GetWorldUp()
    End Function

    Friend Shared Function RandomBetween(ByVal generator As Object, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Return RandomNext(generator, minValue, maxValue)
    End Function

    ''' <summary>
    ''' Pulls the camera point in to the first map hit between the target and the camera, so the
    ''' view is not blocked.
    ''' </summary>
    Friend Shared Function PullInFromMap(ByVal position As Vector3, ByVal target As Vector3) As Object
        Dim hit As RaycastResult = World.Raycast(target, position, IntersectOptions.Map)
        If hit.DitHitAnything Then
            Return hit.HitCoords
        End If
        Return position
    End Function

    Friend Shared Function GetGameplayCameraRotation() As Vector3
        Return GameplayCamera.Rotation
    End Function

    Friend Shared Sub SetCameraPosition(ByVal camera As Object, ByVal position As Vector3)
        DirectCast(camera, Camera).Position = position
    End Sub

    Friend Shared Sub PointJobCameraAt(ByVal camera As Object, ByVal entity As Object)
        DirectCast(camera, Camera).PointAt(DirectCast(entity, Entity), New Vector3())
    End Sub

    ''' <summary>
    ''' Each shot change drops the old aim before the next PointAt.
    ''' </summary>
    Friend Shared Sub StopJobCameraPointing(ByVal camera As Object)
        DirectCast(camera, Camera).StopPointing()
    End Sub

    Friend Shared Function GetEntityPositionOf(ByVal entity As Object) As Vector3
        Return GetPosition(entity)
    End Function

End Class
End Namespace
