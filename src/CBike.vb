' Wraps a bike as a CVehicle and lists offsets of its suspension and tire health fields, with no
' accessors of its own.
Imports GTA

Public Class CBike
    Inherits CVehicle
    Public Sub New(bikeHandle As Integer)
        MyBase.New(bikeHandle)
    End Sub
    Public Sub New(Bike As GTA.Vehicle)
        MyBase.New(Bike)
    End Sub
    Public Enum BikeOffset As Integer
        RearSuspensionHealth = &H15FC
        FrontSuspensionHealth = &H176C
        FrontSuspensionTireHealth = &H1770
    End Enum
End Class
