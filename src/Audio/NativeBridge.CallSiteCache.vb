' Helpers for train-aware vehicle lookups built on the game scripting API. CheckRecord wraps
' entity casts, attachment checks and vector arithmetic as shared helpers that take Object, while
' CallSiteCache holds per-instance vehicle lists and a waypoint list shared by all instances.
' Train handling asks the native GET_TRAIN_CARRIAGE for carriage indexes 1 through 10 and keeps
' only carriages that pass IsEntityAlive. Per-item exceptions in the loops are caught and ignored,
' so one bad waypoint or vehicle does not stop the rest.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Runtime.InteropServices
Imports GTA.NaturalMotion

Namespace Audio
Partial Public Class NativeBridge
    Partial Public Class CheckRecord
        ''' <summary>
        ''' Helpers that take Object convert it with CType to Entity, so an argument that is not an
        ''' Entity throws InvalidCastException instead of returning a default.
        ''' </summary>
        Friend Shared Sub DetachEntity(ByVal entity As Object)
            CType(entity, Entity).Detach()
        End Sub

        Friend Shared Function IsEntityAttachedTo(ByVal entity As Object, ByVal other As Object) As Boolean
            Return CType(entity, Entity).IsAttachedTo(CType(other, Entity))
        End Function

        Friend Shared Function GetEntityModel(ByVal entity As Object) As Model
            Return CType(entity, Entity).Model
        End Function

        Friend Shared Function ZeroVector() As Vector3
            Return Vector3.Zero
        End Function

        Friend Shared Function SubtractVectors(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return left - right
        End Function

        Friend Shared Function ScaleVector(ByVal vector As Vector3, ByVal factor As Single) As Vector3
            Return vector * factor
        End Function

        Friend Shared Function MaxValue(ByVal first As Single, ByVal second As Single) As Single
            Return System.Math.Max(first, second)
        End Function

        ''' <summary>
        ''' Only the entity and value are passed on; NativeBridge.SetFloatProperty decides which
        ''' property is written.
        ''' </summary>
        Friend Shared Sub SetDelay(ByVal entity As Object, ByVal value As Double)
            NativeBridge.SetFloatProperty(entity, value)
        End Sub

        Friend Shared Function NormalizeVector(ByVal vector As Vector3) As Vector3
            Return Vector3.Normalize(vector)
        End Function

        ''' <summary>
        ''' The Double factor goes unchanged to NativeBridge.WithRotation, and no multiplication
        ''' happens here.
        ''' </summary>
        Friend Shared Function ScaleVectorByDouble(ByVal vector As Vector3, ByVal factor As Double) As Vector3
            Return NativeBridge.WithRotation(vector, factor)
        End Function

        Friend Shared Sub SetEntityRotation(ByVal entity As Object, ByVal rotation As Vector3)
            CType(entity, Entity).Rotation = rotation
        End Sub
    End Class
    Partial Public Class CallSiteCache
        ''' <summary>
        ''' Runs once per type, so every instance shares one waypoint list.
        ''' </summary>
        Shared Sub New()
            CallSiteCache._waypoints = New List(Of CallSiteCache.Placement)
        End Sub

        ''' <summary>
        ''' Each list is created up front so later code can Add to it without null checks, and
        ''' _pendingTarget starts as Nothing.
        ''' </summary>
        Public Sub New()
            Me._pendingVehicles = New List(Of Vehicle)
            Me._pendingTarget = Nothing
            Me.SpawnedVehicles = New List(Of Vehicle)
            Me._indexHistory = New List(Of Integer)
            Me.CreatedVehicles = New List(Of Vehicle)
            Me._routes = New List(Of CallSiteCache.Route)
        End Sub

        ''' <summary>
        ''' Returns Nothing unless the entity passes IsValidEntity and has a train model; only then
        ''' does ArrangeConvoy get the entity as a Vehicle along with both options.
        ''' </summary>
        Public Function FindVehicleForPed(ByVal entity As Entity, ByVal driver As Ped, Optional ByVal firstOption As Boolean = False, Optional ByVal secondOption As Boolean = False) As Vehicle
            Dim vehicleModel As Model
            If Not Me.IsValidEntity(entity) Then
                Return Nothing
            End If
            vehicleModel = Me.GetModel(entity)
            If vehicleModel.IsTrain Then
                Return Me.ArrangeConvoy(CType(entity, Vehicle), driver, firstOption, secondOption)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Walking from the last index down to zero keeps the remaining indexes valid if
        ''' RunHoldTask removes the current waypoint from the shared list.
        ''' </summary>
        Public Sub ProcessWaypointsInReverse()
            Dim index As Integer
            For index = CallSiteCache._waypoints.Count - 1 To 0 Step -1
                Try
                    Me.RunHoldTask(CallSiteCache._waypoints(index))
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>
        ''' For each live train in _pendingVehicles, carriages 1 to 10 are probed, and the train is
        ''' returned when the target is the train itself or the probed carriage. The match is tested
        ''' only while a live carriage is found, so a train with no live carriages never matches. If
        ''' the target is carriage 3 of the second pending train, that train is returned.
        ''' </summary>
        Private Function FindClosestVehicle(ByVal target As Vehicle) As Vehicle
            Dim candidate As Vehicle
            Dim carriage As Vehicle
            Dim vehicleModel As Model
            Dim carriageIndex As Integer
            For Each candidate In Me._pendingVehicles
                Try
                    If Me.IsEntityAlive(candidate) Then
                        vehicleModel = Me.GetModel(candidate)
                        If vehicleModel.IsTrain Then
                            carriageIndex = 1
                            Do
                                ' The train and the carriage index are the two native arguments.
                                carriage = [Function].Call(Of Vehicle)(Hash.GET_TRAIN_CARRIAGE, New InputArgument() {Me.ToInputArgumentFromVehicle(candidate), carriageIndex})
                                If Me.IsEntityAlive(carriage) Then
                                    If Me.AreSameEntity(target, candidate) OrElse NativeBridge.IsSameEntity(target, carriage) Then
                                        Return candidate
                                    End If
                                End If
                                carriageIndex = carriageIndex + 1
                            Loop While carriageIndex <= 10
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Live carriages at indexes 1 to 10 are appended in index order and missing ones are
        ''' skipped, so fewer than ten may be added. The caller's list is not cleared first.
        ''' </summary>
        Private Sub CollectNearbyVehicles(ByVal train As Vehicle, ByRef carriages As List(Of Vehicle))
            Dim carriageIndex As Integer
            Dim carriage As Vehicle
            For carriageIndex = 1 To 10
                carriage = [Function].Call(Of Vehicle)(Hash.GET_TRAIN_CARRIAGE, New InputArgument() {Me.ToInputArgumentFromVehicle(train), carriageIndex})
                If Me.IsEntityAlive(carriage) Then
                    carriages.Add(carriage)
                End If
            Next
        End Sub

        Public _pendingTarget As Object
        Public SpawnedVehicles As List(Of Vehicle)
        ''' <summary>
        ''' Shared by all instances and filled elsewhere, then read by ProcessWaypointsInReverse.
        ''' </summary>
        Private Shared _waypoints As List(Of CallSiteCache.Placement)
        Friend Shared CachedSite As Object
    End Class
End Class
End Namespace
