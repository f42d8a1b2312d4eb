' Stand-in for the game itself, not the game: a console host that plays the game's part for the
' scripts. It loads the mod's assembly, creates every Script subclass in it as the game's script
' hook does, and reads one command a line from standard input until it ends:
'   key NAME | down NAME | up NAME | console TEXT | drive SPEED | passenger | wait MS | state
Namespace GameHost

    Public Class Host
        Public ReadOnly Scripts As New List(Of Script)

        Public Sub New(modAssembly As Assembly, output As TextWriter)
            World.Reset(output)
            For Each type In modAssembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract)
                Scripts.Add(DirectCast(Activator.CreateInstance(type), Script))
            Next
        End Sub

        ''' <summary>Runs one command line; a failure is printed and the host goes on.</summary>
        Public Sub Run(line As String)
            Dim words = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then Return
            Dim command = words(0).ToLowerInvariant()
            Dim player = World.Player.Character
            Try
                Select Case command
                    Case "key", "down", "up"
                        Dim key As Keys
                        If words.Length < 2 OrElse Not [Enum].TryParse(words(1), True, key) Then
                            World.Print("unknown key: " & String.Join(" ", words.Skip(1)))
                            Return
                        End If
                        If command <> "up" Then Scripts.ForEach(Sub(s) s.PressKey(key))
                        If command <> "down" Then Scripts.ForEach(Sub(s) s.ReleaseKey(key))
                    Case "console"
                        If words.Length < 2 OrElse Not Scripts.Any(Function(s) s.RunCommand(words.Skip(1).ToArray())) Then
                            World.Print("unknown console command: " & String.Join(" ", words.Skip(1)))
                        End If
                    Case "drive"
                        If player.CurrentVehicle Is Nothing Then
                            World.Print("the player is on foot")
                        Else
                            player.CurrentVehicle.Speed = Single.Parse(words(1), CultureInfo.InvariantCulture)
                        End If
                    Case "passenger"
                        If player.CurrentVehicle Is Nothing Then
                            World.Print("the player is on foot")
                        Else
                            Dim passenger As New Ped()
                            passenger.WarpIntoVehicle(player.CurrentVehicle, VehicleSeat.RightFront)
                        End If
                    Case "wait"
                        ' Game time moves only when a wait command asks for it, unlike the game,
                        ' where time runs on by itself between inputs.
                        Pass(Integer.Parse(words(1)))
                    Case "state"
                        PrintState()
                    Case Else
                        World.Print("unknown command: " & words(0) & " (key, down, up, console, drive, passenger, wait, state)")
                End Select
            Catch ex As Exception
                Dim cause = If(ex.InnerException, ex)
                World.Print("error: " & cause.GetType().Name & ": " & cause.Message)
            End Try
        End Sub

        ''' <summary>Runs frames for ms of game time, raising each script's Tick when it is due.</summary>
        Public Sub Pass(ms As Integer)
            Dim until = World.Time + ms
            Do While World.Time < until
                ' Each frame here adds a fixed FrameMs of game time, unlike the game, whose frames
                ' take varying time.
                World.Advance(World.FrameMs)
                For Each script In Scripts.Where(Function(s) World.Time >= s.NextTick)
                    script.RaiseTick()
                Next
            Loop
        End Sub

        Private Sub PrintState()
            Dim player = World.Player.Character
            Dim proofs = Enumerable.Range(1, 5).Where(Function(kind) player.Proofs(kind - 1))
            World.Print(String.Format("time {0} ms; player {1} at {2}, {3}; windscreen {4}; proof to kinds: {5}", World.Time, player,
                player.Position, If(player.IsInVehicle(), "driving " & player.CurrentVehicle.ToString(), "on foot"),
                player.WillFlyThroughWindscreen, String.Join(" ", proofs)))
            If player.IsInVehicle() Then PrintVehicle(player.CurrentVehicle)
            For Each train In World.Vehicles.Where(Function(v) v.IsTrain)
                PrintVehicle(train)
            Next
            For Each light In World.Lights.Where(Function(l) l.Enabled)
                World.Print("  light on at " & light.Position.ToString())
            Next
            For Each sound In World.Sounds
                World.Print("  sound " & sound.Key & " playing " & sound.Value)
            Next
        End Sub

        Private Shared Sub PrintVehicle(vehicle As Vehicle)
            Dim passenger = vehicle.GetPedOnSeat(VehicleSeat.RightFront)
            World.Print(String.Format(CultureInfo.InvariantCulture,
                "{0} at {1} heading {2:0.#} speed {3:0.##} colour {4} dirt {5:0.##} health {6} engine {7} tank {8:0.#} lock {9} visible {10} collision {11}{12}",
                vehicle, vehicle.Position, vehicle.Rotation.Z, vehicle.Speed, vehicle.Color, vehicle.Dirtyness, vehicle.Health,
                If(vehicle.EngineRunning, "on", "off"), vehicle.PetrolTankHealth, vehicle.DoorLock, vehicle.Visible, vehicle.Collision,
                If(vehicle.AttachedTo Is Nothing, "", " riding on " & vehicle.AttachedTo.ToString())))
            World.Print(String.Format(CultureInfo.InvariantCulture, "  extras off: {0}; doors open: {1}; passenger: {2}",
                String.Join(" ", vehicle.ExtrasOff), String.Join(" ", vehicle.Doors.Select(Function(d) String.Format(CultureInfo.InvariantCulture, "{0} ({1:0.##})", d.Key, d.Value))),
                If(passenger Is Nothing, "none", passenger.ToString() & If(passenger.Visible, "", " (hidden)"))))
            Dim effects = World.Effects.Where(Function(e) e.Value.Vehicle Is vehicle).Select(Function(e) String.Format(CultureInfo.InvariantCulture, "{0} {1} x{2:0.##}", e.Key, e.Value.Name, e.Value.Scale))
            If effects.Any() Then World.Print("  effects: " & String.Join(", ", effects))
        End Sub

        Public Shared Sub Main(args As String())
            Dim modPath = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BTTGTAmodnet.dll"))
            Dim host As New Host(Assembly.LoadFrom(modPath), Console.Out)
            Dim echo = Console.IsInputRedirected
            Dim line = Console.ReadLine()
            Do While line IsNot Nothing
                If echo AndAlso line.Trim() <> "" Then Console.WriteLine("> " & line)
                host.Run(line)
                line = Console.ReadLine()
            Loop
        End Sub
    End Class

End Namespace
