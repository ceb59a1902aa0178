' Builds, navigates and draws a paged list menu on the game screen, one frame at a time. Owners
' add rows with AddOption, AddItem and AddHeader, pass keys to ProcessKey, and call DrawMenu every
' frame. DrawMenu applies the text filter, adds back and forward rows after a page split, and
' reloads the remembered page and row from an IniFile. It also turns polled gamepad controls into
' ProcessKey calls, draws rows, extra lines and the title bar, and ends by noting any change of
' page or row for a later write. ProcessKey, NavigateBack, NavigateForward and SkipHeaders all act
' on _currentPage and its SelectedIndex, while AddOption fills _lastPage and starts new pages as
' it fills; SaveSelection and RestoreSelection hand the shown state between a menu and the Menu
' held in SourceName.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports App.Ini
Imports Audio
Imports Audio.NativeBridge
Imports Localization

Namespace Overlay
    Partial Public Class Menu
        ''' <summary>
        ''' Shared by every Menu and used only for the title bar: a BackgroundColor box, a narrower
        ''' TextColor box on top of it, and the page name drawn in ShadowColor.
        ''' </summary>
        Public Shared BackgroundColor As Color = Color.FromArgb(200, 0, 0, 0)
        Public Shared TextColor As Color = Color.FromArgb(200, 255, 255, 255)
        Public Shared ShadowColor As Color = Color.Black

        ''' <summary>
        ''' Path of an image file drawn above the menu; when it is set and the file exists, DrawMenu
        ''' also moves every row and the title bar down by dy.
        ''' </summary>
        Public Shared MenuTitle As Object = ""
        Public Shared FooterText As Object = ""
        ''' <summary>
        ''' Cache for TitleImageExists: the file is checked on the first call only, for all
        ''' instances, so a MenuTitle set or a file created after that is not checked again.
        ''' </summary>
        Private Shared _titleImageExists As Boolean = False
        Private Shared _checkTitleImage As Boolean = True

        ''' <summary>
        ''' Filter text set through CurrentLabel; ApplyFilter rebuilds the pages only when it
        ''' differs from _lastFilter.
        ''' </summary>
        Private _currentLabel
        ''' <summary>
        ''' Base row width in screen units, not a speed: DrawMenu multiplies it by a factor from the
        ''' longest caption and Scale to get each row's width.
        ''' </summary>
        Public FadeSpeed As Double
        ''' <summary>
        ''' Name given to every page this menu creates, and part of the IniFile keys that remember
        ''' the page and row.
        ''' </summary>
        Public PageName
        ''' <summary>
        ''' Stamped when ReadIntegerInput, ReadDecimalInput or ReadTextInput opens a prompt;
        ''' WasRecentlyTriggered measures 200 ms from it.
        ''' </summary>
        Public LastInputTime As Date
        ''' <summary>
        ''' While True, DrawMenu passes False to SetOverlayKind for a fixed list of ControlIds every
        ''' frame and sets _controlsBlocked, so the first hidden frame passes True for the same list
        ''' once. It also lets _pendingMessage show.
        ''' </summary>
        Public ShowOverlay As Boolean
        ''' <summary>
        ''' Like ShowOverlay, lets _pendingMessage be shown, but blocks no controls.
        ''' </summary>
        Public IsPaused As Boolean
        ''' <summary>
        ''' Subtitle shown each frame while ShowOverlay or IsPaused is set, and cleared once more
        ''' than 1000 ms have passed since _messageTime; RestoreSelection also clears it.
        ''' </summary>
        Private _pendingMessage
        Private _messageTime As Date
        Public IsMuted As Boolean
        ''' <summary>
        ''' Set while ShowOverlay has blocked controls, so that the hidden path in DrawMenu passes
        ''' them True exactly once.
        ''' </summary>
        Private _controlsBlocked As Boolean
        ''' <summary>
        ''' When it holds a Menu, Back and NumPad0 restore that menu after hiding this one; with any
        ''' other value the key only hides this menu.
        ''' </summary>
        Public SourceName
        ''' <summary>
        ''' Page counter appended to the page name in the title bar; empty while there is one page.
        ''' </summary>
        Private _titleSuffix
        ''' <summary>
        ''' Despite the name, this is the shown flag: False makes DrawMenu draw nothing and
        ''' ProcessKey ignore keys. SaveSelection clears it and RestoreSelection sets it.
        ''' </summary>
        Public IsSelectionSaved As Boolean

        ''' <summary>
        ''' Row index stored by SaveSelection and put back by RestoreSelection; the reload from the
        ''' IniFile in DrawMenu also sets it.
        ''' </summary>
        Private _savedIndex As Integer

        ''' <summary>
        ''' When True, DrawMenu draws the title bar with the page name and _titleSuffix.
        ''' </summary>
        Public IsLocked As Boolean
        ''' <summary>
        ''' Set by RestoreSelection; while True, TrackSelection records changes and DrawMenu reloads
        ''' the remembered page and row once after any AddOption call.
        ''' </summary>
        Public IsOpen As Boolean
        ''' <summary>
        ''' TrackSelection sets NeedsRedraw and LastChangeTime on any page or row change. DrawMenu
        ''' writes the position only when more than 200 ms have passed since the last change, so a
        ''' burst of key presses gives one write.
        ''' </summary>
        Public LastChangeTime As Date
        Public NeedsRedraw As Boolean

        Public IsVisible As Boolean
        ''' <summary>
        ''' ProcessKey drops keys for 200 ms after this time; Back sets it on the menu it returns
        ''' to.
        ''' </summary>
        Public OpenedAt As Date
        ''' <summary>
        ''' Page size limit used by the page-full test in AddOption.
        ''' </summary>
        Public MaxItems As Integer

        ''' <summary>
        ''' Every page in order; _currentPage is the shown one and _lastPage the one that receives
        ''' new rows.
        ''' </summary>
        Public Pages As List(Of MenuPage)

        ''' <summary>
        ''' Multiplies row spacing, text size, row width and the title offset; row height stays
        ''' 0.027.
        ''' </summary>
        Public Scale As Double
        ''' <summary>
        ''' Set when AddOption starts a new page; the next DrawMenu then gives every page its back
        ''' and forward rows.
        ''' </summary>
        Private _pagesChanged As Boolean
        ''' <summary>
        ''' Help box transparency, 1 invisible and 0 opaque. It is set to 1 whenever the menu is
        ''' hidden or input is off, and DrawHelpText lowers it by 0.05 per frame, so the box fades
        ''' in over about 20 frames.
        ''' </summary>
        Private _fadeLevel As Double
        ''' <summary>
        ''' Time of the last frame that drew the help box; DrawMenu keeps the navigation controls
        ''' off for 500 ms after it.
        ''' </summary>
        Private _lastDrawTime As Date

        ''' <summary>
        ''' Text colour of the back and forward rows and of rows with certain labels; the selection
        ''' frame uses its own fixed colour.
        ''' </summary>
        Public HighlightColor As Color

        ''' <summary>
        ''' Last page object and row seen by TrackSelection; these are the values DrawMenu writes to
        ''' the IniFile.
        ''' </summary>
        Private _trackedPage
        Private _trackedIndex As Integer

        ''' <summary>
        ''' Created on first use by EnsureIniFile and kept.
        ''' </summary>
        Private _iniFile
        ''' <summary>
        ''' Filter text last applied. It and _currentLabel both start as Nothing, which CStr turns
        ''' into "", so ApplyFilter changes nothing until a non-empty filter is first set.
        ''' </summary>
        Private _lastFilter
        ''' <summary>
        ''' Pages as they stood before the first filter since AddPage; every later filter starts
        ''' again from these.
        ''' </summary>
        Private _sourcePages As List(Of MenuPage)

        ''' <summary>
        ''' Typed as Object, so each use casts to MenuPage; _currentPage is the shown page and
        ''' _lastPage the page that AddOption and AddItem fill.
        ''' </summary>
        Public _currentPage
        Public _lastPage

        ''' <summary>
        ''' Rows added with AddItem. ReAddOptions copies them onto every new page AddOption starts,
        ''' and AddOption counts them when deciding that a page is full.
        ''' </summary>
        Public Options As List(Of MenuItem)
        ''' <summary>
        ''' Set by every AddOption call; DrawMenu then reloads the remembered page and row once,
        ''' when IsOpen is True.
        ''' </summary>
        Private _restorePending As Boolean
        ''' <summary>
        ''' True once DrawMenu has called SetInputState, so the hidden path calls
        ''' SetInputState(True) once and clears it.
        ''' </summary>
        Public IsInverted As Boolean
        ''' <summary>
        ''' Added to the left edge of the rows and the title text.
        ''' </summary>
        Public LabelOffset As Double
        ''' <summary>
        ''' Added to the top of the first row and of the title bar.
        ''' </summary>
        Public StartY As Double
        ''' <summary>
        ''' Wrap-around flag: when True, moving past the first or last row or page wraps to the
        ''' other end; when False the selection stops at the end.
        ''' </summary>
        Public IsCompact As Boolean
        ''' <summary>
        ''' Extra text lines drawn under the rows, after the selected item's own Lines.
        ''' </summary>
        Public Lines As List(Of String)

        ''' <summary>
        ''' The filter text; a new value makes the next DrawMenu rebuild the pages through
        ''' ApplyFilter.
        ''' </summary>
        Public Property CurrentLabel As String
            Get
                Return CStr(_currentLabel)
            End Get
            Set(value As String)
                _currentLabel = value
            End Set
        End Property

        ''' <summary>
        ''' What ProcessKey did with a key: nothing, moved the selection or turned the page,
        ''' selected the current item, or closed the menu (reopening SourceName, when set).
        ''' </summary>
        Public Enum MenuGroup
            None
            Moved
            Selected
            Back
        End Enum

        ''' <summary>
        ''' Builds one empty page named titulo. visivel sets IsSelectionSaved, so the menu is drawn
        ''' from the first DrawMenu. The second argument's meaning is not known and it is unused;
        ''' every caller passes False. At Scale 1 and FadeSpeed 0.25 the rows are 0.275 wide, under
        ''' the 0.303-wide title image, and 20 rows per page (MaxItems, navigation rows added)
        ''' end above the help box at 0.84.
        ''' </summary>
        Public Sub New(titulo As String, opcao As Boolean, visivel As Boolean)
            Pages = New List(Of MenuPage)
            Options = New List(Of MenuItem)
            Lines = New List(Of String)
            _sourcePages = New List(Of MenuPage)
            ' PageName must be set before AddPage, which names the first page from it.
            PageName = titulo
            _titleSuffix = ""
            _pendingMessage = ""
            MaxItems = 20
            Scale = 1
            FadeSpeed = 0.25
            HighlightColor = Color.FromArgb(255, 25, 200, 255)
            ' The title bar is the only place the title is shown, and the rows always leave room
            ' for it on a named page.
            IsLocked = True
            ' The phone control stays off while the menu is shown, so Up does not open the phone;
            ' callers that want it turn IsMuted off (Audio/NativeBridge.ModelInspector.vb).
            IsMuted = True
            ' AddPage clears the lists created above and installs the first page as both
            ' _currentPage and _lastPage.
            AddPage()
            IsSelectionSaved = visivel
        End Sub

        Partial Public Class MenuItem
            ''' <summary>
            ''' Key for the duplicate checks in AddOption and AddItem, for FindChildByName and for
            ''' spotting the back row; rows added with an empty title all share the empty label.
            ''' </summary>
            Public Label
            ''' <summary>
            ''' Text drawn on the row, and the only text the filter searches; Detail is drawn
            ''' straight after it with no separator.
            ''' </summary>
            Public Caption
            Public Detail
            ''' <summary>
            ''' Lines drawn under the rows only while this item is selected.
            ''' </summary>
            Public Lines As List(Of String)
            Public ChildMenu As MenuGroup
            ''' <summary>
            ''' Value that SelectByValue looks for by reference; the filter carries it over.
            ''' </summary>
            Public Tag
            ''' <summary>
            ''' Alpha of the row background, combined with the RGB of Color; the selected row
            ''' ignores both.
            ''' </summary>
            Public Opacity As Byte
            Public Color As System.Drawing.Color
            ''' <summary>
            ''' TextColor draws an unselected row; ShadowColor draws the text of the selected row,
            ''' which sits on white.
            ''' </summary>
            Public TextColor As System.Drawing.Color
            Public ShadowColor As System.Drawing.Color
            ''' <summary>
            ''' Headers can't be chosen: SkipHeaders steps over them, Return on one gives None, and
            ''' they are drawn at 0.25 text scale.
            ''' </summary>
            Public IsHeader As Boolean
            ''' <summary>
            ''' Set from the pre argument of AddOption. Only rows with it True are matched against
            ''' the filter text; all others stay visible under any filter.
            ''' </summary>
            Public IsEnabled As Boolean
            Public Extra
            ''' <summary>
            ''' Marks the back and forward rows that DrawMenu adds; ApplyFilter drops them and
            ''' Return on one turns the page.
            ''' </summary>
            Public IsChecked As Boolean

            ''' <summary>
            ''' Where DrawMenu last drew the row and how large it was; rows on pages not shown keep
            ''' older values.
            ''' </summary>
            Public Position As Vector2

            Public Size As Vector2

            ''' <summary>
            ''' White text on a half-transparent black row; the selected row is drawn white, so its
            ''' text uses ShadowColor.
            ''' </summary>
            Public Sub New(titulo As String, texto As String)
                Label = titulo
                Caption = texto
                ' An empty Detail makes BuildDisplayText return Caption alone.
                Detail = ""
                Lines = New List(Of String)
                Tag = Nothing
                Opacity = 150
                Color = System.Drawing.Color.Black
                TextColor = System.Drawing.Color.White
                ShadowColor = System.Drawing.Color.Black
            End Sub

            ''' <summary>
            ''' Renames the item: the label that FindChildByName and HasMatchingItem compare.
            ''' </summary>
            Public Property Text As String
                Get
                    Return CStr(Label)
                End Get
                Set(value As String)
                    Label = value
                End Set
            End Property

            ''' <summary>
            ''' Caption followed directly by Detail: Caption "Speed: " with Detail "5" gives "Speed:
            ''' 5". A Nothing Detail counts as empty through CStr.
            ''' </summary>
            Public Function BuildDisplayText() As String
                Dim saida As String
                If CStr(Detail) = "" Then
                    saida = CStr(Caption)
                Else
                    saida = CStr(Caption) & CStr(Detail)
                End If
                Return saida
            End Function
        End Class

        ''' <summary>
        ''' One screen of rows with its own SelectedIndex. HiddenItems holds the unfiltered rows
        ''' once ApplyFilter has touched the page.
        ''' </summary>
        Public Class MenuPage
            Public Data
            Public Items As List(Of MenuItem)
            Public HiddenItems As List(Of MenuItem)
            Public Name
            Public SelectedIndex As Integer
            ''' <summary>
            ''' Last row added to this page, or Nothing when the latest add was refused as a
            ''' duplicate.
            ''' </summary>
            Public LastItem
            ''' <summary>
            ''' Creation time; DrawMenu resets it on the shown page whenever it is more than 100 ms
            ''' old.
            ''' </summary>
            Public CreatedAt As Date

            Public Sub New(titulo As String)
                Items = New List(Of MenuItem)
                HiddenItems = New List(Of MenuItem)
                SelectedIndex = 0
                LastItem = Nothing
                CreatedAt = Now
                Name = titulo
            End Sub

            ''' <summary>
            ''' Returns the first row in display order whose Label equals titulo exactly, case
            ''' included, or Nothing.
            ''' </summary>
            Public Function FindChildByName(titulo As String) As MenuItem
                Dim saida As MenuItem = Nothing

                For Each it As MenuItem In Items
                    If CStr(it.Label) = titulo Then
                        saida = it
                        Exit For
                    End If
                Next

                Return saida
            End Function
        End Class

        ''' <summary>
        ''' Checks for the MenuTitle file once per process and returns the cached answer after that.
        ''' </summary>
        Private Shared Function TitleImageExists() As Boolean
            If _checkTitleImage Then
                _checkTitleImage = False
                _titleImageExists = File.Exists(CStr(MenuTitle))
            End If
            Return _titleImageExists
        End Function

        ''' <summary>
        ''' Resets the menu to one empty page named PageName, dropping all rows, AddItem entries and
        ''' the filter snapshot. _lastFilter is kept, so an unchanged filter text is not applied to
        ''' the new rows until it changes.
        ''' </summary>
        Public Sub AddPage()
            _currentPage = New MenuPage(CStr(PageName))
            _lastPage = _currentPage
            Pages.Clear()
            Pages.Add(DirectCast(_currentPage, MenuPage))
            Options.Clear()
            _sourcePages.Clear()
        End Sub

        ''' <summary>
        ''' Draws the three-line help box near the bottom right and fades it in. Alpha is 255 × (1 −
        ''' _fadeLevel) for text and 150 × (1 − _fadeLevel) for the box: from 1, the first call
        ''' gives 13 and 8, and full strength comes after 20 calls. Values under 0.001 snap to 0 to
        ''' drop rounding leftovers.
        ''' </summary>
        Private Sub DrawHelpText()
            Dim yBase As Double = 0.84
            Dim xBase As Double = 0.835
            Dim cor As Color

            If _fadeLevel > 0 Then
                _fadeLevel -= 0.05
                If _fadeLevel < 0.001 Then
                    _fadeLevel = 0
                End If
            End If

            cor = Color.FromArgb(CInt(255 * (1 - _fadeLevel / 1)), 255, 255, 255)
            DrawRectangle(xBase + 0.094, yBase + 0.0435, 0.2, 0.1, Color.FromArgb(CInt(150 * (1 - _fadeLevel / 1)), 0, 0, 0))
            DrawText(StringTable.GetText(27316), xBase, yBase, cor, False, True, 0.3, 0, True, 80)
            ' The three lines sit at y 0.84, 0.88 and 0.905.
            yBase += 0.04
            DrawText(StringTable.GetText(27338), xBase, yBase, cor, False, True, 0.3, 0, True, 80)
            yBase += 0.025
            DrawText(StringTable.GetText(27400), xBase, yBase, cor, False, True, 0.3, 0, True, 80)
        End Sub

        ''' <summary>
        ''' Passes False to SetOverlayKind for ten controls, including the five that DrawMenu polls
        ''' for navigation. This happens each frame the menu draws with input on, and for 500 ms
        ''' after.
        ''' </summary>
        Private Sub DisableMenuControls()
            NativeBridge.SetOverlayKind(ControlId.PhoneDown, False)
            NativeBridge.SetOverlayKind(ControlId.PhoneUp, False)
            NativeBridge.SetOverlayKind(ControlId.PhoneRight, False)
            NativeBridge.SetOverlayKind(ControlId.PhoneLeft, False)
            NativeBridge.SetOverlayKind(ControlId.Sprint, False)
            NativeBridge.SetOverlayKind(ControlId.VehicleNextRadio, False)
            NativeBridge.SetOverlayKind(ControlId.VehiclePrevRadio, False)
            NativeBridge.SetOverlayKind(ControlId.VehicleRadioWheel, False)
            NativeBridge.SetOverlayKind(ControlId.CharacterWheel, False)
            NativeBridge.SetOverlayKind(ControlId.VehicleCinCam, False)
        End Sub

        ''' <summary>
        ''' The IniFile is built with two empty arguments on first need.
        ''' </summary>
        Private Sub EnsureIniFile()
            If _iniFile Is Nothing Then
                _iniFile = New IniFile("", "")
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the pages from the filter text, only when that text has changed. Each snapshot
        ''' page gets its full row list back from HiddenItems, and every passing row is collected in
        ''' page order. The rows are then re-added through AddOption onto one fresh page, which
        ''' splits again as it fills. The same MenuItem objects are reused, so their Label and
        ''' colours survive, and the shown page becomes the new first page.
        ''' </summary>
        Private Sub ApplyFilter()
            Dim visiveis As List(Of MenuItem)

            If CStr(_lastFilter) = CStr(_currentLabel) Then Exit Sub

            _lastFilter = _currentLabel
            visiveis = New List(Of MenuItem)

            ' The first filter since AddPage snapshots the current pages. Later filters start from this
            ' snapshot, not from the filtered pages built below.
            If _sourcePages.Count = 0 Then
                _sourcePages.AddRange(Pages)
            End If
            _titleSuffix = ""

            For Each pagina As MenuPage In _sourcePages
                ' HiddenItems is filled from Items only the first time, so it keeps the rows as
                ' they were before any filter.
                If pagina.HiddenItems.Count = 0 Then
                    pagina.HiddenItems.AddRange(pagina.Items)
                End If
                pagina.Items.Clear()
                pagina.Items.AddRange(pagina.HiddenItems)

                For Each it As MenuItem In pagina.Items
                    ' A row passes if the filter is empty, if its IsEnabled is False, or if its
                    ' Caption contains the filter ignoring case. The filter "gun" keeps an enabled
                    ' "Shotgun" and drops an enabled "Pistol".
                    If CStr(_currentLabel) = "" OrElse Not it.IsEnabled OrElse CStr(it.Caption).ToLower().Contains(CStr(_currentLabel).ToLower()) Then
                        ' The back and forward rows are left out; DrawMenu adds them again if the
                        ' result spans more than one page.
                        If Not it.IsChecked Then
                            visiveis.Add(it)
                        End If
                    End If
                Next
            Next

            _currentPage = New MenuPage(CStr(PageName))
            _lastPage = _currentPage
            Pages.Clear()
            Pages.Add(DirectCast(_currentPage, MenuPage))

            For Each it As MenuItem In visiveis
                ' Passing the row as filhopreview makes AddOption place the same object; AddOption
                ' rewrites IsEnabled from pre, so the row's own value is passed back in.
                AddOption("", CStr(it.Caption), CStr(it.Detail), -1, it.IsEnabled, it).Tag = it.Tag
            Next
        End Sub

        ''' <summary>
        ''' True for 200 ms after any of the three input prompts sets LastInputTime.
        ''' </summary>
        Public Function WasRecentlyTriggered() As Boolean
            Return Now.Subtract(LastInputTime).TotalMilliseconds < 200
        End Function

        ''' <summary>
        ''' Searches only the shown page, for a row labelled with StringTable entry 4202.
        ''' </summary>
        Public Function HasMatchingItem() As Boolean

            For Each it As MenuItem In DirectCast(_currentPage, MenuPage).Items
                If CStr(it.Label) = StringTable.GetText(4202) Then
                    Return True
                End If
            Next

            Return False

        End Function

        ''' <summary>
        ''' Shows titulo as a subtitle if given, then opens the game's text prompt with texto and at
        ''' most qtmax characters. Returns the typed whole number, or senha whenever
        ''' Integer.TryParse rejects the text, as with "", "12.5" or a value beyond the Integer
        ''' range.
        ''' </summary>
        Public Function ReadIntegerInput(senha As Integer, Optional titulo As String = "", Optional texto As String = "", Optional qtmax As Integer = 10) As Integer
            LastInputTime = Now

            If titulo <> "" Then UI.ShowSubtitle(titulo)

            Dim saida As Integer

            If Integer.TryParse(Game.GetUserInput(texto, qtmax), saida) = False Then
                Return senha
            Else
                Return saida
            End If
        End Function

        ''' <summary>
        ''' Returns senha if the typed text does not parse as a Double. Otherwise it parses a second
        ''' copy in which StringTable entry 3880 is replaced by entry 26070 and returns the smaller
        ''' of the two results; if the second parse fails, the first result stands.
        ''' </summary>
        Public Function ReadDecimalInput(senha As Double, Optional titulo As String = "", Optional texto As String = "", Optional qtmax As Integer = 10) As Double
            Dim texto1 As String
            Dim saida, numer As Double

            LastInputTime = Now

            If titulo <> "" Then UI.ShowSubtitle(titulo)
            texto1 = Game.GetUserInput(texto, qtmax)

            If Double.TryParse(texto1, saida) = False Then
                Return senha
            End If

            If Double.TryParse(texto1.Replace(StringTable.GetText(3880), StringTable.GetText(26070)), numer) Then
                If numer >= saida Then
                    Return saida
                Else
                    Return numer
                End If
            End If

            Return saida
        End Function

        ''' <summary>
        ''' Returns the typed text, or senha when it is empty; here the titulo subtitle stays up for
        ''' 5000 ms.
        ''' </summary>
        Public Function ReadTextInput(senha As String, Optional titulo As String = "", Optional texto As String = "", Optional qtmax As Integer = 10) As String
            Dim toReturn As String

            LastInputTime = Now

            If titulo <> "" Then UI.ShowSubtitle(titulo, 5000)

            toReturn = Game.GetUserInput(texto, qtmax)
            If toReturn <> "" Then
                Return toReturn
            End If

            Return senha
        End Function

        ''' <summary>
        ''' Notes a change of shown page or row since the last frame. Pages are compared as objects,
        ''' so a filter rebuild counts as a change even on the same row. The flags it sets drive the
        ''' IniFile write in DrawMenu.
        ''' </summary>
        Private Sub TrackSelection()

            If IsOpen = False Then Exit Sub

            If _trackedPage IsNot _currentPage Then
                _trackedPage = _currentPage
                NeedsRedraw = True
                LastChangeTime = Now
            End If

            If _trackedIndex <> DirectCast(_currentPage, MenuPage).SelectedIndex Then
                _trackedIndex = DirectCast(_currentPage, MenuPage).SelectedIndex
                NeedsRedraw = True
                LastChangeTime = Now
            End If
        End Sub

        ''' <summary>
        ''' Handles a move before the start. Only Left and NumPad4 turn the page. An Up that ran
        ''' past the top passes Keys.Up, which only wraps the row within the page, to the last row
        ''' when IsCompact is set and to 0 otherwise, so Up never leaves the page.
        ''' </summary>
        Private Sub NavigateBack(apertado As Keys)
            Dim index As Integer
            Dim saida As Boolean

            index = Pages.IndexOf(DirectCast(_currentPage, MenuPage))

            ' With one page the method exits below, so this assignment is what empties the suffix;
            ' with more pages the suffix is rebuilt after the move.
            If Pages.Count > 1 Then
                _titleSuffix = StringTable.GetText(27194) & CStr(index + 1) & StringTable.GetText(27212) & CStr(Pages.Count) & StringTable.GetText(23504)
            Else
                _titleSuffix = ""
            End If

            saida = apertado = Keys.Left OrElse apertado = Keys.NumPad4

            ' With one page only a negative row is corrected; Left on a single page changes
            ' nothing.
            If Pages.Count = 1 Then
                If DirectCast(_currentPage, MenuPage).SelectedIndex < 0 Then
                    If IsCompact = True Then
                        DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                    Else
                        DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                    End If
                End If
                Exit Sub
            End If

            ' The previous page opens on its last row. Before the first page, IsCompact wraps to
            ' the last page's last row; otherwise the first page stays on row 0. With three pages,
            ' Left on the first with IsCompact opens page 3, and the suffix is built from 3 and 3.
            If saida = True Then
                index -= 1
                If index < 0 Then
                    If IsCompact = True Then
                        index = Pages.Count - 1
                        _currentPage = Pages(index)
                        DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                    Else
                        index = 0
                        DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                    End If
                Else
                    _currentPage = Pages(index)
                    DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                End If
            Else
                If IsCompact = True Then
                    DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                Else
                    DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                End If
            End If

            If Pages.Count > 1 Then
                _titleSuffix = StringTable.GetText(27194) & CStr(index + 1) & StringTable.GetText(27212) & CStr(Pages.Count) & StringTable.GetText(23504)
            Else
                _titleSuffix = ""
            End If

        End Sub

        ''' <summary>
        ''' Mirror of NavigateBack for a move past the end: only Right and NumPad6 turn the page. A
        ''' Down past the last row wraps to row 0 when IsCompact is set and stays on the last row
        ''' otherwise.
        ''' </summary>
        Private Sub NavigateForward(apertado As Keys)
            Dim index As Integer
            Dim saida As Boolean

            index = Pages.IndexOf(DirectCast(_currentPage, MenuPage))

            If Pages.Count > 1 Then
                _titleSuffix = StringTable.GetText(27194) & CStr(index + 1) & StringTable.GetText(27212) & CStr(Pages.Count) & StringTable.GetText(23504)
            Else
                _titleSuffix = ""
            End If

            saida = apertado = Keys.Right OrElse apertado = Keys.NumPad6

            If Pages.Count = 1 Then
                If DirectCast(_currentPage, MenuPage).SelectedIndex > DirectCast(_currentPage, MenuPage).Items.Count - 1 Then
                    If IsCompact = True Then
                        DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                    Else
                        DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                    End If
                End If
                Exit Sub
            End If

            ' Right opens the next page on row 0. After the last page, IsCompact wraps to the
            ' first page; otherwise the last page stays, on its last row.
            If saida = True Then
                index += 1
                If index <= Pages.Count - 1 Then
                    _currentPage = Pages(index)
                    DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                ElseIf IsCompact = True Then
                    index = 0
                    _currentPage = Pages(index)
                    DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                Else
                    index = Pages.Count - 1
                    DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                End If
            Else
                If IsCompact = True Then
                    DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                Else
                    DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                End If
            End If

            If Pages.Count <= 1 Then
                _titleSuffix = ""
            Else
                _titleSuffix = StringTable.GetText(27194) & CStr(index + 1) & StringTable.GetText(27212) & CStr(Pages.Count) & StringTable.GetText(23504)
            End If
        End Sub

        ''' <summary>
        ''' The menu's one key handler. DrawMenu feeds it the polled gamepad controls as Down, Up,
        ''' Right, Left and NumPad0; the owners feed it their keys. Up/Down move the selection
        ''' (NavigateBack/NavigateForward correct it past either end), Left/Right and NumPad4/6 turn
        ''' the page, Return selects (on a navigation row it turns the page instead), and Back or
        ''' NumPad0 closes the menu and reopens the SourceName menu. A hidden menu takes no keys,
        ''' and keys within 200 ms of OpenedAt are dropped, so the press that closed a prompt or a
        ''' child menu does not act again here.
        ''' </summary>
        Public Function ProcessKey(apertado As Keys) As MenuGroup
            Dim pagina As MenuPage
            Dim it As MenuItem

            If IsSelectionSaved = False Then Return MenuGroup.None
            If Now.Subtract(OpenedAt).TotalMilliseconds < 200 Then Return MenuGroup.None

            pagina = DirectCast(_currentPage, MenuPage)

            Select Case apertado
                Case Keys.Up
                    ' The step comes first; NavigateBack then corrects an index below 0, and
                    ' SkipHeaders keeps moving up past header rows.
                    pagina.SelectedIndex -= 1
                    If pagina.SelectedIndex < 0 Then NavigateBack(apertado)
                    SkipHeaders(False)
                    Return MenuGroup.Moved

                Case Keys.Down
                    ' Same as Up in the other direction, with NavigateForward correcting an index
                    ' past the last row.
                    pagina.SelectedIndex += 1
                    If pagina.SelectedIndex > pagina.Items.Count - 1 Then NavigateForward(apertado)
                    SkipHeaders(True)
                    Return MenuGroup.Moved

                Case Keys.Left, Keys.NumPad4
                    NavigateBack(apertado)
                    SkipHeaders(False)
                    Return MenuGroup.Moved

                Case Keys.Right, Keys.NumPad6
                    NavigateForward(apertado)
                    SkipHeaders(True)
                    Return MenuGroup.Moved

                Case Keys.Return
                    it = GetSelectedItem()
                    ' No row, or a header, gives None; GetSelectedItem shows a subtitle when the
                    ' page is empty.
                    If it Is Nothing OrElse it.IsHeader Then Return MenuGroup.None

                    ' The navigation rows DrawMenu adds carry IsChecked: the first one goes back a
                    ' page, the last one forward.
                    If it.IsChecked Then
                        If CStr(it.Label) = StringTable.GetText(27160) Then
                            NavigateBack(Keys.Left)
                            SkipHeaders(False)
                        Else
                            NavigateForward(Keys.Right)
                            SkipHeaders(True)
                        End If
                        Return MenuGroup.Moved
                    End If

                    Return MenuGroup.Selected

                Case Keys.Back, Keys.NumPad0
                    ' SaveSelection hides this menu before the parent is shown again, so only one
                    ' of them takes the next keys.
                    SaveSelection()
                    If TypeOf SourceName Is Menu Then
                        DirectCast(SourceName, Menu).RestoreSelection()
                        DirectCast(SourceName, Menu).OpenedAt = Now
                    End If
                    Return MenuGroup.Back
            End Select

            Return MenuGroup.None
        End Function

        ''' <summary>
        ''' While the selection sits on a header, moves it in the given direction (True means down),
        ''' wrapping at both ends. It stops if it returns to where it started, so a page of only
        ''' headers does not loop forever. An index outside the page throws, and the swallowed
        ''' exception leaves the index unchanged. With rows Header, A, Header, B: down from 2 gives
        ''' 3, up from 2 gives 1, up from 0 wraps to 3.
        ''' </summary>
        Private Sub SkipHeaders(updown As Boolean)
            Dim segunda As Short

            segunda = CShort(DirectCast(_currentPage, MenuPage).SelectedIndex)

            Try
                Do While DirectCast(_currentPage, MenuPage).Items(DirectCast(_currentPage, MenuPage).SelectedIndex).IsHeader = True

                    If updown = True Then
                        DirectCast(_currentPage, MenuPage).SelectedIndex += 1
                        If DirectCast(_currentPage, MenuPage).SelectedIndex > DirectCast(_currentPage, MenuPage).Items.Count - 1 Then
                            DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                        End If
                    Else
                        DirectCast(_currentPage, MenuPage).SelectedIndex -= 1
                        If DirectCast(_currentPage, MenuPage).SelectedIndex < 0 Then
                            DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1
                        End If
                    End If

                    If DirectCast(_currentPage, MenuPage).SelectedIndex = segunda Then
                        Exit Do
                    End If

                Loop
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Returns the selected row, first resetting an out-of-range SelectedIndex to 0. An empty
        ''' page shows StringTable entry 27224 as a subtitle and returns Nothing. DrawMenu calls it
        ''' several times a frame for the selected row.
        ''' </summary>
        Public Function GetSelectedItem() As MenuItem

            Dim it As MenuItem

            If DirectCast(_currentPage, MenuPage).Items.Count = 0 Then
                UI.ShowSubtitle(StringTable.GetText(27224))
                it = Nothing
            Else
                If DirectCast(_currentPage, MenuPage).SelectedIndex < 0 OrElse DirectCast(_currentPage, MenuPage).SelectedIndex > DirectCast(_currentPage, MenuPage).Items.Count - 1 Then
                    DirectCast(_currentPage, MenuPage).SelectedIndex = 0
                End If
                it = DirectCast(_currentPage, MenuPage).Items.Item(DirectCast(_currentPage, MenuPage).SelectedIndex)
            End If

            Return it

        End Function

        ''' <summary>
        ''' Hides the menu and remembers its row, only if it was shown. The page is not stored,
        ''' since _currentPage keeps pointing at it.
        ''' </summary>
        Public Sub SaveSelection()

            If IsSelectionSaved = True Then
                IsSelectionSaved = False
                _savedIndex = DirectCast(_currentPage, MenuPage).SelectedIndex
            End If

        End Sub

        ''' <summary>
        ''' Shows the menu again on the remembered row. With several pages DrawMenu has put the back
        ''' and forward rows first and last, so a saved 0 becomes 1 and a saved last index the one
        ''' before it: on a five-row page 0 becomes 1 and 4 becomes 3. SkipHeaders then moves down
        ''' off any header.
        ''' </summary>
        Public Sub RestoreSelection()

            DirectCast(_currentPage, MenuPage).SelectedIndex = _savedIndex

            Try
                If Pages.Count > 1 Then
                    If DirectCast(_currentPage, MenuPage).SelectedIndex = 0 Then
                        DirectCast(_currentPage, MenuPage).SelectedIndex = System.Math.Min(1, DirectCast(_currentPage, MenuPage).Items.Count - 1)
                    ElseIf DirectCast(_currentPage, MenuPage).SelectedIndex = DirectCast(_currentPage, MenuPage).Items.Count - 1 Then
                        DirectCast(_currentPage, MenuPage).SelectedIndex = System.Math.Max(0, DirectCast(_currentPage, MenuPage).Items.Count - 2)
                    End If
                End If
            Catch ex As Exception
                _savedIndex = 0
                DirectCast(_currentPage, MenuPage).SelectedIndex = 0
            End Try

            _pendingMessage = ""

            SkipHeaders(True)
            IsSelectionSaved = True
            ' An opened menu remembers its page and item (TrackSelection, and the restore in DrawMenu).
            IsOpen = True

        End Sub

        ''' <summary>
        ''' Selects the row whose Tag is the same object as titu and switches the shown page to that
        ''' row's page. The scan does not stop at a match, so when several rows hold it the last one
        ''' wins; equal but distinct objects do not match.
        ''' </summary>
        Public Sub SelectByValue(titu As Object)

            For Each pagina As MenuPage In Pages
                For Each it As MenuItem In pagina.Items
                    If it.Tag Is titu Then
                        _currentPage = pagina
                        DirectCast(_currentPage, MenuPage).SelectedIndex = pagina.Items.IndexOf(it)
                    End If
                Next
            Next

        End Sub

        ''' <summary>
        ''' An empty Color, the parameter's Nothing, becomes opaque black; the four numbers and the
        ''' colour's R, G, B and A go to one native call.
        ''' </summary>
        Public Shared Sub DrawRectangle(x As Double, y As Double, wid As Double, hei As Double, cor As Color)

            If cor = Nothing Then cor = Color.Black
            [Function].Call(CType(4206795403398567152UL, Hash), x, y, wid, hei, cor.R, cor.G, cor.B, cor.A)

        End Sub

        ''' <summary>
        ''' Splits text the same way DrawText does, at a fixed 80 characters, but returns only the
        ''' number of lines, boxed as Object; nothing is drawn.
        ''' </summary>
        Public Shared Function WrapTextLines(o As Object, Optional as1 As Boolean = True) As Object

            Dim novo As String
            Dim soma As Boolean
            Dim outro As String
            Dim y As Integer
            Dim meme As String
            Dim list As List(Of String)

            list = New List(Of String)
            novo = ""

            ' as1 chooses whether StringTable entry 3134 is replaced by entry 7130 or by entry
            ' 24870, which decides how the loop below treats it.
            If as1 = True Then
                o = CStr(o).Replace(StringTable.GetText(3134), StringTable.GetText(7130))
            Else
                o = CStr(o).Replace(StringTable.GetText(3134), StringTable.GetText(24870))
            End If

            soma = False
            outro = CStr(o)
            y = 0

            ' Walks the text one character at a time. A character equal to entry 24870 ends the
            ' line and is dropped. Once a line is over 80 characters, a character equal to entry
            ' 7130 ends it and is kept. For example, 200 characters with entry 7130 at every tenth
            ' place split after the 90th and the 180th, giving 3 lines.
            Do While y < outro.Length

                meme = CStr(outro(y))

                If meme <> StringTable.GetText(24870) Then
                    novo = novo & meme
                End If

                If meme = StringTable.GetText(24870) Then
                    soma = False
                    list.Add(novo)
                    novo = ""
                ElseIf novo.Length > 80 Then
                    If meme = StringTable.GetText(7130) Then
                        soma = False
                        list.Add(novo)
                        novo = ""
                    Else
                        soma = True
                    End If
                ElseIf soma = True AndAlso meme = StringTable.GetText(7130) Then
                    soma = False
                    list.Add(novo)
                    novo = ""
                End If

                y = y + 1
            Loop

            ' The leftover text becomes the last line. If it contains entry 27262, a line holding
            ' entry 27282 goes before it, and 27262 is replaced by 27292.
            If novo <> "" Then
                If novo.Contains(StringTable.GetText(27262)) Then
                    list.Add(StringTable.GetText(27282))
                    novo = novo.Replace(StringTable.GetText(27262), StringTable.GetText(27292))
                End If
                list.Add(novo)
            End If

            Return list.Count

        End Function

        ''' <summary>
        ''' Draws text from x, y, breaking it into lines as WrapTextLines counts them but at qtque
        ''' characters, and draws each line with the same sequence of native calls. Each next line
        ''' goes scala × 0.07 lower, 0.021 at the default 0.3. An empty Color becomes white.
        ''' </summary>
        Public Shared Sub DrawText(text As Object, x As Double, y As Double, Optional cor As Color = Nothing, Optional bold As Boolean = False, Optional esq As Boolean = True, Optional scala As Double = 0.3, Optional just As Short = 0, Optional quebr As Boolean = True, Optional qtque As Short = 80)

            Dim outros As String
            Dim inserI As Boolean
            Dim ay As Double
            Dim controle As String
            Dim counter As Integer
            Dim newText As String
            Dim quebras As List(Of String)

            If cor = Nothing Then cor = Color.White

            quebras = New List(Of String)
            newText = ""

            'processa a quebra de linha
            If quebr = True Then
                text = CStr(text).Replace(StringTable.GetText(3134), StringTable.GetText(7130))
            Else
                text = CStr(text).Replace(StringTable.GetText(3134), StringTable.GetText(24870))
            End If

            inserI = False
            controle = CStr(text)
            counter = 0

            Do While counter < controle.Length

                outros = CStr(controle(counter))

                If outros <> StringTable.GetText(24870) Then
                    newText = newText & outros
                End If

                If outros = StringTable.GetText(24870) Then
                    inserI = False
                    quebras.Add(newText)
                    newText = ""
                ElseIf newText.Length > qtque Then
                    If outros = StringTable.GetText(7130) Then
                        inserI = False
                        quebras.Add(newText)
                        newText = ""
                    Else
                        inserI = True
                    End If
                ElseIf inserI = True AndAlso outros = StringTable.GetText(7130) Then
                    inserI = False
                    quebras.Add(newText)
                    newText = ""
                End If

                counter = counter + 1

            Loop

            If newText <> "" Then
                If newText.Contains(StringTable.GetText(27262)) Then
                    quebras.Add(StringTable.GetText(27282))
                    newText = newText.Replace(StringTable.GetText(27262), StringTable.GetText(27292))
                End If
                quebras.Add(newText)
            End If

            ay = 0

            For Each linha As String In quebras
                [Function].Call(CType(7412968334783068634UL, Hash), just)
                [Function].Call(CType(560759698880214217UL, Hash), 0.0, scala)
                [Function].Call(CType(13721100270610396226UL, Hash), cor.R, cor.G, cor.B, cor.A)
                [Function].Call(CType(13848372864960272523UL, Hash), bold)

                ' One native call gets 1s when esq is True and the text is at least 0.25 scale or
                ' not black, and 0s otherwise.
                If esq = True AndAlso (scala >= 0.25 OrElse cor <> Color.Black) Then
                    [Function].Call(CType(5070073224473199441UL, Hash), 1, 1, 1, 1, 1)
                Else
                    [Function].Call(CType(5070073224473199441UL, Hash), 0, 0, 0, 0, 0)
                End If

                [Function].Call(CType(4906112297440653222UL, Hash), 0, 0, 0, 0, 0)
                [Function].Call(CType(2736978246810207435UL, Hash), StringTable.GetText(27300))
                [Function].Call(CType(7789129354908300458UL, Hash), linha)
                [Function].Call(CType(14772192000654010967UL, Hash), x, y + ay)

                ay += scala * 0.07
            Next
        End Sub

        ''' <summary>
        ''' Puts a fresh copy of each AddItem row (Label, Caption and Detail, but not Tag or
        ''' colours) on the page AddOption has just started; the copies are not added to Options.
        ''' </summary>
        Private Sub ReAddOptions()
            For Each it As MenuItem In Options
                AddOption(CStr(it.Label), CStr(it.Caption), CStr(it.Detail), -1, False, Nothing)
            Next
        End Sub

        ''' <summary>
        ''' Adds a header row with an empty label, so headers never clash as duplicates; its
        ''' IsEnabled is False, so every filter keeps it.
        ''' </summary>
        Public Function AddHeader(titu As String) As MenuItem
            Dim info As MenuItem

            info = AddOption("", titu, "", -1, False, Nothing)
            info.IsHeader = True
            Return info

        End Function

        ''' <summary>
        ''' Appends a row to _lastPage without the page-full test and records it in Options, so it
        ''' is repeated on each later page that AddOption starts. A non-empty titu already used on
        ''' that page refuses the add and returns Nothing. IsEnabled stays False, so every filter
        ''' keeps the row, and _restorePending is not set.
        ''' </summary>
        Public Function AddItem(titu As String, ìnfor As String, Optional detal As String = "") As MenuItem
            Dim info As MenuItem

            DirectCast(_lastPage, MenuPage).LastItem = Nothing

            If titu <> "" Then
                For Each it As MenuItem In DirectCast(_lastPage, MenuPage).Items
                    If CStr(it.Label) = titu Then
                        Return Nothing
                    End If
                Next
            End If

            info = New MenuItem(titu, ìnfor)
            DirectCast(_lastPage, MenuPage).Items.Add(info)
            DirectCast(_lastPage, MenuPage).LastItem = info
            info.Detail = detal
            Options.Add(info)

            Return DirectCast(DirectCast(_lastPage, MenuPage).LastItem, MenuItem)
        End Function

        ''' <summary>
        ''' Adds a row to _lastPage, first starting a new page when that page is full. The page is
        ''' full when its rows + 1 + Options.Count equals MaxItems: with MaxItems 20 and no AddItem
        ''' rows, a page holding 19 rows gives 19 + 1 + 0 = 20, so the 20th call opens page two. A
        ''' new page gets the AddItem rows again and sets _pagesChanged.
        ''' </summary>
        Public Function AddOption(titu As String, ìnfor As String, Optional detal As String = "", Optional indexar As Integer = -1, Optional pre As Boolean = False, Optional filhopreview As MenuItem = Nothing) As MenuItem
            Dim info As MenuItem

            If DirectCast(_lastPage, MenuPage).Items.Count + 1 + Options.Count = MaxItems Then
                _lastPage = New MenuPage(CStr(PageName))
                Pages.Add(DirectCast(_lastPage, MenuPage))

                If Pages.Count > 1 Then
                    _titleSuffix = StringTable.GetText(27650) & CStr(Pages.Count) & StringTable.GetText(23504)
                Else
                    _titleSuffix = ""
                End If

                ReAddOptions()
                _pagesChanged = True
            End If

            _restorePending = True
            DirectCast(_lastPage, MenuPage).LastItem = Nothing

            ' The duplicate test runs after any page split and only against the rows of _lastPage,
            ' so one label can appear on two pages.
            If titu <> "" Then
                For Each it As MenuItem In DirectCast(_lastPage, MenuPage).Items
                    If CStr(it.Label) = titu Then
                        Return Nothing
                    End If
                Next
            End If

            ' A filhopreview row is placed as it is, keeping its own Label and Caption; titu is
            ' then used only for the duplicate test and ìnfor not at all.
            info = filhopreview
            If info Is Nothing Then
                info = New MenuItem(titu, ìnfor)
            End If

            ' IsEnabled is always overwritten from pre.
            info.IsEnabled = pre

            ' With a row other than the first selected, the new row goes in at that index, pushing
            ' the selected row down while SelectedIndex stays. On a five-row page with index 2
            ' selected, the new row becomes row 2 and the old one row 3. Otherwise the row is
            ' appended.
            If DirectCast(_lastPage, MenuPage).SelectedIndex = 0 Then
                DirectCast(_lastPage, MenuPage).Items.Add(info)
            Else
                DirectCast(_lastPage, MenuPage).Items.Insert(DirectCast(_lastPage, MenuPage).SelectedIndex, info)
            End If

            DirectCast(_lastPage, MenuPage).LastItem = info
            info.Detail = detal

            Return DirectCast(DirectCast(_lastPage, MenuPage).LastItem, MenuItem)
        End Function

        ''' <summary>
        ''' Counts the rows on every page, headers and back and forward rows included.
        ''' </summary>
        Public Function CountAllItems() As Integer
            Dim total As Integer = 0

            For Each pagina As MenuPage In Pages
                For Each it As MenuItem In pagina.Items
                    total += 1
                Next
            Next

            Return total
        End Function

        ''' <summary>
        ''' Must run each frame for the menu to be seen and driven by the gamepad. It is the only
        ''' place that polls controls, saves and reloads the position, and lays the rows out.
        ''' </summary>
        Public Sub DrawMenu()

            Dim agora As Date
            Dim deltaTime As TimeSpan
            Dim dy As Double
            Dim fator As Double
            Dim largura As Integer
            Dim dx As Double
            Dim item As MenuItem
            Dim wid As Double
            Dim hei As Double
            Dim meioAltura As Double
            Dim ySelecionado As Double
            Dim xTitulo As Double
            Dim selecionado As MenuItem
            Dim paginaSalva As Integer
            Dim anterior As MenuItem
            Dim proximo As MenuItem
            Dim itemSalvo As Integer
            Dim contador As Short
            Dim passo As Double
            Dim yCursor As Double
            Dim yTitulo As Double
            Dim ultimo As Short
            Dim fatorTitulo As Double
            Dim meioLargura As Double
            Dim ajusteFundo As Double
            Dim ajusteBorda As Double

            agora = Now
            deltaTime = agora.Subtract(_lastDrawTime)

            ' Runs before the hidden check, so for 500 ms after the last frame with input on the
            ' navigation controls stay off, even once the menu is hidden.
            If deltaTime.TotalMilliseconds < 500 Then
                DisableMenuControls()
            End If

            ' Any exception ends that frame's drawing silently.
            Try

                ' Saves the shown page index and row under keys built from PageName, once no
                ' change has come for more than 200 ms; five quick key presses give one write, 200
                ' ms after the last.
                If NeedsRedraw = True Then
                    agora = Now
                    deltaTime = agora.Subtract(LastChangeTime)

                    If deltaTime.TotalMilliseconds > 200 Then
                        NeedsRedraw = False

                        Try
                            EnsureIniFile()
                            DirectCast(_iniFile, IniFile).WriteValue(StringTable.GetText(27444), StringTable.GetText(27478) & CStr(PageName), CStr(Pages.IndexOf(DirectCast(_trackedPage, MenuPage))))
                            DirectCast(_iniFile, IniFile).WriteValue(StringTable.GetText(27492), StringTable.GetText(27478) & CStr(PageName), CStr(_trackedIndex))
                        Catch ex As Exception
                        End Try
                    End If
                End If

                ' Hidden: reset the help fade and undo, once, what the shown frames changed,
                ' passing input state True and passing the controls ShowOverlay blocked True
                ' again. Nothing is drawn.
                If IsSelectionSaved = False Then
                    _fadeLevel = 1

                    If IsInverted = True Then
                        IsInverted = False
                        NativeBridge.SetInputState(True)
                    End If

                    If _controlsBlocked = True Then
                        NativeBridge.SetOverlayKind(ControlId.Cover, True)
                        NativeBridge.SetOverlayKind(ControlId.Talk, True)
                        NativeBridge.SetOverlayKind(ControlId.Pickup, True)
                        NativeBridge.SetOverlayKind(ControlId.Reload, True)
                        NativeBridge.SetOverlayKind(ControlId.MeleeAttackLight, True)
                        NativeBridge.SetOverlayKind(ControlId.Enter, True)
                        NativeBridge.SetOverlayKind(ControlId.VehicleExit, True)
                        NativeBridge.SetOverlayKind(ControlId.ParachuteDeploy, True)
                        NativeBridge.SetOverlayKind(ControlId.ParachuteDetach, True)
                        NativeBridge.SetOverlayKind(ControlId.FrontendPause, True)
                        NativeBridge.SetOverlayKind(ControlId.InteractionMenu, True)
                        NativeBridge.SetOverlayKind(ControlId.VehiclePrevRadio, True)
                        NativeBridge.SetOverlayKind(ControlId.VehicleNextRadio, True)
                        NativeBridge.SetOverlayKind(ControlId.VehicleRadioWheel, True)
                        NativeBridge.SetOverlayKind(ControlId.Context, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeapon, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponAutoRifle, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponHandgun, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponHeavy, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponMelee, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponShotgun, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponSmg, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponSniper, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponSpecial, True)
                        NativeBridge.SetOverlayKind(ControlId.SelectWeaponUnarmed, True)
                        _controlsBlocked = False
                    End If

                    Exit Sub
                End If

                ' Returns at once when the filter text is unchanged.
                ApplyFilter()

                dy = 0
                ' With a title image, the rows and the title bar all move down by dy.
                If CStr(MenuTitle) <> "" AndAlso TitleImageExists() Then
                    dy = 0.038360000000000005
                End If

                ' After a page split, every page gets a back row (label entry 27160) at the top
                ' and a forward row (entry 27126) at the bottom, in HighlightColor and marked
                ' IsChecked. FindChildByName keeps a page that already has them from getting a
                ' second pair. A menu that never split has neither.
                If _pagesChanged = True Then
                    _pagesChanged = False

                    If Pages.Count > 0 Then
                        For Each pagina As MenuPage In Pages
                            If pagina.FindChildByName(StringTable.GetText(27160)) Is Nothing Then
                                anterior = New MenuItem(StringTable.GetText(27160), StringTable.GetText(27534))
                                anterior.TextColor = HighlightColor
                                anterior.IsChecked = True
                                pagina.Items.Insert(0, anterior)
                            End If

                            If pagina.FindChildByName(StringTable.GetText(27126)) Is Nothing Then
                                proximo = New MenuItem(StringTable.GetText(27126), StringTable.GetText(27544))
                                proximo.TextColor = HighlightColor
                                proximo.IsChecked = True
                                pagina.Items.Insert(pagina.Items.Count, proximo)
                            End If
                        Next
                    End If
                End If

                ' Reloads the remembered page and row once after AddOption ran. The page index is
                ' used as read; a missing page throws, and the swallowed exception leaves the
                ' current page. The row is clamped to the page: a saved 7 on a five-row page
                ' selects 4, and a saved 3 selects 3 with _savedIndex 2.
                If IsOpen = True AndAlso _restorePending = True Then
                    _restorePending = False

                    Try
                        EnsureIniFile()
                        paginaSalva = DirectCast(_iniFile, IniFile).ReadInt(StringTable.GetText(27444), StringTable.GetText(27478) & CStr(PageName), 0, True)
                        itemSalvo = DirectCast(_iniFile, IniFile).ReadInt(StringTable.GetText(27492), StringTable.GetText(27478) & CStr(PageName), 0, True)
                        _currentPage = Pages(paginaSalva)
                        _savedIndex = System.Math.Max(0, System.Math.Min(DirectCast(_currentPage, MenuPage).Items.Count - 1, itemSalvo - 1))
                        DirectCast(_currentPage, MenuPage).SelectedIndex = System.Math.Max(0, System.Math.Min(DirectCast(_currentPage, MenuPage).Items.Count - 1, itemSalvo))
                    Catch ex As Exception
                    End Try
                End If

                ' With input on, draws the help box and turns one polled control per frame into a
                ' key, in the order Down, Up, Right, Left, then NumPad0. None maps to Return, so
                ' choosing a row comes only from keys the owner passes to ProcessKey.
                If NativeBridge.IsInputEnabled() Then
                    DrawHelpText()
                    _lastDrawTime = Now
                    DisableMenuControls()

                    If NativeBridge.CheckOverlayFlag(ControlId.PhoneDown, False) Then
                        ProcessKey(Keys.Down)
                    ElseIf NativeBridge.CheckOverlayFlag(ControlId.PhoneUp, False) Then
                        ProcessKey(Keys.Up)
                    ElseIf NativeBridge.CheckOverlayFlag(ControlId.PhoneRight, False) Then
                        ProcessKey(Keys.Right)
                    ElseIf NativeBridge.CheckOverlayFlag(ControlId.PhoneLeft, False) Then
                        ProcessKey(Keys.Left)
                    ElseIf NativeBridge.CheckOverlayFlag(ControlId.VehicleCinCam, False) Then
                        ProcessKey(Keys.NumPad0)
                    End If
                Else
                    ' Input off: hide the help box so it fades in again when input returns.
                    _fadeLevel = 1
                End If

                ' Passed False again every frame while ShowOverlay holds; _controlsBlocked lets
                ' the hidden path restore them.
                If ShowOverlay = True Then
                    _controlsBlocked = True
                    NativeBridge.SetOverlayKind(ControlId.Cover, False)
                    NativeBridge.SetOverlayKind(ControlId.Talk, False)
                    NativeBridge.SetOverlayKind(ControlId.Pickup, False)
                    NativeBridge.SetOverlayKind(ControlId.Reload, False)
                    NativeBridge.SetOverlayKind(ControlId.MeleeAttackLight, False)
                    NativeBridge.SetOverlayKind(ControlId.Enter, False)
                    NativeBridge.SetOverlayKind(ControlId.VehicleExit, False)
                    NativeBridge.SetOverlayKind(ControlId.ParachuteDeploy, False)
                    NativeBridge.SetOverlayKind(ControlId.ParachuteDetach, False)
                    NativeBridge.SetOverlayKind(ControlId.FrontendPause, False)
                    NativeBridge.SetOverlayKind(ControlId.InteractionMenu, False)
                    NativeBridge.SetOverlayKind(ControlId.VehiclePrevRadio, False)
                    NativeBridge.SetOverlayKind(ControlId.VehicleNextRadio, False)
                    NativeBridge.SetOverlayKind(ControlId.VehicleRadioWheel, False)
                    NativeBridge.SetOverlayKind(ControlId.Context, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeapon, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponAutoRifle, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponHandgun, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponHeavy, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponMelee, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponShotgun, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponSmg, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponSniper, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponSpecial, False)
                    NativeBridge.SetOverlayKind(ControlId.SelectWeaponUnarmed, False)
                End If

                If ShowOverlay = True OrElse IsPaused = True Then
                    If CStr(_pendingMessage) <> "" Then
                        UI.ShowSubtitle(CStr(_pendingMessage), 100)
                        agora = Now
                        deltaTime = agora.Subtract(_messageTime)

                        If deltaTime.TotalMilliseconds > 1000 Then
                            _pendingMessage = ""
                        End If
                    End If
                End If

                ' Passed every frame; IsInverted records it, so the hidden path can pass True
                ' once.
                NativeBridge.SetInputState(Not IsMuted)
                IsInverted = True

                agora = Now
                deltaTime = agora.Subtract(DirectCast(_currentPage, MenuPage).CreatedAt)

                If deltaTime.TotalMilliseconds > 100 Then
                    DirectCast(_currentPage, MenuPage).CreatedAt = Now
                End If

                ' Row width follows the longest Caption on the shown page, Detail not counted. Up
                ' to 48 characters the factor is Scale + 0.1; 96 characters at Scale 1 give 2 ×
                ' 1.1 = 2.2, a width of 0.55 with FadeSpeed 0.25.
                largura = 0
                For Each it As MenuItem In DirectCast(_currentPage, MenuPage).Items
                    If CStr(it.Caption).Length > largura Then
                        largura = CStr(it.Caption).Length
                    End If
                Next

                fator = System.Math.Max(1.0, largura / 48) * (Scale + 0.1)
                ' dx is the left edge of the text, passo the row step and yCursor the top row.
                ' meioLargura and meioAltura are half the row size less a small inset, and each
                ' rectangle is placed by adding them to the text position.
                dx = 0.015 + LabelOffset
                passo = 0.028 * Scale
                yCursor = 0.025 + StartY
                wid = FadeSpeed * fator
                hei = 0.027
                meioLargura = wid * 0.5 - 0.003
                meioAltura = hei * 0.5 - 0.002
                ySelecionado = yCursor
                yTitulo = yCursor
                xTitulo = dx

                ' A named page starts the rows passo × 1.5 × Scale lower, 0.042 at Scale 1,
                ' leaving the top row for the title bar.
                If CStr(DirectCast(_currentPage, MenuPage).Name) <> "" Then
                    yCursor += passo * 1.5 * Scale
                End If

                selecionado = Nothing
                ultimo = CShort(DirectCast(_currentPage, MenuPage).Items.Count - 1)

                For contador = 0 To ultimo
                    item = DirectCast(_currentPage, MenuPage).Items(contador)

                    ' Rows with one of three StringTable labels take HighlightColor, but only
                    ' while their TextColor is still white; the change stays on the item.
                    If CStr(item.Label) = StringTable.GetText(1542) OrElse CStr(item.Label) = StringTable.GetText(1452) OrElse CStr(item.Label) = StringTable.GetText(1488) Then
                        If item.TextColor = Color.White Then
                            item.TextColor = HighlightColor
                        End If
                    End If

                    ' The selected row is only noted here and is drawn after everything else, so
                    ' its larger frame lies over the neighbouring rows.
                    If DirectCast(_currentPage, MenuPage).SelectedIndex = contador Then
                        selecionado = DirectCast(_currentPage, MenuPage).Items(contador)
                        ySelecionado = yCursor
                    Else
                        DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid, hei, Color.FromArgb(item.Opacity, item.Color.R, item.Color.G, item.Color.B))
                        item.Size.X = CSng(wid)
                        item.Size.Y = CSng(hei)

                        If item.IsHeader = True Then
                            item.Position.X = CSng(dx + 0.0025)
                            item.Position.Y = CSng(yCursor + dy)
                            DrawText(item.BuildDisplayText(), dx - 0.0005, yCursor + dy, item.TextColor, False, True, 0.25 * Scale, 0, True, 80)
                        Else
                            item.Position.X = CSng(dx + 0.0025)
                            item.Position.Y = CSng(yCursor + dy)
                            DrawText(item.BuildDisplayText(), dx + 0.0025, yCursor + dy, item.TextColor, False, True, 0.3 * Scale, 0, True, 80)
                        End If
                    End If

                    yCursor += passo
                Next

                ' Extra lines go below the last row, first the selected item's Lines and then the
                ' menu's Lines, each 0.7 rows high with text at a fixed 0.21.
                If selecionado IsNot Nothing Then
                    If selecionado.Lines.Count > 0 Then
                        For Each linha As String In selecionado.Lines
                            DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid, hei * 0.7, Color.FromArgb(150, 0, 0, 0))
                            DrawText(linha, dx, yCursor + dy, Color.White, False, True, 0.21, 0, True, 80)
                            yCursor += passo
                        Next
                    End If
                End If

                If Lines.Count > 0 Then
                    For Each linha As String In Lines
                        DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid, hei * 0.7, Color.FromArgb(150, 0, 0, 0))
                        DrawText(linha, dx, yCursor + dy, Color.White, False, True, 0.21, 0, True, 80)
                        yCursor += passo
                    Next
                End If

                ' Four stacked boxes, from large to small in black, blue, black and white, make a
                ' framed white row. Its text uses the item's ShadowColor, and its Position and
                ' Size are set here.
                If selecionado IsNot Nothing Then
                    yCursor = ySelecionado
                    DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid + 0.0085, hei + 0.017, Color.FromArgb(200, 0, 0, 0))
                    DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid + 0.005, hei + 0.01, Color.FromArgb(200, 25, 200, 255))
                    DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid + 0.0025, hei + 0.005, Color.FromArgb(200, 0, 0, 0))
                    DrawRectangle(dx + meioLargura, yCursor + meioAltura + dy, wid, hei, Color.FromArgb(200, 255, 255, 255))
                    DrawText(GetSelectedItem().BuildDisplayText(), dx, yCursor + dy, GetSelectedItem().ShadowColor, False, True, 0.3 * Scale, 0, True, 80)
                    GetSelectedItem().Position.X = CSng(dx)
                    GetSelectedItem().Position.Y = CSng(yCursor + dy)
                    GetSelectedItem().Size.X = CSng(wid)
                    GetSelectedItem().Size.Y = CSng(hei)
                End If

                If CStr(MenuTitle) <> "" Then
                    If TitleImageExists() Then
                        ' Drawn at a fixed spot and size, unaffected by Scale, LabelOffset and
                        ' StartY.
                        NativeBridge.DrawHudTexture(MenuTitle, New Vector2(-0.004F, 0.0005F), New Vector2(0.303F, 0.137F), 0, Color.White, 100, 0, 0, 1, Nothing)
                    End If
                End If

                ' The bar widens for long page names by the factor max(1, length / 38), so a
                ' 76-character name doubles it. The title text includes _titleSuffix and is drawn
                ' in ShadowColor.
                If IsLocked = True Then
                    fatorTitulo = System.Math.Max(1.0, CStr(DirectCast(_currentPage, MenuPage).Name).Length / 38)
                    ajusteFundo = wid * 1.045 * fatorTitulo * 0.5 - 0.006
                    ajusteBorda = wid * 1.015 * fatorTitulo * 0.5 - 0.003
                    DrawRectangle(dx + ajusteFundo, yTitulo + meioAltura + dy, wid * 1.045 * fatorTitulo, hei * 1.55, BackgroundColor)
                    DrawRectangle(dx + ajusteBorda, yTitulo + meioAltura + dy, wid * 1.015 * fatorTitulo, hei * 1.15, TextColor)
                    DrawText(CStr(DirectCast(_currentPage, MenuPage).Name) & CStr(_titleSuffix), xTitulo - meioLargura * 0.02, yTitulo - meioAltura * 0.3 + dy, ShadowColor, False, True, 0.4 * Scale, 0, True, 80)
                End If

                ' Runs last so it sees any change that ProcessKey made this frame.
                TrackSelection()

            Catch ex As Exception
            End Try

        End Sub

    End Class
End Namespace
