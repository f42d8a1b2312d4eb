''' <summary>
''' Drives the built mod through a fresh Session per test by typing spawn, passenger, drive, key and
''' wait lines. It then checks the world's vehicles, effects, sounds and lights, and the text the
''' host printed. Most tests spawn with "console D n", set a passenger or speed, and then press
''' keys. Later assertions rely on state left by earlier lines in the same test.
''' </summary>
Public Class SpawnDeloreansTests
    Private ReadOnly game As New Session()

    ''' <summary>
    ''' Matches by reference to the given car and by exact effect name, so effects left on a deleted
    ''' car are not counted.
    ''' </summary>
    Private Shared Function EffectsOn(car As Vehicle, name As String) As Integer
        Return Enumerable.Count(World.Effects.Values, Function(e) e.Vehicle Is car AndAlso e.Name = name)
    End Function

    <Fact>
    Public Sub SpawnPutsThePlayerInTheChosenModel()
        Dim start = World.Player.Character.Position
        game.Type("console D 2")
        Assert.Equal("BTTF2", game.Car.Model.Name)
        Assert.Same(World.Player.Character, game.Car.GetPedOnSeat(VehicleSeat.Driver))
        ' The spawn lands exactly 4.0 units from where the player stood, compared to 3 decimal
        ' places.
        Assert.Equal(4.0, game.Car.Position.DistanceTo(start), 3)
        Assert.Contains(1, game.Car.ExtrasOff)

        game.Type("console D 4")
        Assert.Equal("BTTF3RR", game.Car.Model.Name)
        ' Choice 4 starts with petrol tank health 0 and the engine off; the rail launch test below
        ' depends on this.
        Assert.Equal(0, game.Car.PetrolTankHealth)
        Assert.False(game.Car.EngineRunning)

        Dim count = World.Vehicles.Count
        ' Choice 9 must add no vehicle, so the count taken just before is compared after.
        game.Type("console D 9")
        Assert.Equal(count, World.Vehicles.Count)
    End Sub

    <Fact>
    Public Sub HoverOnSwapsTheCarKeepingItsStateAndStartsTheEffects()
        game.Type("console D 2", "passenger", "drive 10")
        Dim old = game.Car
        ' Colour and dirt are set by hand before the swap so that carrying them across can be seen
        ' on the new car.
        old.Color = New ColorIndex(7)
        old.Dirtyness = 3
        Dim passenger = old.GetPedOnSeat(VehicleSeat.RightFront)

        Dim printed = game.Type("key F7")
        Dim car = game.Car
        Assert.Equal("BTTF2H", car.Model.Name)
        Assert.True(old.Deleted)
        Assert.Same(passenger, car.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal(old.Position.X, car.Position.X)
        ' The new car keeps X exactly but may sit from 0 to 7 units further along Y than the
        ' deleted one.
        Assert.InRange(car.Position.Y - old.Position.Y, 0, 7)
        Assert.Equal(10, car.Speed)
        Assert.Equal(7, car.Color.Index)
        Assert.Equal(3, car.Dirtyness)
        Assert.Equal(8, EffectsOn(car, "bang_dusty"))
        Assert.Equal(1, EffectsOn(car, "ambient_dry_ice"))
        Assert.Equal({2, 3}, car.Doors.Keys)
        Assert.Contains(5, car.ExtrasOff)
        Assert.True(car.EngineRunning)
        Assert.Contains("text HOVER True", printed)
    End Sub

    <Fact>
    Public Sub WheelsBackSwapsTheHoverCarForTheRoadModel()
        game.Type("console D 2", "passenger", "drive 10", "key F7")
        Dim hover = game.Car
        Dim passenger = hover.GetPedOnSeat(VehicleSeat.RightFront)
        hover.Color = New ColorIndex(9)
        hover.Dirtyness = 2

        Dim printed = game.Type("key F8", "wait 10")
        Dim car = game.Car
        Assert.Equal("BTTF2", car.Model.Name)
        Assert.True(hover.Deleted)
        ' The door command names the hover car, so it is printed before that car is deleted.
        Assert.Contains($"CONTROL_CAR_DOOR({hover}, 3, True, 0.975)", printed)
        Assert.Same(passenger, car.GetPedOnSeat(VehicleSeat.RightFront))
        Assert.Equal(hover.Position.X, car.Position.X)
        Assert.Equal(10, car.Speed)
        Assert.Equal(9, car.Color.Index)
        Assert.Equal(2, car.Dirtyness)
        Assert.Contains(1, car.ExtrasOff)
        Assert.True(car.EngineRunning)
        Assert.DoesNotContain(World.Lights, Function(l) l.Enabled)
    End Sub

    <Fact>
    Public Sub RearLightsFollowTheMovingHoverCar()
        game.Type("console D 2", "drive 10", "key F7")
        Dim printed = game.Type("wait 10")
        Dim car = game.Car
        Dim lit = World.Lights.Where(Function(l) l.Enabled).ToList()
        Assert.Equal(2, lit.Count)
        ' Positions are compared as strings, so both lights must match the car's offsets (±0.38,
        ' -2.2, 0.5) as printed, with the right light first.
        Assert.Equal(car.GetOffsetPosition(New Vector3(0.38, -2.2, 0.5)).ToString(), lit(0).Position.ToString())
        Assert.Equal(car.GetOffsetPosition(New Vector3(-0.38, -2.2, 0.5)).ToString(), lit(1).Position.ToString())
        Assert.Equal(2, Regex.Matches(printed, "DRAW_CORONA").Count)

        ' At speed 0 both lights turn off and no corona is drawn, even though the car is still the
        ' hover model.
        printed = game.Type("drive 0", "wait 10")
        Assert.DoesNotContain(World.Lights, Function(l) l.Enabled)
        Assert.DoesNotContain("DRAW_CORONA", printed)
    End Sub

    <Fact>
    Public Sub TurboPushesWhileHeldAndStopsOnRelease()
        ' With model 1, holding Down starts no effect and leaves the speed at 10.
        game.Type("console D 1", "drive 10", "down Down", "wait 50", "up Down")
        Assert.Empty(World.Effects)
        Assert.Equal(10, game.Car.Speed)

        game.Type("console D 2", "drive 10", "down Down")
        Dim car = game.Car
        Assert.Equal(4, EffectsOn(car, "weap_rocket_player"))
        Assert.Equal({"VEHICLES_AMBIENT_JETS_AFTERBURNER"}, World.Sounds.Values)
        ' Pressing Down adds 5 at once (10 to 15), and 50 more ms of holding adds another 5 (20).
        Assert.Equal(15, car.Speed)
        game.Type("wait 50")
        Assert.Equal(20, car.Speed)

        ' The lock is set to 4 before release so the test can see that release puts it back to
        ' None.
        car.DoorLock = CType(4, DoorLock)
        game.Type("up Down", "wait 50")
        Assert.Empty(World.Effects)
        Assert.Empty(World.Sounds)
        Assert.Equal(20, car.Speed)
        Assert.Equal(DoorLock.None, car.DoorLock)
    End Sub

    <Fact>
    Public Sub GreenLightsBlinkInAChainAndToggleWithF()
        game.Type("console D 2", "key F7")
        Assert.Contains("text HOVER False", game.Type("key F"))
        Assert.DoesNotContain("TURN_OFF_VEHICLE_EXTRA", game.Type("wait 600"))

        Dim printed = game.Type("key F", "wait 800")
        Assert.Contains("text HOVER True", printed)
        ' Only the first 13 extra toggles count: extras 6 to 9 turn on twice, off once, then 6
        ' turns on again.
        Dim chain = Regex.Matches(printed, "TURN_OFF_VEHICLE_EXTRA\(\S+ (\d), (\w+)\)").Cast(Of Match)().
            Select(Function(m) m.Groups(1).Value & " " & m.Groups(2).Value).Take(13)
        Assert.Equal({"6 True", "7 True", "8 True", "9 True", "6 True", "7 True", "8 True", "9 True",
                      "6 False", "7 False", "8 False", "9 False", "6 True"}, chain)
    End Sub

    <Fact>
    Public Sub RailLaunchCarriesTheCarAndEndsWithTheTrainsGone()
        game.Type("console D 4", "passenger", "key Z")
        Assert.DoesNotContain(World.Vehicles, Function(v) v.IsTrain)
        ' Z with no M before it, and M then X, must leave no train.
        game.Type("key M", "key X")
        Assert.DoesNotContain(World.Vehicles, Function(v) v.IsTrain)

        game.Type("key M", "key Z")
        Dim car = game.Car
        Dim passenger = car.GetPedOnSeat(VehicleSeat.RightFront)
        Assert.True(car.AttachedTo.IsTrain)
        Assert.Equal(3, Enumerable.Count(World.Vehicles, Function(v) v.IsTrain))
        Dim launched = False, top = 0.0
        ' 300 waits of 100 ms each; launched stays true once the engine has run at full petrol
        ' health at any step.
        For tenth = 1 To 300
            game.Type("wait 100")
            launched = launched OrElse (car.EngineRunning AndAlso car.PetrolTankHealth = 100)
            top = Math.Max(top, car.Speed)
        Next
        Assert.True(launched)
        ' The top speed must peak between 30 and 32.5. Afterwards the car is detached with petrol
        ' health 0 and the engine off, and the passenger is visible again.
        Assert.InRange(top, 30.0, 32.5)
        Assert.DoesNotContain(World.Vehicles, Function(v) v.IsTrain)
        Assert.Null(car.AttachedTo)
        Assert.Equal(0, car.PetrolTankHealth)
        Assert.False(car.EngineRunning)
        Assert.True(passenger.Visible)
    End Sub
End Class
