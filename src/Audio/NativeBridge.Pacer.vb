' Picks a pacing value and writes it back through Update's ByRef argument, either from a count
' read once from an ini file or from sampled frame timing. While no count is set, Update samples
' at most once per 100 ms and, every tenth sample, averages the readings to choose 2 or 5. Once
' the count is zero or more, Enabled pins the argument to it on every later call.
Imports GTA

Namespace Audio
    Partial Public Class NativeBridge

        Public Structure CursorPoint
            Public X As Integer
            Public Y As Integer
        End Structure

        Partial Private Class Pacer

            ''' <summary>
            ''' The sums start at 0.001 and 60, so the first average includes those seeds; -666
            ''' marks that the ini has not been read yet.
            ''' </summary>
            Public Sub New()
                Initialize()
                Me._frameCount = 0
                Me._averageDelta = 0.001
                Me._averageRate = 60.0
                Me.Count = -666
                Me.Enabled = False
            End Sub

            Public Sub Update(ByRef o As Integer)
                If Me.Enabled Then
                    If o <> Me.Count Then
                        o = Me.Count
                    End If
                    Return
                End If

                ' A count of zero or more comes only from the ini read below, so this branch takes
                ' effect on the call after that read.
                If Me.Count >= 0 Then
                    o = Me.Count
                    Me.Enabled = True
                    Return
                End If

                Dim current As DateTime = CurrentTime()
                Dim elapsed As TimeSpan = current.Subtract(Me._lastUpdate)
                ' _lastUpdate starts at DateTime's default value, so the very first call always
                ' takes a sample.
                If Not (elapsed.TotalMilliseconds > 100.0) Then
                    Return
                End If

                Me._lastUpdate = DateAndTime.Now
                Me._averageDelta += GetFrameTime()
                Me._averageRate += NativeBridge.MeasureFrameDelta()
                Me._frameCount += 1

                If Me._frameCount > 9 Then
                    If Me.Count = -666 Then
                        Dim ini As Global.App.Ini.IniFile = New Global.App.Ini.IniFile(CStr(LookupString(34436)), "")
                        Me.Count = ini.ReadInt(CStr(LookupString(34488)), CStr(LookupString(1024)), -1, True)
                        ' The ini default is -1, and lower values are clamped to -1, so the -666
                        ' marker never returns and the ini is read only once.
                        If Me.Count < -1 Then
                            Me.Count = -1
                        End If
                    End If

                    Me._averageDelta /= Me._frameCount
                    Me._averageRate /= Me._frameCount
                    Me._frameCount = 0

                    ' Example: on the first cycle, ten frame times summing to 0.08 plus the 0.001
                    ' seed average 0.0081, which is under 0.01, so o becomes 2.
                    If Me._averageDelta < 0.01 Then
                        o = 2
                    ElseIf Me._averageRate > 80.0 Then
                        o = 2
                    Else
                        o = 5
                    End If
                    Me._averageDelta = 0
                    Me._averageRate = 0
                End If
            End Sub

            Friend Shared Sub Initialize()
                k.Engine.gbi()
            End Sub

            Friend Shared Function HasNoInstance() As Boolean
                Return ActiveInstance Is Nothing
            End Function

            Friend Shared Function GetInstance() As NativeBridge.Pacer
                Return DirectCast(ActiveInstance, NativeBridge.Pacer)
            End Function

            Friend Shared Function CurrentTime() As DateTime
                Return DateAndTime.Now
            End Function

            Friend Shared Function GetFrameTime() As Single
                Return Game.LastFrameTime
            End Function

            Friend Shared Function LookupString(ByVal o As Integer) As Object
                Return Localization.StringTable.GetString(o)
            End Function

            Friend Shared ActiveInstance As Object

        End Class

    End Class

End Namespace
