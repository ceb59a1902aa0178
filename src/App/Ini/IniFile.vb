' Wraps a Windows INI-style settings file through the Kernel32 private-profile functions, with
' typed readers and writers for text, booleans, doubles, integers, key enums, colors and vectors.
' The constructor fixes the path in cfg and creates the file and its folder if they are absent, so
' every later call works on that one file. Typed readers call ReadValue with a sentinel default.
' When that sentinel comes back and ret is True, they write the supplied default to the file, so
' reading also seeds missing settings. ReadDouble and ReadVector3 first write and read back 0.1 to
' learn the current decimal mark before parsing.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Audio
Imports GTA.Math
Imports Localization

Namespace App.Ini
    Partial Public Class IniFile
        ''' <summary>
        ''' Full path of the settings file, set once in the constructor and passed as the file name
        ''' to every Kernel32 call.
        ''' </summary>
        Private cfg As String

        ''' <summary>
        ''' Copies the value of key in section into returnedString, up to size characters, or copies
        ''' defaultValue when the key is absent; Auto picks the ANSI or Unicode entry point.
        ''' </summary>
        Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal section As String, ByVal key As String, ByVal defaultValue As String, ByVal returnedString As StringBuilder, ByVal size As Integer, ByVal fileName As String) As Integer

        ''' <summary>
        ''' Adds or replaces key in section, creating the section when needed.
        ''' </summary>
        Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal section As String, ByVal key As String, ByVal value As String, ByVal fileName As String) As Integer

        ''' <summary>
        ''' An empty path gives the default settings file built by GetSectionName from name.
        ''' </summary>
        Public Sub New(path As String, name As String)
            ' A non-empty path is used exactly as given.
            If path <> "" Then
                cfg = path
            Else
                cfg = GetSectionName(name)
            End If
            ' Creating the file here means every read and write targets a file that exists.
            EnsureConfigFile()
        End Sub

        ''' <summary>
        ''' Every reader and writer takes the key first and the section second.
        ''' </summary>
        Public Function ReadValue(key As String, section As String, def As String) As String
            ' The API cuts off values longer than this 1024-character buffer.
            Dim ext As New StringBuilder(1024)
            ' The returned length is ignored; the buffer holds either the stored value or def.
            GetPrivateProfileString(section, key, def, ext, ext.Capacity, cfg)
            Return ext.ToString()
        End Function

        Public Sub WriteValue(key As String, section As String, value As String)
            WritePrivateProfileString(section, key, value, cfg)
        End Sub

        ''' <summary>
        ''' Forwards unchanged to WriteValue.
        ''' </summary>
        Public Sub WriteString(key As String, section As String, value As String)
            WriteValue(key, section, value)
        End Sub

        ''' <summary>
        ''' Forwards unchanged to WriteValue, like WriteString.
        ''' </summary>
        Public Sub ear(key As String, section As String, value As String)
            WriteValue(key, section, value)
        End Sub

        ''' <summary>
        ''' True is stored as the text ReadBool counts as True.
        ''' </summary>
        Public Sub WriteBool(key As String, section As String, value As Boolean)
            ' False is stored through CStr as the Boolean's text form. ReadBool treats only its
            ' two accepted strings as True, so this text reads back as False.
            WriteValue(key, section, If(value, StringTable.GetString(26076), CStr(value)))
        End Sub

        ''' <summary>
        ''' Forwards to WriteBool.
        ''' </summary>
        Public Sub eas(key As String, section As String, value As Boolean)
            WriteBool(key, section, value)
        End Sub

        ''' <summary>
        ''' Alpha, red, green and blue, the order ReadColor splits, joined as WriteVector3 joins.
        ''' </summary>
        Public Sub WriteColor(key As String, section As String, value As Color)
            ' Example: a color with A 255, R 10, G 20, B 30 is stored as 255, 10, 20 and 30 joined
            ' by the separator text.
            WriteValue(key, section, CStr(value.A) & StringTable.GetString(24322) & CStr(value.R) & StringTable.GetString(24322) & CStr(value.G) & StringTable.GetString(24322) & CStr(value.B))
        End Sub

        ''' <summary>
        ''' Adds a fixed suffix to the script name. The result is prefixed by section when section
        ''' holds non-blank text, otherwise by the status text from NativeBridge.
        ''' </summary>
        Private Function GetSectionName(Optional section As String = "") As String
            Try
                Dim suffix As String = NativeBridge.GetScriptName() & StringTable.GetString(25950)
                If section.Trim() <> "" Then
                    Return section & suffix
                Else
                    Return NativeBridge.BuildStatusText() & suffix
                End If
            Catch ex As Exception
                ' If NativeBridge or the string table throws, a fixed name is used instead.
                Return StringTable.GetString(25962)
            End Try
        End Function

        Public Function ReadVector3(file As String, key As String, def As Vector3, Optional ret As Boolean = True) As Vector3
            ' file and key fill ReadValue's key and section positions. The text is lowercased
            ' before it is compared with the sentinel.
            Dim ext As String = ReadValue(file, key, StringTable.GetString(26032)).ToLower()
            ReadVector3 = def
            ' CStr formats 0.1 with the current culture's decimal mark, so reading it back shows
            ' which separator that culture uses.
            WriteValue(StringTable.GetString(26060), StringTable.GetString(1024), CStr(0.1))
            If ext <> StringTable.GetString(26032) Then
                Dim separator As String = ReadValue(StringTable.GetString(26060), StringTable.GetString(1024), StringTable.GetString(992))
                ' Replaces the other separator with the one the culture uses, so CSng below can
                ' parse text written in either form.
                If separator.Contains(StringTable.GetString(3880)) Then
                    ext = ext.Replace(StringTable.GetString(26070), StringTable.GetString(3880))
                ElseIf separator.Contains(StringTable.GetString(26070)) Then
                    ext = ext.Replace(StringTable.GetString(3880), StringTable.GetString(26070))
                End If
                ' Exactly three semicolon-separated parts are needed; for example, 1;2;3 gives the
                ' vector 1, 2, 3. Any other count, or a CSng failure, leaves def.
                Dim s As String() = ext.Split(";"c)
                If s.Count = 3 Then
                    Try
                        ReadVector3 = New Vector3(CSng(s(0)), CSng(s(1)), CSng(s(2)))
                    Catch
                    End Try
                End If
            ElseIf ret Then
                ' def is stored only when the key was absent and ret is True.
                WriteVector3(file, key, def)
            End If
        End Function

        Public Sub WriteVector3(file As String, key As String, value As Vector3)
            Dim ext As String
            ' CStr formats each component, so the text follows the current culture.
            ext = CStr(value.X) & StringTable.GetString(24322) & CStr(value.Y) & StringTable.GetString(24322) & CStr(value.Z)
            WriteValue(file, key, ext)
        End Sub

        Public Function ReadBool(file As String, key As String, value As Boolean, Optional ret As Boolean = True) As Boolean
            Dim ext As String = ReadValue(file, key, StringTable.GetString(26032)).ToLower()
            ' Compares the lowercased text with two accepted True strings; any other text is
            ' False.
            Dim result As Boolean = ext = StringTable.GetString(26076) OrElse ext = StringTable.GetString(998)
            If ret Then
                If ext = StringTable.GetString(26032) Then
                    WriteBool(file, key, value)
                    Return value
                End If
            End If
            Return result
        End Function

        Public Function ReadStringWithDefault(file As String, key As String, value As String, Optional ret As Boolean = True) As String
            Dim ext As String = ReadValue(file, key, StringTable.GetString(26032))
            ' When ret is False, a missing key returns value without writing it.
            If ext = StringTable.GetString(26032) Then
                ext = value
                If ret Then
                    WriteValue(file, key, value)
                    Return value
                End If
            End If
            Return ext
        End Function

        Public Function ReadKeys(file As String, key As String, value As Keys, Optional ret As Boolean = True) As Keys
            Dim ext As String
            ext = ReadValue(file, key, StringTable.GetString(26032))
            If ret Then
                If ext = StringTable.GetString(26032) Then
                    ' Stored as the enum name, which is the form Enum.Parse reads back below.
                    WriteValue(file, key, value.ToString)
                    Return value
                End If
            End If
            Try
                ' A case-sensitive parse; text that matches no member throws, and value is
                ' returned instead.
                ReadKeys = CType([Enum].Parse(GetType(Keys), ext, False), Keys)
            Catch ex As Exception
                ReadKeys = value
            End Try
        End Function

        Public Function ReadDouble(file As String, key As String, value As Double, Optional ret As Boolean = True) As Double
            Dim ext As String = ReadValue(file, key, StringTable.GetString(26032))
            Dim separator As String
            Dim dlb As Double
            If ret Then
                If ext = StringTable.GetString(26032) Then
                    WriteValue(file, key, CStr(value))
                    Return value
                End If
            End If
            ' Same culture probe as in ReadVector3.
            WriteValue(StringTable.GetString(26060), StringTable.GetString(1024), CStr(0.1))
            separator = ReadValue(StringTable.GetString(26060), StringTable.GetString(1024), StringTable.GetString(992))
            If separator.Contains(StringTable.GetString(3880)) Then
                ext = ext.Replace(StringTable.GetString(26070), StringTable.GetString(3880))
            ElseIf separator.Contains(StringTable.GetString(26070)) Then
                ext = ext.Replace(StringTable.GetString(3880), StringTable.GetString(26070))
            End If
            ' First tries the culture-adjusted text, then the text with one separator swapped for
            ' the other, then swapped back, and returns value if every attempt fails.
            If Double.TryParse(ext, dlb) Then
                Return dlb
            End If
            ext = ext.Replace(StringTable.GetString(3880), StringTable.GetString(26070))
            If Double.TryParse(ext, dlb) Then
                Return dlb
            End If
            ext = ext.Replace(StringTable.GetString(26070), StringTable.GetString(3880))
            If Double.TryParse(ext, dlb) Then
                Return dlb
            End If
            Return value
        End Function

        Public Function ReadInt(file As String, key As String, value As Integer, Optional ret As Boolean = True) As Integer
            Dim str As String = ReadValue(file, key, StringTable.GetString(26032))
            Dim dob As Double
            Dim boo As Boolean
            If ret Then
                ' As in the other readers, a missing key gets the default written and returned.
                If str = StringTable.GetString(26032) Then
                    WriteValue(file, key, CStr(value))
                    Return value
                End If
            End If
            Try
                Dim a As String = str
                ' When parsing fails, the thrown exception sends control to the catch, which
                ' substitutes value.
                boo = Integer.TryParse(a, dob)
                If Not boo Then
                    Throw New Exception(StringTable.GetString(26088))
                End If
            Catch ex As Exception
                dob = value
            End Try
            ' CInt turns the Double back into the Integer result.
            Return CInt(dob)
        End Function

        Public Function ReadColor(file As String, key As String, value As Color, Optional ret As Boolean = True) As Color
            Dim ext As String = ReadValue(file, key, StringTable.GetString(26032))
            If ret Then
                If ext = StringTable.GetString(26032) Then
                    ' The default is written, but parsing below still runs on the text that was
                    ' read, and value is returned if that fails.
                    WriteColor(file, key, value)
                End If
            End If
            ReadColor = value
            ' Four semicolon-separated parts are needed, in alpha, red, green, blue order, for
            ' example 255;10;20;30. Non-numeric or out-of-range parts make CInt or FromArgb throw,
            ' which leaves value.
            Dim s As String() = ext.Split(";"c)
            If s.Count = 4 Then
                Try
                    ReadColor = Color.FromArgb(CInt(s(0)), CInt(s(1)), CInt(s(2)), CInt(s(3)))
                Catch
                End Try
            End If
        End Function

        Private Function EnsureConfigFile() As Boolean
            If Not File.Exists(cfg) Then
                Try
                    Dim dir As String
                    ' Errors while finding or creating the folder are swallowed, so CreateText
                    ' below raises its own error if the path is unusable.
                    dir = Path.GetDirectoryName(cfg)
                    If Not Directory.Exists(dir) Then
                        Directory.CreateDirectory(dir)
                    End If
                Catch
                End Try
                ' The writer is disposed at once so its handle is released before the Kernel32
                ' calls open the file.
                File.CreateText(cfg).Dispose()
            End If
            ' The constructor ignores this result.
            Return File.Exists(cfg)
        End Function
    End Class
End Namespace
