' Stand-in for the game's native functions as its .NET script hook calls them, not the game: only
' the natives the two scripts call, each changing the state its name says in World.vb. Every call
' is printed with its arguments as it is made; the drawing natives are only printed.
Namespace GTA.Native

    ''' <summary>An out value of a native; assigned to a Vehicle it gives the vehicle it holds.</summary>
    Public Class Pointer
        Public Property Value As Object
        Private ReadOnly type As Type

        Public Sub New(type As Type)
            Me.type = type
        End Sub

        Public Shared Widening Operator CType(pointer As Pointer) As Vehicle
            Return TryCast(pointer.Value, Vehicle)
        End Operator

        Public Overrides Function ToString() As String
            Return "pointer to " & type.Name
        End Function
    End Class

    Public NotInheritable Class [Function]

        Public Shared Sub [Call](name As String, ParamArray args As Object())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Object()) As T
            Dim result = Run(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function

        Private Shared Function Run(name As String, args As Object()) As Object
            ' Every native call is printed here with its arguments before it acts, which the
            ' game's script hook does not do.
            World.Print("native " & name & "(" & String.Join(", ", args.Select(AddressOf Describe)) & ")")
            Dim car = If(args.Length > 0, TryCast(args(0), Vehicle), Nothing)
            Select Case name.ToUpperInvariant()
                Case "START_PTFX_ON_VEH"
                    Return World.StartEffect(CStr(args(0)), CType(args(1), Vehicle), CSng(args(8)))
                Case "STOP_PTFX"
                    World.Effects.Remove(CInt(args(0)))
                Case "TURN_OFF_VEHICLE_EXTRA"
                    If CBool(args(2)) Then car.ExtrasOff.Add(CInt(args(1))) Else car.ExtrasOff.Remove(CInt(args(1)))
                Case "OPEN_CAR_DOOR"
                    car.Doors(CInt(args(1))) = 1
                Case "SHUT_CAR_DOOR"
                    car.Doors.Remove(CInt(args(1)))
                Case "CONTROL_CAR_DOOR"
                    car.Doors(CInt(args(1))) = CSng(args(3))
                Case "SET_CAR_ENGINE_ON"
                    car.EngineRunning = CBool(args(1))
                Case "SET_CAR_COLLISION"
                    car.Collision = CBool(args(1))
                Case "SET_VEHICLE_DIRT_LEVEL"
                    car.Dirtyness = CSng(args(1))
                Case "CHANGE_CAR_COLOUR"
                    car.Color = New ColorIndex(CInt(args(1)))
                Case "GET_SOUND_ID"
                    Return World.NewId()
                Case "PLAY_SOUND_FROM_VEHICLE"
                    World.Sounds(CInt(args(0))) = CStr(args(1))
                Case "STOP_SOUND"
                    World.Sounds.Remove(CInt(args(0)))
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    World.Print("text " & CStr(args(1)))
                Case "GET_TRAIN_CARRIAGE"
                    Dim index = CInt(args(1))
                    DirectCast(args(2), Pointer).Value = If(index <= car.Carriages.Count, car.Carriages(index - 1), Nothing)
                Case "SET_TRAIN_SPEED"
                    car.Speed = CSng(args(1))
                Case "ATTACH_CAR_TO_CAR"
                    car.AttachTo(CType(args(1), Vehicle), New Vector3(CSng(args(3)), CSng(args(4)), CSng(args(5))))
                Case "DELETE_ALL_TRAINS"
                    For Each train In World.Vehicles.Where(Function(v) v.IsTrain).ToList()
                        train.Delete()
                    Next
                ' These drawing natives change nothing here, unlike the game, which draws a corona
                ' or a light for that frame.
                Case "DRAW_CORONA", "DRAW_LIGHT_WITH_RANGE"
                Case Else
                    ' An unlisted native changes no state here and returns Nothing, unlike the
                    ' game, which runs whatever native is named.
                    World.Print("  (a native this stand-in does not know)")
            End Select
            Return Nothing
        End Function

        Private Shared Function Describe(arg As Object) As String
            If TypeOf arg Is String Then Return """" & CStr(arg) & """"
            If TypeOf arg Is IFormattable Then Return DirectCast(arg, IFormattable).ToString("0.###", CultureInfo.InvariantCulture)
            Return If(arg Is Nothing, "Nothing", arg.ToString())
        End Function
    End Class

End Namespace
