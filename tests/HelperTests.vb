Imports System.Drawing
Imports GTA
Imports Xunit

''' <summary>
''' The helper classes through their public calls, on the stand-in world.
''' </summary>
Public Class HelperTests
    Inherits GameTest

    ''' <summary>
    ''' Filters the recorded native calls by name and keeps the order in which they were made.
    ''' </summary>
    Private Function CallsNamed(name As String) As Native.NativeCall()
        Return Host.Calls.Where(Function(c) c.Name = name).ToArray()
    End Function

    <Fact>
    Public Sub EntityViewsReadAndWriteByHandleAndByAddress()
        ' A CEntity made from the handle resolves to the car's address. It reads health from &H1F0
        ' and the model index from &H2E. Its collision vector takes X from &H190 and Z from &H198;
        ' Y reads 0 here.
        Functions.SetFloat(&H1F0, Car.MemoryAddress, 640)
        Functions.SetInt(&H2E, Car.MemoryAddress, 1234)
        Dim byHandle As New CEntity(Car.Handle)
        Assert.Equal(Car.MemoryAddress, byHandle.Address)
        Assert.Equal(640.0F, byHandle.Health)
        Assert.Equal(1234, byHandle.ModelIndex)
        Assert.Equal(CEntity.EntityType.Vehicle, New CEntity(0, Car.MemoryAddress).ClassType)
        Functions.SetFloat(&H190, Car.MemoryAddress, 1.5)
        Functions.SetFloat(&H198, Car.MemoryAddress, -2.25)
        Assert.Equal(New Vector3(1.5, 0, -2.25), byHandle.CollistionVector)

        ' GasTankHealth writes the float at &H1128. The rear-left wheel's friction lands at &H16B8
        ' and reads back through getWheelFloat.
        Dim vehicle As New CVehicle(Car)
        vehicle.GasTankHealth = 321
        Assert.Equal(321.0F, Functions.GetFloat(&H1128, Car.MemoryAddress))
        Dim automobile As New CAutomobile(Car.Handle)
        automobile.setWheelFloat(CAutomobile.SelectedWheel.RearLeft, CAutomobile.WheelOffset.WheelFriction, 2.5)
        Assert.Equal(2.5F, Functions.GetFloat(&H16B8, Car.MemoryAddress))
        Assert.Equal(2.5F, automobile.getWheelFloat(CAutomobile.SelectedWheel.RearLeft, CAutomobile.WheelOffset.WheelFriction))
        ' HeadLightsIntensity set through CVehicle reads back through CAutomobile's
        ' LightIntensity, so both views work on the same memory.
        vehicle.HeadLightsIntensity = 0.75
        Assert.Equal(0.75F, automobile.getCarFloat(CAutomobile.VehicleOffset.LightIntensity))
        ' Addressing by wheel and field matches the flat EntityOffset names: the rear-left field
        ' equals Wheel1 and the rear-right field equals Wheel3.
        automobile.setWheelFloat(CAutomobile.SelectedWheel.RearLeft, CAutomobile.WheelOffset.WheelCurrentZ, 0.3)
        automobile.setWheelFloat(CAutomobile.SelectedWheel.RearRight, CAutomobile.WheelOffset.WheelSuspStif, 0.6)
        Assert.Equal(0.3F, Functions.GetFloat(CVehicle.EntityOffset.Wheel1CurrentZ, Car.MemoryAddress))
        Assert.Equal(0.6F, Functions.GetFloat(CVehicle.EntityOffset.Wheel3SuspStif, Car.MemoryAddress))
        ' Each view, whether built from a vehicle, a handle or a zero handle with an address,
        ' resolves to the car's address.
        For Each view As CVehicle In {New CBike(Car), New CBoat(Car.Handle), New CHeli(Car), New CVehicle(0, Car.MemoryAddress)}
            Assert.Equal(Car.MemoryAddress, view.Address)
        Next
    End Sub

    <Fact>
    Public Sub PoolLookupNeedsTheSlotsFlagAndAnIndexInThePool()
        ' Only the exact handle resolves in the pool at &H15C17B0. Handle + 1 and 64 * 256 + 1
        ' both return 0.
        Dim other As New Vehicle(New Model(5))
        Assert.Equal(other.MemoryAddress, Functions.GetAddressOfItemInPool(&H15C17B0, other.Handle))
        Assert.Equal(0, Functions.GetAddressOfItemInPool(&H15C17B0, other.Handle + 1))
        Assert.Equal(0, Functions.GetAddressOfItemInPool(&H15C17B0, 64 * 256 + 1))
    End Sub

    <Fact>
    Public Sub DrawStringSendsItsStyleAndDrawsCentredText()
        ' With every style option set, the natives must be called in this exact order. The string
        ' width is measured before the background rectangle is drawn and the text is displayed.
        Dim label As New DrawString With {.Text = "a~n~b", .Font = 2, .PositionX = 640, .PositionY = 360, .ForeColor = Color.Red,
            .Shadow = DrawString.HintShadowType.None, .SetEdge = True, .EdgeColor = Color.Blue, .WrapText = True, .TextWrapWidth = 0.1,
            .TextWrapHeight = 0.9, .Background = True, .LineCount = 2, .TextScaleWidth = 0.5, .TextScaleHeight = 0.5, .BackColor = Color.Black}
        label.DrawText()
        Assert.Equal({"SET_TEXT_FONT", "SET_TEXT_CENTRE", "SET_TEXT_DROPSHADOW", "SET_TEXT_SCALE", "SET_TEXT_WRAP", "SET_TEXT_COLOUR", "SET_TEXT_JUSTIFY",
                      "SET_TEXT_EDGE", "GET_STRING_WIDTH_WITH_STRING", "DRAW_RECT", "DISPLAY_TEXT_WITH_LITERAL_STRING"}, Host.Calls.Select(Function(c) c.Name))
        ' The None shadow sends four zeros then 255. The edge sends flag 1, then blue as 0 0 255
        ' and alpha 255.
        Assert.Equal("SET_TEXT_DROPSHADOW 0 0 0 0 255", CallsNamed("SET_TEXT_DROPSHADOW")(0).ToString())
        Assert.Equal("SET_TEXT_EDGE 1 0 0 255 255", CallsNamed("SET_TEXT_EDGE")(0).ToString())
        Dim box As Object() = CallsNamed("DRAW_RECT")(0).Arguments
        ' The background box sits at 0.5, 0.52 with size 0.105 by 0.1. The text starts at x 0.475
        ' and is passed with its ~n~ marker unchanged.
        Assert.Equal({0.5, 0.52, 0.105, 0.1}, box.Take(4).Select(Function(number) Math.Round(CDbl(number), 5)))
        Dim text As Object() = CallsNamed("DISPLAY_TEXT_WITH_LITERAL_STRING")(0).Arguments
        Assert.Equal(0.475, CDbl(text(0)), 5)
        Assert.Equal("a~n~b", text(3))

        ' The conversions work on a 1280 by 720 screen: 0.5 of 1280 is 640 and 0.25 of 720 is 180,
        ' in both directions.
        Assert.Equal(New Size(640, 180), DrawString.ScreenPercentToScreen(0.5, 0.25))
        Assert.Equal(New Vector2(0.5, 0.25), DrawString.ScreenPositionToScreenPercent(640, 180))
        ' Clear empties the text and puts the shadow back to Down.
        label.Clear()
        Assert.Null(label.Text)
        Assert.Equal(DrawString.HintShadowType.Down, label.Shadow)
    End Sub

    <Fact>
    Public Sub DrawStringWithShadowNoEdgeAndAGivenBox()
        ' The Left shadow sends 1 1 1 1 and then 50, and no edge sends all zeros. Without WrapText
        ' no wrap call is made. A given 200 by 50 rectangle yields a box of 0.2 by 0.05.
        Dim label As New DrawString With {.Text = "x", .Shadow = DrawString.HintShadowType.Left, .Background = True, .Rectangle = New RectangleF(0, 0, 200, 50)}
        label.DrawText()
        Assert.Equal("SET_TEXT_DROPSHADOW 1 1 1 1 50", CallsNamed("SET_TEXT_DROPSHADOW")(0).ToString())
        Assert.Equal("SET_TEXT_EDGE 0 0 0 0 0", CallsNamed("SET_TEXT_EDGE")(0).ToString())
        Assert.Empty(CallsNamed("SET_TEXT_WRAP"))
        Dim box As Object() = CallsNamed("DRAW_RECT")(0).Arguments
        Assert.Equal({0.2, 0.05}, {CDbl(box(2)), CDbl(box(3))}.Select(Function(number) Math.Round(number, 5)))
    End Sub

    <Fact>
    Public Sub VisualEffectsStartEvolveAndStop()
        Dim fire As New VisualEffect()
        ' The first effect gets handle 1. Evolve sends fade 1 and Delete stops handle 1.
        fire.Start("fire", New Vector3(1, 2, 3))
        fire.Evolve()
        fire.Delete()
        Assert.Equal({"START_PTFX fire 1 2 3 1 1 1 1", "EVOLVE_PTFX fade 1", "STOP_PTFX 1"}, Host.Calls.Select(Function(c) c.ToString()))

        Dim blood As New VisualEffect()
        ' The bone effect sends its offset, then 0 and 1000. Handles count up per started effect:
        ' blood 2, smoke 3, spark 4. Trigger records one TRIGGER_PTFX call.
        blood.StartOnPedBone("blood", Host.Player.Character, Bone.Head, New Vector3(0.1, 0.2, 0.3))
        Assert.Equal({0.1F, 0.2F, 0.3F, 0, 1000.0F}, CallsNamed("START_PTFX_ON_PED_BONE")(0).Arguments.Skip(2).Take(5))
        Dim smoke As New VisualEffect()
        smoke.StartOnVehicle("smoke", Car)
        Dim spark As New VisualEffect()
        spark.StartOnObject("spark", New [Object](New Model(3)))
        Assert.Equal({2, 3, 4}, {blood.Handle, smoke.Handle, spark.Handle})
        VisualEffect.Trigger("flash", New Vector3(0, 0, 0))
        Assert.Single(CallsNamed("TRIGGER_PTFX"))

        ' DeleteAllActiveEffects stops only the started effect in MISSION_EFFECTS, since the
        ' never-started one sends no stop, and then empties the list.
        GtaVisuals.MISSION_EFFECTS.Add(blood)
        Dim never As New VisualEffect()
        never.Evolve()
        GtaVisuals.MISSION_EFFECTS.Add(never)
        Host.Calls.Clear()
        VisualEffect.DeleteAllActiveEffects()
        Assert.Equal({"STOP_PTFX 2"}, Host.Calls.Select(Function(c) c.ToString()))
        Assert.Empty(GtaVisuals.MISSION_EFFECTS)
    End Sub

    <Fact>
    Public Sub JoypadRaisesAHeldButtonOnceUntilReleased()
        ' Button state 1 held over two ticks raises ButtonDown and JoystickButtonPressed only
        ' once, and Button1 reads false after release.
        Dim pad As New GtaJoypad(0)
        Dim downs As New List(Of Integer)
        Dim pressed As New List(Of Integer)
        AddHandler pad.ButtonDown, Sub(button) downs.Add(button)
        AddHandler pad.JoystickButtonPressed, Sub(button, state) pressed.Add(button)
        Host.SetPad(1, 1, 65535, 32767, 32767)
        Host.Tick()
        Host.Tick()
        Assert.Equal({1}, downs)
        Assert.Equal({1}, pressed)
        Assert.True(pad.Button1)
        Assert.True(pad.IsJoypadButtonPressed(GtaJoypad.GameButtons.Button1Pressed))
        Host.SetPad(0, 0, 65535, 32767, 32767)
        Host.Tick()
        Assert.False(pad.Button1)
        ' The states &H80, &H10 and &H20 raise buttons 8, 5 and 6. After the loop BackButton2 is
        ' set, and state &H10 on its own sets BackButton1.
        For Each button In {&H80, &H10, &H20}
            Host.SetPad(button, 1, 65535, 32767, 32767)
            Host.Tick()
            Host.Tick()
        Next
        Assert.Equal({1, 8, 5, 6}, downs)
        Assert.True(pad.BackButton2)
        Host.SetPad(&H10, 1, 65535, 32767, 32767)
        Host.Tick()
        Assert.True(pad.BackButton1)
        ' After Clear, the next new state raises one more ButtonDown, 5 here.
        pad.Clear()
        Host.SetPad(2, 1, 65535, 32767, 32767)
        Host.Tick()
        Assert.Equal({1, 8, 5, 6, 5}, downs)
    End Sub

    <Fact>
    Public Sub JoypadChordMatchesNoButton()
        ' Going from state 1 to 3, which holds bits 1 and 2 together, raises no ButtonDown. State
        ' 2 alone then raises button 2, and Button1 reads false.
        Dim pad As New GtaJoypad(0)
        Dim downs As New List(Of Integer)
        AddHandler pad.ButtonDown, Sub(button) downs.Add(button)
        Host.SetPad(1, 1, 65535, 32767, 32767)
        Host.Tick()
        Host.SetPad(3, 2, 65535, 32767, 32767)
        Host.Tick()
        Assert.Equal({1}, downs)
        Host.SetPad(2, 1, 65535, 32767, 32767)
        Host.Tick()
        Assert.Equal({1, 2}, downs)
        Assert.False(pad.Button1)
    End Sub

    <Fact>
    Public Sub JoypadHatAndStickReportTheirDirections()
        Dim pad As New GtaJoypad(0)
        Dim hat As New List(Of Integer)
        Dim sticks As New List(Of String)
        AddHandler pad.DPad, Sub(direction, state) hat.Add(direction)
        AddHandler pad.Analog_Sticks, Sub(axis, strength) sticks.Add(axis & ":" & strength)
        Dim unplugged As New GtaJoypad(1)
        AddHandler unplugged.DPad, Sub(direction, state) hat.Add(direction)
        AddHandler unplugged.Analog_Sticks, Sub(axis, strength) sticks.Add(axis & ":" & strength)
        ' Five hat readings raise six DPad events, with -1 once the centred 65535 arrives but not
        ' again on its repeat. Pad 1 adds nothing to either list.
        For Each pov In {4500, 13500, 27000, 65535, 65535}
            Host.SetPad(0, 0, pov, 0, 32767)
            Host.Tick()
        Next
        Assert.Equal({0, 1, 2, 1, 3, -1}, hat)
        Assert.Equal({"0:-1"}, sticks)
        ' The X axis at 0 raised one stick event of strength -1. Returning it to 32767 raises one
        ' more of strength 0.
        Host.SetPad(0, 0, 65535, 32767, 32767)
        Host.Tick()
        Assert.Equal({"0:-1", "0:0"}, sticks)
    End Sub

    <Fact>
    Public Sub CommonAnswersFromTheGame()
        ' Two host ticks bring timer A to 100. The comparison skips the first recorded call and
        ' checks the three that follow.
        Host.Tick()
        Host.Tick()
        Assert.Equal(100, Common.getTimerA())
        Common.setTimeOfDay(10, 30)
        Common.setWeather(Weather.ExtraSunny)
        Dim ped As New Ped(New Model(2))
        Common.GiveDelayedWeaponToChar(ped, Weapon.Melee_BaseballBat, 30)
        Assert.Equal({"SET_TIME_OF_DAY 10 30", "FORCE_WEATHER_NOW ExtraSunny", "GIVE_DELAYED_WEAPON_TO_CHAR Ped 2 Melee_BaseballBat 30 1"},
                     Host.Calls.Skip(1).Select(Function(c) c.ToString()))
        Host.MouseWheel = -2
        Host.MousePosition = New Vector2(0.25, 0.75)
        Assert.Equal(-2, Common.getMouseWheel())
        Assert.Equal(New Vector2(0.25, 0.75), Common.getMousePosition())
        Assert.Equal(5, Common.getRandomIntegerInRange(5, 6))
        Assert.True(Common.getDefaultCopModel() = Host.BasicCopModel)
        Assert.True(Common.getCurrentCopModel() = Host.CopModel)
    End Sub

    <Fact>
    Public Sub NearestPedIsSearchedWithOrWithoutFlags()
        ' The ped 3 units away is returned over the one 5 units away. Each flag adds one FLAG_TRUE
        ' call between the begin and end of the criteria, before GET_CLOSEST_CHAR.
        Dim near As New Ped(New Model(2)) With {.Position = New Vector3(5, 0, 0)}
        Dim nearer As New Ped(New Model(2)) With {.Position = New Vector3(0, 3, 0)}
        Assert.Same(nearer, Common.getRandomPedWithFlag(0, 0, 0, 10, {CType(7, PedFlag), CType(8, PedFlag)}))
        Assert.Equal({"BEGIN_CHAR_SEARCH_CRITERIA", "ALLOW_SCENARIO_PEDS_TO_BE_RETURNED_BY_NEXT_COMMAND", "SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_TRUE",
                      "SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_TRUE", "END_CHAR_SEARCH_CRITERIA", "GET_CLOSEST_CHAR"}, Host.Calls.Select(Function(c) c.Name))
        Host.Calls.Clear()
        ' Within radius 2 neither ped is found, so the result is Nothing. The search without flags
        ' sends FLAG_FALSE once for its one flag.
        Assert.Null(Common.getRandomPedWithoutFlag(0, 0, 0, 2, {CType(7, PedFlag)}))
        Assert.Single(CallsNamed("SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_FALSE"))
    End Sub
End Class
