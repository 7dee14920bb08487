' Runs a manual gearbox on the player's vehicle. Keys or joystick buttons move a requested gear,
' and each tick changeGear writes gear, engine RPM, gear force and wheel block strength into
' vehicle memory, then fills the HUD labels that drawHUD draws. CURRENT_GEAR and VIRTUAL_GEAR
' together encode the gear: -1 and 0 is shown as R, 0 and 0 as N, and positive values as numbered
' gears. Gear keys only flag GEAR_SWITCHING when pressed, and the gear changes on release. While
' GEAR_ENABLED is off, the script only mirrors the game's own gear.
Imports GTA
Imports GTA.Native

Public Class Example
    Inherits Script
    ''' <summary>
    ''' PimpMyRide skips all work while this is True.
    ''' </summary>
    Dim RESTORE_DEFAULT As Boolean
    ''' <summary>
    ''' This is a Byte, so the down-shift paths test for 0 instead of subtracting past it.
    ''' </summary>
    Dim CURRENT_GEAR As Byte
    Dim GEAR_SWITCHING As Boolean
    ''' <summary>
    ''' It never goes below -1 and changes on every shift, while CURRENT_GEAR moves up only when
    ''' VIRTUAL_GEAR was non-negative.
    ''' </summary>
    Dim VIRTUAL_GEAR As Integer
    Dim GUI_GEAR As DrawString
    Dim GUI_SPEED As DrawString
    Dim GUI_RPM As DrawString
    Dim KEY_GEAR_UP As Integer
    Dim KEY_GEAR_DOWN As Integer
    Dim KEY_AUTO_ENABLE As Integer
    Dim HUD_GEAR_TEXT As String
    Dim HUD_RPM_Vector As Vector2
    Dim HUD_GEAR_Vector As Vector2
    Dim HUD_SPEED_Vector As Vector2
    Dim RSIZE As Vector2
    Dim GEAR_HELPER As Boolean
    Dim HUD_GEAR_DISPLAY As Boolean
    Dim HUD_RPM_DISPLAY As Boolean
    Dim HUD_SPEED_DISPLAY As Boolean
    Dim HUD_GEAR_MPH As Boolean
    ''' <summary>
    ''' The KEY_AUTO_ENABLE key toggles this; while it is off, changeGear copies the game's gear
    ''' instead of writing one.
    ''' </summary>
    Dim GEAR_ENABLED
    Dim calculating As Boolean
    Dim startTime As Integer
    Dim carCam As GTA.Camera
    ''' <summary>
    ''' It is compared each tick, so entering a different vehicle resets both gear counters to
    ''' neutral.
    ''' </summary>
    Dim prevCar As GTA.Vehicle

    Public Sub New()
        KEY_GEAR_UP = Keys.PageUp
        KEY_GEAR_DOWN = Keys.PageDown
        KEY_AUTO_ENABLE = Keys.Home
        HUD_GEAR_TEXT = "GEAR "
        HUD_GEAR_DISPLAY = True
        HUD_RPM_DISPLAY = True
        HUD_SPEED_DISPLAY = True
        RSIZE = New Vector2(0.4, 0.6)
        GUI_GEAR = DrawString.AtScreenPercent(New Vector2(0.1, 0.8), 4, RSIZE)
        GUI_SPEED = DrawString.AtScreenPercent(New Vector2(0.1, 0.85), 4, RSIZE)
        GUI_RPM = DrawString.AtScreenPercent(New Vector2(0.1, 0.9), 4, RSIZE)
    End Sub

    ''' <summary>
    ''' Buttons 8 and 7 repeat the up and down steps of the key-up handler. Tracing from N (0,0): up
    ''' gives gear 1, but down gives VIRTUAL_GEAR -1 with CURRENT_GEAR 0, which is R. Up from R only
    ''' returns VIRTUAL_GEAR to 0, which is N.
    ''' </summary>
    Public Sub joystick_ButtonDown(button As Integer)
        Select Case button
            Case 8
                If VIRTUAL_GEAR >= 0 Then CURRENT_GEAR += 1
                VIRTUAL_GEAR += 1
                GEAR_SWITCHING = False
            Case 7
                GEAR_SWITCHING = False
                VIRTUAL_GEAR -= 1
                If VIRTUAL_GEAR <= -1 Then VIRTUAL_GEAR = -1
                Select Case CURRENT_GEAR
                    Case 0
                        CURRENT_GEAR = 0
                    Case Else
                        CURRENT_GEAR -= 1
                End Select

        End Select
    End Sub
    Public Sub ss2e(Axis As Single, State As Single)
    End Sub

    Private Sub Example_KeyDown(sender As Object, e As GTA.KeyEventArgs) Handles Me.KeyDown
        Dim Owner As GTA.base.iAddressableObject

        Select Case e.Key
            Case KEY_AUTO_ENABLE
                GEAR_ENABLED = Not GEAR_ENABLED
                ' Turning the gearbox on needs nothing more; turning it off sets block strength 0
                ' so wheels held by changeGear are released.
                If GEAR_ENABLED Then Exit Sub
                If Player.Character.isSittingInVehicle Then
                    Owner = Player.Character.CurrentVehicle
                    blockWheels(Owner.MemoryAddress, 0)
                End If

            Case KEY_GEAR_UP
                GEAR_SWITCHING = True
            Case KEY_GEAR_DOWN
                GEAR_SWITCHING = True
        End Select
    End Sub

    ''' <summary>
    ''' Shifting on release moves exactly one gear per release, however long the key is held.
    ''' </summary>
    Private Sub Example_KeyUp(sender As Object, e As GTA.KeyEventArgs) Handles Me.KeyUp
        Select Case e.Key
            Case KEY_GEAR_UP
                If VIRTUAL_GEAR >= 0 Then CURRENT_GEAR += 1
                VIRTUAL_GEAR += 1
                GEAR_SWITCHING = False
            Case KEY_GEAR_DOWN
                GEAR_SWITCHING = False
                VIRTUAL_GEAR -= 1
                ' The clamp keeps VIRTUAL_GEAR at -1 however often down is pressed in reverse.
                If VIRTUAL_GEAR <= -1 Then VIRTUAL_GEAR = -1
                Select Case CURRENT_GEAR
                    Case 0
                        CURRENT_GEAR = 0
                    Case Else
                        CURRENT_GEAR -= 1
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Both helpers read CurrentVehicle, so they run only while the player is seated.
    ''' </summary>
    Private Sub Example_Tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If Player.Character.isSittingInVehicle Then
            changeGear()
            drawHUD()
        End If
    End Sub
    Private Sub changeGear()
        If Not Player.Character.isSittingInVehicle Then Exit Sub
        Dim Driver As GTA.base.iAddressableObject = Player.Character.CurrentVehicle

        Dim direction As Single
        Dim prevGear As Byte
        Dim power As Single
        Dim forceBlock As Boolean

        If CURRENT_GEAR < 0 Then CURRENT_GEAR = 0
        forceBlock = False

        ' Three values are read before any write: the game's gear, the gear force and the pedal
        ' value used as direction.
        prevGear = Functions.GetByte(CVehicle.VehicleOffset.GearCurr, Driver.MemoryAddress)
        power = Functions.GetFloat(CVehicle.VehicleOffset.GearForce, Driver.MemoryAddress)
        direction = Functions.GetFloat(CVehicle.VehicleOffset.accPedal2, Driver.MemoryAddress)

        If GEAR_ENABLED = False Then
            CURRENT_GEAR = Functions.GetByte(CVehicle.VehicleOffset.GearCurr, Driver.MemoryAddress)
        Else
            If prevCar <> Player.Character.CurrentVehicle Then
                CURRENT_GEAR = 0
                VIRTUAL_GEAR = 0
                prevCar = Player.Character.CurrentVehicle
            End If

            If GEAR_SWITCHING = True Then
                If CURRENT_GEAR <= prevGear Then
                End If
            End If

            ' There are two force windows. Between 0.1 and 0.22, force is held at 0.99 and RPM
            ' drops to 0.1 if the game's gear differs. At 0.96 or more, the requested gear is
            ' written into the game, and a downshift into gears 1 to 10 sets RPM to 0.99. For
            ' example, power 0.5 in gear 3 falls in neither window, so no force is written.
            If power < 0.22 And power > 0.1 And CURRENT_GEAR <> 0 Then
                If prevGear <> CURRENT_GEAR Then
                    Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Driver.MemoryAddress, 0.1)
                End If
                forceBlock = True

            ElseIf power >= 0.96 And CURRENT_GEAR <> 0 Then
                forceBlock = True
                If prevGear <> CURRENT_GEAR Then
                    If prevGear > CURRENT_GEAR And (CURRENT_GEAR >= 1 And CURRENT_GEAR <= 10) Then
                        Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Driver.MemoryAddress, 0.99)
                    End If
                    Functions.SetByte(CVehicle.VehicleOffset.GearCurr, Driver.MemoryAddress, CURRENT_GEAR)
                End If
            Else
                forceBlock = False
            End If

            If forceBlock = True Then
                Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Driver.MemoryAddress, 0.99)
            End If


            ' The branches are tried in order and the first match sets the block. Reverse with
            ' direction 1 cuts RPM and force and blocks fully. Neutral with direction ±1 cuts
            ' force and blocks 0.7 under 15 km/h, 0.29 above. Gear 1 with direction ≥ 0 releases.
            ' Any gear above 0 with direction -1 blocks fully. Reverse with direction -1 releases.
            If direction = 1 And CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then
                Functions.SetFloat(CVehicle.VehicleOffset.engineRPM, Driver.MemoryAddress, 0)
                Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Driver.MemoryAddress, 0)
                blockWheels(Driver.MemoryAddress, 1)
            ElseIf (direction = 1 Or direction = -1) And CURRENT_GEAR = 0 And VIRTUAL_GEAR = 0 Then
                If direction = 1 Or direction = -1 Then Functions.SetFloat(CVehicle.VehicleOffset.GearForce, Driver.MemoryAddress, 0)
                If Player.Character.CurrentVehicle.Speed * 3.6 < 15 Then blockWheels(Driver.MemoryAddress, 0.7) Else blockWheels(Driver.MemoryAddress, 0.29)
            ElseIf direction >= 0 And CURRENT_GEAR = 1 Then
                blockWheels(Driver.MemoryAddress, 0)
            ElseIf direction = -1 And CURRENT_GEAR > 0 Then
                blockWheels(Driver.MemoryAddress, 1)
            ElseIf direction = -1 And CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then
                blockWheels(Driver.MemoryAddress, 0)

            End If
        End If
        ' The factor 3.6 converts metres per second to km/h and 2.23693629 converts to mph; the
        ' result is rounded to whole units.
        Dim relspeed As Single = 0

        If Not HUD_GEAR_MPH Then
            relspeed = Math.Round(Player.Character.CurrentVehicle.Speed * 3.6, 0)
        Else : relspeed = Math.Round(Player.Character.CurrentVehicle.Speed * 2.23693629, 0)
        End If


        If GEAR_ENABLED Then
            If CURRENT_GEAR > 0 Then GUI_GEAR.Text = HUD_GEAR_TEXT & CURRENT_GEAR
            If CURRENT_GEAR = 0 And VIRTUAL_GEAR = -1 Then GUI_GEAR.Text = HUD_GEAR_TEXT & "R"
            If CURRENT_GEAR = 0 And VIRTUAL_GEAR = 0 Then GUI_GEAR.Text = HUD_GEAR_TEXT & "N"
        Else
            If CURRENT_GEAR > 0 Then
                GUI_GEAR.Text = HUD_GEAR_TEXT & CURRENT_GEAR
            Else
                GUI_GEAR.Text = HUD_GEAR_TEXT & "R"
            End If
        End If

        ' Speed is padded to three digits: 7 becomes "007", 42 becomes "042", and 130 stays "130".
        If relspeed < 10 Then
            GUI_SPEED.Text = "00" & relspeed
        ElseIf relspeed < 100 Then
            GUI_SPEED.Text = "0" & relspeed
        Else
            GUI_SPEED.Text = relspeed
        End If

    End Sub
    ''' <summary>
    ''' Draws the labels that changeGear fills, and the engine RPM, each where its HUD flag is on.
    ''' </summary>
    Private Sub drawHUD()
        If HUD_GEAR_DISPLAY Then GUI_GEAR.DrawText()
        If HUD_SPEED_DISPLAY Then GUI_SPEED.DrawText()
        If HUD_RPM_DISPLAY Then
            Dim Driver As GTA.base.iAddressableObject = Player.Character.CurrentVehicle
            ' RPM is read fresh each frame, after this tick's changeGear writes, and rounded to
            ' two decimals.
            GUI_RPM.Text = "RPM " & Math.Round(Functions.GetFloat(CVehicle.VehicleOffset.engineRPM, Driver.MemoryAddress), 2)
            GUI_RPM.DrawText()
        End If
    End Sub

    ''' <summary>
    ''' Wheels 1 and 3 always get Power; wheels 0 and 2 get it only while the GearAuto byte is 0.
    ''' </summary>
    Public Sub blockWheels(address As Integer, Power As Single)
        Dim lockedGear As Byte = Functions.GetByte(CVehicle.VehicleOffset.GearAuto, address)
        If lockedGear = 0 Then
            Functions.SetFloat(CVehicle.EntityOffset.Wheel0BlockStrength, address, Power)
            Functions.SetFloat(CVehicle.EntityOffset.Wheel2BlockStrength, address, Power)
        End If
        Functions.SetFloat(CVehicle.EntityOffset.Wheel1BlockStrength, address, Power)
        Functions.SetFloat(CVehicle.EntityOffset.Wheel3BlockStrength, address, Power)
    End Sub

    ''' <summary>
    ''' Picks one of three friction sets. If the pedal is above 0, the FrontLeft and FrontRight
    ''' slots get 3.9, the rear slots get 4.9, and wheels 1 and 3 get block strength 0.5. Otherwise,
    ''' above 50 km/h the values are 4.7 and 5.6, and below that 3.9 and 4.3.
    ''' </summary>
    Public Sub BreakPedal()
        Dim Driver As GTA.base.iAddressableObject = Player.Character.CurrentVehicle
        Dim relSpeed As Single = Math.Round(Player.Character.CurrentVehicle.Speed * 3.6, 0)
        Dim pedalState As Single = Functions.GetFloat(CVehicle.VehicleOffset.accPedal, Driver.MemoryAddress)
        If pedalState > 0 Then
            ' FrontLeft has base 0, so its write uses the bare WheelFriction offset from the
            ' entity's MemoryAddress.
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction, Driver.MemoryAddress, 3.9)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearLeft, Driver.MemoryAddress, 4.9)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.FrontRight, Driver.MemoryAddress, 3.9)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearRight, Driver.MemoryAddress, 4.9)
            Functions.SetFloat(CVehicle.EntityOffset.Wheel1BlockStrength, Driver.MemoryAddress, 0.5)
            Functions.SetFloat(CVehicle.EntityOffset.Wheel3BlockStrength, Driver.MemoryAddress, 0.5)
            Game.DisplayText(1)
        ElseIf relSpeed > 50 Then

            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction, Driver.MemoryAddress, 4.7)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearLeft, Driver.MemoryAddress, 5.6)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.FrontRight, Driver.MemoryAddress, 4.7)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearRight, Driver.MemoryAddress, 5.6)
        Else
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction, Driver.MemoryAddress, 3.9)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearLeft, Driver.MemoryAddress, 4.3)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.FrontRight, Driver.MemoryAddress, 3.9)
            Functions.SetFloat(CAutomobile.WheelOffset.WheelFriction + CAutomobile.SelectedWheel.RearRight, Driver.MemoryAddress, 4.3)

        End If
    End Sub

    ''' <summary>
    ''' Runs FIX_CAR, then writes each saved parameter with the value at the same index, relying on
    ''' SaveValues keeping its two collections aligned.
    ''' </summary>
    Public Sub PimpMyRide(v As GTA.Vehicle)
        Dim iterator As Integer
        Dim offset As CVehicle.EntityOffset

        If RESTORE_DEFAULT = True Then Exit Sub
        If Not Game.Exists(v) Then Exit Sub

        [Function].Call("FIX_CAR", v)

        iterator = 0
        For Each offset In SaveValues.SavedParameters
            Common.SetValue(offset, v, SaveValues.SavedValues(iterator))
            iterator += 1
        Next

        v.ApplyForce(New Vector3(0, 0, 0))

    End Sub


    ''' <summary>
    ''' Wraps whatever the player's car last collided with, by its address. Peds with positive
    ''' health are set to -199 and vehicles with positive gas tank health to -100; the class type is
    ''' shown every call.
    ''' </summary>
    Public Sub DestroyOnCollision()
        If Player.Character.isSittingInVehicle Then
            Dim CollidedEntity As CEntity
            Dim gtaCar As CAutomobile = New CAutomobile(Player.Character.CurrentVehicle)
            CollidedEntity = New CEntity(0, gtaCar.CollidedEntity)
            Game.DisplayText("Collided " & CollidedEntity.ClassType.ToString)

            If CollidedEntity.ClassType = CEntity.EntityType.Pedestrian Then
                If CollidedEntity.Health > 0 Then CollidedEntity.Health = -199
            ElseIf CollidedEntity.ClassType = CEntity.EntityType.Vehicle Then
                Dim vehicle As CVehicle = New CVehicle(0, CollidedEntity.Address)
                If vehicle.GasTankHealth > 0 Then vehicle.GasTankHealth = -100

            End If
        End If
    End Sub

End Class
