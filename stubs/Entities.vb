' Stand-in for the game's entities as the script hook shows them (GTA IV and its .NET script hook
' can't be had here): the player, peds, vehicles and objects of the stand-in world, each with a
' block of real memory of this process that the scripts read and write, and the value types and
' enums that the scripts name. What peds are told to do is recorded in Host.Calls.
Imports System.Runtime.InteropServices

Namespace GTA
    Namespace base
        Public Interface iAddressableObject
            ReadOnly Property MemoryAddress As Integer
        End Interface

        ''' <summary>
        ''' A thing of the world: its handle, and its memory block, whose byte at &amp;H28 holds its
        ''' entity type.
        ''' </summary>
        Public MustInherit Class HandleObject
            Implements iAddressableObject
            Public ReadOnly Property Handle As Integer
            Public ReadOnly Property MemoryAddress As Integer Implements iAddressableObject.MemoryAddress
            Public Property Position As Vector3
            Public Property Model As Model

            Protected Sub New(handle As Integer, address As Integer, entityType As Byte, model As Model)
                Me.Handle = handle
                MemoryAddress = address
                Me.Model = model
                Marshal.WriteByte(New IntPtr(address + &H28), entityType)
            End Sub

            Public Shared Operator =(a As HandleObject, b As HandleObject) As Boolean
                Return a Is b
            End Operator
            Public Shared Operator <>(a As HandleObject, b As HandleObject) As Boolean
                Return a IsNot b
            End Operator

            Public Overrides Function ToString() As String
                Return TypeName(Me) & " " & Handle
            End Function
        End Class
    End Namespace

    Public Class Vehicle
        Inherits base.HandleObject
        ''' <summary>
        ''' Speed, EngineHealth and these flags are plain values that change only when set, while
        ''' the game's follow the vehicle's actual state.
        ''' </summary>
        Public Property Speed As Single
        Public Property EngineHealth As Single = 1000
        Public Property EngineRunning As Boolean = True
        Public Property isOnAllWheels As Boolean = True

        ''' <summary>
        ''' Takes the next slot of the vehicle pool; the handle is the slot's index times 256 plus
        ''' its flag byte.
        ''' </summary>
        Public Sub New(model As Model)
            MyBase.New(Host.NextVehicleHandle(), Host.VehicleSlot(), &H9D, model)
            Host.Vehicles.Add(Me)
        End Sub

        Public Sub ApplyForce(direction As Vector3)
            Host.CallNative("ApplyForce", {Me, direction})
        End Sub
    End Class

    Public Class Ped
        Inherits base.HandleObject
        Public Property CurrentVehicle As Vehicle
        Public Property isMale As Boolean = True
        Public Property RelationshipGroup As Integer
        Public Property BlockPermanentEvents As Boolean
        Public Property isRequiredForMission As Boolean
        Public Property BlockWeaponSwitching As Boolean
        Public ReadOnly Property Task As PedTasks
        Public ReadOnly Property Weapons As PedWeapons
        Public ReadOnly Property Animation As PedAnimation
        Friend Speaking As Boolean
        Friend AnimBank As String
        Friend AnimName As String
        Friend AnimTime As Single

        Public Sub New(model As Model)
            MyBase.New(Host.NextHandle(), Host.Block(), &HDD, model)
            Task = New PedTasks(Me)
            Weapons = New PedWeapons(Me)
            Animation = New PedAnimation(Me)
            Host.Peds.Add(Me)
        End Sub

        ''' <summary>
        ''' This is true as soon as CurrentVehicle is set, whereas the game's check is false while
        ''' the ped is still getting in or out.
        ''' </summary>
        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public Sub SayAmbientSpeech(phrase As String)
            Speaking = True
            Host.CallNative("SayAmbientSpeech", {Me, phrase})
        End Sub

        Public Sub ChangeRelationship(group As Integer, level As Relationship)
            Host.CallNative("ChangeRelationship", {Me, group, level})
        End Sub
    End Class

    Public Class [Object]
        Inherits base.HandleObject
        Public Sub New(model As Model)
            MyBase.New(Host.NextHandle(), Host.Block(), &H1D, model)
        End Sub
    End Class

    Public Class Player
        Public Property Character As Ped
    End Class

    Public Class PedTasks
        Private ReadOnly owner As Ped
        Friend Sub New(owner As Ped)
            Me.owner = owner
        End Sub
        Public Sub ClearAll()
            Host.CallNative("Task.ClearAll", {owner})
        End Sub
        Public Sub FleeFromChar(other As Ped)
            Host.CallNative("Task.FleeFromChar", {owner, other})
        End Sub
        Public Sub FightAgainst(other As Ped)
            Host.CallNative("Task.FightAgainst", {owner, other})
        End Sub
        Public Sub TurnTo(other As Ped)
            Host.CallNative("Task.TurnTo", {owner, other})
        End Sub
    End Class

    Public Class PedWeapons
        Public ReadOnly Property BaseballBat As PedWeapon
        Friend Sub New(owner As Ped)
            BaseballBat = New PedWeapon(owner, "BaseballBat")
        End Sub
    End Class

    Public Class PedWeapon
        Private ReadOnly owner As Ped
        Private ReadOnly name As String
        Friend Sub New(owner As Ped, name As String)
            Me.owner = owner
            Me.name = name
        End Sub
        Public Sub [Select]()
            Host.CallNative("Weapons.Select", {owner, name})
        End Sub
    End Class

    ''' <summary>
    ''' An animation plays from TASK_PLAY_ANIM_WITH_FLAGS until SET_CHAR_ANIM_CURRENT_TIME moves it
    ''' to its end (1.0 or later).
    ''' </summary>
    Public Class PedAnimation
        Private ReadOnly owner As Ped
        Friend Sub New(owner As Ped)
            Me.owner = owner
        End Sub
        Public Function isPlaying(animSet As AnimationSet, name As String) As Boolean
            Return owner.AnimBank = animSet.Name AndAlso owner.AnimName = name AndAlso owner.AnimTime < 1
        End Function
    End Class

    Public Class AnimationSet
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>
    ''' This Camera is empty, unlike the script hook's, which has position, rotation and field of
    ''' view.
    ''' </summary>
    Public Class Camera
    End Class

    Public Structure Model
        Public ReadOnly Property Hash As Integer
        Public Sub New(hash As Integer)
            Me.Hash = hash
        End Sub
        ''' <summary>
        ''' Every model of the stand-in world has a car's size.
        ''' </summary>
        Public Function GetDimensions() As Vector3
            Return New Vector3(2, 4.5, 1.5)
        End Function
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator
    End Structure

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return X & "," & Y & "," & Z
        End Function
    End Structure

    Public Enum Weapon
        Unarmed = 0
        Melee_BaseballBat = 1
    End Enum

    ''' <summary>
    ''' Only one weather is named here, while the script hook's enum names every weather.
    ''' </summary>
    Public Enum Weather
        ExtraSunny = 0
    End Enum

    Public Enum PedFlag
        None = 0
    End Enum

    Public Enum Bone
        Head = 1205
    End Enum

    ''' <summary>
    ''' Only None is named here, while the script hook's enum names every game control.
    ''' </summary>
    Public Enum GameKey
        None = 0
    End Enum

    Public Enum Relationship
        Hate = 5
    End Enum
End Namespace
