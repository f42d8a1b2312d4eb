' Adds vehicle effects driven by two numeric-keypad hotkeys and a 10 ms tick. The plus key toggles
' circuitOn, which gates every tick branch. The minus key toggles bSOn and, when switching it on,
' plays a short smoke-and-sound sequence. While circuitOn holds, each tick switches vehicle extras
' and restarts spark and flame effects according to speed. Once bSOn is also set and speed reaches
' 32, the tick hides the passenger, locks the doors, saves the colour and sets stateFin. A later
' tick with the car moving then runs a long blocking sequence of smoke, colour changes, dirt
' fading and repair, and finally clears stateFin.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Public Class BlueCoils
    Inherits Script

    ''' <summary>
    ''' Set by the plus key. Every tick branch, including the pending restore sequence, is skipped
    ''' while it is False, so turning it off also holds a pending stateFin until it is turned on
    ''' again.
    ''' </summary>
    Dim circuitOn As Boolean = False
    ''' <summary>
    ''' Toggled by the minus key and cleared by the tick once the speed-32 trigger fires, so each
    ''' trigger needs a fresh press.
    ''' </summary>
    Dim bSOn As Boolean = False
    Dim bSFusionOn As Boolean = False
    Dim myTapa As Vehicle

    ''' <summary>
    ''' Particle handles returned by START_PTFX_ON_VEH. The tick stops 1 to 10 before restarting
    ''' them, 11 to 13 live only within the minus-key handler, and 14 to 17 span the restore
    ''' sequence.
    ''' </summary>
    Dim myFX1, myFX2, myFX3, myFX4, myFX5 As Integer
    Dim myFX6, myFX7, myFX8, myFX9, myFX10 As Integer
    Dim myFX11, myFX12, myFX13 As Integer
    Dim myFX14, myFX15, myFX16, myFX17 As Integer
    Dim myextra As Vehicle
    ''' <summary>
    ''' Millisecond counter advanced by Interval on each tick and wrapped to 0 once it passes 2000,
    ''' so it never exceeds 2010.
    ''' </summary>
    Dim timeCont As Short
    ''' <summary>
    ''' Acts as a flag: 1.0 means the trigger has fired and the restore sequence is pending. It is
    ''' only ever assigned exactly 1.0 or 0.0, so the Single equality test is exact.
    ''' </summary>
    Dim stateFin As Single
    ''' <summary>
    ''' Right-front occupant, captured in the above-29.5 branch. It may not exist, hence the Exists
    ''' checks before each use.
    ''' </summary>
    Dim passenger As Ped
    ''' <summary>
    ''' Colour saved at the trigger and written back at the end of the restore sequence, after the
    ''' interim colour changes.
    ''' </summary>
    Dim tmpColor As ColorIndex

    Public Sub New()
        ' The tick handler runs about every 10 ms, and timeCont counts in these same units.
        Interval = 10
        ' Applies proofing to the player character with only the second flag set.
        Player.Character.MakeProofTo(False, True, False, False, False)
        timeCont = 0
    End Sub

    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        ' Shows the text for time milliseconds through the native, using the literal "STRING"
        ' label.
        [Function].Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

    ''' <summary>
    ''' Reacts on key release. Only switching on shows READY; switching off is silent.
    ''' </summary>
    Private Sub Circuit_keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Exists(Player.Character.CurrentVehicle) Then
            If (e.Key = Keys.Add) Then
                circuitOn = Not circuitOn
                If circuitOn Then
                    msg("READY", 1000)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reacts on key press rather than release, unlike the plus key.
    ''' </summary>
    Private Sub MrFusion_keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If Exists(Player.Character.CurrentVehicle) Then
            If (e.Key = Keys.Subtract) Then
                bSOn = Not bSOn
                If bSOn Then
                    ' Turns collision back on, which the trigger path may have switched off when
                    ' the car stood still.
                    [Function].Call("SET_CAR_COLLISION", Player.Character.CurrentVehicle, True)
                    ' Three smoke effects at the same offset, each rotated 90 degrees about a
                    ' different axis. They are stopped after the wait below.
                    myFX11 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "smoke_filled_car", Player.Character.CurrentVehicle, 0, -1.63, 0.73, 0, 0, 90D, 0.25)
                    myFX12 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "smoke_filled_car", Player.Character.CurrentVehicle, 0, -1.63, 0.73, 0, 90D, 0, 0.25)
                    myFX13 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "smoke_filled_car", Player.Character.CurrentVehicle, 0, -1.63, 0.73, 90D, 0, 0, 0.25)
                    myTapa = [Function].Call(Of Vehicle)("OPEN_CAR_DOOR", Player.Character.CurrentVehicle, 5)
                    ' Audio.Play defaults to background mode, so the sound keeps playing while
                    ' Wait holds the door open and the smoke running. The path is resolved against
                    ' the working directory.
                    My.Computer.Audio.Play(".\Scripts\sound\MrFusion.wav")
                    ' Blocks this handler for 2.8 seconds, so the door shut, the effect stops and
                    ' the dirt reset all happen after it.
                    Wait(2800)
                    myTapa = [Function].Call(Of Vehicle)("SHUT_CAR_DOOR", Player.Character.CurrentVehicle, 5)
                    [Function].Call("STOP_PTFX", myFX11)
                    [Function].Call("STOP_PTFX", myFX12)
                    [Function].Call("STOP_PTFX", myFX13)
                    [Function].Call("SET_VEHICLE_DIRT_LEVEL", Player.Character.CurrentVehicle, 0.0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Speed bands while circuitOn is set: below 29.5, extras 1 and 5 get True; below 20, effects 6
    ''' to 10 are stopped; above 29.5, effects 1 to 10 are restarted on every fifth tick. At exactly
    ''' 29.5 neither extras branch runs. Between 20 and 29.5, running effects are left as they are.
    ''' </summary>
    Private Sub spark_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Tick
        If circuitOn Then
            If Exists(Player.Character.CurrentVehicle) Then
                If circuitOn Then
                    If Player.Character.CurrentVehicle.Speed < 29.5 Then
                        myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 1, True)
                        myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 5, True)
                    End If
                End If
                If circuitOn Then
                    If Player.Character.CurrentVehicle.Speed < 20.0 Then
                        [Function].Call("STOP_PTFX", myFX6)
                        [Function].Call("STOP_PTFX", myFX7)
                        [Function].Call("STOP_PTFX", myFX8)
                        [Function].Call("STOP_PTFX", myFX9)
                        [Function].Call("STOP_PTFX", myFX10)
                    End If
                End If

                If circuitOn Then
                    If Player.Character.CurrentVehicle.Speed > 29.5 Then
                        ' The third argument is 0 times a ratio, so it is 0 at every speed, where
                        ' the low-speed branch passes True.
                        myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 1, 0 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 5, 0 * (Player.Character.CurrentVehicle.Speed / 29.5))

                        passenger = Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.RightFront)
                        ' timeCont moves in steps of 10, so it hits a multiple of 50 on every
                        ' fifth handler call. Effects are stopped and restarted only on those
                        ' calls.
                        If (timeCont Mod 50 = 0) Then
                            [Function].Call("STOP_PTFX", myFX1)
                            [Function].Call("STOP_PTFX", myFX2)
                            [Function].Call("STOP_PTFX", myFX3)
                            [Function].Call("STOP_PTFX", myFX4)
                            [Function].Call("STOP_PTFX", myFX5)
                            [Function].Call("STOP_PTFX", myFX6)
                            [Function].Call("STOP_PTFX", myFX7)
                            [Function].Call("STOP_PTFX", myFX8)
                            [Function].Call("STOP_PTFX", myFX9)
                            [Function].Call("STOP_PTFX", myFX10)

                        ' Scale grows linearly with speed. 2 * speed / 29.5 gives 2.0 at 29.5 and
                        ' 4.0 at 59. myFX5 uses factor 5, giving 5.0 at 29.5.
                        myFX1 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_flies_sparked", Player.Character.CurrentVehicle, 0.8, 2.4, 0, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX2 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_flies_sparked", Player.Character.CurrentVehicle, -0.8, 2.4, 0, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX3 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_flies_sparked", Player.Character.CurrentVehicle, 0.4, 2.5, 0.35, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX4 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_flies_sparked", Player.Character.CurrentVehicle, -0.4, 2.5, 0.35, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX5 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_flies_sparked", Player.Character.CurrentVehicle, 0, 2.4, 0, 0D, -90D, 90D, 5 * (Player.Character.CurrentVehicle.Speed / 29.5))

                        ' Offsets of ±0.75 sideways and 1.0 or -1.5 lengthwise place four flame
                        ' effects symmetrically around the car, 0.55 below its origin.
                        myFX6 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "weap_molotov_flame", Player.Character.CurrentVehicle, 0.75, 1.0, -0.55, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX7 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "weap_molotov_flame", Player.Character.CurrentVehicle, -0.75, 1.0, -0.55, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX8 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "weap_molotov_flame", Player.Character.CurrentVehicle, 0.75, -1.5, -0.55, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX9 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "weap_molotov_flame", Player.Character.CurrentVehicle, -0.75, -1.5, -0.55, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        myFX10 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "col_electrical", Player.Character.CurrentVehicle, 0, 3.5, 0.35, -90D, 90D, 90D, 2 * (Player.Character.CurrentVehicle.Speed / 29.5))
                        End If

                    End If
                End If

                If circuitOn Then
                    If bSOn Then
                        ' Needs both hotkeys armed. Speed 32 or more also passed the 29.5 branch
                        ' this tick, so passenger is current.
                        If Player.Character.CurrentVehicle.Speed >= 32 Then
                            ' Set True here and back to False after the one-second wait. The
                            ' restore sequence sets it True again at its end.
                            Player.Character.WillFlyThroughWindscreen = True
                            If Exists(passenger) Then
                                passenger.Visible = False
                            End If
                            ' The car may slow during this wait, so the Speed = 0 check below
                            ' reads the speed after it.
                            Wait(1000)
                            ' Clearing bSOn keeps this branch from firing again on the next tick.
                            bSOn = Not bSOn
                            Player.Character.WillFlyThroughWindscreen = False
                            ' Lock value 4 stays in place until the restore sequence sets
                            ' DoorLock.None.
                            Player.Character.CurrentVehicle.DoorLock = 4
                            [Function].Call("STOP_PTFX", myFX6)
                            [Function].Call("STOP_PTFX", myFX7)
                            [Function].Call("STOP_PTFX", myFX8)
                            [Function].Call("STOP_PTFX", myFX9)
                            [Function].Call("STOP_PTFX", myFX10)
                            ' Collision is switched off only if the car stands still after the
                            ' wait. The restore sequence and the minus-key handler both switch it
                            ' back on.
                            If Player.Character.CurrentVehicle.Speed = 0 Then
                                [Function].Call("SET_CAR_COLLISION", Player.Character.CurrentVehicle, False)
                            End If


                            tmpColor = Player.Character.CurrentVehicle.Color
                            ' Hands over to the restore block below, which can start in this same
                            ' handler call.
                            stateFin = 1.0

                        End If
                    End If
                End If
            End If
        End If

        ' The restore sequence needs circuitOn, a current vehicle and speed above 0. Otherwise
        ' stateFin stays 1.0 and each later tick retries. The block spends about 18.8 seconds in
        ' Wait: 6, 4 and 3 seconds, then 29 waits of 200 ms.
        If circuitOn Then
            If stateFin = 1.0 Then
                If Exists(Player.Character.CurrentVehicle) AndAlso Player.Character.CurrentVehicle.Speed > 0 Then
                    myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 1, True)
                    myextra = [Function].Call(Of Vehicle)("TURN_OFF_VEHICLE_EXTRA", Player.Character.CurrentVehicle, 5, True)
                    If Exists(passenger) Then
                        passenger.Visible = True
                    End If
                    ' Dirt starts at 15.0, and the thirty 0.5 decrements below bring it to exactly
                    ' 0.0 by the end.
                    Player.Character.CurrentVehicle.Dirtyness = 15.0
                    [Function].Call("SET_CAR_COLLISION", Player.Character.CurrentVehicle, True)

                    ' First of five CHANGE_CAR_COLOUR calls. The saved tmpColor replaces them all
                    ' at the end.
                    [Function].Call("CHANGE_CAR_COLOUR", Player.Character.CurrentVehicle, 24, 0)
                    'boca de arriba
                    myFX14 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "veh_respray_smoke", Player.Character.CurrentVehicle, 0, 2.0, 0, 0, 0, 0, 0.4)
                    'boca de izquierda
                    myFX15 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "veh_respray_smoke", Player.Character.CurrentVehicle, 0, 2.0, 0, 0, 180, 0, 0.4)
                    'boca de derecha
                    myFX16 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "veh_respray_smoke", Player.Character.CurrentVehicle, 0, 2.0, 0, 0, 0.9, 0, 0.4)
                    'sal escape
                    myFX17 = [Function].Call(Of Integer)("START_PTFX_ON_VEH", "ambient_dry_ice", Player.Character.CurrentVehicle, 0, 2.0, 0, 0, 0.9, 0, 0.4)
                    ' Effects 14 to 17 keep running through every later wait and are stopped only
                    ' at the end.
                    Wait(6000)
                    'cuando termina impactado suelta como al final del escape del auto
                    [Function].Call("START_PTFX_ON_VEH", "shot_directed_steam", Player.Character.CurrentVehicle, -0.35, -1.7, 0.35, 77.5, 0, 0, 2.0)
                    ' The two steam effects mirror each other at ±0.35 sideways near the rear, and
                    ' their handles are not stored.
                    [Function].Call("START_PTFX_ON_VEH", "shot_directed_steam", Player.Character.CurrentVehicle, 0.35, -1.7, 0.35, 77.5, 0, 0, 2.0)
                    My.Computer.Audio.Play(".\Scripts\sound\vapor.wav")
                    Wait(4000)
                    My.Computer.Audio.Play(".\Scripts\sound\Plutonio.wav")

                    ' Engine off and health 0 last through the three-second wait and the fading.
                    ' Repair and Health = 100 near the end undo them.
                    Player.Character.CurrentVehicle.EngineRunning = False
                    Player.Character.CurrentVehicle.Health = 0
                    Wait(3000)

                    ' Each 0.5 step is followed by a 200 ms wait. Six steps fall around each
                    ' colour change, fading the dirt in time with the repaint.
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    'rojo
                    [Function].Call("CHANGE_CAR_COLOUR", Player.Character.CurrentVehicle, 12, 0)
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    'naranja
                    [Function].Call("CHANGE_CAR_COLOUR", Player.Character.CurrentVehicle, 4, 0)
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    'gris
                    [Function].Call("CHANGE_CAR_COLOUR", Player.Character.CurrentVehicle, 10, 0)
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    'dorado
                    [Function].Call("CHANGE_CAR_COLOUR", Player.Character.CurrentVehicle, 20, 0)
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5
                    Wait(200)
                    Player.Character.CurrentVehicle.Dirtyness -= 0.5


                    ' Writing tmpColor back undoes the five interim colours.
                    Player.Character.CurrentVehicle.Color = tmpColor
                    Player.Character.WillFlyThroughWindscreen = True
                    ' Repair runs before Health is assigned, so the explicit 100 is the final
                    ' value.
                    Player.Character.CurrentVehicle.Repair()
                    Player.Character.CurrentVehicle.Health = 100
                    [Function].Call("STOP_PTFX", myFX14)
                    [Function].Call("STOP_PTFX", myFX15)
                    [Function].Call("STOP_PTFX", myFX16)
                    [Function].Call("STOP_PTFX", myFX17)

                    ' Clearing stateFin ends the sequence, so it runs once per trigger.
                    stateFin = 0.0

                    ' Releases the lock set when the trigger fired.
                    Player.Character.CurrentVehicle.DoorLock = DoorLock.None
                End If
            End If
        End If
        ' Runs on every call, even when circuitOn is off or after long waits. The counter
        ' therefore advances one Interval per handler call, not per elapsed time.
        timeCont += Interval

        ' At the wrap, a call seeing 2000 passes the Mod 50 test and then resets the counter from
        ' 2010 to 0. The next call sees 0 and passes again, so two consecutive calls restart the
        ' effects.
        If timeCont > 2000 Then
            timeCont = 0
        End If
    End Sub

End Class
