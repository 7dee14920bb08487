' Keeps vehicle parameter offsets and float values in two parallel collections. FileIO fills them,
' and Restore or Example.PimpMyRide writes them to a vehicle.
Imports GTA
Imports GTA.Native

Public Class SaveValues
    Public Shared Property SavedParameters As New Collections.ObjectModel.Collection(Of CVehicle.EntityOffset)
    Public Shared Property SavedValues As New Collections.ObjectModel.Collection(Of Single)

    Public Shared Sub Release()
        SavedParameters.Clear()
        SavedValues.Clear()
    End Sub
    ''' <summary>
    ''' A repeated parameter overwrites its value in place, so each offset appears once and the two
    ''' collections stay aligned by index.
    ''' </summary>
    Public Shared Sub SaveValue(Parameter As CVehicle.EntityOffset, Value As Single)

        Dim index As Integer = SavedParameters.IndexOf(Parameter)
        If index < 0 Then
            SavedParameters.Add(Parameter)
            SavedValues.Add(Value)
        Else
            SavedValues(index) = Value
        End If

    End Sub

    Public Shared Sub Restore(TargetVehicle As GTA.Vehicle)

        Dim index As Integer = 0
        Dim handle As Integer = Common.getCarHandle(TargetVehicle)
        Dim param As CVehicle.EntityOffset
        Dim value As Single
        ' Values are written by handle, and FIX_CAR runs only after all the writes.
        For Each param In SavedParameters
            value = SavedValues(index)
            Functions.SetVehicleFloat(param, handle, value)
            index += 1
        Next
        [Function].Call("FIX_CAR", TargetVehicle)


    End Sub
End Class
