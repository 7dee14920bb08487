' Runs a manual gearbox and a custom automatic for the player's vehicle. Key and joypad handlers
' move two shared counters, CURRENT_GEAR (0 or above, capped at GEAR_MAX) and VIRTUAL_GEAR (which
' can reach -1 for reverse). changeGear then brings those counters and the gear, RPM and GearForce
' values in the vehicle's memory into line. A shift needs two events in order: KeyDown only arms
' GEAR_SWITCHING, and the matching KeyUp performs the shift. With manual mode off, changeGear
' either hands over to improveAutomatic, which picks gears from per-gear RPM thresholds in GEARS,
' or copies the vehicle's gear byte back into CURRENT_GEAR. blockWheels and TractionControl write
' per-wheel values to simulate neutral, reverse, stalls and traction, and a mapping mode captures
' keys through the same handlers and saves them.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.IO
Partial Public Class IVMBGearbox
    Inherits Script
    ''' <summary>
    ''' Written to engineRPM and to offset 1672 right after an automatic downshift in
    ''' improveAutomatic.
    ''' </summary>
    Private GEAR_SWITCH_RPM As Single
    ''' <summary>
    ''' Set by KeyDown for the shift keys and cleared by the KeyUp or joypad press that shifts;
    ''' KeyUp ignores shift keys while it is False, so a release with no matching press does
    ''' nothing.
    ''' </summary>
    Private GEAR_SWITCHING As Boolean
    ''' <summary>
    ''' GUI_GEAR and GUI_SPEED get their text in changeGear; GUI_INFO gets its text in showInfo.
    ''' </summary>
    Private GUI_GEAR As DrawString
    Private GUI_SPEED As DrawString
    Private GUI_INFO As DrawString
    ''' <summary>
    ''' The key fields are compared against e.Key in the handlers; mapKey can overwrite them and
    ''' save writes them out.
    ''' </summary>
    Private KEY_GEAR_UP As Integer
    Private KEY_GEAR_DOWN As Integer
    Private KEY_TRACTION As Integer
    Private KEY_CUSTOM_AUTO As Integer
    Private KEY_AUTO_ENABLE As Integer
    Private KEY_GEAR_WHEEL As Boolean
    ''' <summary>
    ''' Joypad button numbers matched in joystick_ButtonDown.
    ''' </summary>
    Private KEY_GEAR_UP_JOY As Integer
    Private KEY_GEAR_DOWN_JOY As Integer
    Private KEY_GEAR_CLUTCH As Integer
    ''' <summary>
    ''' When True, Clutch reads KEY_GEAR_CLUTCH, and a KeyUp shift with damage enabled grinds unless
    ''' that key is held.
    ''' </summary>
    Private CLUTCH_ENABLED As Boolean
    Private HUD_LAST_VECTOR2 As Vector2
    Private HUD_DEBUG As Boolean
    Private HORN_SOUND As String
    Private last_RPM As Single
    Private GET_SET As Boolean
    Private HUD_RPM_Vector As Vector2
    Private HUD_GEAR_Vector As Vector2
    Private HUD_SPEED_Vector As Vector2
    Private RSIZE As Vector2
    Private GEAR_TUNE_1 As Single
    Private HUD_GEAR_DISPLAY As Boolean
    Private HUD_RPM_DISPLAY As Boolean
    Private HUD_SPEED_DISPLAY As Boolean
    Private HUD_GEAR_MPH As Boolean
    Private HUD_GEAR_COLOR1 As Integer()
    Private HUD_GEAR_COLOR2 As Integer()
    Private HUD_GEAR_COLOR3 As Integer()
    Private HUD_GEAR_COLOR4 As Integer()
    Private HUD_GEAR_COLOR5 As Integer()
    Private HUD_GEAR_COLOR6 As Integer()
    Private HUD_GEAR_RECT_W As Integer
    Private HUD_GEAR_RECT_H As Integer
    Private HUD_SPEED_RECT_W As Integer
    Private HUD_SPEED_RECT_H As Integer
    Private HUD_GEAR_EDGE As Boolean
    Private DECAY As Boolean
    Private INFO_ENABLED As Boolean
    Private calculating As Boolean
    Private startTime As Integer
    Private carCam As Camera
    Private prevCar As Vehicle
    Private GEAR_SOUND_DEFAULT As String
    Private HUD_GEAR_TEXT As String
    Private AUTO_HELPER As Boolean
    ''' <summary>
    ''' RPM threshold copied from GEARS for the current gear. improveAutomatic upshifts at or above
    ''' it, and manual neutral pins the RPM at 1 once it is reached.
    ''' </summary>
    Private AUTOMATIC_SHIFT_AT As Single
    ''' <summary>
    ''' improveAutomatic downshifts at or below this RPM.
    ''' </summary>
    Private AUTOMATIC_MIN_RPM As Single
    Private AUTOMATIC_MIN_RPM2 As Single
    ''' <summary>
    ''' Per-gear thresholds indexed by gear number; changeGear can use index 0 while
    ''' improveAutomatic only uses indexes from 1 up.
    ''' </summary>
    Private GEARS As Single()
    Private n_gear As Byte
    ''' <summary>
    ''' Upper bound for both gear counters in every handler and in the automatic.
    ''' </summary>
    Private GEAR_MAX As Integer
    Private GEAR_SWITCHES As Integer
    ''' <summary>
    ''' Timer value that improveAutomatic must pass before it tries another shift. With SHIFT_TIME
    ''' 500 and a shift at timer 2000 it becomes 2500, so the next shift waits until the timer is
    ''' above 2500.
    ''' </summary>
    Private LAST_TIME As Integer
    Private LAST_DIRECTION As Single
    Private IN_POS As Boolean
    ''' <summary>
    ''' Last CurrentGear byte seen by hookDefaultGearbox; a different byte starts the shift
    ''' animation and sound.
    ''' </summary>
    Private H_GEAR As Integer
    Private cnt As Integer
    Private SPEED_FONT As Integer
    Private GEAR_FONT As Integer
    ''' <summary>
    ''' Sound slots. gearSound uses soundID when no index is given and plays nothing while the slot
    ''' is -1; firstSound fills soundID and soundID2 from GET_SOUND_ID.
    ''' </summary>
    Private soundID As Integer
    Private soundID2 As Integer
    Private soundID3 As Integer
    Private FIRST_SOUND As Boolean
    Private isPlaying As Boolean
    ''' <summary>
    ''' Timer deadline set by showInfo as now plus INFO_TIME_DELAY.
    ''' </summary>
    Private INFO_TIME As Integer
    Private INFO_TIME_DELAY As Integer
    Private HUD_RECT_ALPHA As Integer
    ''' <summary>
    ''' ENGINE_OFF, ENGINE_ON_DELAY and ENGINE_BLOCK make up the stall state used by the damage
    ''' block in changeGear.
    ''' </summary>
    Private ENGINE_OFF As Boolean
    Private ENGINE_ON_DELAY As Integer
    Private ENGINE_BLOCK As Boolean
    Private WithEvents joystick As GtaJoypad
    Private GEAR_DAMAGE_SOUND As String
    Private MEM_ADDRESS As Integer
    Private SHIFT_TIME As Integer
    ''' <summary>
    ''' Upshift limits: with SUPER_CAR the rounded CurrentFrictionAmount is tested against
    ''' SHIFT_FRICTION, otherwise the float at offset 1924 is tested against SHIFT_FRICTION2.
    ''' </summary>
    Private SHIFT_FRICTION As Single
    Private SHIFT_FRICTION2 As Single
    Private SUPER_CAR As Boolean
    Private NEXT_GEAR As Integer
    ''' <summary>
    ''' True while the RPM is at or above AUTOMATIC_SHIFT_AT in improveAutomatic; cleared on a
    ''' downshift or when the RPM is between the two thresholds.
    ''' </summary>
    Private pMetal As Boolean
    Private animBank As String
    Private animName As String
    Private animTime As Single
    ''' <summary>
    ''' Timer deadline set by hookDefaultGearbox; once it passes, AnimateGearbox moves the held
    ''' animation on to time 1.2.
    ''' </summary>
    Private lShiftTime As Integer
    Private DAMAGE_ENABLED As Boolean
    Private SND_COUNT As Integer
    Private ANTI_LOCK As Boolean
    Private ANTI_LOCK_STRENGTH As Single
    ''' <summary>
    ''' CURRENT_GEAR is a Byte, so it cannot go negative. Reverse is shown by VIRTUAL_GEAR = -1 with
    ''' CURRENT_GEAR = 0, and neutral by both at 0, which is how changeGear picks the R and N
    ''' labels.
    ''' </summary>
    Public Shared CURRENT_GEAR As Byte = 0
    Public Shared VIRTUAL_GEAR As Integer = 0

    ''' <summary>
    ''' Shifts on the press alone, without checking GEAR_ENABLED, the clutch, damage or whether the
    ''' player is seated. Upward from reverse, the first press only moves VIRTUAL_GEAR to 0: R (0,
    ''' -1) goes to N (0, 0), then to first gear (1, 1).
    ''' </summary>
    Public Sub joystick_ButtonDown(ByVal button As Integer) Handles joystick.ButtonDown
        ' The captured button is stored, but there is no return, so the shift below still runs
        ' while mapping.
        If MAPPING_ON Then
            MAPPED_JOY = button
        End If
        Select Case button
            Case KEY_GEAR_UP_JOY
                ' In reverse VIRTUAL_GEAR is -1, so this press only brings it to neutral and
                ' leaves CURRENT_GEAR at 0.
                If VIRTUAL_GEAR >= 0 Then
                    CURRENT_GEAR += 1
                End If
                VIRTUAL_GEAR += 1
                ' As with the keyboard, both counters stop at GEAR_MAX.
                If CURRENT_GEAR > GEAR_MAX Then
                    CURRENT_GEAR = GEAR_MAX
                    VIRTUAL_GEAR = GEAR_MAX
                End If
                GEAR_SWITCHING = False
                gearSound("")
            ' The sound plays before the clamps, so it is heard even when already in reverse.
            ' Going down from first gear (1, 1) gives (0, 0), and a second press gives (0, -1).
            Case KEY_GEAR_DOWN_JOY
                gearSound("")
                GEAR_SWITCHING = False
                VIRTUAL_GEAR -= 1
                If VIRTUAL_GEAR <= -1 Then
                    VIRTUAL_GEAR = -1
                End If
                ' Returning at 0 keeps CURRENT_GEAR from being decremented; as a Byte, 0 minus 1
                ' would overflow on the conversion back.
                If CURRENT_GEAR <= 0 Then
                    CURRENT_GEAR = 0
                    Return
                End If
                CURRENT_GEAR -= 1
        End Select
    End Sub

    Public Sub ss2e(ByVal Axis As Single, ByVal State As Single)
    End Sub

    ''' <summary>
    ''' During mapping every key except Enter is captured and nothing else runs; Enter is left for
    ''' mapThisKey to confirm with. The shift keys only arm GEAR_SWITCHING here, and KeyUp does the
    ''' shift.
    ''' </summary>
    Private Sub IVMBGearbox_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If MAPPING_ON = True And e.Key <> Keys.Enter Then
            MAPPED_KEY = CInt(e.Key)
            Return
        End If
        Select Case e.Key
            Case KEY_TRACTION
                TRACTION_ON = Not TRACTION_ON
                showInfo("TRACTION ENABLED: " & TRACTION_ON)
            Case KEY_AUTO_ENABLE
                ' Both directions reload the INI and set VIRTUAL_GEAR to CURRENT_GEAR. Since
                ' CURRENT_GEAR is 0 or above, a reverse state of -1 does not survive the toggle.
                GEAR_ENABLED = Not GEAR_ENABLED
                If GEAR_ENABLED Then
                    loadINI()
                    showInfo("MANUAL GEARBOX ENABLED")
                    VIRTUAL_GEAR = CURRENT_GEAR
                Else
                    loadINI()
                    showInfo("MANUAL GEARBOX DISABLED")
                    VIRTUAL_GEAR = CURRENT_GEAR
                    If Player.Character.isSittingInVehicle Then
                        Dim Vehicle As Vehicle = Player.Character.CurrentVehicle
                        ' Releases any wheel hold that the manual neutral, reverse or stall
                        ' branches of changeGear left behind.
                        blockWheels(Vehicle.MemoryAddress, 0)
                    End If
                End If
            Case KEY_GEAR_UP
                GEAR_SWITCHING = True
            Case KEY_GEAR_DOWN
                GEAR_SWITCHING = True
        End Select
    End Sub
    ''' <summary>
    ''' Calls StopAndReleaseSound for slot 1 or 2, then stores a fresh id from GET_SOUND_ID in
    ''' soundID or soundID2. For any other index only the console line runs.
    ''' </summary>
    Sub firstSound(ByVal soundindex As Integer)
        If soundindex = 1 Then

            StopAndReleaseSound(1)
            soundID = Native.Function.Call(Of Integer)("GET_SOUND_ID")
        ElseIf soundindex = 2 Then
            StopAndReleaseSound(2)
            soundID2 = Native.Function.Call(Of Integer)("GET_SOUND_ID")

        ElseIf soundindex = 1 Then
            StopAndReleaseSound(1)
        ElseIf soundindex = 2 Then
            StopAndReleaseSound(2)

        End If
        Game.Console.Print("GOT: " & soundindex & " " & soundID)

    End Sub
    Sub StopAndReleaseSound(ByVal soundIndex As Integer)
        Dim SOUND_ID As Integer = -1
        If soundIndex = 1 Then
            SOUND_ID = soundID
        End If
        If soundIndex = 2 Then
            SOUND_ID = soundID2
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the player is seated, the clutch is enabled and KEY_GEAR_CLUTCH is
    ''' held; in every other case it returns False.
    ''' </summary>
    Public Function Clutch()
        If Player.Character.isSittingInVehicle And CLUTCH_ENABLED = True Then
            If Game.isKeyPressed(KEY_GEAR_CLUTCH) Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Manual mode flag: when True, KeyUp shifts and changeGear drives the gear byte; when False,
    ''' the automatic paths in changeGear run.
    ''' </summary>
    Private GEAR_ENABLED
    ''' <summary>
    ''' Performs shifts armed by KeyDown; nothing past the mapping capture runs unless the player is
    ''' seated. With DAMAGE_ENABLED, a shift fails and plays GEAR_DAMAGE_SOUND when engine health is
    ''' under 100 and a random roll from 0 to 100 lands above 50, or when the clutch is enabled but
    ''' not held.
    ''' </summary>
    Private Sub IVMBGearbox_KeyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If MAPPING_ON = True And e.Key <> Keys.Enter Then
            MAPPED_KEY = CInt(e.Key)
            Return
        End If
        If Not Player.Character.isSittingInVehicle Then
            Return
        End If
        Select Case e.Key
            Case KEY_GEAR_UP
                If Not GEAR_SWITCHING Or GEAR_ENABLED = False Then
                    Return
                End If
                ' The upshift clears GEAR_SWITCHING before the damage check, so a ground upshift
                ' uses up the press.
                GEAR_SWITCHING = False
                If DAMAGE_ENABLED AndAlso Player.Character.isSittingInVehicle Then
                    If (Player.Character.CurrentVehicle.EngineHealth < 100 And Common.getRandomIntegerInRange(0, 100) > 50) Or (CLUTCH_ENABLED = True And Clutch() = False) Then

                        gearSound(GEAR_DAMAGE_SOUND, soundID2)
                        Return
                    End If
                End If
                gearSound("")
                ' At GEAR_MAX the shift sound has already played; both counters are pinned and
                ' nothing increases. With GEAR_MAX 5 and CURRENT_GEAR 5, both stay at 5.
                If CURRENT_GEAR + 1 > GEAR_MAX Then
                    CURRENT_GEAR = GEAR_MAX
                    VIRTUAL_GEAR = GEAR_MAX
                    Return
                End If
                If VIRTUAL_GEAR >= 0 Then
                    CURRENT_GEAR += 1
                End If

                VIRTUAL_GEAR += 1

            Case KEY_GEAR_DOWN
                If Not GEAR_SWITCHING Or GEAR_ENABLED = False Then
                    Return
                End If
                ' Unlike the upshift, GEAR_SWITCHING here is cleared only after the damage check,
                ' so a ground downshift leaves it set.
                If DAMAGE_ENABLED AndAlso Player.Character.isSittingInVehicle Then
                    If (Player.Character.CurrentVehicle.EngineHealth < 100 And Common.getRandomIntegerInRange(0, 100) > 50) Or (CLUTCH_ENABLED = True And Clutch() = False) Then

                        gearSound(GEAR_DAMAGE_SOUND, soundID2)
                        Return
                    End If
                End If
                GEAR_SWITCHING = False
                gearSound("")
                ' Same floors as the joypad: VIRTUAL_GEAR stops at -1 (reverse) and CURRENT_GEAR
                ' at 0, with the return coming before the Byte decrement.
                VIRTUAL_GEAR -= 1
                If VIRTUAL_GEAR <= -1 Then
                    VIRTUAL_GEAR = -1

                End If
                If CURRENT_GEAR <= 0 Then

                    CURRENT_GEAR = 0
                    Return
                End If

                CURRENT_GEAR -= 1


                'FOR AUTO:
                '1 is start
                '0 is neutral
                'if D is pressed - reverse?

            Case Keys.D7

            ' Toggles on key release, and only while seated, because of the early return above.
            Case KEY_CUSTOM_AUTO
                toggleCustomAutomatic(Not AUTO_HELPER)
        End Select

    End Sub
    ''' <summary>
    ''' Writes gear as a byte at the CurrentGear offset; improveAutomatic shifts through this
    ''' method.
    ''' </summary>
    Public Sub setCurrentGear(ByVal address As Integer, ByVal gear As Integer)
        Functions.SetByte(CVehicle.VehicleOffset.CurrentGear, address, gear)
    End Sub
    Public Sub improveAutomatic()
        ' Runs only with the custom automatic on and manual mode off. It drives the CurrentGear byte,
        ' the one setCurrentGear writes, from RPM thresholds, then resyncs both gear counters at
        ' DETECT.
        If Player.Character.isSittingInVehicle = True And AUTO_HELPER = True And GEAR_ENABLED = False Then
            Dim Vehicle As GTA.Vehicle = Player.Character.CurrentVehicle

            ' Only the values 1 and -1 of _direction are singled out below: 1 blocks downshifts
            ' and puts gear 0 into first at DETECT, and -1 forces reverse at DETECT.
            Dim _direction = Functions.GetFloat(CVehicle.VehicleOffset.accPedal2, Vehicle.MemoryAddress)
            Dim CurrentRPM = Functions.GetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress)
            Dim CurrentGearForce = Functions.GetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress)
            Dim isOnWheels As Boolean = Player.Character.CurrentVehicle.isOnAllWheels
            Dim VERIFIER As Boolean
            Dim CurrentGear As Byte = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)

            ' The threshold follows the vehicle's own gear byte; byte 0 and bytes past the end of
            ' GEARS leave it unchanged. With six entries, byte 3 uses GEARS(3) and byte 6 keeps
            ' the old value.
            If GEARS.Length > CurrentGear And CurrentGear > 0 Then
                If AUTOMATIC_SHIFT_AT <> GEARS(CurrentGear) Then
                    AUTOMATIC_SHIFT_AT = GEARS(CurrentGear)
                End If
            End If

            If CURRENT_GEAR >= GEAR_MAX Then
                CURRENT_GEAR = GEAR_MAX

            End If

            If LAST_DIRECTION <> _direction Then
                LAST_DIRECTION = _direction
            End If
            ' GearForce strictly between 0.1 and 0.22 is treated as first gear. When the byte and
            ' CURRENT_GEAR differ, the last write leaves engineRPM at 0.1.
            If CurrentGearForce < 0.22 And CurrentGearForce > 0.1 And CURRENT_GEAR <> 0 Then    '1st GEAR

                If CurrentGear <> CURRENT_GEAR Then
                    If CurrentGear > CURRENT_GEAR And CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then
                        Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 1)
                    End If

                    Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 0.1)
                End If

                VERIFIER = True

            ElseIf CurrentGearForce >= 0.96 And CURRENT_GEAR <> 0 Then
                VERIFIER = True
                If CurrentGear <> CURRENT_GEAR Then
                    If CurrentGear > CURRENT_GEAR And CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then
                        Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 1)
                    End If
                    Functions.SetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress, CURRENT_GEAR)
                End If
            Else
                VERIFIER = False

            End If

            If CURRENT_GEAR >= GEAR_MAX Then
                CURRENT_GEAR = GEAR_MAX
            End If
            ' A match in either band forces GearForce to 1.
            If VERIFIER = True Then
                Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, 1)

            End If
            ' The friction value is parsed from its string form and rounded to 5 places. Infinity
            ' satisfies one of the two limit tests and becomes 0, while NaN passes both tests
            ' unchanged.
            Dim FRICTION = Single.Parse(Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, Vehicle.MemoryAddress))
            FRICTION = Math.Round(FRICTION, 5)
            If FRICTION >= Single.MaxValue Then
                FRICTION = 0
            End If
            If FRICTION <= Single.MinValue Then
                FRICTION = 0
            End If
            ' Upshifts require this byte at offset 3940 to be below 100.
            Dim Health As Integer = Functions.GetByte(3940, Vehicle.MemoryAddress)
            ' An upshift needs all of these: the timer past LAST_TIME, a gear below GEAR_MAX, more
            ' than 5 km/h, Health under 100 and all wheels on the ground. Failing the friction
            ' test jumps to DETECT without touching LAST_TIME, so it is tried again on the next
            ' pass.
            If CurrentRPM >= AUTOMATIC_SHIFT_AT Then

                pMetal = True
                If Common.getTimerA() > LAST_TIME Then
                    If CURRENT_GEAR + 1 <= GEAR_MAX Then


                        If CurrentRPM >= AUTOMATIC_SHIFT_AT And Player.Character.CurrentVehicle.Speed * 3.6 > 5 And Health < 100 And isOnWheels = True Then ' Upshifting
                            If SUPER_CAR = True And FRICTION > SHIFT_FRICTION Then
                                GoTo DETECT
                            End If

                            If SUPER_CAR = False And Functions.GetFloat(1924, Vehicle.MemoryAddress) > SHIFT_FRICTION2 Then
                                GoTo DETECT
                            End If
                            ' LAST_TIME is set before the damage roll, so a grind also waits
                            ' SHIFT_TIME before the next try.
                            LAST_TIME = Common.getTimerA() + SHIFT_TIME
                            If DAMAGE_ENABLED AndAlso Player.Character.isSittingInVehicle AndAlso (Player.Character.CurrentVehicle.EngineHealth < 100 And Common.getRandomIntegerInRange(0, 100) > 50) Then
                                gearSound(GEAR_DAMAGE_SOUND, soundID2)
                            Else
                                CURRENT_GEAR += 1
                                NEXT_GEAR = CURRENT_GEAR
                                setCurrentGear(Vehicle.MemoryAddress, CURRENT_GEAR)
                                If CurrentGear < CURRENT_GEAR And CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then
                                End If
                            End If

                        End If
                    Else
                        ' At GEAR_MAX the byte is rewritten to CURRENT_GEAR on each pass past the
                        ' timer, holding the top gear.
                        Functions.SetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress, CURRENT_GEAR)
                    End If
                End If


            ElseIf CurrentRPM <= AUTOMATIC_MIN_RPM And _direction <> 1 Then


                If Common.getTimerA() > LAST_TIME And CURRENT_GEAR > 1 Then
                    LAST_TIME = Common.getTimerA() + SHIFT_TIME
                    If DAMAGE_ENABLED AndAlso Player.Character.isSittingInVehicle AndAlso (Player.Character.CurrentVehicle.EngineHealth < 100 And Common.getRandomIntegerInRange(0, 100) > 50) Then
                        gearSound(GEAR_DAMAGE_SOUND, soundID2)
                    Else
                        pMetal = False
                        CURRENT_GEAR -= 1
                        NEXT_GEAR = CURRENT_GEAR
                        setCurrentGear(Vehicle.MemoryAddress, CURRENT_GEAR)


                        If CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then 'ondownshift
                            ' After the downshift, offset 1672 and engineRPM are both set to
                            ' GEAR_SWITCH_RPM.
                            Functions.SetFloat(1672, Vehicle.MemoryAddress, GEAR_SWITCH_RPM)

                            Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, GEAR_SWITCH_RPM)
                        End If
                    End If
                End If
            Else

                pMetal = False
            End If
