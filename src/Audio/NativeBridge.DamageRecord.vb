' Provides a named shared-memory text channel plus small timed helpers for peds.
' SharedMemoryChannel maps a fixed 255-byte region under a name from the string table and moves
' text through it one byte per character. DamageRecord is a state machine advanced by repeated
' Update calls after ResetTimer starts it. RagdollBlock and PedEntry switch a ped flag off and
' switch it back once their monitor methods see a time limit pass.
Imports System.IO.MemoryMappedFiles

Namespace Audio
Partial Public Class NativeBridge
	Public Class SharedMemoryChannel
		Dim _name As String
		Dim _size As Short
		Dim _file As MemoryMappedFile

		Sub New()
			_name = Localization.StringTable.GetString(34408)
			_size = 255
			_file = MemoryMappedFile.CreateOrOpen(_name, _size)
		End Sub

		Public Sub WriteString(ByVal text As String)
			Dim buffer As Byte() = New Byte(_size) {}
			Dim accessor As MemoryMappedViewAccessor
			accessor = _file.CreateViewAccessor(0, buffer.Length)
			' Text longer than _size is cut to _size - 1 characters, so 300 characters become 254,
			' while exactly 255 is kept.
			If text.Length > _size Then
				text = text.Substring(0, _size - 1)
			End If
			' One byte per character, each at its own offset, as ReadString reads them.
			For index As Integer = 0 To text.Length - 1
				' And 255 keeps only the low byte of each UTF-16 code, so characters above 255 do
				' not survive the round trip.
				accessor.Write(index, CByte(AscW(text(index)) And 255))
			Next
		End Sub

		Public Function ReadString() As String
			Dim result As String = ""
			Try
				Using file As MemoryMappedFile = MemoryMappedFile.OpenExisting(_name)
					Using accessor As MemoryMappedViewAccessor = file.CreateViewAccessor(0, _size)
						Dim last As Integer = _size - 1
						' All _size positions are read, so unwritten zero bytes come back as NUL
						' characters after the text.
						For index As Integer = 0 To last
							result &= ChrW(accessor.ReadByte(index))
						Next
					End Using
				End Using
			Catch ex As Exception
			End Try
			' An exception, such as no mapping under the name, ends reading, and the text gathered
			' so far is returned, which is empty if opening failed.
			Return result
		End Function

		Public Sub DisposeFile()
			_file.Dispose()
		End Sub

	End Class

	Public Class DamageRecord
		Public Subject As Object
		Public Start As Object
		Public [End] As Object
		Public TimeoutMs As Integer
		Public Amount As Integer
		Public IsRunning As Boolean = False
		Public IsPaused As Boolean = False
		Private _state As Byte = 0
		Private _startTime As DateTime
		Public TargetPed As Object
		Public Speed As Double
		Public Radius As Double

		Public Sub ResetTimer()
			_state = 1
			IsPaused = False
			IsRunning = True
			_startTime = Now
		End Sub

		''' <summary>
		''' States: 1 drives the modifier until attached, stopping after 1000 ms; 2 waits TimeoutMs,
		''' where a negative value skips the wait; 3 applies Amount once; 4 is finished.
		''' </summary>
		Public Sub Update()
			If _state = 1 Then
				If IsPedModelAttached(Subject, Start, [End], 1) Then
					_state = 2
					_startTime = Now
				Else
					ApplyPedModifier(Subject, Start, [End], 8, 8, False, 1, Speed, True)
					If Now.Subtract(_startTime).TotalMilliseconds > 1000 Then
						StopBehavior()
						Return
					End If
				End If
			ElseIf _state = 2 Then
				If TimeoutMs >= 0 Then
					If Now.Subtract(_startTime).TotalMilliseconds > TimeoutMs Then
						ConfigureEntity(Subject, 1000, 1000, -666, True, True, False)
						_state = 3
					End If
				Else
					_state = 3
				End If
			ElseIf _state = 3 Then
				If Amount > 0 Then
					HandleBonePed(Subject, Amount, TargetPed, True)
					IsRunning = False
				End If
				_state = 4
			End If

			' From state 2 on, leaving Radius plays the animation and stops; damage is applied
			' first if IsRunning shows it is still pending.
			If _state > 1 Then
				If Not IsPedModelAttached(Subject, Start, [End], Radius) Then
					PlayEntityAnimation(Subject, Start, [End], 2)
					If IsRunning Then
						HandleBonePed(Subject, Amount, TargetPed, True)
					End If
					StopBehavior()
				End If
			End If
		End Sub

		Private Sub StopBehavior()
			If _state > 0 Then
				_state = 0
				IsPaused = True
			End If
		End Sub
	End Class

	Private Class RagdollBlock
		Public Ped As Object
		Public StartTime As DateTime

		Public Sub New(ByVal target As GTA.Ped)
			Ped = target
			BlockRagdoll()
		End Sub

		Public Sub BlockRagdoll()
			DirectCast(Ped, GTA.Ped).CanRagdoll = False
		End Sub

		Public Sub MonitorRagdoll()
			If Now.Subtract(StartTime).TotalMilliseconds > 500 Then
				DirectCast(Ped, GTA.Ped).CanRagdoll = True
				Throw New Exception(Localization.StringTable.GetString(24492))
			End If
		End Sub
	End Class

	Public Class PedEntry
		Public Ped As Object = Nothing
		Public StartTime As DateTime

		Public Sub New(ByVal target As GTA.Ped)
			Ped = target
			DirectCast(Ped, GTA.Ped).BlockPermanentEvents = True
			StartTime = Now
		End Sub

		Public Sub MonitorEvents()
			' Callers must keep calling this, because the flag is only restored once a call comes
			' after one second.
			If Now.Subtract(StartTime).TotalMilliseconds > 1000 Then
				RestorePermanentEvents()
			End If
		End Sub

		Public Sub RestorePermanentEvents()
			Try
				If IsEntityValid(Ped) Then
					DirectCast(Ped, GTA.Ped).BlockPermanentEvents = False
				End If
			Catch ex As Exception
			End Try
		End Sub
	End Class

	Partial Private Class Pacer
		Private _lastUpdate As DateTime
		Private _frameCount As Integer
		Private _averageDelta As Double
		Private _averageRate As Double
		Public Count As Integer
		Public Enabled As Boolean
	End Class

End Class
End Namespace
