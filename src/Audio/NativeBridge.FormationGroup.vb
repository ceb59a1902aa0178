' Holds nested helpers that save and report scan values, queue effect entries, drive timed fades
' on handle values, and hold a paged menu structure. ShowReport asks for a note, writes seven
' values to an INI file and appends a formatted log entry. EffectDescriptor and FadeController
' each add themselves to a shared collection when constructed, so creating one is enough to enroll
' it. FadeController.Update has to be called repeatedly: it ramps one or two handle values down
' over a duration, then removes itself from TrackedEntries. FormationGroup keeps an ordered list
' of MarkerGroup pages, tracks a selected page and cell by index, and looks pages up by name.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms
Imports App.Ini
Imports Localization


Namespace Audio


Partial Public Class NativeBridge

Partial Public Class ScanState


    ''' <summary>
    ''' The note is read before anything is written, and the seven INI writes happen whether or not
    ''' a note was given; each value goes to its own section under one shared key.
    ''' </summary>
    Public Sub ShowReport(ByVal ini As IniFile)


        Dim note As String
        note = CType(Target, Overlay.Menu).ReadTextInput(StringTable.GetString(24290), StringTable.GetString(33172), "", 10)

        ini.WriteString(StringTable.GetString(32464), StringTable.GetString(32480), CStr(MinX))
        ini.WriteString(StringTable.GetString(32500), StringTable.GetString(32480), CStr(Heading))
        ini.WriteString(StringTable.GetString(32516), StringTable.GetString(32480), CStr(Altitude))
        ini.WriteString(StringTable.GetString(32532), StringTable.GetString(32480), CStr(EndX))
        ini.WriteString(StringTable.GetString(32548), StringTable.GetString(32480), CStr(EndY))
        ini.WriteString(StringTable.GetString(32564), StringTable.GetString(32480), CStr(Damage))
        ini.WriteString(StringTable.GetString(32580), StringTable.GetString(32480), CStr(Distance))

        ' An empty note goes to the log as it is, without the surrounding prefix and suffix text.
        If note <> "" Then
            note = StringTable.GetString(3134) + note + StringTable.GetString(33260)
        End If

        ' Commas in each value become periods, so decimals in the log use a dot even where
        ' ToString produces a comma; for example 1,5 is written as 1.5. The rotation and
        ' translation lines are written twice with identical values.
        WriteLog(note + vbNewLine + vbNewLine + "Find Rotation = (X: " + MinX.ToString.Replace(",", ".") + " / Y: " + Heading.ToString.Replace(",", ".") + " / Z: " + Altitude.ToString.Replace(",", ".") + ")" + vbNewLine + "Find Transl = (X: " + EndX.ToString.Replace(",", ".") + " / Y: " + EndY.ToString.Replace(",", ".") + " / Z: " + Damage.ToString.Replace(",", ".") + ")" + vbNewLine + vbNewLine + "Find Rotation2 = (X: " + MinX.ToString.Replace(",", ".") + " / Y: " + Heading.ToString.Replace(",", ".") + " / Z: " + Altitude.ToString.Replace(",", ".") + ")" + vbNewLine + "Find Transl2 = (X: " + EndX.ToString.Replace(",", ".") + " / Y: " + EndY.ToString.Replace(",", ".") + " / Z: " + Damage.ToString.Replace(",", ".") + ")", True, True, False, StringTable.GetString(33454), 0)

        GTA.UI.ShowSubtitle(StringTable.GetString(33518))
        ' Holds the script for one second after the subtitle appears.
        Script.Wait(1000)


    End Sub

End Class

