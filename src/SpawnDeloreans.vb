' Spawns DeLorean vehicle variants from a console command, swaps the player's car between a ground
' model and a hover model, and runs three timed effects from shared fields: a held-key turbo, a
' chain that switches vehicle extras 6 to 9 in turn, and a train sequence for the delorean_3rr
' car. Key handlers only set flags, countdowns and entities, and the Tick handlers, run every
' Interval of 10 ms, step the effects forward. Each KeyDown, KeyUp and Tick handler is attached to
' the same base event, so every handler sees every key and every tick and filters by key and by
' the current vehicle's model. The countdown timeReset is shared by the turbo code, which acts
' only in delorean_2 or delorean_2h, and the train code, which acts only in delorean_3rr.
Imports GTA
Imports System.Windows.Forms
Imports System.Drawing


Public Class SpawnDeloreans
    Inherits Script

    ''' <summary>
    ''' Each key is read from the Keys section of the settings, with the Keys value given as the
    ''' default, and kept as an Integer so it can be compared with e.Key. convertHover and
    ''' convertNotHover are bound to methods in the constructor and are also checked by the KeyDown
    ''' and KeyUp handlers below, so one press can run both.
    ''' </summary>
    Private convertHover As Integer = Settings.GetValueKey("convertHover", "Keys", Keys.F7)
    Private convertNotHover As Integer = Settings.GetValueKey("convertNotHover", "Keys", Keys.F8)
    Private GetOutDelorean As Integer = Settings.GetValueKey("GetOutDelorean", "Keys", Keys.F)

    ''' <summary>
    ''' Models are read from the deloreans section. CarCommand spawns 1, 2, 3 and 3rr, the swap and
    ''' turbo code compare the current vehicle against 2 and 2h, and the train code compares it
    ''' against 3rr.
    ''' </summary>
    Private delorean1Model As Model = Settings.GetValueModel("delorean_1", "deloreans")
    Private delorean2Model As Model = Settings.GetValueModel("delorean_2", "deloreans")
    Private delorean2hModel As Model = Settings.GetValueModel("delorean_2h", "deloreans")
    Private delorean3Model As Model = Settings.GetValueModel("delorean_3", "deloreans")
    Private delorean3rrModel As Model = Settings.GetValueModel("delorean_3rr", "deloreans")

    ''' <summary>
    ''' Set by Turbo_keyDown and cleared by Turbo_keyUp, so the turbo lasts while turboKey is held.
    ''' It also gates Turbo_tick.
    ''' </summary>
    Private turboOn As Boolean = False

    ''' <summary>
    ''' Particle handles returned by START_PTFX_ON_VEH, kept so Turbo_keyUp can stop the same four
    ''' effects.
    ''' </summary>
    Private turbo1 As Integer
    Private turbo2 As Integer
    Private turbo3 As Integer
    Private turbo4 As Integer

    Private turboKey As Integer = Settings.GetValueKey("turboKey", "Keys", Keys.Down)

    ''' <summary>
    ''' Countdowns in milliseconds that the Tick handlers lower by Me.Interval. A value of 10 runs
    ''' out on the next tick, and 50 takes five decrements. timeRestart and timeReset1 to timeReset4
    ''' form the extras chain, and timeReset is shared by Turbo_tick and trainEngine_tick.
    ''' </summary>
    Private timeReset, timeRestart, timeReset1, timeReset2, timeReset3, timeReset4 As Short

    ''' <summary>
    ''' Gates greenlights_tick. Three key handlers and the fallback branch of SpawnCar flip or set
    ''' it.
    ''' </summary>
    Private bEffectRunning As Boolean = False

    ''' <summary>
    ''' One sound ID is fetched in the constructor and reused, so the afterburner played on turbo
    ''' start can be stopped by the same ID on key release.
    ''' </summary>
    Private soundID2 As Integer


    ''' <summary>
    ''' Read only by AttachTrain_keyDown, and only while the player sits in the delorean_3rr model.
    ''' </summary>
    Private SpawnTrain As Integer = Settings.GetValueKey("spawnTrain", "Keys", Keys.Z)
    Private CenterAndPush As Integer = Settings.GetValueKey("AtachCartotheRailway", "Keys", Keys.M)

    ''' <summary>
    ''' Output targets for GET_TRAIN_CARRIAGE. Each is assigned to a Vehicle field right after the
    ''' call: codo1 and codo2 for the carrier train's carriages, and codo0 for the pushing train's
    ''' carriage.
    ''' </summary>
    Private codo0 As New Native.Pointer(GetType(Vehicle))
    Private codo1 As New Native.Pointer(GetType(Vehicle))
    Private codo2 As New Native.Pointer(GetType(Vehicle))

    ''' <summary>
    ''' invisibleTrain carries the attached car myDel, and myTrain is the visible train spawned
    ''' behind it that pushes. machine, carriage1 and carriage2 are carriages removed or hidden so
    ''' that only the engines remain in play.
    ''' </summary>
    Private myTrain, invisibleTrain, myDel, machine, carriage1, carriage2 As Vehicle
    ''' <summary>
    ''' Phases of trainEngine_tick. engineT marks the acceleration phase, finState1 the re-attach at
    ''' 30, and finState2 the braking down to 2. Each is flipped with Not, so each phase clears its
    ''' own flag and sets the next one.
    ''' </summary>
    Private engineT As Boolean = False, finState1 As Boolean = False, finState2 As Boolean = False
    ''' <summary>
    ''' Front passenger captured when the push starts, hidden once the speed reaches 32 and shown
    ''' again when the car is re-attached.
    ''' </summary>
    Private passenger As Ped

    ''' <summary>
    ''' Set after a swap to the hover car and cleared after a swap back. luces_tick shows the two
    ''' rear lights only while it is True.
    ''' </summary>
    Dim luz As Boolean = False

    ''' <summary>
    ''' Only myLight1 and myLight2 are given colour, intensity and range in the constructor and
    ''' placed in luces_tick.
    ''' </summary>
    Private myLight1 As New Light
    Private myLight2 As New Light
    Private myLight3 As New Light
    Private myLight4 As New Light
    Private myLight5 As New Light

    Public Sub New()
        BindKey(convertHover, AddressOf SpawnFlyCar)
        BindKey(convertNotHover, AddressOf SpawnCar)
        BindConsoleCommand("D", AddressOf CarCommand, "[number]")
        ' Tick period in milliseconds. Every countdown subtracts Me.Interval, so changing this
        ' value changes how many ticks each 10 or 50 lasts.
        Me.Interval = 10
        soundID2 = GTA.Native.Function.Call(Of Integer)("GET_SOUND_ID")

        ' The alpha of 100 and low RGB values give a dim warm light with a short range of 0.6.
        ' myLight2 repeats the same settings for the other side.
        myLight1.Color = Color.FromArgb(100, 70, 50, 30)
        myLight1.Intensity = 800
        myLight1.Range = 0.6


        myLight2.Color = Color.FromArgb(100, 70, 50, 30)
        myLight2.Intensity = 800
        myLight2.Range = 0.6
    End Sub

    ''' <summary>
    ''' Handles the console command D with a number: it spawns that variant about 4 units from the
    ''' player, removes extra 1, and warps the player into the driver seat.
    ''' </summary>
    Private Sub CarCommand(Parameter As GTA.ParameterCollection)
        Dim Model As Model
        ' Only 1 to 4 are mapped. For any other number no Case matches and Model keeps its default
        ' value when it reaches CreateVehicle.
        Select Case Parameter.ToInteger(0)
            Case 1
                Model = delorean1Model
                Exit Select
            Case 2
                Model = delorean2Model
                Exit Select
            Case 3
                Model = delorean3Model
                Exit Select
            Case 4
                Model = delorean3rrModel
                Exit Select
        End Select
        ' Around(4) picks a point about 4 units from the player, so the car does not spawn on top
        ' of the character.
        Dim nv As Vehicle = World.CreateVehicle(Model, Player.Character.Position.Around(4))
        If Exists(nv) Then
            GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", nv, 1, True)
            Player.Character.WarpIntoVehicle(nv, VehicleSeat.Driver)

            ' Releasing the script's hold on the vehicle lets the game manage it like any other
            ' car once the player leaves it.
            nv.NoLongerNeeded()

            ' The 3rr car starts with an empty tank and the engine off. trainEngine_tick sets both
            ' to running at 32 and back to this state when braking ends.
            If nv.Model = delorean3rrModel Then
                nv.PetrolTankHealth = 0
                nv.EngineRunning = False
            End If

        End If
    End Sub


    ''' <summary>
    ''' Bound to convertHover. It replaces a delorean_2 the player is driving with a BTTF2H car that
    ''' keeps the old car's position, speed, colour, dirt and front passenger, then plays the hover
    ''' sound, particles and door animation.
    ''' </summary>
    Sub SpawnFlyCar()
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2Model) Then
                ' All state is captured before the swap because oldcar is deleted further down.
                Dim oldcar As Vehicle = Player.Character.CurrentVehicle
                Dim oldpos As Vector3 = Player.Character.CurrentVehicle.Position
                Dim oldSpeed As Double = Player.Character.CurrentVehicle.Speed
                Dim oldcolor As ColorIndex = Player.Character.CurrentVehicle.Color
                Dim oldDirty As Double = Player.Character.CurrentVehicle.Dirtyness
                Dim oldPassenger As Ped = Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront)
                ' The new car is created 100 units above the player and is moved to oldpos only
                ' after oldcar has been deleted.
                Dim newcar As Vehicle = World.CreateVehicle("BTTF2H", Player.Character.Position + Vector3.WorldUp * 100)

                ' The passenger is given the warp task before Exists(newcar) is checked.
                If Exists(oldPassenger) Then
                    oldPassenger.Task.WarpIntoVehicle(newcar, VehicleSeat.RightFront)
                End If
                If Exists(newcar) = True Then
                    newcar.NoLongerNeeded()
                    ' CurrentVehicle is still the old car here, so its rotation is copied over.
                    newcar.Rotation = Player.Character.CurrentVehicle.Rotation

                    ' Wait(1) yields once to the game before the old car is deleted.
                    Wait(1)
                    oldcar.Delete()

                    newcar.PlaceOnGroundProperly()
                    newcar.Position = oldpos
                    newcar.Speed = oldSpeed
                    newcar.Color = oldcolor
                    newcar.Dirtyness = oldDirty
                    My.Computer.Audio.Play(".\Scripts\sound\HoverOn.wav")
                    ' After this warp, Player.Character.CurrentVehicle refers to newcar, so the
                    ' particle, force and door calls below act on the new car.
                    Player.Character.WarpIntoVehicle(newcar, VehicleSeat.Driver)


                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", newcar, 5, True)


                    GTA.Native.Function.Call("OPEN_CAR_DOOR", newcar, 3)

                    GTA.Native.Function.Call("SET_CAR_ENGINE_ON", newcar, 1, 1)
                    ' Four corner offsets, with x at plus or minus 0.75 and y at 1.2 or -1.3, each
                    ' started twice, all 0.55 below the car's origin.
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, 0.75, 1.2, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, -0.75, 1.2, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, 0.75, -1.3, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, -0.75, -1.3, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, 0.75, 1.2, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, -0.75, 1.2, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, 0.75, -1.3, -0.55, -90.0, 90.0, 90.0, 3.0)
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "bang_dusty", Player.Character.CurrentVehicle, -0.75, -1.3, -0.55, -90.0, 90.0, 90.0, 3.0)

                    ' A single dry ice effect under the centre of the car at a small scale of 0.4.
                    GTA.Native.Function.Call("START_PTFX_ON_VEH", "ambient_dry_ice", Player.Character.CurrentVehicle, 0, 0, -0.55, 0, 0, 0, 0.4)
                    GTA.Native.Function.Call("DRAW_LIGHT_WITH_RANGE", 0.35, -2.3, 0.47, 255, 255, 255, 10, 70)

                    ' Turns on the rear lights drawn by luces_tick while the car is moving.
                    luz = True

                End If
                ' This and the door loop sit outside the Exists(newcar) block, so they act on
                ' whatever car the player is in even if the new car was not created.
                Player.Character.CurrentVehicle.ApplyForce(Vector3.WorldUp * 3)
                Dim a As Double

                ' a takes 0, 0.065 and so on up to 0.975, which is 16 steps, so doors 2 and 3 go
                ' from an angle of 25 to about 24.03, with a Wait(1) between steps.
                For a = 0 To 1 Step 0.065
                    GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 2, True, 25 - a)
                    GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 3, True, 25 - a)
                    Wait(1)

                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs every tick and keeps the two rear lights attached to the moving hover car, drawing a
    ''' corona at each light while both are on.
    ''' </summary>
    Private Sub luces_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        Dim lpos1 As Vector3
        Dim lpos2 As Vector3

        ' AndAlso short-circuits, so CurrentVehicle.Speed is read only when the character is in a
        ' vehicle.
        If luz = True AndAlso Player.Character.IsInVehicle AndAlso Player.Character.CurrentVehicle.Speed > 0 Then
            myLight1.Enabled = True
            myLight2.Enabled = True

            ' The offsets are in the car's own space, at 0.38 either side of centre and 2.2 behind
            ' it, so the lights follow the car's rotation.
            lpos1 = Player.Character.CurrentVehicle.GetOffsetPosition(New Vector3(0.38, -2.2, 0.5))
            lpos2 = Player.Character.CurrentVehicle.GetOffsetPosition(New Vector3(-0.38, -2.2, 0.5))

            myLight1.Position = lpos1
            myLight2.Position = lpos2

        Else
            myLight1.Enabled = False
            myLight2.Enabled = False
        End If

        ' Both lights are enabled and disabled together, so the coronas are drawn on every tick
        ' the lights are on.
        If myLight1.Enabled = True AndAlso myLight2.Enabled = True Then


            GTA.Native.Function.Call("DRAW_CORONA", myLight1.Position.X, myLight1.Position.Y, myLight1.Position.Z, 60.5F, 0, 0, 50, 50, 50)

            GTA.Native.Function.Call("DRAW_CORONA", myLight2.Position.X, myLight2.Position.Y, myLight2.Position.Z, 60.5F, 0, 0, 50, 50, 50)

        End If
    End Sub

    ''' <summary>
    ''' Bound to convertNotHover. It reverses SpawnFlyCar and swaps a delorean_2h for a BTTF2 car
    ''' carrying over the same state, with the door animation played before the swap.
    ''' </summary>
    Sub SpawnCar()
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Then
                My.Computer.Audio.Play(".\Scripts\sound\HoverOff.wav")
                Dim a As Double

                ' 16 steps with a from 0 to 0.975, so doors 2 and 3 move from angle 0 to about
                ' 0.98.
                For a = 0 To 1 Step 0.065
                    GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 2, True, 0 + a)
                    GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 3, True, 0 + a)
                    Wait(1)
                Next
                ' State is read only after the door loop, so any speed change during the 16 waits
                ' is carried over.
                Dim oldcar As Vehicle = Player.Character.CurrentVehicle
                Dim oldpos As Vector3 = Player.Character.CurrentVehicle.Position
                Dim oldSpeed As Double = Player.Character.CurrentVehicle.Speed
                Dim oldcolor As ColorIndex = Player.Character.CurrentVehicle.Color
                Dim oldDirty As Double = Player.Character.CurrentVehicle.Dirtyness
                Dim oldPassenger As Ped = Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront)
                ' Created 100 units above the player, as in SpawnFlyCar, and placed at oldpos
                ' after oldcar is deleted.
                Dim newcar As Vehicle = World.CreateVehicle("BTTF2", Player.Character.Position + Vector3.WorldUp * 100)

                If Exists(newcar) = True Then
                    newcar.NoLongerNeeded()
                    newcar.Rotation = Player.Character.CurrentVehicle.Rotation
                    If Exists(oldPassenger) Then
                        oldPassenger.Task.WarpIntoVehicle(newcar, VehicleSeat.RightFront)
                    End If
                    Wait(1)
                    oldcar.Delete()

                    newcar.PlaceOnGroundProperly()
                    newcar.Position = oldpos
                    newcar.Speed = oldSpeed
                    newcar.Color = oldcolor
                    newcar.Dirtyness = oldDirty
                    Player.Character.WarpIntoVehicle(newcar, VehicleSeat.Driver)
                    ' Removes extra 1, as CarCommand does for a spawned car.
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", newcar, 1, True)
                    GTA.Native.Function.Call("SET_CAR_ENGINE_ON", newcar, 1, 1)
                    ' Turns the rear lights off for the ground car.
                    luz = False
                Else
                    ' Reached only when the new car could not be created: the player stays in the
                    ' hover car, the doors move to about 24, and the extras chain is toggled with
                    ' a 50 ms start.
                    My.Computer.Audio.Play(".\Scripts\sound\HoverOff.wav")

                    For a = 0 To 1 Step 0.065
                        GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 2, True, 25 - a)
                        GTA.Native.Function.Call("CONTROL_CAR_DOOR", Player.Character.CurrentVehicle, 3, True, 25 - a)
                        Wait(1)
                    Next
                    bEffectRunning = Not bEffectRunning

                    If bEffectRunning = True Then
                        timeRestart = 50
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every KeyDown handler in the class runs for each key. This one acts only on turboKey in
    ''' delorean_2 or delorean_2h, and starts the turbo with two small flames, a 400 ms pause, then
    ''' two larger flames, a sound and a forward push.
    ''' </summary>
    Private Sub Turbo_keyDown(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Or (Player.Character.CurrentVehicle.Model = delorean2Model) Then
                If e.Key = turboKey Then
                    ' Key release flips turboOn back in Turbo_keyUp, so a normal press and release
                    ' starts the turbo and then stops it.
                    turboOn = Not turboOn
                    If turboOn Then
                        timeReset = 0

                        My.Computer.Audio.Play(".\Scripts\sound\turbo.wav")

                        ' Scale 1.0 flames at 0.35 either side of the rear, 2.2 behind the centre.
                        ' The handles are kept for STOP_PTFX.
                        turbo1 = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "weap_rocket_player", Player.Character.CurrentVehicle, -0.35, -2.2, 0.47, 0, 0, 0, 1.0)
                        turbo2 = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "weap_rocket_player", Player.Character.CurrentVehicle, 0.35, -2.2, 0.47, 0, 0, 0, 1.0)

                        ' The handler holds for 400 ms between the small and large flames.
                        Wait(400)

                        My.Computer.Audio.Play(".\Scripts\sound\Explosion_Ultra_Bass.wav")
                        GTA.Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", soundID2, "VEHICLES_AMBIENT_JETS_AFTERBURNER", Player.Character.CurrentVehicle)

                        ' Larger flames at scale 3.5, set 0.1 further back than the first pair.
                        turbo3 = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "weap_rocket_player", Player.Character.CurrentVehicle, -0.35, -2.3, 0.47, 0, 0, 0, 3.5)
                        turbo4 = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "weap_rocket_player", Player.Character.CurrentVehicle, 0.35, -2.3, 0.47, 0, 0, 0, 3.5)

                        ' Direction is the car's heading, so the push of 5 is along the way it
                        ' faces.
                        Player.Character.CurrentVehicle.ApplyForce(Player.Character.CurrentVehicle.Direction * 5)
                        If turboOn = True Then
                            ' Arms Turbo_tick: 10 minus an Interval of 10 reaches 0 on the next
                            ' tick.
                            timeReset = 10

                        End If

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the turbo is on, it adds 1 to the car's speed each time timeReset runs out and re-arms
    ''' it with 10.
    ''' </summary>
    Private Sub Turbo_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If turboOn = True AndAlso Exists(Player.Character.CurrentVehicle) = True Then
            If Player.Character.CurrentVehicle.Model = delorean2hModel Or Player.Character.CurrentVehicle.Model = delorean2Model Then
                If timeReset > 0 Then
                    timeReset -= Me.Interval

                    ' Trace: timeReset 10 becomes 0, Speed rises by 1 and timeReset returns to 10,
                    ' so with Interval 10 the speed rises by 1 on each tick.
                    If timeReset <= 0 Then
                        Player.Character.CurrentVehicle.Speed += 1
                        timeReset = 10

                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Ends the turbo when turboKey is released, stopping the four flames and the afterburner sound
    ''' and leaving the car unlocked.
    ''' </summary>
    Private Sub Turbo_keyUp(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyUp


        If turboOn = True AndAlso Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Or (Player.Character.CurrentVehicle.Model = delorean2Model) Then
                ' turboOn is True inside this block, so Not sets it to False and Turbo_tick stops
                ' adding speed.
                If e.Key = turboKey Then
                    turboOn = Not turboOn
                    ' Each handle started in Turbo_keyDown is passed to STOP_PTFX, and each field
                    ' then receives the call's return value.
                    turbo1 = GTA.Native.Function.Call(Of Integer)("STOP_PTFX", turbo1)
                    turbo2 = GTA.Native.Function.Call(Of Integer)("STOP_PTFX", turbo2)

                    turbo3 = GTA.Native.Function.Call(Of Integer)("STOP_PTFX", turbo3)
                    turbo4 = GTA.Native.Function.Call(Of Integer)("STOP_PTFX", turbo4)

                    GTA.Native.Function.Call("stop_sound", soundID2)
                    Player.Character.WillFlyThroughWindscreen = True
                    Player.Character.CurrentVehicle.DoorLock = DoorLock.None
                    ' timeReset is left at 10, so the next turbo start reassigns it anyway.
                    timeReset = 10
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' On GetOutDelorean in delorean_2h, it toggles the extras chain, resets every stage and
    ''' removes extras 6 to 9. When the chain is turned on, the first step is 500 ms away, ten times
    ''' the delay the other two handlers use.
    ''' </summary>
    Private Sub greenlights_keyDown(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Then
                If e.Key = GetOutDelorean Then
                    bEffectRunning = Not bEffectRunning
                    ' Shows the new state on screen, for example HOVER True.
                    Game.DisplayText("HOVER " & bEffectRunning.ToString())

                    timeRestart = 0

                    timeReset1 = 0
                    timeReset2 = 0
                    timeReset3 = 0
                    timeReset4 = 0
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 6, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 7, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 8, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 9, True)
                    ' greenlights_tick starts only from timeRestart, so timeReset1 to timeReset4
                    ' stay at 0 until it runs out.
                    If bEffectRunning = True Then
                        timeRestart = 500
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as greenlights_keyDown but on convertNotHover, with a 50 ms start. In the hover car,
    ''' SpawnCar also runs on this key.
    ''' </summary>
    Private Sub greenlights2_keyDown(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Then
                If e.Key = convertNotHover Then
                    bEffectRunning = Not bEffectRunning
                    Game.DisplayText("HOVER " & bEffectRunning.ToString())

                    timeRestart = 0

                    timeReset1 = 0
                    timeReset2 = 0
                    timeReset3 = 0
                    timeReset4 = 0
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 6, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 7, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 8, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 9, True)
                    If bEffectRunning = True Then
                        timeRestart = 50
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On release of convertHover in delorean_2h, it always sets the chain on rather than toggling
    ''' it, and restarts it with a 50 ms delay.
    ''' </summary>
    Private Sub greenlights_keyUp(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Exists(Player.Character.CurrentVehicle) = True Then
            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Then
                If e.Key = convertHover Then
                    bEffectRunning = True
                    Game.DisplayText("HOVER " & bEffectRunning.ToString())

                    timeRestart = 0

                    timeReset1 = 0
                    timeReset2 = 0
                    timeReset3 = 0
                    timeReset4 = 0
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 6, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 7, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 8, True)
                    GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 9, True)
                    If bEffectRunning = True Then
                        timeRestart = 50
                    End If
                    ' Holds the handler for 500 ms after restarting the chain.
                    Wait(500)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cycles extras 6 to 9 while bEffectRunning is set and the player is in delorean_2h. All four
    ''' are removed, then turned back on one at a time, then the cycle repeats.
    ''' </summary>
    Private Sub greenlights_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If (bEffectRunning = True) AndAlso (Exists(Player.Character.CurrentVehicle) = True) Then


            If (Player.Character.CurrentVehicle.Model = delorean2hModel) Then
                ' The stages are checked in order within one tick. A stage armed here is lowered
                ' once in the same tick, so it fires four ticks later. Trace: timeRestart fires at
                ' tick n, extras 6, 7, 8 and 9 come on at n+4, n+8, n+12 and n+16, and
                ' timeRestart, re-armed after its own check, fires again at n+21.
                If timeRestart > 0 Then
                    timeRestart -= Me.Interval

                    If timeRestart <= 0 Then
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 6, True)
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 7, True)
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 8, True)
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 9, True)

                        ' Passing False as the last argument to TURN_OFF_VEHICLE_EXTRA turns an
                        ' extra back on. Stage 1 starts the run that turns on 6, 7, 8 and 9 in
                        ' turn.
                        timeReset1 = 50
                    End If

                End If

                ' Each stage lowers its counter only while it is positive, so a stage at 0 stays
                ' idle until the one before arms it.
                If timeReset1 > 0 Then
                    timeReset1 -= Me.Interval

                    If timeReset1 <= 0 Then
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 6, False)


                        timeReset2 = 50
                    End If

                End If

                If timeReset2 > 0 Then
                    timeReset2 -= Me.Interval

                    If timeReset2 <= 0 Then
                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 7, False)


                        timeReset3 = 50
                    End If

                End If

                If timeReset3 > 0 Then
                    timeReset3 -= Me.Interval

                    If timeReset3 <= 0 Then

                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 8, False)


                        timeReset4 = 50
                    End If

                End If
                If timeReset4 > 0 Then
                    timeReset4 -= Me.Interval

                    If timeReset4 <= 0 Then

                        GTA.Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 9, False)


                        ' Closes the loop by arming timeRestart. If the flag clears or the player
                        ' leaves the car, the counters keep their values and resume from there.
                        timeRestart = 50
                    End If

                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Key handling for delorean_3rr. CenterAndPush attaches the car to a hidden train, SpawnTrain
    ''' adds a pushing train behind it, and X removes all trains.
    ''' </summary>
    Private Sub AttachTrain_keyDown(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Player.Character.IsInVehicle Then
            If Player.Character.CurrentVehicle.Model = delorean3rrModel Then

                If e.Key = CenterAndPush Then
                    ' Clears every existing train so that only the trains created here remain in
                    ' play.
                    GTA.Native.Function.Call("DELETE_ALL_TRAINS")
                    invisibleTrain = World.CreateMissionTrain(Player.Character.CurrentVehicle.Position)
                    If Exists(invisibleTrain) Then

                        invisibleTrain.Visible = False

                        GTA.Native.Function.Call("SET_CAR_COLLISION", invisibleTrain, False)
                        ' Carriages 1 and 2 are written into codo1 and codo2 and then read back as
                        ' vehicles.
                        GTA.Native.Function.Call("GET_TRAIN_CARRIAGE", invisibleTrain, 1, codo1)
                        GTA.Native.Function.Call("GET_TRAIN_CARRIAGE", invisibleTrain, 2, codo2)
                        ' carriage1 is kept hidden rather than deleted because SpawnTrain later
                        ' uses its position as the spawn point for the pushing train.
                        carriage1 = codo1
                        carriage2 = codo2

                        If Exists(carriage1) Then
                            carriage1.Visible = False
                        End If
                        If Exists(carriage2) Then
                            carriage2.Delete()
                        End If
                        Wait(100)

                        myDel = Player.Character.CurrentVehicle
                        ' Attaches the player's car to the hidden train at offsets 0, 6.5 and
                        ' -0.4, with collision turned back on for the car.
                        GTA.Native.Function.Call("ATTACH_CAR_TO_CAR", myDel, invisibleTrain, False, 0, 6.5, -0.4F, 0, 0, 0)
                        GTA.Native.Function.Call("SET_CAR_COLLISION", myDel, True)
                        myDel.PlaceOnGroundProperly()
                    End If
                End If

                ' Requires carriage1, so SpawnTrain has effect only after CenterAndPush has
                ' attached the car.
                If Exists(carriage1) = True AndAlso Exists(Player.Character.CurrentVehicle) = True AndAlso e.Key = SpawnTrain Then
                    myTrain = World.CreateMissionTrain(carriage1.Position)

                    ' The hidden carriage is removed only once the pushing train exists at its
                    ' place.
                    If Exists(myTrain) Then
                        carriage1.Delete()
                    End If

                    Wait(100)

                    ' Carriage 2 of the pushing train is removed.
                    GTA.Native.Function.Call("GET_TRAIN_CARRIAGE", myTrain, 2, codo0)
                    machine = codo0
                    If Exists(machine) Then
                        machine.Delete()
                    End If

                    ' Both the native train speed and the Speed property start at 1.0.
                    GTA.Native.Function.Call("SET_TRAIN_SPEED", myTrain, 1.0F)
                    myTrain.Speed = 1.0F

                    ' Puts timeReset at 0, the value trainEngine_tick waits for before the push
                    ' starts.
                    timeReset = 0
                End If
                ' Keys.X is fixed here and is not read from the settings.
                If e.Key = Keys.X Then
                    GTA.Native.Function.Call("DELETE_ALL_TRAINS")
                End If


            End If
        End If
    End Sub

    ''' <summary>
    ''' Drives the train sequence in phases: start when the pushing train touches the car,
    ''' accelerate to 32, release the car, re-attach it to a new hidden train at 30, then brake to
    ''' 2.
    ''' </summary>
    Private Sub trainEngine_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        ' Start condition: timeReset at 0 from SpawnTrain, both trains present, and the pushing
        ' train touching the car.
        If timeReset = 0 AndAlso Exists(invisibleTrain) AndAlso Exists(myTrain) AndAlso myTrain.isTouching(myDel) Then
            passenger = Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront)

            ' Turned off for the push phase. Turbo_keyUp is another place that sets it to True.
            Player.Character.WillFlyThroughWindscreen = False

            invisibleTrain.Speed = 1.0F
            Wait(100)
            myTrain.Speed = 1.0F
            ' Setting timeReset to 10 keeps this start block from running again, and the
            ' acceleration block requires it to be above 0.
            timeReset = 10
            engineT = Not engineT
        End If
        If engineT AndAlso Exists(invisibleTrain) AndAlso Exists(myTrain) AndAlso Exists(myDel) AndAlso timeReset > 0 Then
            invisibleTrain.Speed += 0.1
            ' Each tick the carrier gains 0.1 and the pusher runs 0.09 ahead of it, while the car
            ' is matched to the carrier. From 1.0 it takes 310 ticks to reach 32.
            myTrain.Speed = invisibleTrain.Speed + 0.09
            myDel.Speed = invisibleTrain.Speed
        End If
        ' At 32 the car gets fuel and a running engine, the passenger is hidden, and the carrier
        ' train is deleted, which leaves the car free. The flags then move to finState1.
        If engineT AndAlso Exists(invisibleTrain) AndAlso invisibleTrain.Speed >= 32.0 Then
            If Exists(myDel) Then
                myDel.PetrolTankHealth = 100
                myDel.EngineRunning = True
            End If

            If Exists(passenger) Then
                passenger.Visible = False
            End If
            ' The handler holds for 1000 ms before checking whether the car has stopped.
            Wait(1000)

            If myDel.Speed = 0 Then
                invisibleTrain.Speed = 0.0F
            End If

            ' With collision off, the pushing train no longer interacts with the car.
            GTA.Native.Function.Call("SET_CAR_COLLISION", myTrain, False)
            invisibleTrain.Delete()

            finState1 = Not finState1
            engineT = Not engineT

        End If
        ' Runs once the released car is moving faster than 2. It rebuilds a hidden carrier at the
        ' car, re-attaches the car at the same offsets as before, and sets the train to 30.
        If finState1 AndAlso myDel.Speed > 2.0 Then
            GTA.Native.Function.Call("DELETE_ALL_TRAINS")
            Wait(100)
            ' The new hidden train is created at the player's current vehicle.
            invisibleTrain = World.CreateMissionTrain(Player.Character.CurrentVehicle.Position)

            If Exists(passenger) Then
                passenger.Visible = True
            End If

            If Exists(invisibleTrain) Then

                invisibleTrain.Visible = False

                GTA.Native.Function.Call("SET_CAR_COLLISION", invisibleTrain, False)
                GTA.Native.Function.Call("GET_TRAIN_CARRIAGE", invisibleTrain, 1, codo1)
                GTA.Native.Function.Call("GET_TRAIN_CARRIAGE", invisibleTrain, 2, codo2)
                carriage1 = codo1
                carriage2 = codo2

                If Exists(carriage1) Then
                    ' Both carriages are deleted here, unlike the first attach, because no pushing
                    ' train is spawned from carriage1 in this phase.
                    carriage1.Delete()
                End If
                If Exists(carriage2) Then
                    carriage2.Delete()
                End If

                GTA.Native.Function.Call("ATTACH_CAR_TO_CAR", myDel, invisibleTrain, False, 0, 6.5, -0.4F, 0, 0, 0)
                GTA.Native.Function.Call("SET_CAR_COLLISION", myDel, True)
                myDel.PlaceOnGroundProperly()
            End If
            ' Braking then lowers the speed from this value of 30.
            GTA.Native.Function.Call("SET_TRAIN_SPEED", invisibleTrain, 30.0F)
            invisibleTrain.Speed = 30.0F
            Wait(2000)

            ' finState1 is cleared so this block runs once, and braking begins on the following
            ' ticks.
            finState1 = Not finState1
            finState2 = Not finState2


        End If
        ' Braking removes 0.2 per tick from 30 down to 2, which is about 140 ticks, and the car's
        ' speed is matched to the train's.
        If finState2 AndAlso invisibleTrain.Speed > 2.0 Then
            invisibleTrain.Speed -= 0.2
            myDel.Speed = invisibleTrain.Speed
        End If
        ' Once braking has stopped at 2, this ends the sequence and puts the tank and engine back to
        ' the disabled state CarCommand gives delorean_3rr.
        If finState2 AndAlso invisibleTrain.Speed <= 2.0 Then
            finState2 = Not finState2
            GTA.Native.Function.Call("DELETE_ALL_TRAINS")
            myDel.PetrolTankHealth = 0
            myDel.EngineRunning = False
        End If
    End Sub

End Class
