Imports System.IO
Imports GTA
Imports Xunit

''' <summary>
''' IVMBGearbox as the host creates it, driven by typed commands. The shipped settings bind E and Q
''' to gear up and down, M to manual mode, N to the custom automatic, T to traction control and C
''' to the clutch.
''' </summary>
Public Class GearboxTests
    Inherits GameTest

    ''' <summary>
    ''' Reads the gear as the byte at offset 4320 of the player's car, where the script writes the
    ''' gear it selects.
    ''' </summary>
    Private Function Gear() As Byte
        Return Functions.GetByte(4320, Car.MemoryAddress)
    End Function

    <Fact>
    Public Sub ManualGearboxShiftsByKeyboard()
        Start("IVMBGearbox")
        Assert.Contains("MANUAL GEARBOX ENABLED", Run("tick", "press M", "tick"))
        ' E held through a tick leaves the byte at 0. After its release and one full press the
        ' byte reads 2, so those key events count as two upshifts.
        Run("down E", "tick")
        Assert.Equal(0, Gear())
        Assert.DoesNotContain("ERROR", Run("up E", "press E", "tick"))
        Assert.Equal(2, Gear())
        Assert.Contains("MANUAL GEARBOX DISABLED", Run("press M", "tick"))
    End Sub

    <Fact>
    Public Sub ShiftsStepFromReverseThroughNeutralToFirst()
        Start("IVMBGearbox")
        ' With the float at 4296 poked to 1, shifts step one at a time: Q from neutral gives R,
        ' then E gives N, then E gives 1. The float at 6120 reads 1.0 in reverse and 0.7 in
        ' neutral.
        Run("tick", "press M", "tick", "poke float 4296 1")
        Assert.Contains("GEAR:R", Run("press Q", "tick"))
        Assert.Equal(1.0F, Functions.GetFloat(6120, Car.MemoryAddress))
        Assert.Contains("GEAR:N", Run("press E", "tick"))
        Assert.Equal(0.7F, Functions.GetFloat(6120, Car.MemoryAddress))
        Assert.Contains("GEAR:1", Run("press E", "tick"))
        Assert.Equal(1, Gear())
    End Sub

    <Fact>
    Public Sub UpshiftsStopAtGearMax()
        Start("IVMBGearbox")
        Run("tick", "press M", "tick")
        ' Seven E presses from neutral stop at gear 5, the cap the test name calls GearMax. One Q
        ' then goes to 4.
        For shift = 1 To 7
            Run("press E")
        Next
        Assert.Contains("GEAR:5", Run("tick"))
        Assert.Contains("GEAR:4", Run("press Q", "tick"))
    End Sub

    <Fact>
    Public Sub ManualGearIsWrittenOnlyAtWalkingSpeed()
        Start("IVMBGearbox")
        ' At speed 2 the chosen first gear is not written and the byte stays 0. Dropping to speed
        ' 1 lets the next tick write 1.
        Run("tick", "press M", "tick", "speed 2", "press E", "tick")
        Assert.Equal(0, Gear())
        Run("speed 1", "tick")
        Assert.Equal(1, Gear())
    End Sub

    <Fact>
    Public Sub JoystickButtonsShift()
        Start("IVMBGearbox")
        ' Pad button state 128 shifts up and 64 shifts down. 128 held across two ticks counts
        ' once, so it must return to 0 before the second press reaches gear 2. Six more
        ' release-and-press cycles from 1 stop at 5.
        Run("tick", "press M", "tick", "pad 128 1", "tick", "tick", "pad 0 0", "tick", "pad 128 1", "tick")
        Assert.Equal(2, Gear())
        Run("pad 64 1", "tick")
        Assert.Equal(1, Gear())
        For shift = 1 To 6
            Run("pad 0 0", "tick", "pad 128 1", "tick")
        Next
        Assert.Equal(5, Gear())
    End Sub

    <Fact>
    Public Sub CustomAutomaticShiftsByRpmOncePerShiftTime()
        Start("IVMBGearbox")
        ' The game's gear byte is poked to 1 before N turns the custom automatic on. With 4324 at
        ' 0.95 and speed 10, one tick upshifts to 2.
        Run("poke byte 4320 1", "tick")
        Assert.Contains("CUSTOM AUTOMATIC: True", Run("press N", "tick"))
        Run("poke float 4324 0.95", "speed 10", "tick")
        Assert.Equal(2, Gear())
        ' Eight more ticks keep gear 2 and the ninth gives 3, so a new shift waits nine ticks
        ' after the last one.
        Run("tick 8")
        Assert.Equal(2, Gear())
        Run("tick")
        Assert.Equal(3, Gear())
        ' With 4324 at 0.2, nine ticks bring a downshift to 2, and 4324 reads 0.6 afterwards.
        Run("poke float 4324 0.2", "tick 9")
        Assert.Equal(2, Gear())
        Assert.Equal(0.6F, Functions.GetFloat(4324, Car.MemoryAddress))
    End Sub

    <Fact>
    Public Sub CustomAutomaticUpshiftWaitsForTheRpmOfTheGamesGear()
        Start("IVMBGearbox")
        ' In gear 3 a value of 0.91 at 4324 does not upshift but 0.93 does, although gear 1 was
        ' given 0.95 to shift.
        Run("poke byte 4320 3", "tick", "press N", "poke float 4324 0.91", "speed 10", "tick")
        Assert.Equal(3, Gear())
        Run("poke float 4324 0.93", "tick")
        Assert.Equal(4, Gear())
    End Sub

    <Fact>
    Public Sub StockGearChangePlaysTheShiftOnceAndScrubsIt()
        Start("IVMBGearbox")
        ' Changing the gear byte outside the script makes the next tick play the shift animation
        ' and sound. The animation time starts at 0.63, reaches 1.2 after twenty ticks with no
        ' second sound, and one tick later SET_CHAR_ANIM_CURRENT_TIME is no longer called.
        Run("tick", "poke byte 4320 2")
        Dim shown As String = Run("tick")
        Assert.Contains("TASK_PLAY_ANIM_WITH_FLAGS Ped 1 shift gearbox", shown)
        Assert.Contains("PLAY_SOUND_FROM_VEHICLE 1 GEARBOX_SHIFT", shown)
        Assert.Equal(0.63F, CSng(Host.Calls.Last(Function(c) c.Name = "SET_CHAR_ANIM_CURRENT_TIME").Arguments(3)), 3)
        Assert.DoesNotContain("GEARBOX_SHIFT", Run("tick 20"))
        Assert.Equal(1.2F, CSng(Host.Calls.Last(Function(c) c.Name = "SET_CHAR_ANIM_CURRENT_TIME").Arguments(3)))
        Run("tick")
        Assert.DoesNotContain(Host.Calls, Function(c) c.Name = "SET_CHAR_ANIM_CURRENT_TIME")
    End Sub

    <Fact>
    Public Sub TractionControlDividesTheFixesBySurface()
        Start("IVMBGearbox")
        ' With the byte at 3028 set to 37, the float at 1924 at 0.5 and speed 20, one tick writes
        ' 4.0 at 5448, 2.4 at 5816 and 0.1 at 6120. After T turns traction off, the 0 poked at
        ' 5448 is left as is.
        Run("tick", "poke byte 3028 37", "poke float 1924 0.5", "speed 20", "tick")
        Assert.Equal(4.0F, Functions.GetFloat(5448, Car.MemoryAddress))
        Assert.Equal(2.4F, Functions.GetFloat(5816, Car.MemoryAddress))
        Assert.Equal(0.1F, Functions.GetFloat(6120, Car.MemoryAddress))
        Assert.Contains("TRACTION ENABLED: False", Run("press T", "poke float 5448 0", "tick"))
        Assert.Equal(0.0F, Functions.GetFloat(5448, Car.MemoryAddress))
    End Sub

    <Fact>
    Public Sub TractionBelowItsWindowRestoresTheVehiclesOwn()
        Start("IVMBGearbox")
        ' The 3 poked at 5448 before the first tick is kept as the vehicle's own value. In first
        ' gear with 1924 at 0.5, traction writes 2.0; with 1924 at 0.1 the 3.0 is put back.
        Run("poke float 5448 3", "tick", "press M", "press E", "poke float 1924 0.5", "speed 20", "tick")
        Assert.Equal(2.0F, Functions.GetFloat(5448, Car.MemoryAddress))
        Run("poke float 1924 0.1", "tick")
        Assert.Equal(3.0F, Functions.GetFloat(5448, Car.MemoryAddress))
    End Sub

    <Fact>
    Public Sub ShiftWithoutTheClutchGrindsAndFails()
        ' With clutch and damage on in the model's own file, E without C plays the grind and the
        ' gear stays 0. E pressed while C is held shifts to 1.
        ModelSettings(Host.DefaultModel, "CLUTCH_ENABLED=True", "DAMAGE_ENABLED=True")
        Start("IVMBGearbox")
        Run("tick", "press M", "tick")
        Assert.Contains("GEARBOX_GRIND", Run("press E"))
        Run("tick")
        Assert.Equal(0, Gear())
        Run("down C", "press E", "up C", "tick")
        Assert.Equal(1, Gear())
    End Sub

    <Fact>
    Public Sub LowEngineHealthFailsOnARollOverFifty()
        ModelSettings(Host.DefaultModel, "DAMAGE_ENABLED=True")
        Start("IVMBGearbox")
        ' At engine health 50 each shift rolls: Roll makes the roll 51, which grinds, then 50,
        ' which shifts to 1.
        Run("tick", "press M", "tick", "health 50")
        Host.Random = New Roll(51)
        Assert.Contains("GEARBOX_GRIND", Run("press E"))
        Host.Random = New Roll(50)
        Run("press E", "tick")
        Assert.Equal(1, Gear())
    End Sub

    <Fact>
    Public Sub EngineStallsInAHighGearAtLowSpeedOnARollOverFifty()
        ModelSettings(Host.DefaultModel, "DAMAGE_ENABLED=True")
        Start("IVMBGearbox")
        ' Three upshifts at speed 5 leave the car in gear 3. A roll of 50 keeps the engine running
        ' and a roll of 99 stalls it.
        Run("tick", "press M", "tick", "press E", "press E", "press E", "poke float 4296 1", "speed 5")
        Host.Random = New Roll(50)
        Run("tick")
        Assert.True(Car.EngineRunning)
        Host.Random = New Roll(99)
        Run("tick")
        Assert.False(Car.EngineRunning)
    End Sub

    <Fact>
    Public Sub HornPlaysOncePerPressAndANearbyPedReacts()
        Start("IVMBGearbox")
        ' Game key 54 held down sounds the horn once for vehicle 2 and clears the tasks of the ped
        ' the ped command adds. Another tick with the key still down adds nothing; release and a
        ' new press sound it again.
        Dim shown As String = Run("tick", "ped", "gamekey 54 down", "tick")
        Assert.Contains("PLAY_SOUND_FROM_VEHICLE 2 HORN_TRUCK", shown)
        Assert.Contains("Task.ClearAll Ped 2", shown)
        Assert.DoesNotContain("HORN_TRUCK", Run("tick"))
        Assert.Contains("HORN_TRUCK", Run("gamekey 54 up", "tick", "gamekey 54 down", "tick"))
    End Sub

    <Fact>
    Public Sub HornLeavesFarPedsAloneAndCopsUnchased()
        Start("IVMBGearbox")
        ' A ped 60 units away is left alone, and a cop-model ped only 3 units away gets no task
        ' clear.
        Dim far As New Ped(New Model(2)) With {.Position = New Vector3(60, 0, 0)}
        Assert.DoesNotContain("Ped 2", Run("tick", "gamekey 54 down", "tick"))
        Dim cop As New Ped(Host.CopModel) With {.Position = New Vector3(3, 0, 0)}
        Assert.DoesNotContain("Task.ClearAll", Run("gamekey 54 up", "tick", "gamekey 54 down", "tick"))
    End Sub

    <Fact>
    Public Sub HudShowsGearAndPaddedSpeedAndInfoForItsDelay()
        Start("IVMBGearbox")
        ' Speed 20 shows as 072 (20 × 3.6 = 72), padded to three digits. After T the info line
        ' stays through the 39 ticks that follow and is gone on the next one.
        Assert.Contains("screen: GEAR:N | 072", Run("speed 20", "tick"))
        Run("press T")
        Assert.Contains("TRACTION ENABLED: False", Run("tick 39"))
        Assert.DoesNotContain("TRACTION ENABLED", Run("tick"))
    End Sub

    <Fact>
    Public Sub HudPadsSpeedToThreeDigitsInMph()
        ' With HUD_GEAR_MPH the speed is multiplied by about 2.237 and rounded: 20 gives 44.7,
        ' shown as 045; 1 gives 002; 50 gives 111.8, shown as 112.
        ModelSettings(Host.DefaultModel, "HUD_GEAR_MPH=True")
        Start("IVMBGearbox")
        Assert.Contains("| 045", Run("speed 20", "tick"))
        Assert.Contains("| 002", Run("speed 1", "tick"))
        Assert.Contains("| 112", Run("speed 50", "tick"))
    End Sub

    <Fact>
    Public Sub MapRebindsTheSixKeysAndSaves()
        Start("IVMBGearbox")
        ' console map 1 prompts for the six bindings in turn, each confirmed with Return. They are
        ' saved as key codes: Z is 90 for gear up and H is 72 for the clutch. Afterwards V then Z
        ' gives gear 1.
        Assert.Contains("Press key for KEY_GEAR_UP", Run("tick", "console map 1", "tick"))
        For Each key In {"Z", "X", "V", "B", "G", "H"}
            Run("press " & key, "tick", "down Return", "tick", "up Return")
        Next
        Assert.Contains("Mapping complete", Run("tick", "tick"))
        Dim saved As String = File.ReadAllText(Path.Combine(Scripts, "mbgearbox.ini"))
        Assert.Contains("KEY_GEAR_UP=90", saved)
        Assert.Contains("KEY_GEAR_CLUTCH=72", saved)
        Run("press V", "tick", "press Z", "tick")
        Assert.Equal(1, Gear())
    End Sub

    <Fact>
    Public Sub MapWithoutOneChangesNothingAndZeroStopsIt()
        Start("IVMBGearbox")
        ' A bare console map starts no prompt. Sent after map 1, it reports Z as the gear-up key.
        ' map 0 ends mapping, so M enables manual mode again.
        Run("tick", "console map")
        Assert.DoesNotContain("Press key", Run("tick"))
        Assert.Contains("KEY_GEAR_UP - Z", Run("console map 1", "console map", "press Z", "tick"))
        Assert.Contains("MANUAL GEARBOX ENABLED", Run("console map 0", "tick", "press M", "tick"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheModelsFileWhereItExistsElseTheDefault()
        Start("IVMBGearbox")
        ' With the default file cut down to a bare [GEAR] section, save rewrites it in full
        ' (traction key 84). Once the model's own file exists, save writes there instead.
        File.WriteAllText(Path.Combine(Scripts, "mbgearbox.ini"), "[GEAR]")
        Assert.Contains("saving default ini", Run("console save"))
        Assert.Contains("KEY_TRACTION=84", File.ReadAllText(Path.Combine(Scripts, "mbgearbox.ini")))
        File.WriteAllText(Path.Combine(Scripts, "mbgearbox", Host.DefaultModel & ".ini"), "[GEAR]")
        Run("console save")
        Assert.Contains("KEY_GEAR_UP=69", File.ReadAllText(Path.Combine(Scripts, "mbgearbox", Host.DefaultModel & ".ini")))
    End Sub

    <Fact>
    Public Sub DohashShowsTheHashAndCopiesTheSettingsOnce()
        Start("IVMBGearbox")
        ' dohash shows the current vehicle's hash, 1000 here. dohash 1 copies the default file to
        ' 1000.ini unchanged, and a second call only reports that the file exists.
        Assert.Contains("HASH: 1000", Run("console dohash", "tick"))
        Assert.Contains("FILE SAVED AS 1000.ini", Run("console dohash 1", "tick"))
        Assert.Equal(File.ReadAllText(Path.Combine(Scripts, "mbgearbox.ini")), File.ReadAllText(Path.Combine(Scripts, "mbgearbox", "1000.ini")))
        Assert.Contains("FILE 1000.ini ALREADY EXISTS", Run("console dohash 1", "tick"))
    End Sub

    <Fact>
    Public Sub AnotherVehicleResetsToNeutralAndLoadsItsModelsSettings()
        ' Model 2000 gets its own file with different HUD text. Entering it resets to neutral
        ' under that text, while model 3000, which has no file, shows the default GEAR: text.
        ModelSettings(2000, "HUD_GEAR_TEXT=TRUCK:")
        Start("IVMBGearbox")
        Assert.Contains("GEAR:1", Run("tick", "press M", "tick", "press E", "tick"))
        Assert.Contains("TRUCK:N", Run("enter 2000", "tick"))
        Assert.Contains("GEAR:N", Run("enter 3000", "tick"))
    End Sub
End Class

''' <summary>
''' A random roll that always gives the same number.
''' </summary>
Public Class Roll
    Inherits Random
    Private ReadOnly number As Integer
    Public Sub New(number As Integer)
        Me.number = number
    End Sub
    ''' <summary>
    ''' Returns the fixed number whatever range is asked for, so a test decides each roll's outcome,
    ''' such as 50 against 51.
    ''' </summary>
    Public Overrides Function [Next](minValue As Integer, maxValue As Integer) As Integer
        Return number
    End Function
End Class
