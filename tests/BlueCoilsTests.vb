''' <summary>
''' Tests that drive the mod's scripts through the Session's typed host commands, then check the
''' Shared World state and the printed native calls. xUnit makes a new instance of the class for
''' each test, so each test gets its own Session from the field. The stub prints each native as
''' NAME(args), with a vehicle shown as model#id, so the regexes and IndexOf match that shape.
''' </summary>
Public Class BlueCoilsTests
    Private ReadOnly game As New Session()

    <Fact>
    Public Sub CircuitArmsOnReleaseInAVehicleAfterTheStartMadeThePlayerProof()
        Assert.Equal({False, True, False, False, False}, World.Player.Character.Proofs)
        Assert.DoesNotContain("READY", game.Type("key Add"))
        game.Type("console D 1")
        Assert.DoesNotContain("READY", game.Type("down Add"))
        ' Only "up" raises KeyUp; "down" raises KeyDown and runs the bound handlers. So READY
        ' appearing on "up" means arming happens on the release.
        Assert.Contains("text READY", game.Type("up Add"))
        Assert.DoesNotContain("READY", game.Type("key Add"))
        game.Type("drive 31", "wait 100")
        ' In the speed test, one press at this speed gives ten effects, so an empty set here shows
        ' the second press left the circuit off.
        Assert.Empty(World.Effects)
    End Sub

    <Fact>
    Public Sub FuelSmokesWithTheLidOpenForTwoPointEightSeconds()
        game.Type("console D 1")
        Dim car = game.Car
        car.Dirtyness = 5
        Dim printed = game.Type("key Subtract")
        Assert.Equal(3, Regex.Matches(printed, "START_PTFX_ON_VEH\(""smoke_filled_car""").Count)
        ' IndexOf gives -1 when the open call is missing, so this range check also requires that
        ' it was printed at all, before the shut.
        Assert.InRange(printed.IndexOf($"OPEN_CAR_DOOR({car}, 5)"), 0, printed.IndexOf($"SHUT_CAR_DOOR({car}, 5)"))
        Assert.Equal(2800, World.Time)
        Assert.Empty(World.Effects)
        Assert.Empty(car.Doors)
        Assert.Equal(0, car.Dirtyness)
        Assert.DoesNotContain("START_PTFX", game.Type("key Subtract"))
    End Sub

    <Fact>
    Public Sub SpeedEffectsFollowTheSpeedWhileTheCircuitIsOn()
        game.Type("console D 1", "key Add", "drive 15", "wait 10")
        Dim car = game.Car
        ' ExtrasOff is a SortedSet, so the sequence compared is 1, 5 whatever order the extras
        ' were turned off in.
        Assert.Equal({1, 5}, car.ExtrasOff)

        game.Type("drive 31", "wait 50")
        Assert.Empty(car.ExtrasOff)
        Assert.Equal(10, World.Effects.Count)
        Assert.Equal(4, Enumerable.Count(World.Effects.Values, Function(e) e.Name = "weap_molotov_flame"))
        ' This requires the largest scale to be 5 × 31 / 29.5 ≈ 5.254. The speed stays 31 through
        ' the wait because World.Advance changes only the position.
        Assert.Equal(5, World.Effects.Values.Max(Function(e) e.Scale) * 29.5 / 31, 3)
        Assert.Equal(20, Regex.Matches(game.Type("wait 100"), "START_PTFX_ON_VEH").Count)

        game.Type("drive 25", "wait 10")
        Assert.Equal({1, 5}, car.ExtrasOff)
        Assert.Equal(4, Enumerable.Count(World.Effects.Values, Function(e) e.Name = "weap_molotov_flame"))
        game.Type("drive 15", "wait 10")
        Assert.Equal(5, World.Effects.Count)
        Assert.All(World.Effects.Values, Sub(e) Assert.Equal("ambient_flies_sparked", e.Name))
    End Sub

    <Fact>
    Public Sub TimeTravelHidesThePassengerThenReturnsTheCarAsItWas()
        game.Type("console D 1", "passenger", "key Add", "key Subtract")
        Dim car = game.Car
        Dim passenger = car.GetPedOnSeat(VehicleSeat.RightFront)
        car.Color = New ColorIndex(3)

        Dim printed = game.Type("drive 33", "wait 10")
        ' \S+ takes the vehicle and its comma, so a line like CHANGE_CAR_COLOUR(m#7, 24, … yields
        ' 24. A colour is matched only when another argument follows it.
        Dim colours = Regex.Matches(printed, "CHANGE_CAR_COLOUR\(\S+ (\d+),").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
        Assert.Equal({"24", "12", "4", "10", "20"}, colours)
        Assert.Contains("shot_directed_steam", printed)
        Assert.DoesNotContain(World.Effects.Values, Function(e) e.Name = "veh_respray_smoke" OrElse e.Name = "ambient_dry_ice")
        Assert.Equal(3, car.Color.Index)
        Assert.Equal(0, car.Dirtyness)
        Assert.Equal(100, car.Health)
        Assert.False(car.EngineRunning)
        Assert.Equal(DoorLock.None, car.DoorLock)
        Assert.True(passenger.Visible)

        Assert.DoesNotContain("CHANGE_CAR_COLOUR", game.Type("wait 100"))
    End Sub
End Class
