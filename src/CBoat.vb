''' <summary>
''' Boat wrapper that only forwards a handle or a vehicle to CVehicle.
''' </summary>
Public Class CBoat
    Inherits CVehicle
    Public Sub New(boatHandle As Integer)
        MyBase.New(boatHandle)
    End Sub

    Public Sub New(boat As GTA.Vehicle)
        MyBase.New(boat)
    End Sub
End Class
