' Lets a menu-driven overlay edit settings kept in an INI file: each SettingEntry ties a key and
' section to a value of one SettingKind, and BindingController finds entries, edits them on a key
' press and writes them back. HandleKeyInput asks the shared menu in _connection whether a key
' selected the current item, edits the SettingEntry held in that item's Tag with a prompt that
' fits its kind, refreshes the item's Detail text and calls LoadEntry, which writes through the
' owner's _writer. SettingEntry.Save goes the other way, reading each value from the INI file and
' passing the current value as the default argument. The Find methods report an entry only while
' it is also the menu's selected item. Most shared helpers are thin casts or conversions around
' the menu, the localization table, the INI file and game calls.
Imports System.Windows.Forms
Imports App.Ini
Imports GTA.Math

Namespace Scripts2

    Partial Public Class ScriptHost

        Partial Public Class BindingController

            ''' <summary>
            ''' Looks through _entries for one whose key matches exactly and that is also the Tag of
            ''' the menu's selected item, then puts its X and Y into result. The match is binary, so
            ''' "Speed" against "speed" gives StrComp -1 and no match. If no entry passes both
            ''' tests, result keeps whatever the caller passed in.
            ''' </summary>
            Public Sub FindVector2Value(ByRef result As Vector2, ByVal key As String)

                For Each entry As SettingEntry In _entries

                    If CompareText(entry._key, key, False) = 0 Then

                        ' The key alone is not enough. With a different item selected, the loop
                        ' moves on to the next entry.
                        If CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Tag Is entry Then

                            result = New Vector2(entry._position.X, entry._position.Y)

                            Exit Sub

                        End If

                    End If

                Next

            End Sub

            ''' <summary>
            ''' Runs the same search as FindVector2Value but hands back the whole stored position, Z
            ''' included. Vector2 entries carry a Z too, because Save reads every vector kind with
            ''' ReadVector3.
            ''' </summary>
            Public Sub FindVector3Value(ByRef result As Vector3, ByVal key As String)

                For Each entry As SettingEntry In _entries

                    If CompareText(entry._key, key, False) = 0 Then

                        If CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Tag Is entry Then

                            result = entry._position

                            Exit Sub

                        End If

                    End If

                Next

            End Sub

            ''' <summary>
            ''' Returns True when the menu reports the key as selecting the current item and either
            ''' that item's label equals localized string 1542 or the item's SettingEntry was edited
            ''' and written. Any other key state returns False and leaves every entry untouched.
            ''' </summary>
            Public Function HandleKeyInput(key As Keys) As Boolean

                Dim result As Boolean = False

                If GetKeyState(_connection, key) = Overlay.Menu.MenuGroup.Selected Then

                    ' An item labelled with string 1542 counts as handled without editing
                    ' anything. Every other selected item must carry a SettingEntry in its Tag.
                    If CStr(CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Label) = CStr(GetString(1542)) Then

                        result = True

                    Else

                        ' If the Tag holds another type, CType throws. If the Tag is Nothing,
                        ' entry is Nothing and reading _kind fails.
                        Dim entry As SettingEntry = CType(CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Tag, SettingEntry)

                        Select Case entry._kind

                            Case SettingKind.BoolValue
                                ' Booleans flip in place with no prompt.
                                entry._value = Not CBool(entry._value)

                            Case SettingKind.IntValue
                                ' Numeric and text kinds prompt through the menu, using string
                                ' 47064 as the title and the current value as both the start value
                                ' and its text form. The prompt's result replaces _value.
                                entry._value = CType(_connection, Overlay.Menu).ReadIntegerInput(ToInt(entry._value), CStr(GetString(47064)), CStr(entry._value), 50)

                            Case SettingKind.KeyValue

                                ' Keys.None stays if no candidate key is seen before Backspace
                                ' ends the loop. Load then writes localized string 3958 instead of
                                ' a key.
                                Dim pressedKey As Keys = Keys.None

                                ' Each tick shows the prompt subtitle, rebuilds the candidate list
                                ' and records the first candidate held down. The list order is
                                ' letters, then top-row digits, then numpad digits. The loop does
                                ' not stop on a candidate: only Backspace ends it, so the stored
                                ' key is the last one seen before that. For example, pressing Q,
                                ' then 7, then Backspace stores D7.
                                Do

                                    ShowMessage(GetString(47098))

                                    Dim candidates As List(Of Keys) = New List(Of Keys)

                                    ' Keys.A through Keys.Z inclusive, as consecutive enum values.
                                    For letter As Keys = Keys.A To Keys.Z

                                        candidates.Add(letter)

                                    Next

                                    candidates.Add(Keys.D0)
                                    candidates.Add(Keys.D1)
                                    candidates.Add(Keys.D2)
                                    candidates.Add(Keys.D3)
                                    candidates.Add(Keys.D4)
                                    candidates.Add(Keys.D5)
                                    candidates.Add(Keys.D6)
                                    candidates.Add(Keys.D7)
                                    candidates.Add(Keys.D8)
                                    candidates.Add(Keys.D9)
                                    candidates.Add(Keys.NumPad0)
                                    candidates.Add(Keys.NumPad1)
                                    candidates.Add(Keys.NumPad2)
                                    candidates.Add(Keys.NumPad3)
                                    candidates.Add(Keys.NumPad4)
                                    candidates.Add(Keys.NumPad5)
                                    candidates.Add(Keys.NumPad6)
                                    candidates.Add(Keys.NumPad7)
                                    candidates.Add(Keys.NumPad8)
                                    candidates.Add(Keys.NumPad9)

                                    For Each candidate As Keys In candidates

                                        If IsKeyDown(candidate) Then

                                            pressedKey = candidate

                                            Exit For

                                        End If

                                    Next

                                    ' Backspace is checked after the candidate scan in the same
                                    ' tick, so a candidate held together with Backspace is still
                                    ' recorded.
                                    If IsKeyDown(Keys.Back) Then

                                        Exit Do

                                    End If

                                    ' Script.Wait(0) yields to the game for one tick. Without it,
                                    ' the loop would never hand control back to the game while it
                                    ' waits.
                                    WaitFrames(0)

                                Loop

                                entry._value = pressedKey

                            Case SettingKind.DecimalValue
                                entry._value = CType(_connection, Overlay.Menu).ReadDecimalInput(CDbl(entry._value), CStr(GetString(47064)), CStr(ToText(entry._value)), 50)

                            Case SettingKind.TextValue
                                entry._value = CType(_connection, Overlay.Menu).ReadTextInput(CStr(entry._value), CStr(GetString(47064)), CStr(ToText(entry._value)), 200)

                            Case SettingKind.Vector2Value
                                ' Vector kinds prompt one component at a time, titled by strings
                                ' 47208, 47246 and 47284, and narrow each Double answer to Single.
                                ' Vector2 entries edit only X and Y and leave Z as it was.
                                entry._position.X = CSng(CType(_connection, Overlay.Menu).ReadDecimalInput(entry._position.X, CStr(GetString(47208)), CStr(FloatToText(entry._position.X)), 10))
                                entry._position.Y = CSng(CType(_connection, Overlay.Menu).ReadDecimalInput(entry._position.Y, CStr(GetString(47246)), CStr(entry._position.Y), 10))

                            Case SettingKind.Vector3Value
                                entry._position.X = CSng(CType(_connection, Overlay.Menu).ReadDecimalInput(entry._position.X, CStr(GetString(47208)), CStr(FloatToText(entry._position.X)), 10))
                                entry._position.Y = CSng(CType(_connection, Overlay.Menu).ReadDecimalInput(entry._position.Y, CStr(GetString(47246)), CStr(FloatToText(entry._position.Y)), 10))
                                entry._position.Z = CSng(CType(_connection, Overlay.Menu).ReadDecimalInput(entry._position.Z, CStr(GetString(47284)), CStr(FloatToText(entry._position.Z)), 10))

                        End Select

                        ' Detail shows the new value. Vectors use their ToString, with a Vector2
                        ' built from X and Y so Z is not shown; other kinds use _value.ToString.
                        If entry._kind = SettingKind.Vector2Value Then

                            CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Detail = New Vector2(entry._position.X, entry._position.Y).ToString()

                        ElseIf entry._kind = SettingKind.Vector3Value Then

                            CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Detail = entry._position.ToString()

                        Else

                            CType(GetSettingNode(_connection), Overlay.Menu.MenuItem).Detail = entry._value.ToString()

                        End If

                        ' Writes the edited entry to the INI file right away; Save is the reading
                        ' direction.
                        LoadEntry(entry)

                        result = True

                    End If

                End If

                Return result

            End Function

            ''' <summary>
            ''' Exposes the shared connection cast to Overlay.Menu. If another type is stored there,
            ''' the cast throws.
            ''' </summary>
            Public Function GetSettings() As Overlay.Menu

                Return CType(_connection, Overlay.Menu)

            End Function

            ''' <summary>
            ''' Runs the bootstrap call. SettingEntry has its own copy of this, which runs at the
            ''' start of its constructor.
            ''' </summary>
            Friend Shared Sub Initialize()

                k.Bootstrap.gbi()

            End Sub

            Friend Shared Function GetString(id As Integer) As Object

                Return Localization.StringTable.GetString(id)

            End Function

            ''' <summary>
            ''' Shared check that is True while _activeBinding is Nothing.
            ''' </summary>
            Friend Shared Function HasNoActive() As Boolean

                Return _activeBinding Is Nothing

            End Function

            ''' <summary>
            ''' Returns Nothing when no binding is active. If another type is stored there, the cast
            ''' throws.
            ''' </summary>
            Friend Shared Function GetActive() As BindingController

                Return CType(_activeBinding, BindingController)

            End Function

            ''' <summary>
            ''' Hands back the same reference, so a reference-type value is shared rather than
            ''' copied.
            ''' </summary>
            Friend Shared Function CopyValue(value As Object) As Object

                Return value

            End Function

            Friend Shared Sub SaveEntry(entry As Object)

                CType(entry, SettingEntry).Save()

            End Sub

            ''' <summary>
            ''' Uses Vector3's equality operator directly, with no tolerance added here.
            ''' </summary>
            Friend Shared Function VectorsEqual(first As Vector3, second As Vector3) As Boolean

                Return first = second

            End Function

            Friend Shared Function GetSettingNode(menu As Object) As Object

                Return CType(menu, Overlay.Menu).GetSelectedItem()

            End Function

            ''' <summary>
            ''' With textCompare False, the order is binary and case-sensitive; True uses
            ''' CompareMethod.Text. StrComp returns -1, 0 or 1, and the callers here treat only 0 as
            ''' a match.
            ''' </summary>
            Friend Shared Function CompareText(left As Object, right As Object, textCompare As Boolean) As Integer

                Return StrComp(CStr(left), CStr(right), If(textCompare, CompareMethod.Text, CompareMethod.Binary))

            End Function

            ''' <summary>
            ''' Passes the key to the menu and returns its verdict. HandleKeyInput acts only on
            ''' MenuGroup.Selected.
            ''' </summary>
            Friend Shared Function GetKeyState(menu As Object, key As Keys) As Overlay.Menu.MenuGroup

                Return CType(menu, Overlay.Menu).ProcessKey(key)

            End Function

            Friend Shared Function ToInt(value As Object) As Integer

                Return CInt(value)

            End Function

            Friend Shared Sub ShowMessage(message As Object)

                GTA.UI.ShowSubtitle(CStr(message))

            End Sub

            Friend Shared Function IsKeyDown(key As Keys) As Boolean

                Return Audio.NativeBridge.IsKeyDown(key)

            End Function

            ''' <summary>
            ''' The value goes straight to Script.Wait. HandleKeyInput passes 0 to yield a single
            ''' tick.
            ''' </summary>
            Friend Shared Sub WaitFrames(milliseconds As Integer)

                GTA.Script.Wait(milliseconds)

            End Sub

            Friend Shared Function ToText(value As Object) As Object

                Return CStr(value)

            End Function

            Friend Shared Function FloatToText(value As Single) As Object

                Return CStr(value)

            End Function

            Friend Shared Sub LoadEntry(entry As Object)

                CType(entry, SettingEntry).Load()

            End Sub

            ''' <summary>
            ''' Describes one setting. _key and _section name its place in the INI file, and _owner
            ''' supplies the IniFile through its _writer field. _kind picks whether _value or
            ''' _position holds the data, and which reader and writer are used.
            ''' </summary>
            Public Class SettingEntry

                Private _owner As Object
                Public _extra As Object
                Public _labels As List(Of String)
                Public _value As Object
                ''' <summary>
                ''' Holds the data for both Vector2Value and Vector3Value; every other kind uses
                ''' _value.
                ''' </summary>
                Public _position As Vector3
                Public _kind As SettingKind
                Public _section As Object
                Public _key As Object
                Public _extraValue As Object

                ''' <summary>
                ''' Sets defaults before a caller fills in the rest: kind IntValue, an empty label
                ''' list, section localized string 1024 and a blank key. _owner is cleared first and
                ''' assigned last, after Initialize has run.
                ''' </summary>
                Public Sub New(owner As BindingController)

                    Initialize()

                    _owner = Nothing

                    _labels = New List(Of String)

                    _kind = SettingKind.IntValue

                    _section = GetString(1024)

                    _key = ""

                    _extraValue = Nothing

                    _owner = owner

                End Sub

                ''' <summary>
                ''' Reads the value back from the INI file under _key and _section, passing the
                ''' current value as the default argument, and stores the result. Both vector kinds
                ''' go through ReadVector3, so a Vector2 entry also reads and keeps a Z.
                ''' </summary>
                Public Sub Save()

                    Select Case _kind

                        Case SettingKind.TextValue
                            _value = CType(CType(_owner, BindingController)._writer, IniFile).ReadStringWithDefault(CStr(_key), CStr(_section), CStr(ToText(_value)), True)

                        Case SettingKind.DecimalValue
                            _value = CType(CType(_owner, BindingController)._writer, IniFile).ReadDouble(CStr(_key), CStr(_section), CDbl(_value), True)

                        Case SettingKind.Vector2Value
                            _position = CType(CType(_owner, BindingController)._writer, IniFile).ReadVector3(CStr(_key), CStr(_section), _position, True)

                        Case SettingKind.Vector3Value
                            _position = CType(CType(_owner, BindingController)._writer, IniFile).ReadVector3(CStr(_key), CStr(_section), _position, True)

                        Case SettingKind.IntValue
                            _value = CType(CType(_owner, BindingController)._writer, IniFile).ReadInt(CStr(_key), CStr(_section), ToInt(_value), True)

                        Case SettingKind.KeyValue
                            ' The stored value goes through ToInt before the cast, so _value must
                            ' convert to Integer, as a boxed Keys does.
                            _value = CType(CType(_owner, BindingController)._writer, IniFile).ReadKeys(CStr(_key), CStr(_section), CType(ToInt(_value), Keys), True)

                        Case SettingKind.BoolValue
                            _value = CType(CType(_owner, BindingController)._writer, IniFile).ReadBool(CStr(_key), CStr(_section), CBool(_value), True)

                    End Select

                End Sub

                ''' <summary>
                ''' Writes the entry to the INI file through the owner's writer, with the kind
                ''' choosing the call. Text, decimal, integer and set key values are written as
                ''' their CStr text. Vector kinds write the full Vector3, and Booleans use
                ''' WriteBool.
                ''' </summary>
                Public Sub Load()

                    Select Case _kind

                        Case SettingKind.TextValue
                            CType(CType(_owner, BindingController)._writer, IniFile).WriteString(CStr(_key), CStr(_section), CStr(ToText(_value)))

                        Case SettingKind.DecimalValue
                            CType(CType(_owner, BindingController)._writer, IniFile).WriteString(CStr(_key), CStr(_section), CStr(ToText(_value)))

                        Case SettingKind.Vector2Value
                            WriteVector3(CType(_owner, BindingController)._writer, _key, _section, _position)

                        Case SettingKind.Vector3Value
                            WriteVector3(CType(_owner, BindingController)._writer, _key, _section, _position)

                        Case SettingKind.IntValue
                            CType(CType(_owner, BindingController)._writer, IniFile).WriteString(CStr(_key), CStr(_section), CStr(ToText(_value)))

                        Case SettingKind.KeyValue
                            ' An unset binding is written as localized string 3958 rather than as
                            ' its CStr text.
                            If DirectCast(_value, Keys) = Keys.None Then
                                WriteString(CType(_owner, BindingController)._writer, _key, _section, GetString(3958))
                            Else
                                CType(CType(_owner, BindingController)._writer, IniFile).WriteString(CStr(_key), CStr(_section), CStr(ToText(_value)))
                            End If

                        Case SettingKind.BoolValue
                            WriteBool(CType(_owner, BindingController)._writer, _key, _section, ToBool(_value))

                    End Select

                End Sub

                ''' <summary>
                ''' Same bootstrap call as BindingController.Initialize. It runs at the start of
                ''' every SettingEntry constructor.
                ''' </summary>
                Friend Shared Sub Initialize()

                    k.Bootstrap.gbi()

                End Sub

                Friend Shared Function GetString(id As Integer) As Object

                    Return Localization.StringTable.GetString(id)

                End Function

                Friend Shared Function ToInt(value As Object) As Integer

                    Return CInt(value)

                End Function

                Friend Shared Function ToText(value As Object) As Object

                    Return CStr(value)

                End Function

                ''' <summary>
                ''' Casts the writer to IniFile and converts key, section and value with CStr before
                ''' writing. A writer of another type makes the cast throw.
                ''' </summary>
                Friend Shared Sub WriteString(writer As Object, key As Object, section As Object, value As Object)

                    CType(writer, IniFile).WriteString(CStr(key), CStr(section), CStr(value))

                End Sub

                ''' <summary>
                ''' Same cast as WriteString, but passes the whole Vector3, so Vector2 entries also
                ''' store their Z.
                ''' </summary>
                Friend Shared Sub WriteVector3(writer As Object, key As Object, section As Object, value As Vector3)

                    CType(writer, IniFile).WriteVector3(CStr(key), CStr(section), value)

                End Sub

                Friend Shared Function ToBool(value As Object) As Boolean

                    Return CBool(value)

                End Function

                ''' <summary>
                ''' Same cast as WriteString, but passes the Boolean to the file's own WriteBool
                ''' instead of converting it to text first.
                ''' </summary>
                Friend Shared Sub WriteBool(writer As Object, key As Object, section As Object, value As Boolean)

                    CType(writer, IniFile).WriteBool(CStr(key), CStr(section), value)

                End Sub

            End Class

        End Class

        ''' <summary>
        ''' What a BindingController setting holds. Vector2Value (5) and Vector3Value (4) keep the
        ''' numbers SetValue compares with; SetObjectValue's kind 0 is the plain text kind.
        ''' </summary>
        Public Enum SettingKind
            ''' <summary>
            ''' 0 is the value an unassigned SettingKind field holds. The SettingEntry constructor
            ''' sets IntValue instead.
            ''' </summary>
            TextValue = 0
            BoolValue = 1
            IntValue = 2
            KeyValue = 3
            Vector3Value = 4
            Vector2Value = 5
            DecimalValue = 6
        End Enum

        Public Enum InputMode
            ''' <summary>
            ''' 0 is also what _mode holds before anything assigns it.
            ''' </summary>
            None = 0
        End Enum

        Partial Public Class PedSession

            ''' <summary>
            ''' These fields have no initializers. Until something assigns them, the lists are
            ''' Nothing, the DateTimes are DateTime.MinValue, the Booleans are False and _mode is
            ''' InputMode.None.
            ''' </summary>
            Private _mode As InputMode
            Private _pressedKeys As List(Of Integer)
            Private _basePath As Object
            Private _lastPressTime As DateTime
            Private _flushPending As Boolean
            Private _pendingEvents As List(Of CombatGroup)
            Private _holdCodes As List(Of Integer)
            Private _despawnedHandles As List(Of Integer)
            Private _pendingKeys As List(Of Integer)
            Private _changed As Boolean
            Private _lastSave As DateTime
            Private _lastCheck As DateTime

        End Class

    End Class

End Namespace
