Namespace Audio
Partial Public Class NativeBridge

    Partial Public Class FormationGroup

        Public Class MenuCell


            Public _payload As Object

            Public Id As Integer

            Public _label As Object

            Public _isActive As Boolean

            Public _isLocked As Boolean

            Public Sub New(id As Integer, payload As Object, label As Object, isActive As Boolean, isLocked As Boolean)
                Me.Id = id
                _payload = payload
                _label = label
                _isActive = isActive
                _isLocked = isLocked
            End Sub

        End Class


        Public Class MarkerGroup

            Public _first As Object

            Public _last As Object

            Public _nodes As List(Of MenuCell)

            Public _index As Integer

            Public Sub New(name As Object, owner As Object)
                _last = name
                _first = owner
                _nodes = New List(Of MenuCell)
            End Sub

            ''' <summary>
            ''' Steps forward. Past the end it either wraps to 0 or stays on the last cell. On an
            ''' empty list without wrap, _index becomes -1, which GetCurrentNode handles through its
            ''' empty check.
            ''' </summary>
            Public Sub Iterate(wrap As Boolean)
                _index += 1
                If _index >= CountNodes(_nodes) Then
                    If wrap Then
                        _index = 0
                    Else
                        _index = CountNodes(_nodes) - 1
                    End If
                End If
                ' Saves after every step, even when the index did not change. _first must hold a
                ' FormationGroup or the cast throws.
                ReleaseGroup(Me._first)
            End Sub

            ''' <summary>
            ''' Steps back. Below 0 it either wraps to the last cell or stays at 0. On an empty list
            ''' with wrap, _index becomes -1.
            ''' </summary>
            Public Sub IterateBackward(wrap As Boolean)
                _index -= 1
                If _index < 0 Then
                    If wrap Then
                        _index = _nodes.Count - 1
                    Else
                        _index = 0
                    End If
                End If
                ReleaseGroup(Me._first)
            End Sub


            Public Function GetCurrentNode() As NativeBridge.FormationGroup.MenuCell
                ' Guards the empty list. Otherwise _index must be within 0 to Count - 1, which the
                ' two step methods keep for a non-empty list.
                If _nodes.Count = 0 Then
                    Return Nothing
                End If

                Return _nodes.Item(_index)
            End Function

            ''' <summary>
            ''' Sets _index to the first cell whose Id matches and saves. If no cell matches,
            ''' nothing changes and nothing is saved.
            ''' </summary>
            Public Sub RemoveNode(cellId As Integer)
                Dim cell As NativeBridge.FormationGroup.MenuCell

                For Each cell In _nodes
                    If cell.Id = cellId Then
                        _index = _nodes.IndexOf(cell)
                        ReleaseGroup(Me._first)
                        Exit For
                    End If
                Next
            End Sub

            Friend Shared Function CountNodes(list As Object) As Integer
                Return DirectCast(list, List(Of MenuCell)).Count
            End Function

            Friend Shared Sub ReleaseGroup(group As Object)
                DirectCast(group, FormationGroup).SaveCellValues()
            End Sub
        End Class


        Friend Shared InstanceCache As Object

        ''' <summary>
        ''' Groups sit on a circle around (0.5, 0.5), with heading angles spaced by 360 / group
        ''' count and starting at Radius. Example: 4 groups with Radius 0 use headings 0, 90, 180
        ''' and 270. Returns the position of the first group holding a cell with memberId, or the
        ''' zero vector if no group has one.
        ''' </summary>
        Public Function GetFormationOffset(memberId As Integer) As Object

            Dim offsetX As Double
            Dim offsetY As Double
            Dim angleStep As Double
            Dim angle As Double
            Dim baseOffset As GTA.Math.Vector3
            Dim scale As Double
            Dim scaleX As Double
            Dim direction As GTA.Math.Vector3
            Dim position As GTA.Math.Vector3
            Dim group As NativeBridge.FormationGroup.MarkerGroup
            Dim cell As NativeBridge.FormationGroup.MenuCell

            offsetX = 0.5
            offsetY = 0.5
            ' With no groups this divides a Double by zero and gives Infinity without raising. The
            ' loop then never runs and the zero vector is returned.
            angleStep = 360.0 / CountMembers(Me.Members)
            angle = Me.Radius
            baseOffset = New GTA.Math.Vector3(CSng(offsetX), CSng(offsetY), 0.0F)
            ' scale and scaleX stay 1, so direction keeps the unit length that FromHeading
            ' produces.
            scale = 1.0
            scaleX = 1.0
            For Each group In Me.Members
                direction = ScaleVector3(NativeBridge.FromHeading(angle), CSng(scale))
                direction.X = CSng(direction.X * scaleX)
                position = AddVector3(baseOffset, direction)
                ' Advances the angle before checking the group's cells, so group k always gets
                ' start + k * angleStep.
                angle += angleStep
                For Each cell In group._nodes
                    If cell.Id = memberId Then
                        Return New GTA.Math.Vector3(position.X, position.Y, 0.0F)
                    End If
                Next
            Next
            Return New GTA.Math.Vector3(0.0F, 0.0F, 0.0F)
        End Function

        Friend Shared Function IsInstanceNull() As Boolean
            Return InstanceCache Is Nothing
        End Function

        Friend Shared Function GetInstance() As NativeBridge.FormationGroup
            Return DirectCast(InstanceCache, NativeBridge.FormationGroup)
        End Function

        Friend Shared Sub ReinitializeBootstrap()
            Global.k.Bootstrap.gbi()
        End Sub

        Friend Shared Function DefaultColor() As System.Drawing.Color
            Return System.Drawing.Color.White
        End Function

        Friend Shared Function LookupValue(key As Integer) As Object
            Return Localization.StringTable.GetString(key)
        End Function

        Friend Shared Function MakeColor(alpha As Integer, red As Integer, green As Integer, blue As Integer) As System.Drawing.Color
            Return System.Drawing.Color.FromArgb(alpha, red, green, blue)
        End Function

        ''' <summary>
        ''' Text mode compares case-insensitively using the current culture, Binary compares by
        ''' character code. Returns -1, 0 or 1.
        ''' </summary>
        Friend Shared Function CompareStrings(left As Object, right As Object, textCompare As Boolean) As Integer
            Return StrComp(DirectCast(left, String), DirectCast(right, String), If(textCompare, CompareMethod.Text, CompareMethod.Binary))
        End Function

        Friend Shared Function CreateObject() As Object
            Return NativeBridge.BuildStatusText()
        End Function

        Friend Shared Function ConcatStrings(first As Object, second As Object) As Object
            Return DirectCast(first, String) & DirectCast(second, String)
        End Function

        Friend Shared Function CountMembers(list As Object) As Integer
            Return DirectCast(list, List(Of MarkerGroup)).Count
        End Function

        Friend Shared Function ToStringValue(value As Integer) As Object
            Return CStr(value)
        End Function

        Friend Shared Function ConcatThree(first As Object, second As Object, third As Object) As Object
            Return DirectCast(first, String) & DirectCast(second, String) & DirectCast(third, String)
        End Function

        Friend Shared Sub SendMessage(target As Object, section As Object, key As Object, value As Object)
            DirectCast(target, App.Ini.IniFile).WriteString(DirectCast(section, String), DirectCast(key, String), DirectCast(value, String))
        End Sub

        Friend Shared Function CountNodes(list As Object) As Integer
            Return DirectCast(list, List(Of MenuCell)).Count
        End Function

        Friend Shared Sub ShowSubtitle(text As Object)
            GTA.UI.ShowSubtitle(DirectCast(text, String))
        End Sub

        Friend Shared Function GetFirstScriptValue(item As Object) As Object
            Return DirectCast(item, ReportDocument.ReportItem).CheckPrimaryReady()
        End Function

        Friend Shared Function ToBool(value As Object) As Boolean
            Return CBool(value)
        End Function

        Friend Shared Function GetSecondScriptValue(item As Object) As Object
            Return DirectCast(item, ReportDocument.ReportItem).CheckSecondaryReady()
        End Function

        Friend Shared Function GetThirdScriptValue(item As Object) As Object
            Return DirectCast(item, ReportDocument.ReportItem).CheckAnyReady()
        End Function

        Friend Shared Function ZeroVector3() As GTA.Math.Vector3
            Return GTA.Math.Vector3.Zero
        End Function

        Friend Shared Function NotEqualVector3(left As GTA.Math.Vector3, right As GTA.Math.Vector3) As Boolean
            Return left <> right
        End Function

        Friend Shared Sub SetTimeScale(value As Single)
            GTA.Game.TimeScale = value
        End Sub

        Friend Shared Sub ResetAll()
            NativeBridge.ResetPedSettings()
        End Sub

        Friend Shared Sub SetProjectError(ex As Object)
            Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(DirectCast(ex, Exception))
        End Sub

        Friend Shared Sub SetFlag(value As Boolean)
            NativeBridge.ToggleOverlayMode(value)
        End Sub

        Friend Shared Function GetScreenResolution() As System.Drawing.Size
            Return GTA.Game.ScreenResolution
        End Function

        Friend Shared Function HasPendingState() As Boolean
            Return NativeBridge.IsInputEnabled()
        End Function

        Friend Shared Function SubtractVector3(left As GTA.Math.Vector3, right As GTA.Math.Vector3) As GTA.Math.Vector3
            Return left - right
        End Function

        Friend Shared Function NormalizeVector3(vector As GTA.Math.Vector3) As GTA.Math.Vector3
            Return GTA.Math.Vector3.Normalize(vector)
        End Function

        Friend Shared Function GetVectorHeading(vector As GTA.Math.Vector3) As Double
            Return NativeBridge.GetHeading(vector)
        End Function

        Friend Shared Function ScaleVector3(vector As GTA.Math.Vector3, factor As Single) As GTA.Math.Vector3
            Return vector * factor
        End Function

        Friend Shared Function AddVector3(left As GTA.Math.Vector3, right As GTA.Math.Vector3) As GTA.Math.Vector3
            Return left + right
        End Function

        Friend Shared Function ScaleVector2(vector As GTA.Math.Vector2, factor As Single) As GTA.Math.Vector2
            Return vector * factor
        End Function

        Friend Shared Function SubtractVector2(left As GTA.Math.Vector2, right As GTA.Math.Vector2) As GTA.Math.Vector2
            Return left - right
        End Function

        Friend Shared Function ToVector3FromDouble(heading As Double) As GTA.Math.Vector3
            Return NativeBridge.FromHeading(heading)
        End Function

        Friend Shared Function CalculateRatio(first As Double, second As Double) As Double
            Return NativeBridge.GetAngleDifference(first, second)
        End Function

        Friend Shared Function AbsoluteValue(value As Double) As Double
            Return Math.Abs(value)
        End Function

        Friend Shared Sub SetMemberFlag(kind As ControlId, value As Boolean)
            NativeBridge.SetOverlayKind(kind, value)
        End Sub

        Friend Shared Sub DrawBox(x As Double, y As Double, width As Double, height As Double, color As System.Drawing.Color)
            Overlay.Menu.DrawRectangle(x, y, width, height, color)
        End Sub

        Friend Shared Sub IterateMember(group As Object, wrap As Boolean)
            DirectCast(group, MarkerGroup).Iterate(wrap)
        End Sub

        Friend Shared Function GetCurrentNode(group As Object) As Object
            Return DirectCast(group, MarkerGroup).GetCurrentNode()
        End Function

        Friend Shared Function ReplaceText(text As Object, oldValue As Object, newValue As Object) As Object
            Return DirectCast(text, String).Replace(DirectCast(oldValue, String), DirectCast(newValue, String))
        End Function

        Friend Shared Function EqualVector2(left As GTA.Math.Vector2, right As GTA.Math.Vector2) As Boolean
            Return left = right
        End Function

        Friend Shared Function NotEqualVector2(left As GTA.Math.Vector2, right As GTA.Math.Vector2) As Boolean
            Return left <> right
        End Function

        Friend Shared Function FloatToString(value As Single) As Object
            Return CStr(value)
        End Function

    End Class


    Private Class ActiveEntry

        Public _position As GTA.Math.Vector3
        Public _label As Object

        Public Sub New(position As GTA.Math.Vector3, Optional label As String = "x")
            Me._label = Localization.StringTable.GetString(24054)
            Me._position = position
            Me._label = label
            ' Every new entry adds itself to the shared list.
            NativeBridge._blockRecordList.Add(Me)
        End Sub

    End Class

    Partial Public Class CheckRecord
        Public _first As Object
        Dim _second As Object
        Public _isBound As Boolean
        Dim _length As Double

        Public Sub New(first As GTA.Entity, second As GTA.Entity, length As Double)
            Me._first = Nothing
            Me._second = Nothing
            Me._isBound = False
            Me._first = first
            Me._second = second
            Me._length = length
            ' Unfreezes only the first entity so velocity changes can move it. The second entity's
            ' freeze state is not touched.
            SetFrozen(Me._first, False)
            ' Every new record registers itself in the shared list.
            NativeBridge._checkRecordList.Add(Me)
        End Sub

        Public Sub ApplyForces()
            Dim firstPosition As GTA.Math.Vector3
            Dim direction As GTA.Math.Vector3
            Dim secondVelocity As GTA.Math.Vector3
            Dim pull As GTA.Math.Vector3
            Dim firstModel As GTA.Model
            Dim firstOffset As GTA.Math.Vector3
            Dim secondModel As GTA.Model

            If Me._isBound Then
                Return
            End If

            firstPosition = GetPosition(Me._first)
            ' Binds once the two are within 2 units or touching. Touch is tested both ways round,
            ' so a contact seen from either entity counts.
            If firstPosition.DistanceTo(GetPosition(Me._second)) < 2.0F OrElse IsTouching3(Me._first, Me._second) OrElse DirectCast(Me._second, GTA.Entity).IsTouching(DirectCast(Me._first, GTA.Entity)) Then
                ' Copies the second entity's velocity onto the first, so the first stops moving at
                ' the pull speed before it is attached.
                SetVelocity(Me._first, GetVelocity(Me._second))
                ' Clears any earlier attachment of the first entity so it can be attached to the
                ' second.
                If IsAttached5(Me._first) Then
                    DetachEntity(Me._first)
                End If
                ' If the pair is already attached in either direction, no second attachment is
                ' made. The sign flip and the bound flag still run below.
                If Not IsEntityAttachedTo(Me._first, Me._second) AndAlso Not IsEntityAttachedTo(Me._second, Me._first) Then
                    firstModel = GetEntityModel(Me._first)
                    ' Offsets along the model's length (Y) by 0.52 of its size, with the sign from
                    ' _checkIdShort. Example: a model 4 units long with sign 1 gives Y = -2.08.
                    firstOffset = New GTA.Math.Vector3(0.0F, CSng(firstModel.GetDimensions().Y * -0.52 * NativeBridge._checkIdShort), 0.0F)
                    secondModel = GetEntityModel(Me._second)
                    NativeBridge.AttachEntityAtOffset(Me._first, Me._second, 0, 0, firstOffset, New GTA.Math.Vector3(0.0F, CSng(secondModel.GetDimensions().Y * -0.52 * NativeBridge._checkIdShort), 0.0F), ZeroVector(), False, 0.0, False, True, False, 0)
                End If
                ' Switches the shared sign between 1 and -1 on every bind, so each bind uses the
                ' opposite sign from the one before. Any value other than 1 becomes 1.
                If NativeBridge._checkIdShort <> 1 Then
                    NativeBridge._checkIdShort = 1
                Else
                    NativeBridge._checkIdShort = -1
                End If
                ' Once set, ApplyForces returns at the top. Release sets the same flag, so it also
                ' stops the pull, without attaching.
                Me._isBound = True
            Else
                ' Here the distance is at least 2, so the difference is never zero and Normalize
                ' gets a non-zero vector.
                direction = GTA.Math.Vector3.Normalize(SubtractVectors(GetPosition(Me._second), GetPosition(Me._first)))
                secondVelocity = GetVelocity(Me._second)
                ' Pull speed is 50 plus the second entity's speed, so the first can close on a
                ' moving target. Example: second moving at 10 gives a pull of length 60.
                pull = ScaleVector(direction, 50.0F + secondVelocity.Length())
                ' Never passes less than 80. Example: a pull of length 60 passes 80, a pull of 95
                ' passes 95.
                SetDelay(Me._first, MaxValue(80.0F, pull.Length()))
                SetVelocity(Me._first, pull)
                ' Scaling by 0.0 makes this always a zero vector, whatever the pull is.
                SetEntityRotation(Me._first, ScaleVectorByDouble(NormalizeVector(pull), 0.0))
            End If

        End Sub

        Public Sub Release()
            Me._isBound = True
        End Sub

        Friend Shared Sub SetFrozen(entity As Object, frozen As Boolean)
            DirectCast(entity, GTA.Entity).FreezePosition = frozen
        End Sub

        Friend Shared Function GetPosition(entity As Object) As GTA.Math.Vector3
            Return DirectCast(entity, GTA.Entity).Position
        End Function

        Friend Shared Function IsTouching3(entity As Object, other As Object) As Boolean
            Return DirectCast(entity, GTA.Entity).IsTouching(DirectCast(other, GTA.Entity))
        End Function

        Friend Shared Function GetVelocity(entity As Object) As GTA.Math.Vector3
            Return DirectCast(entity, GTA.Entity).Velocity
        End Function

        Friend Shared Sub SetVelocity(entity As Object, velocity As GTA.Math.Vector3)
            DirectCast(entity, GTA.Entity).Velocity = velocity
        End Sub

        Friend Shared Function IsAttached5(entity As Object) As Boolean
            Return DirectCast(entity, GTA.Entity).IsAttached()
        End Function

    End Class

End Class
End Namespace
