Imports System.IO
Imports GTA
Imports Xunit

''' <summary>
''' The older Example script: its gearbox as the host creates it (Home toggles, Page Up and Page
''' Down shift), and its public helpers.
''' </summary>
Public Class ExampleTests
    Inherits GameTest

    ''' <summary>
    ''' Home must be pressed between two ticks before Page Up shifts. After two Page Ups the HUD
    ''' already reads gear 2, yet the byte at 4320 stays 0. It only becomes 2 once the float at 4336
    ''' is poked to 0.97.
    ''' </summary>
    <Fact>
    Public Sub ExampleShiftsAndWritesTheGearAtFullForce()
        Start("Example")
        Run("tick", "press Home", "tick")
        Assert.Contains("GEAR 2 | 000 | RPM 0", Run("press PageUp", "press PageUp", "tick"))
        Assert.Equal(0, Functions.GetByte(4320, Car.MemoryAddress))
        Assert.Contains("RPM 0.5", Run("poke float 4336 0.97", "poke float 4324 0.5", "tick"))
        Assert.Equal(2, Functions.GetByte(4320, Car.MemoryAddress))
        ' Three Page Downs from gear 2 end in reverse, which the HUD shows as R.
        Assert.Contains("GEAR R", Run("press PageDown", "press PageDown", "press PageDown", "tick"))
    End Sub

    ''' <summary>
    ''' Adds each wheel selector to the friction offset, so the array is ordered front-left,
    ''' rear-left, front-right, rear-right; the asserts below rely on that order.
    ''' </summary>
    Private Function Frictions() As Single()
        Return Array.ConvertAll({CAutomobile.SelectedWheel.FrontLeft, CAutomobile.SelectedWheel.RearLeft, CAutomobile.SelectedWheel.FrontRight, CAutomobile.SelectedWheel.RearRight},
                                Function(wheel) Functions.GetFloat(CAutomobile.WheelOffset.WheelFriction + wheel, Car.MemoryAddress))
    End Function

    ''' <summary>
    ''' Full pedal gives every front wheel 3.9 and every rear wheel 4.9, and sets the float at 6856
    ''' to 0.5. With the pedal released, speed alone decides: 14.2 gives 4.7 and 5.6, while 13.8,
    ''' only 0.4 lower, gives 3.9 and 4.3.
    ''' </summary>
    <Fact>
    Public Sub BreakPedalSetsWheelFrictionByPedalAndSpeed()
        Dim example As New Example()
        Functions.SetFloat(CVehicle.VehicleOffset.accPedal, Car.MemoryAddress, 1)
        example.BreakPedal()
        Assert.Equal({3.9F, 4.9F, 3.9F, 4.9F}, Frictions())
        Assert.Equal(0.5F, Functions.GetFloat(6856, Car.MemoryAddress))
        Functions.SetFloat(CVehicle.VehicleOffset.accPedal, Car.MemoryAddress, 0)
        Car.Speed = 14.2
        example.BreakPedal()
        Assert.Equal({4.7F, 5.6F, 4.7F, 5.6F}, Frictions())
        Car.Speed = 13.8
        example.BreakPedal()
        Assert.Equal({3.9F, 4.3F, 3.9F, 4.3F}, Frictions())
    End Sub

    <Fact>
    Public Sub SavedValuesAreReadFromAFileAndWrittenIntoCars()
        Dim values As String = Path.Combine(Scripts, "values.txt")
        ' The x entry is dropped and the repeated 4392 keeps its later value 0.25, so two offsets
        ' remain in first-seen order: 4392 then 4328, paired with 0.25 and 123.
        File.WriteAllText(values, "4392,0.5:4328,123:x,1:4392,0.25")
        FileIO.readFile(values)
        Assert.Equal({4392, 4328}, SaveValues.SavedParameters.Select(Function(offset) CInt(offset)))
        Assert.Equal({0.25F, 123.0F}, SaveValues.SavedValues)
        Assert.Equal(3, Host.Calls.Where(Function(c) c.Name = "PLAY_SOUND_FRONTEND").Count())

        Car.EngineHealth = 10
        ' PimpMyRide raises engine health from 10 to 1000 and writes the saved 0.25 at 4392.
        ' Restore puts the saved values into any vehicle and issues FIX_CAR with that vehicle.
        Call New Example().PimpMyRide(Car)
        Assert.Equal(1000.0F, Car.EngineHealth)
        Assert.Equal(0.25F, Functions.GetFloat(4392, Car.MemoryAddress))
        Dim other As New Vehicle(New Model(5))
        SaveValues.Restore(other)
        Assert.Equal(123.0F, Functions.GetFloat(4328, other.MemoryAddress))
        Assert.Contains(Host.Calls, Function(c) c.Name = "FIX_CAR" AndAlso c.Arguments(0) Is other)

        ' Rereading a file whose only entry gives 9 for 4392 leaves both saved values unchanged.
        File.WriteAllText(values, "4392,9")
        FileIO.readFile(values)
        Assert.Equal({0.25F, 123.0F}, SaveValues.SavedValues)
    End Sub

    <Fact>
    Public Sub DestroyOnCollisionKillsAPedAndEmptiesAVehiclesTank()
        Dim example As New Example()
        Dim ped As New Ped(New Model(2))
        Functions.SetFloat(&H1F0, ped.MemoryAddress, 100)
        ' Storing the ped's address in the car's int at &H154 is what makes DestroyOnCollision act
        ' on that ped. Its float at &H1F0, the offset CEntity.Health reads, drops from 100 to
        ' -199.
        Functions.SetInt(&H154, Car.MemoryAddress, ped.MemoryAddress)
        example.DestroyOnCollision()
        Assert.Equal(-199.0F, Functions.GetFloat(&H1F0, ped.MemoryAddress))
        Assert.Contains(Host.Calls, Function(c) c.ToString() = "DisplayText Collided Pedestrian")

        Dim other As New Vehicle(New Model(5))
        Functions.SetFloat(&H1128, other.MemoryAddress, 800)
        ' For a vehicle the float at &H1128, which CVehicle.GasTankHealth writes, drops from 800
        ' to -100.
        Functions.SetInt(&H154, Car.MemoryAddress, other.MemoryAddress)
        example.DestroyOnCollision()
        Assert.Equal(-100.0F, Functions.GetFloat(&H1128, other.MemoryAddress))
    End Sub
End Class