' Both counters are read back from the byte, so they follow whatever the game or this pass wrote.
' With all wheels down, _direction 1 in gear 0 then gives first gear, and -1 gives reverse (0,
' -1).
DETECT:

            CurrentGear = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)
            If CurrentGear >= GEAR_MAX Then
                If CurrentRPM >= 0.95 Then

                End If


            End If
            CURRENT_GEAR = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)
            VIRTUAL_GEAR = CURRENT_GEAR

            If CURRENT_GEAR <= 0 And isOnWheels = True Then
                If _direction = 1 Then
                    CURRENT_GEAR = 1
                    VIRTUAL_GEAR = 1
                End If

            End If
            If CURRENT_GEAR >= 0 And isOnWheels = True Then
                If _direction = -1 Then
                    CURRENT_GEAR = 0
                    VIRTUAL_GEAR = -1
                End If
                If _direction = -1 Then
                    CURRENT_GEAR = 0
                    VIRTUAL_GEAR = -1
                End If

            End If


            If GEAR_TUNE_1 > 0 Then
            End If

        End If

    End Sub
    ''' <summary>
    ''' Any change in the gear byte, whether written by the game or by improveAutomatic earlier in
    ''' the same changeGear pass, plays the shift animation and the default gear sound. It also
    ''' counts the change in cnt and resets animTime and lShiftTime for AnimateGearbox.
    ''' </summary>
    Public Sub hookDefaultGearbox()
        If (Player.Character.isSittingInVehicle) Then
            Dim Vehicle As GTA.Vehicle = Player.Character.CurrentVehicle
            Dim CG As Byte = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)

            If H_GEAR <> CG Then
                Native.Function.Call("TASK_PLAY_ANIM_WITH_FLAGS", Player.Character, animName, animBank, 1000.0, -1, 128)

                gearSound()
                cnt += 1
                H_GEAR = CG
                animTime = 0.65
                lShiftTime = Common.getTimerA() + SHIFT_TIME
            End If
        End If
    End Sub

    ''' <summary>
    ''' While the shift animation plays, it is frozen at speed 0 and stepped back by 0.02 per call.
    ''' From 0.65 it reaches the 0.3 floor on about the 18th call, stays there until lShiftTime
    ''' passes, then jumps to 1.2 and steps down again from there.
    ''' </summary>
    Public Sub AnimateGearbox()
        If (Player.Character.Animation.isPlaying(New AnimationSet(animBank), animName)) = True Then
            Native.Function.Call("SET_CHAR_ANIM_SPEED", Player.Character, animBank, animName, 0)

            animTime -= 0.02
            Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animBank, animName, animTime)

            If animTime <= 0.3 Then
                animTime = 0.3
                Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animBank, animName, animTime)

                If lShiftTime < Common.getTimerA() Then
                    animTime = 1.2
                    Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", Player.Character, animBank, animName, animTime)

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only sets the flag; changeGear runs improveAutomatic on its next pass, and only while manual
    ''' mode is off.
    ''' </summary>
    Public Sub toggleCustomAutomatic(ByVal state As Boolean)
        AUTO_HELPER = state
        showInfo("CUSTOM AUTOMATIC: " & AUTO_HELPER)
    End Sub

    ''' <summary>
    ''' With HORN_SOUND set, the game's horn byte is zeroed on every call and the custom sound plays
    ''' on soundID2 instead. isPlaying lets a press start things once and a release stop them once.
    ''' </summary>
    Public Sub hookHorn()

        If HORN_SOUND <> "" Then
            Dim Vehicle As GTA.Vehicle = Player.Character.CurrentVehicle

            Functions.SetByte(CVehicle.VehicleOffset.Horn, Vehicle.MemoryAddress, 0)


            If Game.isGameKeyPressed(CType(54, GTA.GameKey)) And Not isPlaying Then
                isPlaying = True
                Dim Position As Vector3 = Player.Character.CurrentVehicle.Position
                ' On each new press, one random ped within 50 units is picked, filtered by the
                ' given flags.
                Dim peds As Ped = Common.getRandomPedWithoutFlag(Position.X, Position.Y, Position.Z, 50, {CType(27, PedFlag), CType(29, PedFlag), CType(28, PedFlag)})
                If Game.Exists(peds) Then


                    If peds.Model <> Common.getDefaultCopModel() And peds.Model <> Common.getCurrentCopModel() Then 'garage cops

                        peds.Task.ClearAll()
                        If Common.getRandomIntegerInRange(0, 100) > 50 Then
                            peds.Task.FleeFromChar(Player.Character)
                        Else
                            If Common.getRandomIntegerInRange(0, 100) > 100 And Native.Function.Call(Of Boolean)("IS_CHAR_MALE", peds) Then
                                Common.GiveDelayedWeaponToChar(peds, 1, 1000)
                                peds.RelationshipGroup = 19
                                peds.BlockPermanentEvents = True
                                peds.isRequiredForMission = True
                                peds.ChangeRelationship(0, Relationship.Hate)
                                peds.Weapons.BaseballBat.Select()
                                peds.BlockWeaponSwitching = True
                                peds.Task.FightAgainst(Player.Character)
                            End If
                        End If
                    End If
                    ' This runs for any ped that was found, including the cop models skipped
                    ' above: one roll picks TurnTo plus a line, otherwise a second roll plays
                    ' another line if no speech is already playing.
                    If Common.getRandomIntegerInRange(0, 100) > 50 Then
                        peds.Task.TurnTo(Player.Character)
                        peds.SayAmbientSpeech("GENERIC_FUCK_OFF")
                    ElseIf Common.getRandomIntegerInRange(0, 100) > 50 Then
                        If Not (Native.Function.Call(Of Boolean)("IS_AMBIENT_SPEECH_PLAYING", peds)) Then
                            peds.SayAmbientSpeech("INSULT_BUM")
                        End If
                        If Native.Function.Call(Of Boolean)("IS_AMBIENT_SPEECH_PLAYING", peds) = True Then

                        End If
                    End If
                End If
                gearSound(HORN_SOUND, soundID2)

            ElseIf Not Game.isGameKeyPressed(CType(54, GTA.GameKey)) And isPlaying Then
                Functions.SetByte(CVehicle.VehicleOffset.Horn, Vehicle.MemoryAddress, 0)
                isPlaying = False
                ' A single space is not the empty string, so gearSound plays this name on soundID2
                ' instead of swapping in GEAR_SOUND_DEFAULT.
                gearSound(" ", soundID2)

            End If
        End If


    End Sub
    ''' <summary>
    ''' An empty name plays GEAR_SOUND_DEFAULT. The sound comes from the vehicle when the player is
    ''' seated and is played as a frontend sound otherwise, and the Control variable of that sound
    ''' is then set to 0.3.
    ''' </summary>
    Private Sub gearSound(Optional ByVal sound As String = "", Optional ByVal SoundIndex As Integer = -1)
        If SoundIndex = -1 Then
            SoundIndex = soundID
        End If
        If SoundIndex = -1 Then
            Return
        End If

        If sound = "" Then
            If Player.Character.isSittingInVehicle() Then
                Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, GEAR_SOUND_DEFAULT, Player.Character.CurrentVehicle)
            Else
                Native.Function.Call("PLAY_SOUND_FRONTEND", SoundIndex, GEAR_SOUND_DEFAULT)
            End If

        Else
            If Player.Character.isSittingInVehicle() Then
                Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, sound, Player.Character.CurrentVehicle)
            Else
                Native.Function.Call("PLAY_SOUND_FRONTEND", SoundIndex, sound)
            End If
        End If
        Native.Function.Call("SET_VARIABLE_ON_SOUND", SoundIndex, "Control", 0.3)
    End Sub

    Sub calculateZeroHundred()


    End Sub

    Private GEAR_HELPER As Boolean



    ''' <summary>
    ''' One surface byte per wheel at WheelSurface + wheel * 4, so wheels 0 to 3 read 3028, 3032, 3036
    ''' and 3040. Surfaces other than grass, mud and sand return 1, which leaves the divided value in
    ''' TractionControl unchanged. A zero surface value makes that Single division give infinity,
    ''' not an exception.
    ''' </summary>
    Public Function getOffRoadFix(ByVal add As Integer, ByVal wheel As Integer) As Single
        Dim _return As Single = 1
        Select Case CType(Functions.GetByte(CVehicle.VehicleOffset.WheelSurface + (wheel * 4), add), CVehicle.WheelSurface)
            Case CVehicle.WheelSurface.Grass
                _return = TRACTION_GRASS
            Case CVehicle.WheelSurface.Mud
                _return = TRACTION_MUD
            Case CVehicle.WheelSurface.Sand
                _return = TRACTION_SAND
        End Select
        Return _return
    End Function
    ''' <summary>
    ''' Toggled by KEY_TRACTION; TractionControl does nothing while it is False.
    ''' </summary>
    Private TRACTION_ON As Boolean = True
    ''' <summary>
    ''' Wheel friction saved by changeGear when a new vehicle is entered; TractionControl writes it
    ''' back to all four wheels.
    ''' </summary>
    Private TRACTION_FIRST As Single
    Private TRACTION_SAVED As Boolean = False
    ''' <summary>
    ''' Band for the float at offset 1924 in which TractionControl applies its fixed friction.
    ''' </summary>
    Private TRACTION_MIN_COEF As Single
    Private TRACTION_MAX_COEF As Single


    Private TRACTION_MIN_SPD As Single
    ''' <summary>
    ''' Target friction for the front pair (wheels 0 and 2) and the rear pair (wheels 1 and 3), each
    ''' divided by the surface factor from getOffRoadFix.
    ''' </summary>
    Private TRACTION_FIX_REAR As Single
    Private TRACTION_FIX_FRONT As Single

    ''' <summary>
    ''' Surface divisors returned by getOffRoadFix for grass, mud and sand.
    ''' </summary>
    Dim TRACTION_GRASS As Single
    Dim TRACTION_MUD As Single
    Dim TRACTION_SAND As Single

    ''' <summary>
    ''' Inside the band and above TRACTION_MIN_SPD, the wheels are held at 0.1 and friction is set
    ''' per wheel. For example, TRACTION_FIX_FRONT 2 on grass with TRACTION_GRASS 1.25 gives 1.6,
    ''' and on other ground it gives 2.
    ''' </summary>
    Private Sub TractionControl()
        If Player.Character.isSittingInVehicle = True And TRACTION_ON = True Then
            Dim Vehicle As GTA.Vehicle = Player.Character.CurrentVehicle
            Dim CurSpd As Single = Player.Character.CurrentVehicle.Speed * 3.6
            Dim TF0 As Single = Functions.GetFloat(CVehicle.EntityOffset.Wheel0BlockStrength, Vehicle.MemoryAddress)
            Dim TF1 As Single = Functions.GetFloat(CVehicle.EntityOffset.Wheel1BlockStrength, Vehicle.MemoryAddress)
            Dim TF2 As Single = Functions.GetFloat(CVehicle.EntityOffset.Wheel2BlockStrength, Vehicle.MemoryAddress)
            Dim TF3 As Single = Functions.GetFloat(CVehicle.EntityOffset.Wheel3BlockStrength, Vehicle.MemoryAddress)
            Dim CurCoef As Single = Functions.GetFloat(1924, Vehicle.MemoryAddress)

            ' The band test comes first, so a value exactly at TRACTION_MIN_COEF takes this branch
            ' and not the restore below.
            If CurCoef >= TRACTION_MIN_COEF And CurCoef <= TRACTION_MAX_COEF And CurSpd > TRACTION_MIN_SPD Then
                blockWheels(Vehicle.MemoryAddress, 0.1)

                Dim Road0Fix As Single = getOffRoadFix(Vehicle.MemoryAddress, 0)
                Dim Road1Fix As Single = getOffRoadFix(Vehicle.MemoryAddress, 1)
                Dim Road2Fix As Single = getOffRoadFix(Vehicle.MemoryAddress, 2)
                Dim Road3Fix As Single = getOffRoadFix(Vehicle.MemoryAddress, 3)

                Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, Vehicle.MemoryAddress, TRACTION_FIX_FRONT / Road0Fix)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, Vehicle.MemoryAddress, TRACTION_FIX_REAR / Road1Fix)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, Vehicle.MemoryAddress, TRACTION_FIX_FRONT / Road2Fix)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, Vehicle.MemoryAddress, TRACTION_FIX_REAR / Road3Fix)
            ElseIf CurCoef <= TRACTION_MIN_COEF And CurSpd >= TRACTION_MIN_SPD And VIRTUAL_GEAR <> 0 Then
                blockWheels(Vehicle.MemoryAddress, 0)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, Vehicle.MemoryAddress, TRACTION_FIRST)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, Vehicle.MemoryAddress, TRACTION_FIRST)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, Vehicle.MemoryAddress, TRACTION_FIRST)
                Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, Vehicle.MemoryAddress, TRACTION_FIRST)
            End If

        End If
    End Sub
    Public Sub autoSave()

    End Sub
    ''' <summary>
    ''' Keeps the shift counters, the vehicle's gear memory and the HUD labels in line, and handles
    ''' vehicle changes, stalls and the manual neutral and reverse behaviour.
    ''' </summary>
    Private Sub changeGear()
        If (Player.Character.isSittingInVehicle) Then
            Dim Vehicle As GTA.Vehicle = Player.Character.CurrentVehicle

            If CURRENT_GEAR < 0 Then
                CURRENT_GEAR = 0
            End If

            Dim VERIFIER As Boolean = False

            Dim CurrentGear As Byte = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)
            Dim CurrentGearForce = Functions.GetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress)
            Dim CurrentRPM = Functions.GetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress)
            Dim _direction = Functions.GetFloat(CVehicle.VehicleOffset.accPedal2, Vehicle.MemoryAddress)

            ' On entering a different vehicle, gears reset to neutral and the vehicle's traction
            ' value is saved as TRACTION_FIRST before this method writes to it. Then the INI for
            ' the new model is loaded. The GearAuto byte picks which offset is saved, the same byte
            ' blockWheels checks.
            If prevCar <> Player.Character.CurrentVehicle Then
                CURRENT_GEAR = 0
                VIRTUAL_GEAR = 0
                TRACTION_SAVED = False
                prevCar = Player.Character.CurrentVehicle
                If TRACTION_SAVED = False Then
                    TRACTION_SAVED = True
                    If Functions.GetByte(CVehicle.VehicleOffset.GearAuto, Vehicle.MemoryAddress) = 1 Then
                        TRACTION_FIRST = Functions.GetFloat(CVehicle.EntityOffset.Wheel1Friction, Vehicle.MemoryAddress)
                    Else
                        TRACTION_FIRST = Functions.GetFloat(CVehicle.EntityOffset.Wheel0Friction, Vehicle.MemoryAddress)
                    End If
                End If

                loadINI()
            End If
            ' Here the threshold is indexed by CURRENT_GEAR, including 0. When CURRENT_GEAR is at
            ' or past the end of GEARS, the old value stays.
            If GEARS.Length > CURRENT_GEAR And CURRENT_GEAR >= 0 Then
                If AUTOMATIC_SHIFT_AT <> GEARS(CURRENT_GEAR) Then
                    AUTOMATIC_SHIFT_AT = GEARS(CURRENT_GEAR)
                End If
            End If

            ' With manual mode off, the custom automatic runs if AUTO_HELPER is on; otherwise
            ' CURRENT_GEAR just copies the game's gear byte. hookDefaultGearbox runs after either
            ' one so that the shift animation follows the byte.
            If GEAR_ENABLED = False Then

                If AUTO_HELPER = True Then

                    improveAutomatic()
                    hookDefaultGearbox()

                Else
                    CURRENT_GEAR = Functions.GetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress)


                    hookDefaultGearbox()

                End If
            Else
                ' At or below 5 km/h the byte is forced to CURRENT_GEAR, so a gear chosen at
                ' standstill takes effect at once; at higher speeds only the GearForce bands below
                ' write it.
                If Player.Character.CurrentVehicle.Speed * 3.6 <= 5 Then 'stop
                    Functions.SetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress, CURRENT_GEAR)
                End If
                If GEAR_ENABLED Then

                    If GEAR_SWITCHING = True Then
                        If CURRENT_GEAR <= CurrentGear Then

                        End If
                    End If

                    If CurrentGearForce < 0.22 And CurrentGearForce > 0.1 And CURRENT_GEAR <> 0 Then    '1st GEAR

                        If CurrentGear <> CURRENT_GEAR Then
                            If CurrentGear > CURRENT_GEAR And CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then
                                Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 1)
                            End If

                            Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 0.1)
                        End If

                        VERIFIER = True
                    ElseIf CurrentGearForce >= 0.96 And CURRENT_GEAR <> 0 Then
                        VERIFIER = True
                        If CurrentGear <> CURRENT_GEAR Then
                            If CurrentGear > CURRENT_GEAR And CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10 Then
                                Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 1)
                            End If
                            Functions.SetByte(CVehicle.VehicleOffset.CurrentGear, Vehicle.MemoryAddress, CURRENT_GEAR)
                        End If
                    Else
                        VERIFIER = False

                    End If

                    If VERIFIER = True Then

                        Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, 1)


                    End If

                    ' The first matching branch wins. Reverse with _direction 1 cuts the value
                    ' read as CurrentRPM, sets GearForce to -1 and holds the wheels at 1, before the
                    ' neutral case is tested.
                    If _direction = 1 And CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then

                        Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 0)
                        Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, -1)
                        blockWheels(Vehicle.MemoryAddress, 1)
                    ElseIf (_direction = 1 Or _direction = -1) And CURRENT_GEAR = 0 And VIRTUAL_GEAR = 0 Then


                        ' In neutral, GearForce is zeroed, and past the threshold the RPM is pinned at
                        ' 1. The wheels are held at 0.7 under 15 km/h and at 0.29 above that.
                        If _direction = 1 Or _direction = -1 Then
                            Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, 0)
                            If CurrentRPM >= AUTOMATIC_SHIFT_AT Then
                                Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 1)
                                Functions.SetFloat(1672, Vehicle.MemoryAddress, 1)
                            End If
                        End If
                        If Player.Character.CurrentVehicle.Speed * 3.6 < 15 Then
                            blockWheels(Vehicle.MemoryAddress, 0.7)
                        Else
                            blockWheels(Vehicle.MemoryAddress, 0.29)
                        End If
                    ElseIf _direction >= 0 And CURRENT_GEAR = 1 Then
                        blockWheels(Vehicle.MemoryAddress, 0)
                    ElseIf _direction = -1 And CURRENT_GEAR > 0 And Player.Character.CurrentVehicle.Speed * 3.6 < 10 Then

                        Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 0.1)
                        Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, -1)
                        blockWheels(Vehicle.MemoryAddress, 2)
                    ElseIf _direction = -1 And CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then
                        blockWheels(Vehicle.MemoryAddress, 0)
                    ElseIf _direction = -1 And CURRENT_GEAR = 1 Then
                        blockWheels(Vehicle.MemoryAddress, 2)
                    End If


                    If DAMAGE_ENABLED = True Then
                        ' A stall can only start with _direction 1, gear 3 or higher, and a speed
                        ' above 0 but under 30 km/h. The first roll blocks the drive and may also
                        ' switch the engine off when RPM is under 0.3; the second roll only
                        ' switches it off.
                        If _direction = 1 And CURRENT_GEAR > 2 And Player.Character.CurrentVehicle.Speed * 3.6 < 30 And Player.Character.CurrentVehicle.Speed > 0 Then
                            'check the speed
                            If Common.getRandomIntegerInRange(0, 100) > 50 And ENGINE_BLOCK = False And ENGINE_OFF = False And ENGINE_ON_DELAY < Common.getTimerA() Then
                                Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Vehicle.MemoryAddress, 0)
                                Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Vehicle.MemoryAddress, 0)
                                ENGINE_BLOCK = True
                                If Common.getRandomIntegerInRange(0, 100) > 60 And CurrentRPM < 0.3 Then
                                    Player.Character.CurrentVehicle.EngineRunning = False
                                    ENGINE_ON_DELAY = Common.getTimerA() + 2500
                                    ENGINE_OFF = True
                                End If
                                ' This write comes after the one inside the If, so the delay after
                                ' a block is 2500 either way.
                                ENGINE_ON_DELAY = Common.getTimerA() + 2500

                            ElseIf ENGINE_OFF = False And Common.getRandomIntegerInRange(0, 100) > 80 And ENGINE_ON_DELAY < Common.getTimerA() Then
                                If CurrentRPM < 0.3 Then
                                    Player.Character.CurrentVehicle.EngineRunning = False
                                    ENGINE_ON_DELAY = Common.getTimerA() + 5000
                                    ENGINE_OFF = True
                                End If

                            End If
                        End If
                        ' ENGINE_BLOCK is cleared only here, after an engine-off delay. Until
                        ' then, a block that did not stall leaves only the second roll able to
                        ' fire.
                        If Common.getTimerA() > ENGINE_ON_DELAY And ENGINE_OFF = True Then
                            ENGINE_OFF = False
                            ENGINE_BLOCK = False

                            blockWheels(Vehicle.MemoryAddress, 0)

                        End If
                    End If
                End If

            End If

            ' Speed is multiplied by 3.6 for km/h or by 2.23693629 for mph, then rounded to a
            ' whole number.
            Dim SPEED As Single = 0
            If HUD_GEAR_MPH = False Then
                SPEED = Math.Round(Player.Character.CurrentVehicle.Speed * 3.6, 0)
            Else
                SPEED = Math.Round(Player.Character.CurrentVehicle.Speed * 2.23693629, 0)
            End If


            ' In manual mode the label comes from the counters: the gear number capped at
            ' GEAR_MAX, R for (0, -1) and N for (0, 0). Otherwise, gear 0 shows R only while
            ' _direction is -1.
            If GEAR_ENABLED Then
                Dim m_Gear As Integer = CURRENT_GEAR
                If m_Gear >= GEAR_MAX Then
                    m_Gear = GEAR_MAX
                End If
                If CURRENT_GEAR > 0 Then
                    GUI_GEAR.Text = HUD_GEAR_TEXT & m_Gear
                End If
                If CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then
                    GUI_GEAR.Text = HUD_GEAR_TEXT & "R"
                End If
                If CURRENT_GEAR = 0 And VIRTUAL_GEAR = 0 Then
                    GUI_GEAR.Text = HUD_GEAR_TEXT & "N"
                End If
            Else
                If CURRENT_GEAR > 0 Then
                    Dim m_Gear As Integer = CURRENT_GEAR
                    If m_Gear >= GEAR_MAX Then
                        m_Gear = GEAR_MAX
                    End If
                    GUI_GEAR.Text = HUD_GEAR_TEXT & m_Gear

                ElseIf CURRENT_GEAR = 0 And _direction = -1 Then
                    GUI_GEAR.Text = HUD_GEAR_TEXT & "R"
                Else
                    GUI_GEAR.Text = HUD_GEAR_TEXT & "N"
                End If
            End If
            ' Pads the speed to three digits: 7 becomes "007", 42 becomes "042", and 120 stays
            ' "120".
            If SPEED < 10 Then
                GUI_SPEED.Text = "00" & SPEED
            ElseIf SPEED < 100 Then
                GUI_SPEED.Text = "0" & SPEED
            Else
                GUI_SPEED.Text = SPEED
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes Power to the four BlockStrength offsets TractionControl reads as TF0 to TF3. Wheels 1
    ''' and 3 are always written, while wheels 0 and 2 are written only when the GearAuto byte is 0.
    ''' Callers pass 0 to release.
    ''' </summary>
    Public Sub blockWheels(ByVal address As Integer, ByVal Power As Single)
        Dim _drive As Byte = Functions.GetByte(CVehicle.VehicleOffset.GearAuto, address)
        If _drive = 0 Then
            Functions.SetFloat(CVehicle.EntityOffset.Wheel0BlockStrength, address, Power) 'initial max fwd dr  - back
            Functions.SetFloat(CVehicle.EntityOffset.Wheel2BlockStrength, address, Power) 'initial max fwd dr  - back
        End If

        Functions.SetFloat(CVehicle.EntityOffset.Wheel1BlockStrength, address, Power) 'back
        Functions.SetFloat(CVehicle.EntityOffset.Wheel3BlockStrength, address, Power) 'back
    End Sub

    ''' <summary>
    ''' mapKey walks MAPPING_INDEX from 0 to 6 through the six key fields. MAPPED_KEY and MAPPED_JOY
    ''' hold the last captured code, with -1 meaning nothing is captured.
    ''' </summary>
    Private MAPPING_ON As Boolean
    Private MAPPING_INDEX As Integer
    Private MAPPED_KEY As Integer
    Private MAPPED_JOY As Integer
    ''' <summary>
    ''' A first parameter of "1" starts mapping at step 0, and any other value stops it; with no
    ''' parameters the state is left as it is.
    ''' </summary>
    Sub map(ByVal e As GTA.ParameterCollection)

        If e.Count > 0 Then
            If e(0) = "1" Then
                MAPPING_INDEX = 0
                MAPPING_ON = True
            Else

                MAPPING_ON = False
                MAPPING_INDEX = 0
            End If
        End If
    End Sub
    ''' <summary>
    ''' Uses the per-model file named after the vehicle's model hash if it exists, and the main
    ''' mbgearbox.ini otherwise. When the player is not seated, the hash stays 0. The six key codes
    ''' are written with SetValue under their field names together with "GEAR", then saved; e is not
    ''' read.
    ''' </summary>
    Sub save(ByVal e As GTA.ParameterCollection)
        Dim SettingsFile As GTA.SettingsFile = Nothing
        Dim achash As Integer = 0
        Dim name As String = ""
        If Player.Character.isSittingInVehicle Then
            achash = Player.Character.CurrentVehicle.Model.Hash
            Game.Console.Print("Hash: " & achash)
            name = Native.Function.Call(Of String)("GET_DISPLAY_NAME_FROM_VEHICLE_MODEL", achash)
        End If
        If File.Exists(Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini") Then
            SettingsFile = GTA.SettingsFile.Open(Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini")
            Game.Console.Print("saving: \scripts\mbgearbox\" & achash & ".ini")
        Else
            SettingsFile = GTA.SettingsFile.Open(Game.InstallFolder & "\scripts\mbgearbox.ini")
            Game.Console.Print("saving default ini")
        End If

        SettingsFile.Load()

        SettingsFile.SetValue("KEY_GEAR_UP", "GEAR", KEY_GEAR_UP)
        SettingsFile.SetValue("KEY_GEAR_DOWN", "GEAR", KEY_GEAR_DOWN)
        SettingsFile.SetValue("KEY_AUTO_ENABLE", "GEAR", KEY_AUTO_ENABLE)
        SettingsFile.SetValue("KEY_CUSTOM_AUTO", "GEAR", KEY_CUSTOM_AUTO)
        SettingsFile.SetValue("KEY_TRACTION", "GEAR", KEY_TRACTION)
        SettingsFile.SetValue("KEY_GEAR_CLUTCH", "GEAR", KEY_GEAR_CLUTCH)
        SettingsFile.Save()
    End Sub
    ''' <summary>
    ''' Each call works on the step at MAPPING_INDEX, and mapThisKey advances it. Step 6 ends
    ''' mapping, clears both captures and saves. While mapping is off, the index and captures are
    ''' reset on every call.
    ''' </summary>
    Sub mapKey()
        If MAPPING_ON = True Then

            Select Case MAPPING_INDEX
                Case 0
                    mapThisKey(KEY_GEAR_UP, MAPPED_KEY, "KEY_GEAR_UP")
                Case 1
                    mapThisKey(KEY_GEAR_DOWN, MAPPED_KEY, "KEY_GEAR_DOWN")
                Case 2
                    mapThisKey(KEY_AUTO_ENABLE, MAPPED_KEY, "KEY_AUTO_ENABLE")
                Case 3
                    mapThisKey(KEY_CUSTOM_AUTO, MAPPED_KEY, "KEY_CUSTOM_AUTO")
                Case 4
                    mapThisKey(KEY_TRACTION, MAPPED_KEY, "KEY_TRACTION")
                Case 5
                    mapThisKey(KEY_GEAR_CLUTCH, MAPPED_KEY, "KEY_GEAR_CLUTCH")

                Case 6
                    MAPPING_ON = False
                    MAPPING_INDEX = 0
                    MAPPED_KEY = -1
                    MAPPED_JOY = -1

                    showInfo("Mapping complete")

                    save(New ParameterCollection({0}))

                Case Else
            End Select
        Else
            MAPPING_INDEX = 0
            MAPPED_JOY = -1
            MAPPED_KEY = -1
        End If


    End Sub
    ''' <summary>
    ''' The captured key goes into the ByRef field as soon as one is captured, before it is
    ''' confirmed, so a later key replaces it. Enter, which the handlers never capture, moves on to
    ''' the next step. Each call goes through showInfo without noSound, so the info sound plays on
    ''' every call.
    ''' </summary>
    Sub mapThisKey(ByRef keyParam As Integer, ByVal value As Integer, ByVal name As String)
        showInfo("Press key for " & name)
        If MAPPED_KEY <> -1 Then
            keyParam = value
            showInfo("Confirm with enter. " & name & " - " & CType(value, Keys).ToString)
            If Game.isKeyPressed(Keys.Enter) And MAPPED_KEY <> -1 Then

                MAPPING_INDEX += 1
                MAPPED_KEY = -1
                MAPPED_JOY = -1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Only while seated. With any parameter, the main INI is copied to scripts\mbgearbox named
    ''' after the model hash unless that file exists already; with no parameters, the hash is only
    ''' shown and printed.
    ''' </summary>
    Public Sub dohash(ByVal e As GTA.ParameterCollection)
        Dim achash As Integer = 0
        If Player.Character.isSittingInVehicle Then
            achash = Player.Character.CurrentVehicle.Model.Hash

            If e.Count > 0 Then
                If System.IO.File.Exists(Game.InstallFolder & "\scripts\mbgearbox.ini") Then
                    If Not System.IO.File.Exists(Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini") Then
                        System.IO.File.Copy(Game.InstallFolder & "\scripts\mbgearbox.ini", Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini")

                        showInfo("FILE SAVED AS " & achash & ".ini")
                    Else
                        showInfo("FILE " & achash & ".ini ALREADY EXISTS")
                    End If

                End If
            Else
                showInfo("HASH: " & achash)
                Game.Console.Print("HASH: " & achash)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Sets the info text and its expiry at now plus INFO_TIME_DELAY, then plays
    ''' HEADLAMP_SWITCH_OFF_END_WRAPPER on soundID2 unless noSound is True.
    ''' </summary>
    Public Sub showInfo(ByVal info As String, Optional ByVal noSound As Boolean = False)

        GUI_INFO.Text = info
        INFO_TIME = Common.getTimerA() + INFO_TIME_DELAY
        If noSound Then
            Return
        End If
        gearSound("HEADLAMP_SWITCH_OFF_END_WRAPPER", soundID2)
    End Sub
End Class
