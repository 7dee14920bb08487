' Wraps the game's particle effect natives. Each instance stores the handle returned when its
' effect starts, and -1 means none. The start methods keep the previous handle when the native
' returns -1, and Delete and Evolve do nothing while the handle is -1. Trigger plays an effect
' that gets no handle.
Imports GTA
Imports GTA.Native

Public Class VisualEffect
    Public Property Handle As Integer = -1
    ''' <summary>
    ''' Stops every listed effect that has a handle, then empties the whole list.
    ''' </summary>
    Public Shared Sub DeleteAllActiveEffects()
        For Each Effect In MISSION_EFFECTS
            If Effect.Handle <> -1 Then
                [Function].Call("STOP_PTFX", Effect.Handle)

            End If
        Next
        MISSION_EFFECTS.Clear()
    End Sub

    Public Shared Sub Trigger(EffectName As String, Position As GTA.Vector3, Optional ByVal Size As Single = 1.0!)
        ' The returned value is discarded, so this effect cannot be stopped or evolved later.
        [Function].Call(Of Integer)("TRIGGER_PTFX", EffectName, Position.X, Position.Y, Position.Z, 0.0F, 0.2F, 0.2F, Size)
    End Sub

    Public Sub StartOnPedBone(EffectName As String, TargetPed As Ped, Bone As GTA.Bone, Optional ByVal Offset As GTA.Vector3 = Nothing, Optional Size As Single = 1.0, Optional Rotation As Vector3 = Nothing)
        Dim Message As Integer
        ' An omitted Rotation and an explicit zero vector both equal Nothing, so both take the
        ' second call with its fixed 1000 and 0 arguments.
        If Not Rotation = Nothing Then
            Message = [Function].Call(Of Integer)("START_PTFX_ON_PED_BONE", EffectName, TargetPed, Offset.X, Offset.Y, Offset.Z, 0, Rotation.X, Rotation.Y, CInt(Bone), Size)
        Else
            Message = [Function].Call(Of Integer)("START_PTFX_ON_PED_BONE", EffectName, TargetPed, Offset.X, Offset.Y, Offset.Z, 0, 1000.0F, 0, CInt(Bone), Size)
        End If

        If Not Message = -1 Then
            Me.Handle = Message
        End If
    End Sub

    Public Sub Start(EffectName As String, Position As Vector3)
        Dim Message As Integer
        Message = [Function].Call(Of Integer)("START_PTFX", EffectName, Position.X, Position.Y, Position.Z, 1.0F, 1.0F, 1.0F, 1.0F)
        If Not Message = -1 Then
            Me.Handle = Message
        End If
    End Sub

    Public Sub StartOnVehicle(EffectName As String, TargetVehicle As GTA.Vehicle, Optional ByVal Offset As GTA.Vector3 = Nothing, Optional Size As Single = 1.0)
        Dim Message As Integer
        Message = [Function].Call(Of Integer)("START_PTFX_ON_VEH", EffectName, TargetVehicle, Offset.X, Offset.Y, Offset.Z, 0.0F, 0.0F, 0.0F, Size)
        If Not Message = -1 Then
            Me.Handle = Message
        End If
    End Sub

    Public Sub StartOnObject(EffectName As String, ObjectName As GTA.[Object], Optional ByVal Offset As GTA.Vector3 = Nothing, Optional EffectSize As Single = 1.0)
        Dim Message As Integer

        ' A Vector3 left as Nothing already has zero components, so this keeps the same offset.
        If Offset = Nothing Then Offset = New Vector3(0, 0, 0)
        Message = [Function].Call(Of Integer)("START_PTFX_ON_OBJ", EffectName, ObjectName, Offset.X, Offset.Y, Offset.Z, 0.0F, 0.0F, 0.0F, EffectSize)
        If Not Message = -1 Then
            Me.Handle = Message
        End If
    End Sub

    Public Sub Restart()
        If Me.Handle = -1 Then

        End If
    End Sub

    Public Sub Delete()
        ' Handle is not reset after stopping, so Evolve and a second Delete still pass the old
        ' value.
        If Not Me.Handle = -1 Then
            [Function].Call("STOP_PTFX", Me.Handle)
        End If
    End Sub

    ''' <summary>
    ''' Sends Message with the handle, and Message is "fade" unless another is given.
    ''' </summary>
    Public Sub Evolve(Optional ByVal Message As String = "fade")
        If Not Me.Handle = -1 Then
            [Function].Call("EVOLVE_PTFX", Message, Me.Handle)
        End If
    End Sub

End Class
