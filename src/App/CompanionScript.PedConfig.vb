Imports GTA

Namespace App
Partial Public Class CompanionScript
    Inherits Script

    Partial Private Class PedConfig

        Public Sub New(ByVal o As PedOutfits.OutfitLibrary.OutfitEntry)
            InitializeDependencies()
            Me.MaxPeds = 3000
            Me.RetryDelayMs = 2500
            Me.MinDistance = 1.0
            Me.MaxDistance = 0.9
            Me.SearchRadius = 1.0
            Me.Intensity = 1.0
            ' Label must be set before the reads below, which reach the settings file through it.
            Me.Label = o
            ' Each read passes the field's current value as its fallback, so the defaults above
            ' must be assigned first; a missing key leaves the default in place.
            Me.MaxPeds = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadInt(Localization.StringTable.GetString(29818), Localization.StringTable.GetString(29840), Me.MaxPeds, True)
            Me.RetryDelayMs = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadInt(CStr(Lookup(29856)), CStr(Lookup(29840)), Me.RetryDelayMs, True)
            Me.MinDistance = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadDouble(CStr(Lookup(29884)), Localization.StringTable.GetString(29840), Me.MinDistance, True)
            Me.MaxDistance = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadDouble(CStr(Lookup(29908)), CStr(Lookup(29840)), Me.MaxDistance, True)
            Me.SearchRadius = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadDouble(CStr(Lookup(29938)), CStr(Lookup(29840)), Me.SearchRadius, True)
            Me.Intensity = DirectCast(DirectCast(Me.Label, PedOutfits.OutfitLibrary.OutfitEntry).IniFile, App.Ini.IniFile).ReadDouble(CStr(Lookup(29972)), CStr(Lookup(29840)), Me.Intensity, True)
        End Sub

        Friend Shared Sub InitializeDependencies()
            k.Bootstrap.gbi()
        End Sub

        ''' <summary>
        ''' Returns Object, so callers wrap the result in CStr where a string is needed.
        ''' </summary>
        Friend Shared Function Lookup(ByVal o As Integer) As Object
            Return Localization.StringTable.GetString(o)
        End Function

        Friend Shared Function HasNoInstance() As Boolean
            Return DefaultTuning Is Nothing
        End Function

        ''' <summary>
        ''' Returns Nothing while DefaultTuning is unset; DirectCast throws if it holds anything
        ''' other than a PedConfig.
        ''' </summary>
        Friend Shared Function GetInstance() As PedConfig
            Return DirectCast(DefaultTuning, PedConfig)
        End Function
    End Class
End Class
End Namespace
