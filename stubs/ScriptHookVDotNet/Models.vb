' Stand-in for the game's scripting host API: the game's ped models and clothing, kept plain.
' A model name hashes as the game hashes names (GET_HASH_KEY), every model with a hash is in the
' game files and every clothing combination is valid; SET_PLAYER_MODEL gives the player's ped the
' model (with fresh clothes) and SET_PED_COMPONENT_VARIATION dresses a ped, kept as the ped's state
' ("component N" = drawable/texture), which the dump shows; SET_PED_CONFIG_FLAG keeps a ped's flag the
' same way ("config flag N"), and GET_PED_CONFIG_FLAG reads it (unset flags are off). Trains are the game's: the stand-in keeps
' the ones made in it (MakeTrain: an engine and its carriages), and a model is a train's once a train of
' it was made (IS_THIS_MODEL_A_TRAIN, Model.IsTrain); GET_TRAIN_CARRIAGE gives carriage N (1 the first
' after the engine) and DELETE_ALL_TRAINS deletes them all.

Imports GTA.Native

Namespace GTA

    Partial Friend NotInheritable Class StandIn

        Private Shared Function Arg(args As InputArgument(), index As Integer) As Object
            If args Is Nothing OrElse args.Length <= index OrElse args(index) Is Nothing Then Return Nothing
            Return args(index).Value
        End Function

        ''' <summary>The answer to a native that asks about a model or a ped's clothing; Nothing for every other native.</summary>
        Friend Shared Function ModelQuery(hash As Hash, args As InputArgument()) As Object
            Select Case hash
                Case Hash.GET_HASH_KEY
                    Return NameHash(CStr(Arg(args, 0)))
                Case Hash.IS_MODEL_IN_CDIMAGE
                    Return TypeOf Arg(args, 0) Is Integer AndAlso CInt(Arg(args, 0)) <> 0
                Case Hash.IS_PED_COMPONENT_VARIATION_VALID
                    Return TypeOf Arg(args, 0) Is Ped
                Case Hash.GET_PED_CONFIG_FLAG, CType(&H7EE53118C892B513UL, Hash)
                    Dim ped As Ped = TryCast(Arg(args, 0), Ped)
                    Dim flag As Object = Nothing
                    Return ped IsNot Nothing AndAlso ped.Settings.TryGetValue("config flag " & CStr(Arg(args, 1)), flag) AndAlso CBool(flag)
                Case Hash.IS_THIS_MODEL_A_TRAIN
                    Return TypeOf Arg(args, 0) Is Integer AndAlso TrainModels.Contains(CInt(Arg(args, 0)))
                Case Hash.GET_TRAIN_CARRIAGE
                    Dim train As Vehicle() = Trains.FirstOrDefault(Function(t) t(0) Is Arg(args, 0))
                    If train IsNot Nothing AndAlso CInt(Arg(args, 1)) < train.Length Then Return train(CInt(Arg(args, 1)))
            End Select
            Return Nothing
        End Function

        Friend Shared ReadOnly Trains As New List(Of Vehicle())()
        Friend Shared ReadOnly TrainModels As New HashSet(Of Integer)()

        ''' <summary>Makes the vehicles one train, the engine first, as the game runs trains.</summary>
        Friend Shared Sub MakeTrain(ParamArray cars As Vehicle())
            Trains.Add(cars)
            For Each car As Vehicle In cars
                TrainModels.Add(car.Model.Hash)
            Next
        End Sub

        ''' <summary>What a native that changes a ped's model or clothing, or the trains, does to the world.</summary>
        Friend Shared Sub ModelNative(hash As Hash, args As InputArgument())
            Dim ped As Ped
            Select Case hash
                Case Hash.SET_PLAYER_MODEL
                    If TypeOf Arg(args, 1) Is Integer Then
                        ped = ThePlayer.Character
                        ped._model = New Model(CInt(Arg(args, 1)))
                        For Each key As String In ped.Settings.Keys.Where(Function(k) k.StartsWith("component ")).ToList()
                            ped.Settings.Remove(key)
                        Next
                    End If
                Case Hash.SET_PED_COMPONENT_VARIATION
                    ped = TryCast(Arg(args, 0), Ped)
                    If ped IsNot Nothing Then ped.Settings("component " & CStr(Arg(args, 1))) = CStr(Arg(args, 2)) & "/" & CStr(Arg(args, 3))
                Case Hash.SET_PED_CONFIG_FLAG
                    ped = TryCast(Arg(args, 0), Ped)
                    If ped IsNot Nothing Then ped.Settings("config flag " & CStr(Arg(args, 1))) = CBool(Arg(args, 2))
                Case Hash.DELETE_ALL_TRAINS
                    For Each car As Vehicle In Trains.SelectMany(Function(t) t)
                        car.Delete()
                    Next
                    Trains.Clear()
            End Select
        End Sub

    End Class

End Namespace
