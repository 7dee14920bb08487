' Reads and writes fields of a vehicle's memory through Functions, each at a byte offset from the
' vehicle's base address. A wheel field's offset is a SelectedWheel base plus a WheelOffset field.
' Every accessor gets the base from getAddress, which uses an address given at construction and
' otherwise looks the handle up in a pool.
Imports GTA

Public Class CAutomobile
    Inherits CVehicle
    Public ReadOnly Address


    ''' <summary>
    ''' A vAddress of zero or less leaves Address at 0, so later accesses fall back to the pool
    ''' lookup by handle.
    ''' </summary>
    Public Sub New(vHandle As Integer, Optional vAddress As Integer = 0)
        MyBase.New(vHandle, vAddress)
        Address = 0
        If vAddress > 0 Then Address = vAddress
    End Sub

    ''' <summary>
    ''' The wheel bases are &amp;H170 apart. For example, RearLeft plus WheelFriction is &amp;H170 +
    ''' &amp;H1548 = &amp;H16B8.
    ''' </summary>
    Public Enum SelectedWheel
        FrontLeft = &H0
        RearLeft = &H170
        FrontRight = &H2E0
        RearRight = &H450
    End Enum

    Public Enum WheelOffset As Integer
        WheelOffsetZ = &H1528
        WheelRealWidth = &H1530
        WheelCurrentZ = &H1534
        WheelSuspB = &H1538
        WheelFriction = &H1548
        WheelSuspStif = &H153C
        WheelOffsetY = &H1540
        WheelSuspC = &H1544
        WheelScaleX = &H1560
        WheelScaleY = &H1568
        WheelSuspD = &H1570
        ChasisYCenter = &H1574
        WheelPositionX = &H1580
        WheelSuspensionHeight = &H1588
        WheelAxlePos = &H158E
        WheelSuspE = &H1590
        WheelPressure = &H1594
        WheelCurrentY = &H1598
        WheelRotation = &H159C
        WheelSuspHealth = &H167C
    End Enum

    ''' <summary>
    ''' The wheel base and the field offset are summed into one offset; the set and get pairs below
    ''' differ only in the width they access.
    ''' </summary>
    Public Sub setWheelFloat(wheel As WheelOffset, Param As WheelOffset, value As Single)
        Functions.SetFloat(Param + wheel, getAddress, value)
    End Sub

    Public Sub setWheelInt(wheel As WheelOffset, Param As WheelOffset, value As Integer)
        Functions.SetInt(Param + wheel, getAddress, value)
    End Sub

    Public Sub setWheelByte(wheel As WheelOffset, Param As WheelOffset, value As Byte)
        Functions.SetByte(Param + wheel, getAddress, value)
    End Sub
    Public Function getWheelByte(wheel As WheelOffset, Param As WheelOffset) As Byte
        Return Functions.GetByte(Param + wheel, getAddress)
    End Function
    Public Function getWheelInt(wheel As WheelOffset, Param As WheelOffset) As Integer
        Return Functions.GetInt(Param + wheel, getAddress)
    End Function
    Public Function getWheelFloat(wheel As WheelOffset, Param As WheelOffset) As Single
        Return Functions.GetFloat(Param + wheel, getAddress)
    End Function

    Public Function getCarByte(Param As VehicleOffset) As Byte
        Return Functions.GetByte(Param, getAddress)
    End Function
    Public Function getCarInt(Param As VehicleOffset) As Integer
        Return Functions.GetInt(Param, getAddress)
    End Function
    Public Function getCarFloat(Param As VehicleOffset) As Single
        Return Functions.GetFloat(Param, getAddress)
    End Function
    ''' <summary>
    ''' With no stored address, the pool lookup runs again on every call.
    ''' </summary>
    Private Function getAddress() As Integer
        If Address > 0 Then
            Return Address
        Else
            Return Functions.GetAddressOfItemInPool(22812592, MyBase.Handle)
        End If
    End Function

    ''' <summary>
    ''' Wrapping a GTA.Vehicle stores no address, so every access goes through the pool lookup.
    ''' </summary>
    Public Sub New(car As GTA.Vehicle)
        MyBase.New(car)
        Address = 0
    End Sub
End Class
