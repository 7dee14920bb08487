' Wraps single native game calls in typed helpers: each passes its arguments through
' GTA.Native.Function.Call, and where the native returns data through out parameters, allocates a
' GTA.Native.Pointer of the expected type and reads its Value afterwards. The two ped searches
' follow a fixed order: begin criteria, allow scenario peds, add one condition per flag, end
' criteria, then ask for the closest ped within the radius. SetValue bypasses the native layer and
' writes a Single straight to a vehicle's memory address.
Option Strict On
Option Explicit On
Option Infer On

Module Common
    Public Function getTimerA() As Int32
        Return GTA.Native.Function.Call(Of Integer)("TIMERA")
    End Function
    Public Sub setTimeOfDay(Hour As Int32, Minute As Int32)
        GTA.Native.Function.Call("SET_TIME_OF_DAY", Hour, Minute)
    End Sub
    Public Sub setWeather(newWeather As GTA.Weather)
        GTA.Native.Function.Call("FORCE_WEATHER_NOW", newWeather)
    End Sub
    Public Function getMouseWheel() As Int32
        Dim iMouseWheel As New GTA.Native.Pointer(GetType(Int32))
        GTA.Native.Function.Call(Of Int32)("GET_MOUSE_WHEEL", iMouseWheel)
        ' The wheel delta comes back through the pointer, not through the call's return value,
        ' which is discarded.
        Return CInt(iMouseWheel.Value)
    End Function
    Public Function getMousePosition() As GTA.Vector2
        Dim iMouseX As New GTA.Native.Pointer(GetType(Single))
        Dim iMouseY As New GTA.Native.Pointer(GetType(Single))
        GTA.Native.Function.Call(Of Int32)("GET_MOUSE_POSITION", iMouseX, iMouseY)
        Return New GTA.Vector2(CSng(iMouseX.Value), CSng(iMouseY.Value))
    End Function
    Public Function getRandomIntegerInRange(Low As Int32, High As Int32) As Integer
        Dim RandResults As New GTA.Native.Pointer(GetType(Integer))
        ' Seeding the pointer with Low means the result is Low if the native leaves the pointer
        ' unwritten.
        RandResults.SetValue(Low)
        GTA.Native.Function.Call("GENERATE_RANDOM_INT_IN_RANGE", Low, High, RandResults)
        Return CInt(RandResults.Value)
    End Function

    Public Function getDefaultCopModel() As GTA.Model
        Dim CurrentCopModel As New GTA.Native.Pointer(GetType(GTA.Model))
        ' The model arrives through the out pointer, and the call's own return value is discarded.
        GTA.Native.Function.Call(Of Integer)("GET_CURRENT_BASIC_COP_MODEL", CurrentCopModel)
        Return CType(CurrentCopModel.Value, GTA.Model)
    End Function
    Public Function getCurrentCopModel() As GTA.Model
        Dim CurrentCopModel As New GTA.Native.Pointer(GetType(GTA.Model))
        GTA.Native.Function.Call(Of Integer)("GET_CURRENT_COP_MODEL", CurrentCopModel)
        Return CType(CurrentCopModel.Value, GTA.Model)
    End Function

    Public Sub GiveDelayedWeaponToChar(Character As GTA.Ped, weapID As GTA.Weapon, Ammo As Int32)
        GTA.Native.Function.Call("GIVE_DELAYED_WEAPON_TO_CHAR", Character, weapID, Ammo, 1)
    End Sub

    Public Function getRandomPedWithFlag(x As Single, y As Single, z As Single, radius As Single, ByVal iPedFlag As GTA.PedFlag()) As GTA.Ped
        Dim iPed As New GTA.Native.Pointer(GetType(GTA.Ped))

        ' The flag conditions are added between BEGIN_CHAR_SEARCH_CRITERIA and
        ' END_CHAR_SEARCH_CRITERIA, and the query runs only after the block is closed.
        GTA.Native.Function.Call("BEGIN_CHAR_SEARCH_CRITERIA")
        GTA.Native.Function.Call("ALLOW_SCENARIO_PEDS_TO_BE_RETURNED_BY_NEXT_COMMAND", 1)
        ' An empty flag array adds no condition, leaving only the scenario-ped allowance.
        For Each ePedFlag As GTA.PedFlag In iPedFlag
            GTA.Native.Function.Call("SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_TRUE", ePedFlag)
        Next
        GTA.Native.Function.Call("END_CHAR_SEARCH_CRITERIA")
        GTA.Native.Function.Call("GET_CLOSEST_CHAR", x, y, z, radius, 1, 0, iPed)

        ' The function's own name serves as the result variable, filled from the pointer after
        ' GET_CLOSEST_CHAR writes it.
        getRandomPedWithFlag = CType(iPed.Value, GTA.Ped)
        GTA.Game.Exists(getRandomPedWithFlag)
        Return getRandomPedWithFlag
    End Function
    Public Function getRandomPedWithoutFlag(x As Single, y As Single, z As Single, radius As Single, ByVal iPedFlag As GTA.PedFlag()) As GTA.Ped
        Dim iPed As New GTA.Native.Pointer(GetType(GTA.Ped))

        GTA.Native.Function.Call("BEGIN_CHAR_SEARCH_CRITERIA")
        GTA.Native.Function.Call("ALLOW_SCENARIO_PEDS_TO_BE_RETURNED_BY_NEXT_COMMAND", 1)
        ' Mirrors the search above, except that each flag is required to be false instead of true.
        For Each ePedFlag As GTA.PedFlag In iPedFlag
            GTA.Native.Function.Call("SEARCH_CRITERIA_CONSIDER_PEDS_WITH_FLAG_FALSE", ePedFlag)
        Next
        GTA.Native.Function.Call("END_CHAR_SEARCH_CRITERIA")
        GTA.Native.Function.Call("GET_CLOSEST_CHAR", x, y, z, radius, 1, 0, iPed)

        getRandomPedWithoutFlag = CType(iPed.Value, GTA.Ped)
        GTA.Game.Exists(getRandomPedWithoutFlag)
        Return getRandomPedWithoutFlag
    End Function

    ''' <summary>
    ''' Writes the Single at that offset of the vehicle.
    ''' </summary>
    Public Sub SetValue(offset As CVehicle.EntityOffset, vehicle As GTA.Vehicle, value As Single)
        ' The address comes from vehicle.MemoryAddress rather than from a pool lookup by handle as
        ' in CVehicle.
        Functions.SetFloat(offset, vehicle.MemoryAddress, value)
    End Sub

    Public Function getCarHandle(Car As GTA.Vehicle) As Int32
        Return Car.Handle
    End Function
End Module