''' <summary>
''' Construction stores the caption and timing values and also appends the new instance to
''' EventQueue, so every EffectDescriptor built is queued; duration defaults to 0.3 and priority to
''' 0.
''' </summary>
Public Class EffectDescriptor
    Public Text As Object = ""


    Public Repeat As Boolean
    Public Duration As Double
    Public Priority As Short
    Public Sub New(ByVal caption As String, Optional ByVal repeats As Boolean = False, Optional ByVal length As Double = 0.3, Optional ByVal level As Short = 0)


        Text = caption
        Repeat = repeats
        Duration = length
        Priority = level

        EventQueue.Add(Me)

    End Sub

End Class

''' <summary>
''' Fades the values tied to EntityId toward small floors over _fadeMs milliseconds, timed by wall
''' clock from StartTime.
''' </summary>
Public Class FadeController


    Public EntityId As Integer
    Public StartTime As Date
    ''' <summary>
    ''' As a Short, the duration is capped at 32767 ms.
    ''' </summary>
    Private _fadeMs As Short 'Milisegundos
    Public Enabled As Boolean
    Private _startLevel As Double
    Private _endLevel As Double
    Public Persistent As Boolean
    Public UseCurve As Boolean

    ''' <summary>
    ''' The start time is taken here and the instance joins TrackedEntries at once, so elapsed time
    ''' counts from construction, not from the first Update.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal target As Entity, ByVal duration As Short, ByVal fadeIn As Double, ByVal fadeOut As Double)
        EntityId = id
        _fadeMs = duration
        _startLevel = fadeIn
        _endLevel = fadeOut
        StartTime = Now
        TrackedEntries.Add(Me)
    End Sub

    Public Sub Update()
        Dim elapsed, progress, half, pastHalf As Double
        elapsed = Now.Subtract(StartTime).TotalMilliseconds

        ' A level of -1 disables that channel; with both at -1 only the expiry check below runs.
        If _startLevel <> -1 OrElse _endLevel <> -1 Then
            If UseCurve Then
                ' In linear mode, progress runs from 0 to 1 across the whole duration, and the
                ' floors of 0.01 and 0.0001 keep values above zero. With _fadeMs 1000, elapsed 250
                ' and _startLevel 0.8, the pulse value is 0.6.
                progress = System.Math.Max(0.0, System.Math.Min(1.0, elapsed / _fadeMs))
                If _startLevel <> -1 Then Call PulseHandleValue(Me.EntityId, System.Math.Max(0.01, _startLevel * (1 - progress)))
                If _endLevel <> -1 Then Call FadeHandleValue(Me.EntityId, System.Math.Max(0.0001, _endLevel * (1 - progress)))
            Else
                ' In delayed mode, values are left alone for the first half and then ramp down
                ' across the second half. With _fadeMs 1000 and elapsed 750, pastHalf is 250 and
                ' the factor is 0.5, so an _endLevel of 0.2 gives 0.1.
                half = _fadeMs * 0.5
                If elapsed > half Then
                    pastHalf = elapsed - _fadeMs * 0.5
                    If _startLevel <> -1 Then Call PulseHandleValue(Me.EntityId, System.Math.Max(0.01, _startLevel * (1 - pastHalf / half)))
                    If _endLevel <> -1 Then Call FadeHandleValue(Me.EntityId, System.Math.Max(0.001, _endLevel * (1 - pastHalf / half)))
                End If
            End If
        End If

        ' Expiry is checked after the values are applied, so the last Update past the duration
        ' both sets values and finishes.
        If Not elapsed <= _fadeMs Then
            Finish()
        End If
    End Sub

    ''' <summary>
    ''' Every branch removes the instance from TrackedEntries; an EntityId of -1 means there is no
    ''' handle to touch.
    ''' </summary>
    Private Sub Finish()

        If EntityId <> -1 Then
            ' Non-persistent handles are released; persistent ones are kept and only have their
            ' flag cleared.
            If Not Persistent Then
                Call ReleaseHandle(Me.EntityId)
                TrackedEntries.Remove(Me)
            Else
                Call SetHandleFlag(Me.EntityId, False)
                TrackedEntries.Remove(Me)
            End If
        Else
            TrackedEntries.Remove(Me)
        End If


    End Sub


End Class
Partial Public Class FormationGroup
    Public ParentMenu As Object
    Public ShowTitle As Boolean
    Public ShowBorder As Boolean
    Public BorderWidth As Double

    Private Shared InstanceCounter As Integer = 1

    Public IsEnabled As Boolean
    Private _scrollOffset As Double
    Public Origin As Vector3
    Private _zoomLevel As Double
    Public Scale As Double
    Public IsSelected As Boolean
    Public IsHovered As Boolean
    Private _isDirty As Boolean
    Public TitleOffset As Vector2
    Public ItemSize As Vector2
    Public TitleColor As Color
    Public HasShadow As Boolean
    Public Caption As Object
    Public CaptionOffset As Vector2
    Public IsBold As Boolean
    Public Heading As Object
    Public TooltipOffset As Vector2
    Public Padding As Vector2
    Public Opacity As Double
    Public BackgroundColor As Color
    Public Label As Object
    Public BorderColor As Color
    Public Scale2 As Double
    Public Members As List(Of MarkerGroup)
    Public BackgroundColor2 As Color
    Public SelectedColor As Color
    Public MinWidth As Double
    Public LineHeight As Double
    Public Hint As Object
    Public IsInteractive As Boolean
    Private _dataTable As Object
    Public Position As Vector2
    Public Column As Short
    Public Row As Short
    Public Radius As Double
    Public IsWrapped As Boolean
    Public Weight As Double
    Public CurrentPage As Object
    Private _lastUpdate As Date
    Private _lastFrame As Date
    Private _cellIndex As Integer
    Private _currentPageIndex As Integer
    Private _defaultCell As Object
    Private _scrollIndex As Integer
    Private _cellCursor As Integer
    Private _gridY As Integer
    Private _allRows As List(Of MarkerGroup)
    Public CurrentCell As Object
    Private _activeItem As Object
    Private _isLocked As Boolean

    ''' <summary>
    ''' Looks up a cell by Id across all pages, stores its cell and page positions, and then calls
    ''' SaveCellValues whether or not a match was found; when nothing matches, the previous indices
    ''' stay.
    ''' </summary>
    Public Sub SelectOption(ByVal optionId As Integer)


        For Each group As MarkerGroup In Members
            For Each cell As MenuCell In group._nodes
                If cell.Id = optionId Then
                    _cellIndex = group._nodes.IndexOf(cell)
                    _currentPageIndex = Members.IndexOf(group)

                    ' Exit For leaves only the inner loop, so the scan continues through later
                    ' pages, and a duplicate Id on a later page overrides an earlier match.
                    Exit For

                End If

            Next
        Next

        SaveCellValues()


    End Sub

    ''' <summary>
    ''' Sets display defaults; Caption starts from LookupValue(33628) and is replaced only by a
    ''' non-empty title.
    ''' </summary>
    Public Sub New(Optional ByVal title As String = "")

        Caption = LookupValue(33628)
        HasShadow = True
        TitleColor = DefaultColor()
        ItemSize = New Vector2(0.174F, 0.168F)
        TitleOffset = New Vector2(0.4145F, 0.4115F)

        _isDirty = True
        IsHovered = False
        IsSelected = False
        _zoomLevel = 0.0
        Scale = 1.0

        Origin = New Vector3(0.5F, 0.5F, 0.0F)
        _scrollOffset = 0.0
        IsEnabled = True
        BorderWidth = 0.0
        ShowBorder = True
        ShowTitle = True
        ParentMenu = Nothing

        If title <> "" Then
            Caption = title
        End If

        IsBold = False
        Heading = ""

        CaptionOffset = New Vector2(0.074F, 0.124F)
        TooltipOffset = New Vector2(1.0F, 1.0F)
        Padding = New Vector2(0.0F, 0.0F)

        BorderColor = DefaultColor()

        BackgroundColor = DefaultColor()
        Opacity = 1.0

        Label = ""

        Scale2 = 1.0

        Members = New List(Of MarkerGroup)

        SelectedColor = DefaultColor()
        BackgroundColor2 = MakeColor(150, 100, 100, 100)
        MinWidth = 1.0
        LineHeight = 1.25

        Hint = ""
        IsInteractive = True
        _dataTable = Nothing

        ' Vector2 is a structure, so Nothing gives the zero vector here.
        Position = Nothing
        Column = 0
        Row = 2
        Radius = 0.0
        IsWrapped = True

        CurrentPage = Nothing
        _cellIndex = 0
        _currentPageIndex = 0
        _defaultCell = Nothing
        _scrollIndex = 0
        _cellCursor = 0

        _gridY = 0
        _allRows = New List(Of MarkerGroup)
        CurrentCell = Nothing
        _activeItem = Nothing

        _isLocked = False

        _dataTable = New IniFile("", "")


    End Sub

    ''' <summary>
    ''' Each call creates a new page owned by this group, makes it CurrentPage and appends it;
    ''' duplicate names are allowed.
    ''' </summary>
    Public Sub AddPage(Optional ByVal name As String = "")
        CurrentPage = New MarkerGroup(name, Me)

        Members.Add(CurrentPage)


    End Sub

    ''' <summary>
    ''' Returns the first page whose _last equals name, so with duplicate names the earliest added
    ''' page wins.
    ''' </summary>
    Public Function FindPage(ByVal name As String) As MarkerGroup


        For Each page As MarkerGroup In Members

            If page._last = name Then

                Return page
            End If


        Next

        ' Nothing signals that no page matched, including when Members is empty.
        Return Nothing

    End Function


End Class

End Class

End Namespace
