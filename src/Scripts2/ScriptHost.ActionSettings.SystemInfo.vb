Imports System.Management

Namespace Scripts2
    Partial Public Class ScriptHost

        Partial Public Class ActionSettings

            ''' <summary>
            ''' Any failure while reading gives an empty string, so callers always get a value and
            ''' need no error handling.
            ''' </summary>
            Private Function ReadSettingOrEmpty() As Object
                Try
                    Return GetNativeValue(39468)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadStringValue() As Object
                Try
                    Return GetNativeValue(39500)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            Private Function ReadObjectValue() As Object
                Try
                    Return Localization.StringTable.GetString(39534)
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' AutoRepeat chooses the source: the string table when set, the native value
            ''' otherwise. Either failure gives an empty string.
            ''' </summary>
            Private Function ReadValueWithFlag() As Object
                Try
                    If AutoRepeat Then
                        Return Localization.StringTable.GetString(39638)
                    Else
                        Return GetNativeValue(39596)
                    End If
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Title is joined with a native value; an error on either side gives an empty string,
            ''' not a partial result.
            ''' </summary>
            Private Function FormatTargetValue() As Object
                Try
                    Return JoinTwo(Title, GetNativeValue(39680))
                Catch ex As Exception
                    Return ""
                End Try
            End Function

            ''' <summary>
            ''' Each query runs in its own Try, so a failing section logs its error and the next
            ''' section still runs. The outer Try catches whatever still escapes, such as an error
            ''' raised while logging inside a handler.
            ''' </summary>
            Private Sub LogWmiProperties()
                Dim searcher As ManagementObjectSearcher
                Try
                    Try
                        Audio.NativeBridge.WriteLog(Localization.StringTable.GetString(39740), True, True, True, "", 0)
                        Dim machine As String = DirectCast(GetNativeValue(3880), String)
                        ' Late-bound call: the object path is built with the machine value between
                        ' two fixed parts, so a bad path or member name only fails at run time and
                        ' is caught below.
                        Dim items As Object = CallByName(GetComObject(String.Concat(DirectCast(GetNativeValue(39748), String), machine, DirectCast(GetNativeValue(39840), String)), Nothing), Localization.StringTable.GetString(39866), CallType.Get, Localization.StringTable.GetString(39888))
                        ' If the collection is empty, only the heading above is logged for this
                        ' section.
                        For Each item As Object In items
                            Audio.NativeBridge.WriteLog(ToText(ConcatObjects(CallByName(item, Localization.StringTable.GetString(39962), CallType.Get), GetNativeValue(3880)) & LateGetMember(item, Nothing, Localization.StringTable.GetString(40012), New Object() {}, Nothing, Nothing, Nothing)), True, True, True, "", 0)
                        Next
                    Catch ex As Exception
                        Audio.NativeBridge.WriteLog(JoinTwo(GetNativeValue(40062), ex.Message), True, True, True, "", 0)
                    End Try

                    Try
                        Audio.NativeBridge.WriteLog(Localization.StringTable.GetString(40084), True, True, True, "", 0)
                        ' The searcher variable is reused by every section, and each section
                        ' assigns a new query before it is read.
                        searcher = New ManagementObjectSearcher(Localization.StringTable.GetString(40092))
                        For Each mo As ManagementObject In DirectCast(GetSearchResults(searcher), ManagementObjectCollection)
                            For Each prop As PropertyData In DirectCast(GetProperties(mo), PropertyDataCollection)
                                ' An empty Catch keeps one unreadable property from ending the
                                ' listing. If the value is Nothing, ToString throws, and only that
                                ' property is skipped.
                                Try
                                    Audio.NativeBridge.WriteLog(JoinFour(GetNativeValue(40154), GetPropertyName(prop), GetNativeValue(23530), GetPropertyValue(prop).ToString()), True, True, True, "", 0)
                                Catch ex As Exception
                                End Try
                            Next
                        Next
                    Catch ex As Exception
                        Audio.NativeBridge.WriteLog(JoinTwo(GetNativeValue(40168), GetErrorMessage(ex)), True, True, True, "", 0)
                    End Try

                    Try
                        Audio.NativeBridge.WriteLog(GetNativeValue(40186), True, True, True, "", 0)
                        searcher = New ManagementObjectSearcher(DirectCast(GetNativeValue(40194), String))
                        For Each mo As ManagementObject In DirectCast(GetSearchResults(searcher), ManagementObjectCollection)
                            For Each prop As PropertyData In DirectCast(GetProperties(mo), PropertyDataCollection)
                                Try
                                    Audio.NativeBridge.WriteLog(String.Concat(DirectCast(GetNativeValue(40154), String), prop.Name, DirectCast(GetNativeValue(23530), String), GetPropertyValue(prop).ToString()), True, True, True, "", 0)
                                Catch ex As Exception
                                End Try
                            Next
                        Next
                    Catch ex As Exception
                        Audio.NativeBridge.WriteLog(JoinTwo(Localization.StringTable.GetString(40168), GetErrorMessage(ex)), True, True, True, "", 0)
                    End Try

                    Try
                        Audio.NativeBridge.WriteLog(Localization.StringTable.GetString(40246), True, True, True, "", 0)
                        searcher = New ManagementObjectSearcher(Localization.StringTable.GetString(40254))
                        ' Here the searcher is enumerated directly, not through GetSearchResults.
                        For Each mo As ManagementObject In searcher.Get()
                            ' Unlike the other sections, this one writes an extra line before each
                            ' object's properties, so several objects' entries can be told apart.
                            Audio.NativeBridge.WriteLog(GetNativeValue(40316), True, True, True, "", 0)
                            For Each prop As PropertyData In DirectCast(GetProperties(mo), PropertyDataCollection)
                                Try
                                    Audio.NativeBridge.WriteLog(JoinFour(GetNativeValue(40154), prop.Name, GetNativeValue(23530), GetPropertyValue(prop).ToString()), True, True, True, "", 0)
                                Catch ex As Exception
                                End Try
                            Next
                        Next
                    Catch ex As Exception
                        Audio.NativeBridge.WriteLog(JoinTwo(Localization.StringTable.GetString(40168), GetErrorMessage(ex)), True, True, True, "", 0)
                    End Try

                    Try
                        Audio.NativeBridge.WriteLog(GetNativeValue(40328), True, True, True, "", 0)
                        searcher = New ManagementObjectSearcher(Localization.StringTable.GetString(40336))
                        For Each mo As ManagementObject In DirectCast(GetSearchResults(searcher), ManagementObjectCollection)
                            For Each prop As PropertyData In DirectCast(GetProperties(mo), PropertyDataCollection)
                                Try
                                    Audio.NativeBridge.WriteLog(JoinFour(GetNativeValue(40154), GetPropertyName(prop), GetNativeValue(23530), GetPropertyValue(prop).ToString()), True, True, True, "", 0)
                                Catch ex As Exception
                                End Try
                            Next
                        Next
                    Catch ex As Exception
                        Audio.NativeBridge.WriteLog(JoinTwo(GetNativeValue(40168), GetErrorMessage(ex)), True, True, True, "", 0)
                    End Try
                Catch ex As Exception
                    Audio.NativeBridge.WriteLog(String.Concat(DirectCast(GetNativeValue(40410), String), DirectCast(GetErrorMessage(ex), String)), True, True, True, "", 0)
                End Try
            End Sub
        End Class
    End Class
End Namespace
