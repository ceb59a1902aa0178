' Stand-in for the game's scripting host: the start. It does the host's part and no more.
' It loads App.dll from the scripts folder, creates each public, non-abstract GTA.Script
' subclass that has a public parameterless constructor, and runs frames: each script's Tick
' by its Interval, KeyDown/KeyUp for the keys it is given, and the key state that the mod's
' GetAsyncKeyState reads (kept by the native stand-in libwinstubs). Commands come from
' standard input, one a line (see "help"); it prints what a player would see.

Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA

Namespace Host

    Public Module Program

        Declare Sub StubSetKeyState Lib "winstubs" (ByVal vk As Integer, ByVal down As Integer)

        Public ReadOnly Scripts As New List(Of Script)()
        Private ReadOnly HeldKeys As New List(Of Keys)()
        Private ReadOnly Repeats As New Dictionary(Of String, Integer)()
        Private _lastDrawn As New List(Of String)()
        Private _keyStateMissing As Boolean

        Private Const HelpText As String =
            "commands: frames N | wait MS | press KEY[+KEY...] | hold KEY[+KEY...] | release KEY[+KEY...] | control down|up N | input TEXT | health N | dump | help | quit" & vbLf &
            "  keys are System.Windows.Forms.Keys names (NumPad0, F5, E, ...); Ctrl, Shift and Alt are modifiers, e.g. press Ctrl+NumPad0"

        Public Function Main(args As String()) As Integer
            Dim appPath As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts", "App.dll"))
            appPath = Path.GetFullPath(appPath)
            If Not File.Exists(appPath) Then
                Console.WriteLine("[host] no script assembly at " & appPath)
                Return 1
            End If
            Dim scriptsDir As String = Path.GetDirectoryName(appPath)
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender, e)
                    Dim candidate As String = Path.Combine(scriptsDir, New AssemblyName(e.Name).Name & ".dll")
                    Return If(File.Exists(candidate), Assembly.LoadFrom(candidate), Nothing)
                End Function

            Start(appPath)

            Do
                Dim line As String = Console.ReadLine()
                If line Is Nothing Then Exit Do
                line = line.Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue Do
                Console.WriteLine("> " & line)
                Dim goOn As Boolean = RunCommand(line)
                ReportRepeats()
                If Not goOn Then Exit Do
            Loop
            Console.WriteLine("[host] quit")
            Return 0
        End Function

        ''' <summary>Loads the script assembly and creates its scripts, as the game does at its start.</summary>
        Public Sub Start(appPath As String)
            StandIn.Output = Sub(line) Console.WriteLine(line)
            For Each line As String In StandIn.Pending
                Console.WriteLine(line)
            Next
            StandIn.Pending.Clear()
            Console.WriteLine("[host] loading " & appPath)
            Dim asm As Assembly = Assembly.LoadFrom(appPath)
            CreateScripts(asm)
            Console.WriteLine("[host] player ped " & Game.Player.Character.ToString() & "; type help for the commands")
        End Sub

        Private Sub CreateScripts(asm As Assembly)
            Dim types As Type()
            Try
                types = asm.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                For Each le As Exception In ex.LoaderExceptions.Take(5)
                    Console.WriteLine("[host] type load: " & le.Message)
                Next
            End Try
            For Each t As Type In types.OrderBy(Function(x) x.FullName)
                If Not t.IsVisible OrElse t.IsAbstract OrElse Not GetType(Script).IsAssignableFrom(t) Then Continue For
                If t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
                Try
                    Dim s As Script = DirectCast(Activator.CreateInstance(t), Script)
                    Scripts.Add(s)
                    Console.WriteLine("[host] created script " & t.FullName)
                Catch ex As TargetInvocationException
                    Report("constructor of " & t.FullName, If(ex.InnerException, ex))
                Catch ex As Exception
                    Report("constructor of " & t.FullName, ex)
                End Try
            Next
            If Scripts.Count = 0 Then Console.WriteLine("[host] no script to run")
        End Sub

        ''' <summary>Prints a script's exception with its stack; the same exception again within one command is counted, and the count printed when the command ends.</summary>
        Private Sub Report(where As String, ex As Exception)
            Dim key As String = where & ": " & ex.ToString()
            If Repeats.ContainsKey(key) Then
                Repeats(key) += 1
                Return
            End If
            Repeats(key) = 0
            Console.WriteLine("[exception] in " & key)
        End Sub

        Private Sub ReportRepeats()
            For Each kv As KeyValuePair(Of String, Integer) In Repeats
                If kv.Value > 0 Then
                    Dim firstLine As String = kv.Key.Split(ControlChars.Lf)(0).TrimEnd()
                    Console.WriteLine(String.Format("[exception] in {0} (again {1} more time(s))", firstLine, kv.Value))
                End If
            Next
            Repeats.Clear()
        End Sub

        Public Function RunCommand(line As String) As Boolean
            Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, 2, StringSplitOptions.RemoveEmptyEntries)
            Dim cmd As String = parts(0).ToLowerInvariant()
            Dim arg As String = If(parts.Length > 1, parts(1).Trim(), "")
            Select Case cmd
                Case "quit", "exit"
                    Return False
                Case "help"
                    Console.WriteLine(HelpText)
                Case "frames", "frame"
                    Dim n As Integer = 1
                    If arg <> "" AndAlso Not Integer.TryParse(arg, n) Then
                        Console.WriteLine("[host] frames takes a number")
                        Return True
                    End If
                    For i As Integer = 1 To n
                        RunFrame(Nothing)
                    Next
                    Console.WriteLine(String.Format("[host] ran {0} frame(s), clock {1} ms", n, StandIn.Clock))
                Case "wait"
                    ' Frames at the game's pace, one each 16 ms of wall clock, so the game clock and Now move together.
                    Dim ms As Integer
                    If Not Integer.TryParse(arg, ms) Then
                        Console.WriteLine("[host] wait takes a number of milliseconds")
                        Return True
                    End If
                    Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                    For i As Integer = 1 To ms \ StandIn.FrameMs
                        RunFrame(Nothing)
                        Dim ahead As Long = i * StandIn.FrameMs - clock.ElapsedMilliseconds
                        If ahead > 0 Then Threading.Thread.Sleep(CInt(ahead))
                    Next
                    Console.WriteLine(String.Format("[host] waited {0} ms, clock {1} ms", clock.ElapsedMilliseconds, StandIn.Clock))
                Case "health"
                    ' The player ped's health: 0 is dead; a later positive value brings the ped back, as the game's respawn does.
                    Dim value As Integer
                    If Not Integer.TryParse(arg, value) Then
                        Console.WriteLine("[host] health takes a number")
                        Return True
                    End If
                    Game.Player.Character.Health = value
                    Console.WriteLine("[host] player ped " & Game.Player.Character.Describe())
                Case "press"
                    Dim keys As List(Of Keys) = ParseKeys(arg)
                    If keys Is Nothing Then Return True
                    Dim data As Keys = KeyData(keys)
                    SetState(keys, True)
                    RunFrame(Sub() RaiseKey(data, True))
                    RaiseKey(data, False)
                    SetState(keys, False)
                Case "hold"
                    Dim keys As List(Of Keys) = ParseKeys(arg)
                    If keys Is Nothing Then Return True
                    SetState(keys, True)
                    RaiseKey(KeyData(keys), True)
                Case "release"
                    Dim keys As List(Of Keys) = ParseKeys(arg)
                    If keys Is Nothing Then Return True
                    RaiseKey(KeyData(keys), False)
                    SetState(keys, False)
                Case "control"
                    ' A game control (gamepad button or bound key) held or let go, by its number.
                    Dim words As String() = arg.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim id As Integer
                    If words.Length <> 2 OrElse (words(0) <> "down" AndAlso words(0) <> "up") OrElse Not Integer.TryParse(words(1), id) Then
                        Console.WriteLine("[host] control takes down or up and a control number, e.g. control down 22")
                        Return True
                    End If
                    If words(0) = "down" Then
                        If StandIn.HeldControls.Add(id) Then StandIn.PressedControls(id) = StandIn.FrameCount + 1
                    ElseIf StandIn.HeldControls.Remove(id) Then
                        StandIn.ReleasedControls(id) = StandIn.FrameCount + 1
                    End If
                Case "input"
                    StandIn.UserInput.Enqueue(arg)
                    Console.WriteLine("[host] the next on-screen keyboard will be answered """ & arg & """")
                Case "dump"
                    For Each l As String In StandIn.Dump()
                        Console.WriteLine("[dump] " & l)
                    Next
                Case Else
                    Console.WriteLine("[host] unknown command; " & HelpText)
            End Select
            Return True
        End Function

        ''' <summary>One frame: the clock moves on, the frame's records are cleared, then each script whose Interval has passed ticks.</summary>
        Private Sub RunFrame(atStart As Action)
            StandIn.BeginFrame()
            If atStart IsNot Nothing Then atStart()
            Dim ticked As Boolean = False
            For Each s As Script In Scripts
                If s.LastTick.HasValue AndAlso StandIn.Clock - s.LastTick.Value < s.Interval Then Continue For
                s.LastTick = StandIn.Clock
                ticked = True
                StandIn.InTick = True
                StandIn.WaitedInTick = 0
                Try
                    s.RaiseTick()
                Catch ex As Exception
                    Report(s.GetType().FullName & ".Tick", ex)
                Finally
                    StandIn.InTick = False
                End Try
            Next
            If ticked Then ShowDrawn()
        End Sub

        ''' <summary>Prints what was drawn in the frame when it differs from the last frame in which a script ran.</summary>
        Private Sub ShowDrawn()
            Dim drawn As List(Of String) = StandIn.Drawn.ToList()
            If drawn.SequenceEqual(_lastDrawn) Then Return
            If drawn.Count = 0 Then
                Console.WriteLine("[drawn] (nothing)")
            Else
                For Each d As String In drawn
                    Console.WriteLine("[drawn] " & d)
                Next
            End If
            _lastDrawn = drawn
        End Sub

        Private Sub RaiseKey(data As Keys, down As Boolean)
            Dim e As New KeyEventArgs(data)
            For Each s As Script In Scripts
                StandIn.InTick = True
                StandIn.WaitedInTick = 0
                Try
                    If down Then s.RaiseKeyDown(e) Else s.RaiseKeyUp(e)
                Catch ex As Exception
                    Report(s.GetType().FullName & If(down, ".KeyDown", ".KeyUp"), ex)
                Finally
                    StandIn.InTick = False
                End Try
            Next
        End Sub

        ''' <summary>Parses "Ctrl+NumPad0": Keys names, with Ctrl/Control, Shift and Alt as modifier keys.</summary>
        Private Function ParseKeys(text As String) As List(Of Keys)
            Dim result As New List(Of Keys)()
            For Each part As String In text.Split("+"c)
                Dim name As String = part.Trim()
                Dim k As Keys
                Select Case name.ToLowerInvariant()
                    Case "ctrl", "control"
                        k = Keys.ControlKey
                    Case "shift"
                        k = Keys.ShiftKey
                    Case "alt"
                        k = Keys.Menu
                    Case Else
                        If name = "" OrElse Not [Enum].TryParse(name, True, k) Then
                            Console.WriteLine("[host] unknown key '" & name & "'")
                            Return Nothing
                        End If
                End Select
                result.Add(k)
            Next
            Return result
        End Function

        ''' <summary>The KeyEventArgs data of a combination: the last key with the modifiers held with it (and those already held).</summary>
        Private Function KeyData(keys As List(Of Keys)) As Keys
            Dim data As Keys = keys(keys.Count - 1)
            For Each k As Keys In keys.Take(keys.Count - 1).Concat(HeldKeys)
                Select Case k
                    Case Windows.Forms.Keys.ControlKey
                        data = data Or Windows.Forms.Keys.Control
                    Case Windows.Forms.Keys.ShiftKey
                        data = data Or Windows.Forms.Keys.Shift
                    Case Windows.Forms.Keys.Menu
                        data = data Or Windows.Forms.Keys.Alt
                End Select
            Next
            Return data
        End Function

        Private Sub SetState(keys As List(Of Keys), down As Boolean)
            For Each k As Keys In keys
                If down Then
                    If Not HeldKeys.Contains(k) Then HeldKeys.Add(k)
                Else
                    HeldKeys.Remove(k)
                End If
                SetKeyState(k, down)
                Select Case k
                    Case Windows.Forms.Keys.ControlKey
                        SetKeyState(Windows.Forms.Keys.LControlKey, down)
                    Case Windows.Forms.Keys.ShiftKey
                        SetKeyState(Windows.Forms.Keys.LShiftKey, down)
                    Case Windows.Forms.Keys.Menu
                        SetKeyState(Windows.Forms.Keys.LMenu, down)
                End Select
            Next
        End Sub

        Private Sub SetKeyState(k As Keys, down As Boolean)
            If _keyStateMissing Then Return
            Try
                StubSetKeyState(CInt(k), If(down, 1, 0))
            Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
                _keyStateMissing = True
                Console.WriteLine("[host] no key-state library (winstubs): " & ex.Message & "; GetAsyncKeyState will not see the keys")
            End Try
        End Sub

    End Module

End Namespace
