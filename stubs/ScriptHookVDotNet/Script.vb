' Stand-in for the game's scripting host API: the base class of the scripts the host runs.
' The host stand-in (stubs/Host) creates each script and raises its events through the
' Friend members below; a script sees only Tick, KeyDown, KeyUp, Interval, Wait and Yield.

Imports System.Windows.Forms

Namespace GTA

    Public MustInherit Class Script

        Private _interval As Integer

        ''' <summary>Game time of the script's last Tick (the host stand-in keeps it).</summary>
        Friend LastTick As Integer?

        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event KeyUp As KeyEventHandler

        ''' <summary>Milliseconds of game time between two Ticks; 0 ticks every frame.</summary>
        Public Property Interval As Integer
            Get
                Return _interval
            End Get
            Set(value As Integer)
                _interval = System.Math.Max(value, 0)
            End Set
        End Property

        ''' <summary>Pauses the calling script for the given time. In the stand-in no other script runs meanwhile: the game clock moves on and the call returns.</summary>
        Public Shared Sub Wait(ms As Integer)
            StandIn.Advance(ms)
        End Sub

        Public Shared Sub Yield()
            StandIn.Advance(0)
        End Sub

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub

        Friend Sub RaiseKeyUp(e As KeyEventArgs)
            RaiseEvent KeyUp(Me, e)
        End Sub

    End Class

End Namespace
