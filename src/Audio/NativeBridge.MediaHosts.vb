' Static helpers on NativeBridge that keep shared lists of media hosts, check records and damage
' records, wrap several game native calls, and store positions in a text file. Each lookup scans
' its list in order and returns the first match. FindEntity differs: when nothing live matches, it
' creates a host through AddMediaHost. WriteVector appends one position per line to the file named
' by _checkSource. LoadVectors later reads those lines back, clears the area around each point and
' deletes the file. ApplyEntries and StopEntry log through WriteLog and pass file paths to
' AddMediaHost, but ApplyEntries acts only while playback is Playing.
Imports System.IO
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Scripts2

Namespace Audio
Partial Public Class NativeBridge

    Public Shared Function AddEntity(source As Object) As ScriptHost
        ' The host is added to _entities only after OpenMediaFile returns, so an exception while
        ' opening leaves the list unchanged.
        Dim r As ScriptHost = New ScriptHost
        Call OpenMediaFile(r, source)
        _entities.Add(r)
        Return r
    End Function

    Public Shared Function FindEntity(source As Object, Optional flag As Boolean = False) As ScriptHost
        Dim found As ScriptHost = Nothing
        For Each element In _entities
            ' Sources are compared by their CStr text, so different objects with the same string
            ' form match.
            If CStr(element.SourceFile) = CStr(source) Then
                ' A host with a matching source is reused only if WaitForPosition(0) or IsActive
                ' is true; other matching hosts are skipped.
                If element.WaitForPosition(0) OrElse element.IsActive Then
                    found = element
                    Exit For
                End If
            End If
        Next
        ' No live match falls back to AddMediaHost.
        If found Is Nothing Then
            found = CType(AddMediaHost(source), ScriptHost)
        End If
        Return found
    End Function

    Public Shared Function FindHandler(source As Object) As CheckRecord
        ' Returns the first record whose _first equals source by ObjectsEqual, or Nothing; unlike
        ' FindEntity it never creates a record.
        Dim found As CheckRecord = Nothing
        For Each element In _checkRecordList
            If ObjectsEqual(element._first, source) Then
                found = element
                Exit For
            End If
        Next
        Return found
    End Function

    Public Shared Sub SetFloatProperty(entity As Object, value As Double)
        Call CallNative(CType(1028689870813569457L, Hash), New InputArgument() {ToEntityArg(entity), value})
    End Sub

    Public Shared Sub WriteVector(position As Vector3)
        Try
            ' Opening with append True adds one line at the end of the file each call. Any I/O
            ' error is swallowed and that position is not written.
            Dim sw As New StreamWriter(CStr(_checkSource), True)
            ' The three coordinates are joined with the text of string 24322. LoadVectors splits
            ' lines on ';' and keeps only lines with exactly three parts.
            Dim line As String = CStr(position.X) & CStr(GetText(24322)) & CStr(FormatFloat(position.Y)) & Localization.StringTable.GetString(24322) & CStr(FormatFloat(position.Z))
            sw.WriteLine(line)
            sw.Close()
            sw.Dispose()
        Catch
        End Try
    End Sub

    Private Shared Sub LoadVectors()
        ' _checkEnabled is cleared before reading, so it stays False even when the file cannot be
        ' opened and the outer Try swallows the error.
        _checkEnabled = False
        Try
            Dim sr As New StreamReader(CStr(_checkSource))
            While Not sr.EndOfStream
                Dim line As String = sr.ReadLine
                ' Each line has its own Try, so a malformed line is skipped without stopping the
                ' rest of the file.
                Try
                    Dim parts As String() = CType(SplitString(line, New Char() {";"c}), String())
                    If parts.Count = 3 Then
                        Dim position As New Vector3(ParseSingle(parts(0)), CSng(parts(1)), ParseSingle(parts(2)))
                        ' Each stored point clears a radius of 0.25 around itself.
                        ClearAroundPosition(position, 0.25)
                    End If
                Catch
                End Try
            End While
            sr.Close()
            sr.Dispose()
            ' Deletion runs only when reading finished without an outer error; otherwise the file
            ' remains for a later call.
            DeleteFile(_checkSource)
        Catch
        End Try
    End Sub

    Public Shared Sub ApplyEntries(folder As Object, pattern As Object)
        ' When CurrentState is not Playing, the method does nothing, not even logging.
        If CurrentState = PlaybackState.Playing Then
            Call WriteLog(CStr(GetText(25184)) & CStr(pattern) & Localization.StringTable.GetString(25204) & CStr(folder) & CStr(GetText(25244)), False, True, False, "", 0)
            Try
                ' The pattern is prefixed with the text of string 25268 before files in folder are
                ' matched.
                Dim parts As String() = CType(GetFilesMatching(folder, ConcatStrings(Localization.StringTable.GetString(25268), pattern)), String())
                Dim i As Integer = 0
                While i < parts.Length
                    Dim p As String = parts(i)
                    ' Game time scale is 0 while each host is added. The restore to 1 sits outside
                    ' the Try, so it also runs after an exception.
                    SetGameTimeScale(0)
                    Call WriteLog(ConcatStrings(GetText(23530), p), True, False, False, "", 0)
                    AddMediaHost(p)
                    i += 1
                End While
            Catch e As Exception
            End Try
            SetGameTimeScale(1)
        End If
    End Sub

    Public Shared Sub StopEntry(source As Object, name As Object)
        ' Logs twice, passes name to AddMediaHost, then waits through WaitFrames(0). Errors from
        ' any of these after the first log are swallowed.
        Call WriteLog(CStr(GetText(25274)) & CStr(name), False, True, False, "", 0)
        Try
            Call WriteLog(CStr(GetText(23530)) & CStr(name), True, False, False, "", 0)
            AddMediaHost(name)
            Call WaitFrames(0)
        Catch
        End Try
    End Sub

    Public Shared Sub FadeOut(fadingOut As Boolean, Optional duration As Integer = 1000)
        If fadingOut Then
            Game.FadeScreenOut(duration)
        Else
            FadeScreenIn(duration)
        End If
    End Sub

    Public Shared Function GetStackTrace(ex As Object) As Object
        ' The result starts as the exception message. Each frame of the exception's own trace is
        ' then trimmed and appended after the text of string 25306. If anything in the Try throws,
        ' the text built so far is returned.
        Dim r As String = CStr(GetExceptionMessage(ex))
        Try
            Dim trace = New StackTrace(True)
            trace = New StackTrace(DirectCast(ex, Exception), True)
            ' An empty trace gives zero iterations and returns just the message.
            For i0 = 0 To (DirectCast(GetStackFrames(trace), IEnumerable(Of StackFrame)).Count - 1)
                r = r & CStr(GetText(25306)) & CStr(TrimString(StackFrameToString(trace.GetFrame(i0))))
            Next
        Catch
        End Try
        Return r
    End Function

    Public Shared Sub SetFlag(vehicle As Object, value As Boolean, secondValue As Boolean)
        Call CallNative(CType(17410082034936983756UL, Hash), New InputArgument() {VehicleToInputArgument(vehicle), ToBoolArg(value), secondValue})
    End Sub

    Public Shared Sub DrawMarker(position As Vector3, target As Object, Optional radius As Double = 1, Optional height As Double = 1, Optional size As Double = 1)
        ' The model hash comes from converting the text of string 4102 to an integer.
        Dim modelHash = ToInt(GetText(4102))
        ' The first point is position.Around(radius), raised height units along GetWorldUp;
        ' position itself is the second point, and size is truncated by CInt.
        DrawMarker(AddVectors(position.Around(CSng(radius)), (GetWorldUp() * CSng(height))), position, target, CInt(size), 1000, modelHash, True, True, False, True)
    End Sub

    Public Shared Sub HandleBonePed(ped As Object, kind As Integer, other As Object, Optional showMarker As Boolean = True)
        Dim target As Ped = Nothing
        ' kind 0 returns before any marker is drawn or property is set.
        If kind = 0 Then Return
        target = CType(other, Ped)
        ' When ped and other are the same, the marker is drawn with no target.
        If ObjectsEqual(ped, other) Then
            target = Nothing
        End If
        If showMarker Then
            ' A ped whose max health is above 300 is marked at its entity position; one with 200,
            ' for example, is marked at its IK_L_Foot bone.
            If GetPedMaxHealth(ped) > 300 Then
                DrawMarker(GetEntityPosition(ped), target)
            Else
                DrawMarker(GetPedBoneCoord(ped, Bone.IK_L_Foot), target)
            End If
        End If
        ' The property is set to 1 whether or not a marker was shown.
        Call SetPedPropertyInt(ped, kind, 1)
    End Sub

    Public Shared Sub UpdateAll(items As List(Of NativeWrappers))
        ' Walking backwards keeps RemoveAt(i) from shifting items that have not been visited yet.
        For i As Integer = items.Count - 1 To 0 Step -1
            Try
                items(i).ScanForTargets()
            Catch
                ' An item whose scan throws is removed from the list; a failed removal is ignored.
                Try
                    Call items.RemoveAt(i)
                Catch
                End Try
            End Try
        Next
    End Sub

    Public Shared Function RaycastBounds(entity As Object, Optional options As IntersectOptions = CType(0, IntersectOptions), Optional secondOptions As IntersectOptions = CType(0, IntersectOptions)) As RaycastResult
        Dim model As Model = GetEntityModel(entity)
        Dim dims As Vector3 = model.GetDimensions()
        Call GetEntityOffsetInWorld(entity, ScaleVector(dims, -0.5F))
        Call GetEntityOffsetInWorld(entity, dims * 0.5F)
        ' The capsule runs along the entity's front vector across its model length dims.Y, from
        ' -half to +half, with radius dims.X / 2. For example, dims (2, 5, 1.5) gives a 5-unit
        ' segment with radius 1.
        Return CastCapsuleRay(GetEntityOffsetInWorld(entity, ScaleVector(ScaleVector(GetRelativeFrontVector(), dims.Y), -0.5F)), GetEntityOffsetInWorld(entity, ScaleVector(ScaleVector(GetRelativeFrontVector(), dims.Y), 0.5F)), CSng(dims.X * 0.5), options, entity)
    End Function

    Public Shared Sub CreateProp(entity As Object, force As Vector3, Optional offset As Vector3 = Nothing, Optional boneIndex As Integer = 0, Optional forceType As Short = 1, Optional option1 As Boolean = False, Optional option2 As Boolean = False, Optional option3 As Boolean = False, Optional option4 As Boolean = False, Optional option5 As Boolean = False)
        Call CallNative(CType(14264742704217730328UL, Hash), New InputArgument() {ToEntityArg(entity), ToShortArg(forceType), force.X, ToFloatArg(force.Y), ToFloatArg(force.Z), ToFloatArg(offset.X), offset.Y, ToFloatArg(offset.Z), ToIntArg(boneIndex), ToBoolArg(option1), ToBoolArg(option2), option3, ToBoolArg(option4), ToBoolArg(option5)})
    End Sub

    Public Shared Sub SetLocation(entity As Object, position As Vector3, Optional clearArea As Boolean = False)
        ' The three True flags are fixed; only clearArea varies between calls.
        Call CallNative(CType(469568048723526251L, Hash), New InputArgument() {ToEntityArg(entity), ToFloatArg(position.X), ToFloatArg(position.Y), position.Z, ToBoolArg(True), ToBoolArg(True), ToBoolArg(True), ToBoolArg(clearArea)})
    End Sub

    Private Shared Function FindItem(source As Object) As DamageRecord
        ' Returns the first record whose Subject matches by ObjectsEqual, or Nothing when there is
        ' none.
        Dim found As DamageRecord = Nothing
        For Each element In _damageRecords
            If ObjectsEqual(element.Subject, source) Then
                found = element
                Exit For
            End If
        Next
        Return found
    End Function

End Class
End Namespace
