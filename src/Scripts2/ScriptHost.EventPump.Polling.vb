' Flips the EventPump's Boolean Flag and at once writes the new state to the INI file, under a
' looked-up section and key.
Namespace Scripts2
Partial Public Class ScriptHost
    Partial Public Class ActionSettings
        Partial Public Class EventPump

            Dim _eventHost As App.Ini.IniFile

            Public Sub TogglePolling()
                Me.Flag = Not Me.Flag
                ' If _eventHost is Nothing this throws after Flag has already flipped.
                Me._eventHost.WriteBool(DirectCast(LookupValue(3004), String), Localization.StringTable.GetString(1024), Me.Flag)
            End Sub

        End Class

    End Class
End Class
End Namespace
