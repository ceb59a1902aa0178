' Collects integer codes from semicolon-separated text files kept beside the running script into
' three lists, and supplies shared helpers that wrap file, string and game-entity calls behind
' Object-typed parameters. The constructor makes the shared startup call, creates empty lists and
' stores the script name as the base path. LoadHandleFiles then fills the lists from files found
' by two name patterns in the base path's folder, plus one file whose path is the base path with a
' fixed suffix. The shared _activeStore field holds the session that HasNoActiveStore and
' GetActiveStore report. The nested CombatGroup keeps per-target state and picks between a
' remembered candidate and the current one.
Imports System.IO
Imports GTA

Namespace Scripts2
    Partial Public Class ScriptHost

        Partial Public Class PedSession

            ''' <summary>
            ''' Codes read from files matching the first pattern in LoadHandleFiles. Each value
            ''' appears at most once, in the order it was first found.
            ''' </summary>
            Public _primaryCodes As List(Of Integer)
            ''' <summary>
            ''' Codes read from files matching the second pattern, kept unique in the same way.
            ''' </summary>
            Public _knownKeys As List(Of Integer)
            ''' <summary>
            ''' Codes read from the single suffixed file next to the base path.
            ''' </summary>
            Public _knownHandles As List(Of Integer)
            ''' <summary>
            ''' Typed as Object and cast to PedSession by GetActiveStore. HasNoActiveStore treats
            ''' Nothing as having no active session.
            ''' </summary>
            Friend Shared _activeStore As Object

            ''' <summary>
            ''' The handle files are named from _basePath, the script's name, as its settings file
            ''' is.
            ''' </summary>
            Public Sub New()
                ' The shared call runs before any list exists. All lists start empty, so
                ' LoadHandleFiles has to run after construction before the code lists hold
                ' anything.
                ReleaseResources()
                _primaryCodes = New List(Of Integer)
                _knownKeys = New List(Of Integer)
                _knownHandles = New List(Of Integer)
                _pendingEvents = New List(Of CombatGroup)
                _holdCodes = New List(Of Integer)
                _despawnedHandles = New List(Of Integer)
                _pendingKeys = New List(Of Integer)
                _pressedKeys = New List(Of Integer)
                ' The script name, stored as Object. LoadHandleFiles uses it both for its
                ' directory part and as a prefix for a file path.
                _basePath = AcquireSession()
            End Sub

            ''' <summary>
            ''' Makes three independent passes, and each one feeds a single list. Every text is
            ''' split on ';', each token is trimmed and parsed, and a value is added only if it is
            ''' not already present. For example, "12; 7;x;12" adds 12 and 7 once and skips x. The
            ''' lists are never cleared, so a second call merges new values into the existing ones.
            ''' </summary>
            Private Sub LoadHandleFiles()

                Dim sr As StreamReader = Nothing

                Try

                    ' The folder comes from the base path, and the search pattern comes from the
                    ' string table. If the listing throws, the outer Catch skips this whole pass.
                    Dim files As FileInfo() = New DirectoryInfo(Path.GetDirectoryName(_basePath)).
                     GetFiles(GetResourceString(47422))

                    For i As Integer = 0 To files.Length - 1
                        Try

                            sr = New StreamReader(files(i).FullName)


                            Dim vals As String

                            vals = sr.ReadToEnd()
                            ' The reader is closed straight after ReadToEnd, so the file is not
                            ' held open while its tokens are parsed.
                            sr.Close()
                            sr.Dispose()


                            Dim output As String()

                            ' The one-character string is converted to a Char separator. A
                            ' trailing ';' or a blank gives an empty token, which fails TryParse
                            ' and is dropped.
                            output = vals.Split(";")
                            Dim diff As Integer
                            For o As Integer = 0 To output.Length - 1

                                If Integer.
             TryParse(output(o).Trim(), diff) Then


                                    ' Contains is a linear scan that keeps the list free of
                                    ' duplicates. The cost grows with the number of codes already
                                    ' loaded.
                                    If Not _primaryCodes.Contains(diff) Then

                                        _primaryCodes.Add(diff)

                                    End If
                                End If
                            Next

                        Catch ex As Exception
                            ' A failure in one file closes its reader and moves on to the next
                            ' file. Values that file added before the failure stay in the list.
                            If sr IsNot Nothing Then
                                Try


                                    sr.Close()
                                    sr.Dispose()


                                Catch

                                End Try
                            End If


                        End Try

                    Next
                Catch
                    ' This handler is reached when the directory listing itself fails. The reader
                    ' variable may still refer to an earlier file.
                    If sr IsNot Nothing Then
                        Try
                            sr.Close()
                            sr.Dispose()
                        Catch

                        End Try
                    End If

                End Try

                ' Cleared so that the second pass's handlers do not act on a reader from the first
                ' pass.
                sr = Nothing

                Try
                    ' Works the same way as the first pass, but looks the pattern up in the string
                    ' table directly instead of through GetResourceString.
                    Dim files12 As FileInfo() = New DirectoryInfo(Path.
                    GetDirectoryName(_basePath)).
                     GetFiles(Localization.StringTable.GetString(47438))

                    For i As Integer = 0 To files12.Length - 1

                        Dim file As FileInfo = files12(i)

                        Try
                            sr = New StreamReader(file.FullName)


                            Dim vals As String

                            vals = sr.ReadToEnd()
                            sr.Close()
                            sr.Dispose()


                            Dim output As String()

                            output = vals.Split(";")
                            Dim model As Integer
                            For o As Integer = 0 To output.Length - 1

                                If Integer.
             TryParse(output(o).Trim(), model) Then

                                    If Not _knownKeys.Contains(model) Then


                                        _knownKeys.Add(model)

                                    End If
                                End If
                            Next

                        Catch ex As Exception
                            If sr IsNot Nothing Then
                                Try
                                    sr.Close()
                                    sr.Dispose()
                                Catch

                                End Try
                            End If

                        End Try
                    Next
                Catch
                    If sr IsNot Nothing Then
                        Try
                            sr.Close()
                            sr.Dispose()
                        Catch

                        End Try
                    End If

                End Try


                Dim sr2 As StreamReader = Nothing
                Try
                    ' The suffix is appended to the base path with no separator added. If the file
                    ' is missing, the exception is caught and _knownHandles stays as it was.
                    sr2 = New StreamReader(DirectCast(_basePath, String) & DirectCast(GetResourceString(47404), String))
                    Dim Vals2 As String

                    Vals2 = sr2.ReadToEnd()
                    sr2.Close()
                    sr2.Dispose()


                    Dim output2 As String()

                    output2 = Vals2.Split(";")
                    Dim model2 As Integer
                    For o As Integer = 0 To output2.Length - 1

                        If Integer.
                    TryParse(output2(o).Trim(), model2) Then

                            If Not _knownHandles.Contains(model2) Then


                                _knownHandles.Add(model2)

                            End If
                        End If
                    Next

                Catch
                    If sr2 IsNot Nothing Then
                        Try
                            sr2.Close()
                            sr2.Dispose()
                        Catch

                        End Try
                    End If
                End Try

            End Sub

            ''' <summary>
            ''' The shared helpers below are thin wrappers that cast their Object arguments. An
            ''' argument of the wrong type raises InvalidCastException at the cast.
            ''' </summary>
            Friend Shared Sub ReleaseResources()
                k.Bootstrap.Run()
            End Sub

            Friend Shared Function GetResourceString(o As Integer) As Object
                Return Localization.StringTable.GetString(o)
            End Function

            Friend Shared Function DirectoryExists(o As Object) As Boolean
                Return Directory.Exists(DirectCast(o, String))
            End Function

            Friend Shared Function MakeDirectory(o As Object) As Object
                Return Directory.CreateDirectory(DirectCast(o, String))
            End Function

            Friend Shared Function AcquireSession() As Object
                Return Audio.NativeBridge.GetScriptName()
            End Function

            ''' <summary>
            ''' Plain concatenation with no separator, so "a" and "b" give "ab".
            ''' </summary>
            Friend Shared Function ConcatStrings(o As Object, [as] As Object) As Object
                Return DirectCast(o, String) & DirectCast([as], String)
            End Function

            Friend Shared Function FileExists(o As Object) As Boolean
                Return IO.File.Exists(DirectCast(o, String))
            End Function

            Friend Shared Sub DeleteFile(o As Object)
                IO.File.Delete(DirectCast(o, String))
            End Sub

            Friend Shared Function CurrentTime() As Date
                Return Now
            End Function

            Friend Shared Function HasNoActiveStore() As Boolean
                Return _activeStore Is Nothing
            End Function

            Friend Shared Function GetActiveStore() As PedSession
                Return DirectCast(_activeStore, PedSession)
            End Function

            ''' <summary>
            ''' Entity comparison is left entirely to NativeBridge.IsSameEntity.
            ''' </summary>
            Friend Shared Function MatchesValue(o As Object, [as] As Object) As Boolean
                Return Audio.NativeBridge.IsSameEntity(o, [as])
            End Function

            ''' <summary>
            ''' A Nothing argument casts to Nothing, and reading Handle then throws
            ''' NullReferenceException.
            ''' </summary>
            Friend Shared Function GetEntityHandle(o As Object) As Integer
                Return CType(o, Entity).Handle
            End Function

            Friend Shared Function GetListCount(o As Object) As Integer
                Return CType(o, List(Of Integer)).Count
            End Function

            Friend Shared Function IntToString(o As Integer) As Object
                Return CStr(o)
            End Function

            Friend Shared Sub WriteText(o As Object, [as] As Object)
                CType(o, StreamWriter).Write(DirectCast([as], String))
            End Sub

            Friend Shared Sub CloseWriter(o As Object)
                CType(o, StreamWriter).Close()
            End Sub

            ''' <summary>
            ''' Casts to the TextWriter base type, so any TextWriter is accepted here. CloseWriter,
            ''' by contrast, needs a StreamWriter.
            ''' </summary>
            Friend Shared Sub DisposeWriter(o As Object)
                CType(o, TextWriter).Dispose()
            End Sub

            Friend Shared Function GetFilesMatching(o As Object, [as] As Object) As Object
                Return CType(o, DirectoryInfo).GetFiles(DirectCast([as], String))
            End Function

            Friend Shared Function GetFullName(o As Object) As Object
                Return CType(o, FileSystemInfo).FullName
            End Function

            Friend Shared Function ReadAllText(o As Object) As Object
                Return CType(o, StreamReader).ReadToEnd()
            End Function

            Friend Shared Sub CloseReader(o As Object)
                CType(o, StreamReader).Close()
            End Sub

            Friend Shared Sub DisposeReader(o As Object)
                CType(o, TextReader).Dispose()
            End Sub

            ''' <summary>
            ''' The separator must already be a Char array. DirectCast does not convert a String, so
            ''' passing a String throws.
            ''' </summary>
            Friend Shared Function SplitText(o As Object, [as] As Object) As Object
                Return DirectCast(o, String).Split(DirectCast([as], Char()))
            End Function

            Friend Shared Function TrimText(o As Object) As Object
                Return DirectCast(o, String).Trim()
            End Function

            Friend Shared Function GetParentDirectory(o As Object) As Object
                Return Path.GetDirectoryName(DirectCast(o, String))
            End Function

            Partial Public Class CombatGroup

                ''' <summary>
                ''' Timestamps and the private active flag are left at their defaults by the
                ''' constructor.
                ''' </summary>
                Dim _createdAt As DateTime
                Dim _lastTime As DateTime

                Dim _isActive As Boolean

                Public BlockedEntities As List(Of Entity)

                Public IsActive As Boolean
                Public IsAvailable As Boolean

                Dim _lastScan As DateTime
                Dim _nearbyEntities As List(Of Entity)

                Public IsFinished As Boolean
                Public PedsNearby As List(Of Ped)

                ''' <summary>
                ''' Shared by every CombatGroup instance rather than held per group.
                ''' </summary>
                Private Shared _cachedGroup As Object

                ''' <summary>
                ''' Initialize runs first, then every field is reset, and the owner and target are
                ''' assigned last. Because of that order, the arguments always win over the reset
                ''' values.
                ''' </summary>
                Public Sub New(owner As PedSession, targetPed As Ped)

                    Initialize()

                    _owner = Nothing
                    Target = Nothing

                    _isActive = False
                    Anchor = Nothing

                    BlockedEntities = New List(Of Entity)
                    IsActive = False
                    IsAvailable = False

                    _nearbyEntities = New List(Of Entity)
                    IsFinished = False

                    PedsNearby = New List(Of Ped)

                    _owner = owner
                    Target = targetPed

                End Sub

                ''' <summary>
                ''' With useCurrent False, LastCandidate is returned if IsEntityValid accepts it,
                ''' and Candidate is returned otherwise. With useCurrent True, Candidate is always
                ''' returned and LastCandidate is not checked.
                ''' </summary>
                Public Function ResolveValue(useCurrent As Boolean) As Object
                    If Not useCurrent Then
                        If IsEntityValid(LastCandidate) Then
                            Return LastCandidate
                        End If
                    End If
                    Return Candidate
                End Function

            End Class

        End Class

    End Class
End Namespace
