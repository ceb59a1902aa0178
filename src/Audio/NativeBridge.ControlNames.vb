' These members wrap game native calls for four jobs: undoing recorded per-ped state, converting
' angles, running a throttled tick timer that yields the script, and drawing text labels. They
' also turn a control id into a readable name. ClearEntityState finds a PedRecord in the shared
' _entryList and replays its stored slot data through natives. HasTickTimedOut and ResetTickTimer
' share _lastTickTime. ReadNativeInteger and LookupDisplayName both start from the same native
' string for a control id, upper-case it and strip two table strings. The first then parses the
' result as a number, and the second maps it through a series of replacements.
Imports GTA
Imports GTA.Native
Imports GTA.Math

Namespace Audio
Partial Public Class NativeBridge

#Region "Utils"

    ''' <summary>
    ''' A non-zero index matches a record by its Index, and any index also matches by AreSameEntity,
    ''' so passing 0 matches by entity only. The first match in _entryList wins, and when nothing
    ''' matches the method does nothing.
    ''' </summary>
    Public Shared Sub ClearEntityState(ByVal target As Object, Optional ByVal index As Integer = 0)
        Dim found As PedRecord = Nothing

        For Each record As PedRecord In _entryList
            If (record.Index = index AndAlso index <> 0) OrElse AreSameEntity(record.Target, target) Then
                found = record
                Exit For
            End If
        Next

        If found IsNot Nothing Then
            ' When Ids is empty, lastId is -1 and the loop body never runs. Counts above 32768
            ' make CShort throw.
            Dim lastId As Short = CShort(CountIntList(found.Ids) - 1)
            For slot As Short = 0 To lastId
                ' The restoring native below is called for a slot only when this boolean native
                ' returns True for the same ped, slot, id and key.
                If [Function].Call(Of Boolean)(CType(16728047655949133597UL, Hash), ToPedArg(target), slot, ToIntArg(found.Ids(slot)), found.Keys(slot)) Then
                    ' Here target is cast straight to Ped rather than going through ToPedArg, so a
                    ' target of any other type throws InvalidCastException at this point.
                    CallNative(CType(2750315038012726912UL, Hash), New InputArgument() {CType(target, Ped), ToShortArg(slot), found.Ids(slot), ToIntArg(found.Keys(slot)), ToIntArg(0)})
                End If
            Next

            ' This runs once per matched record, after every id slot has been handled and before
            ' the tag loop.
            CallNative(CType(14810779206492172038UL, Hash), New InputArgument() {ToPedArg(target)})

            ' Tags and Codes are read at the same index, so Codes needs at least as many entries
            ' as Tags. An empty Tags list gives -1 and makes no calls, and unlike the id loop
            ' every tag slot is sent without a prior check.
            Dim lastTag As Short = CShort(found.Tags.Count - 1)
            For tagSlot As Short = 0 To lastTag
                [Function].Call(CType(10608065531555015519UL, Hash), ToPedArg(target), ToShortArg(tagSlot), ToIntArg(found.Tags(tagSlot)), ToIntArg(found.Codes(tagSlot)), ToBoolArg(False))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Multiplies by pi/180, so 180 gives pi and 90 gives about 1.5708.
    ''' </summary>
    Public Shared Function DegreesToRadians(ByVal o As Double) As Double
        Return o * (System.Math.PI / 180)
    End Function

    ''' <summary>
    ''' Multiplies by 180/pi (about 57.2958), so pi gives 180.
    ''' </summary>
    Public Shared Function RadiansToDegrees(ByVal o As Double) As Double
        Return o * CDbl(180 / System.Math.PI)
    End Function

    ''' <summary>
    ''' Sets the baseline that HasTickTimedOut measures elapsed time against.
    ''' </summary>
    Public Shared Sub ResetTickTimer()
        _lastTickTime = GetNow()
    End Sub

    ''' <summary>
    ''' Returns True only when strictly more than ms milliseconds have passed since the baseline,
    ''' then restarts the baseline and yields. With the default 250 and a baseline at 1000 ms, a
    ''' call at 1300 ms sees 300 &gt; 250 and returns True, while a call at 1250 ms sees 250 and
    ''' returns False without yielding.
    ''' </summary>
    Public Shared Function HasTickTimedOut(Optional ByVal ms As Short = 250) As Boolean
        Dim result As Boolean
        Dim currentTime As DateTime = GetNow()
        Dim elapsed As TimeSpan = currentTime.Subtract(_lastTickTime)

        If elapsed.TotalMilliseconds > ms Then
            ' GetNow is read again here, so the new baseline sits at or after currentTime, not
            ' exactly at it.
            _lastTickTime = GetNow()
            YieldScript()
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Clears EventQueue and starts the effect for the entity with the given scale and style. It
    ''' then hands the text to DrawTextBlock with no position or size and the caller's wrapWidth,
    ''' and returns whatever DrawTextBlock returns.
    ''' </summary>
    Public Shared Function DrawLabel(ByVal entity As Object, Optional ByVal text As String = "", Optional ByVal preClear As Boolean = False, Optional ByVal buttonText As String = "Ok", Optional ByVal enabled As Boolean = True, Optional ByVal scale As Double = 0.3, Optional ByVal style As Short = 0, Optional ByVal wrapWidth As Short = 80) As Object
        ClearPedRecordList(EventQueue)
        StartEffect(entity, enabled, scale, style)
        Return DrawTextBlock(text, preClear, Nothing, Nothing, Nothing, Nothing, buttonText, 19, False, wrapWidth)
    End Function

    ''' <summary>
    ''' Same sequence as DrawLabel, but scale and style are fixed at 0.3 and 0. Position, size and
    ''' True are passed to DrawTextBlock with wrap width 80, and its result is discarded.
    ''' </summary>
    Public Shared Sub DrawPositionedLabel(ByVal entity As Object, Optional ByVal text As String = "", Optional ByVal preClear As Boolean = False, Optional ByVal buttonText As String = "Ok", Optional ByVal enabled As Boolean = True, Optional ByVal position As Vector2 = Nothing, Optional ByVal size As Vector2 = Nothing)
        ClearPedRecordList(EventQueue)
        StartEffect(entity, enabled, 0.3, 0)
        DrawTextBlock(text, preClear, position, size, Nothing, Nothing, buttonText, 19, True, 80)
    End Sub
#End Region

#Region "Weapons"

    ''' <summary>
    ''' Fetches the native string for the id, upper-cases it, removes two table strings and converts
    ''' what remains with CInt. Any exception, such as a null string, leftover non-digits or a value
    ''' too large for Integer, is caught and yields -1.
    ''' </summary>
    Public Shared Function ReadNativeInteger(ByVal id As ControlId) As Integer
        Dim result As Integer
        Try
            result = CInt(CStr(ReplaceText(CStr(ToUpperText([Function].Call(Of String)(CType(331533201183454215UL, Hash), ToIntArg(0), CInt(id)))).Replace(CStr(GetText(5040)), ""), Localization.StringTable.GetString(5048), "")))
        Catch ex As Exception
            result = -1
        End Try
        Return result
    End Function

    Public Shared Function LookupDisplayName(ByVal id As ControlId, Optional ByVal applyAliases As Boolean = False) As String
        Dim result As String = CStr(GetText(5056))

        ' Uses the same native call and the same first two removals as ReadNativeInteger, then
        ' performs a third replacement before the name mapping.
        result = CStr(ToUpperText([Function].Call(Of String)(CType(331533201183454215UL, Hash), ToIntArg(0), CInt(id))))
        result = CStr(ReplaceText(result, GetText(5040), ""))
        result = CStr(ReplaceText(result, GetText(5048), ""))
        result = CStr(ReplaceText(result, Localization.StringTable.GetString(5064), GetText(5070)))

        ' These are separate If blocks rather than an ElseIf chain, so each check sees the output
        ' of the ones before it. A replaced value is mapped again if it equals a later key. Most
        ' checks use CompareStrings with False, and a few use the = operator instead.
        If CompareStrings(result, GetText(5082), False) = 0 Then
            result = CStr(GetText(5094))
        End If
        If CompareStrings(result, GetText(5108), False) = 0 Then
            result = CStr(GetText(5120))
        End If
        If CompareStrings(result, GetText(5142), False) = 0 Then
            result = CStr(GetText(5152))
        End If
        If CompareStrings(result, GetText(5172), False) = 0 Then
            result = CStr(GetText(5182))
        End If
        If CompareStrings(result, Localization.StringTable.GetString(5206), False) = 0 Then
            result = CStr(GetText(5216))
        End If
        If CompareStrings(result, Localization.StringTable.GetString(5240), False) = 0 Then
            result = CStr(GetText(5250))
        End If
        If CompareStrings(result, GetText(5276), False) = 0 Then
            result = CStr(GetText(5288))
        End If
        If result = Localization.StringTable.GetString(5312) Then
            result = Localization.StringTable.GetString(5324)
        End If
        If CompareStrings(result, GetText(5346), False) = 0 Then
            result = CStr(GetText(5358))
        End If
        If CompareStrings(result, Localization.StringTable.GetString(5372), False) = 0 Then
            result = CStr(GetText(5384))
        End If
        If CompareStrings(result, GetText(5406), False) = 0 Then
            result = CStr(GetText(5418))
        End If
        If CompareStrings(result, GetText(5428), False) = 0 Then
            result = Localization.StringTable.GetString(5438)
        End If
        If result = CStr(GetText(5448)) Then
            result = CStr(GetText(5458))
        End If
        If CompareStrings(result, GetText(5468), False) = 0 Then
            result = Localization.StringTable.GetString(5480)
        End If
        If CompareStrings(result, GetText(5492), False) = 0 Then
            result = Localization.StringTable.GetString(5504)
        End If
        If CompareStrings(result, GetText(5518), False) = 0 Then
            result = Localization.StringTable.GetString(5530)
        End If
        If result = CStr(GetText(5548)) Then
            result = Localization.StringTable.GetString(5558)
        End If
        If CompareStrings(result, GetText(5578), False) = 0 Then
            result = Localization.StringTable.GetString(5588)
        End If
        If CompareStrings(result, GetText(5608), False) = 0 Then
            result = CStr(GetText(5618))
        End If
        If CompareStrings(result, GetText(5648), False) = 0 Then
            result = CStr(GetText(5658))
        End If
        If CompareStrings(result, GetText(5690), False) = 0 Then
            result = CStr(GetText(5700))
        End If
        If CompareStrings(result, GetText(5728), False) = 0 Then
            result = CStr(GetText(5738))
        End If
        If result = CStr(GetText(5772)) Then
            result = CStr(GetText(5782))
        End If
        If result = CStr(GetText(5820)) Then
            result = Localization.StringTable.GetString(5832)
        End If

        ' Maps the text "170" through "181" to the prefix string plus number - 169, so "175"
        ' becomes the prefix followed by "6", covering 1 to 12.
        For number As Byte = 170 To 181
            If CompareStrings(result, ToUpperText(number.ToString()), False) = 0 Then
                result = CStr(ConcatStrings(GetText(5854), CStr(number - 169)))
            End If
        Next

        ' Maps "136" through "145" to a second prefix plus IntToText(suffix - 136), so "140" uses
        ' the value 4, covering 0 to 9. Both loops test the result after all the single
        ' replacements above.
        For suffix As Byte = 136 To 145
            If CompareStrings(result, ToUpperText(suffix.ToString()), False) = 0 Then
                result = CStr(ConcatStrings(GetText(5860), IntToText(suffix - 136)))
            End If
        Next

        ' Alias mapping runs last and only when requested. Because it is an ElseIf chain, at most
        ' one alias applies, and it is matched against the text produced by every earlier step.
        If applyAliases Then
            If CompareStrings(result, GetText(5878), False) = 0 Then
                result = CStr(GetText(5884))
            ElseIf CompareStrings(result, Localization.StringTable.GetString(5902), False) = 0 Then
                result = Localization.StringTable.GetString(5908)
            ElseIf result = CStr(GetText(5930)) Then
                result = Localization.StringTable.GetString(5936)
            ElseIf CompareStrings(result, GetText(5958), False) = 0 Then
                result = Localization.StringTable.GetString(5964)
            ElseIf CompareStrings(result, GetText(5988), False) = 0 Then
                result = CStr(GetText(5996))
            ElseIf result = CStr(GetText(6026)) Then
                result = CStr(GetText(6034))
            ElseIf CompareStrings(result, Localization.StringTable.GetString(6068), False) = 0 Then
                result = CStr(GetText(6076))
            ElseIf CompareStrings(result, Localization.StringTable.GetString(6110), False) = 0 Then
                result = CStr(GetText(6118))
            ElseIf CompareStrings(result, GetText(6154), False) = 0 Then
                result = CStr(GetText(6162))
            ElseIf CompareStrings(result, Localization.StringTable.GetString(6186), False) = 0 Then
                result = CStr(GetText(6194))
            ElseIf result = CStr(GetText(6226)) Then
                result = Localization.StringTable.GetString(6234)
            ElseIf CompareStrings(result, GetText(6270), False) = 0 Then
                result = CStr(GetText(6278))
            ElseIf CompareStrings(result, GetText(6314), False) = 0 Then
                result = CStr(GetText(6322))
            ElseIf CompareStrings(result, GetText(6360), False) = 0 Then
                result = CStr(GetText(6368))
            ElseIf CompareStrings(result, GetText(6394), False) = 0 Then
                result = CStr(GetText(6402))
            ElseIf CompareStrings(result, GetText(6422), False) = 0 Then
                result = CStr(GetText(6430))
            ElseIf CompareStrings(result, GetText(6450), False) = 0 Then
                result = CStr(GetText(6458))
            ElseIf CompareStrings(result, GetText(6478), False) = 0 Then
                result = Localization.StringTable.GetString(6486)
            ElseIf CompareStrings(result, GetText(6506), False) = 0 Then
                result = CStr(GetText(6514))
            ElseIf CompareStrings(result, GetText(6544), False) = 0 Then
                result = Localization.StringTable.GetString(6552)
            ElseIf CompareStrings(result, GetText(6580), False) = 0 Then
                result = Localization.StringTable.GetString(6588)
            ElseIf result = CStr(GetText(6620)) Then
                result = Localization.StringTable.GetString(6628)
            ElseIf CompareStrings(result, GetText(6658), False) = 0 Then
                result = Localization.StringTable.GetString(6666)
            ElseIf result = CStr(GetText(6680)) Then
                result = CStr(GetText(6688))
            End If
        End If

        ' When no rule matched, the caller gets the upper-cased native text with the three table
        ' replacements applied.
        Return result
    End Function
#End Region
End Class
End Namespace
