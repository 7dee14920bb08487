''' <summary>
''' Helicopter wrapper that only forwards a handle or a vehicle to CVehicle.
''' </summary>
Public Class CHeli
    Inherits CVehicle
    Public Sub New(HeliHandle As Integer)
        MyBase.New(HeliHandle)
    End Sub

    Public Sub New(Heli As GTA.Vehicle)
        MyBase.New(Heli)
    End Sub
End Class
