' Stand-in for the DirectShow media-playback library: the interfaces, the seeking flags, the
' boxed 64-bit position and the HRESULT helper that the mod's player (Scripts2.ScriptHost) uses.
' Members return HRESULTs: 0 is success, a negative value an error. The one object that
' implements them is the plain playback device in FilterGraph.vb.

Imports System.Runtime.InteropServices

Namespace DirectShowLib

    ''' <summary>Builds a playback graph for a media file.</summary>
    Public Interface IGraphBuilder
        Function RenderFile(file As String, playList As String) As Integer
    End Interface

    ''' <summary>Runs, pauses and stops the graph.</summary>
    Public Interface IMediaControl
        Function Run() As Integer
        Function Pause() As Integer
        Function [Stop]() As Integer
    End Interface

    ''' <summary>Volume in hundredths of a decibel (-10000 silent to 0 full) and balance (-10000
    ''' left only to 10000 right only).</summary>
    Public Interface IBasicAudio
        Function put_Volume(volume As Integer) As Integer
        Function get_Volume(ByRef volume As Integer) As Integer
        Function put_Balance(balance As Integer) As Integer
    End Interface

    ''' <summary>Positions in 100-nanosecond units.</summary>
    Public Interface IMediaSeeking
        Function SetPositions(current As DsLong, currentFlags As AMSeekingSeekingFlags, [stop] As DsLong, stopFlags As AMSeekingSeekingFlags) As Integer
        Function SetRate(rate As Double) As Integer
    End Interface

    ''' <summary>Positions in seconds.</summary>
    Public Interface IMediaPosition
        Function get_Duration(ByRef duration As Double) As Integer
        Function get_CurrentPosition(ByRef position As Double) As Integer
        Function get_Rate(ByRef rate As Double) As Integer
        Function put_Rate(rate As Double) As Integer
    End Interface

    ''' <summary>How IMediaSeeking.SetPositions treats each position. Without a positioning flag
    ''' the position is left as it is.</summary>
    <Flags>
    Public Enum AMSeekingSeekingFlags
        AbsolutePositioning = &H1
        NoFlush = &H20
    End Enum

    ''' <summary>A 64-bit position passed by reference.</summary>
    Public Class DsLong
        Private ReadOnly _value As Long

        Public Sub New(value As Long)
            _value = value
        End Sub

        Public Function ToInt64() As Long
            Return _value
        End Function

        Public Shared Widening Operator CType(value As Long) As DsLong
            Return New DsLong(value)
        End Operator
    End Class

    Public NotInheritable Class DsError
        Private Sub New()
        End Sub

        ''' <summary>Throws the exception that stands for a failed HRESULT; success returns.</summary>
        Public Shared Sub ThrowExceptionForHR(hr As Integer)
            If hr < 0 Then
                Marshal.ThrowExceptionForHR(hr)
            End If
        End Sub
    End Class

End Namespace
