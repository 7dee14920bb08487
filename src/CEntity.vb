''' <summary>
''' Wraps one game entity as a handle plus a memory address and exposes fields at fixed offsets from
''' that address as typed properties. Each accessor first resolves the address through getAddress,
''' which prefers the stored address and otherwise searches a pool by handle. It then passes the
''' offset and address to the GetInt, GetFloat, GetByte or SetFloat helpers. Reads go to memory on
''' every access; only the address is kept.
''' </summary>
Public Class CEntity
    Public ReadOnly Handle As Int32 = 0
    Public ReadOnly Address As Int32 = 0

    Public Enum EntityOffset As Int32
        EntityType = &H28
        ModelID = &H2E
        LastDamageVectorX = &H190
        LastDamageVectorY = &H194
        LastDamageVectorZ = &H198
        HasCollidedWithAnything = &H150
        LastCollidedEntity = &H154
        LastDamagedEntity = &H1E4
        LastDamagedWeapon = &H1EC
        EntityHealth = &H1F0
    End Enum

    Public Enum EntityType
        Pedestrian = &HDD
        Vehicle = &H9D
        DynamicObject = &H1D
        StaticObject = &H88
        Tree = &H5D
        World = &H4D
    End Enum

    Public Sub New(vHandle As Int32, Optional vAddress As Int32 = Nothing)
        ' Nothing is zero for Int32, so this tests for a positive handle; New CEntity(0, addr)
        ' leaves Handle at zero and keeps addr unchanged.
        If vHandle > Nothing Then
            Handle = vHandle
            ' Address is still zero here, so getAddress runs the pool lookup with the handle just
            ' assigned.
            Address = getAddress()
        Else
            Address = vAddress
        End If
    End Sub

    Public Sub New(c As GTA.Vehicle)
        Handle = c.Handle
        Address = getAddress()
    End Sub
    Public Sub New(p As GTA.Ped)
        Handle = p.Handle
        Address = getAddress()
    End Sub
    Public Sub New(o As GTA.[Object])
        Handle = o.Handle
        Address = getAddress()
    End Sub

    Public ReadOnly Property ModelIndex() As Int32
        Get
            Return GetInt(EntityOffset.ModelID, getAddress())
        End Get
    End Property


    Public Property Health() As Single
        Get
            Return GetFloat(EntityOffset.EntityHealth, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.EntityHealth, getAddress(), value)
        End Set
    End Property

    Public ReadOnly Property CollidedEntity() As Int32
        Get
            Return GetInt(EntityOffset.LastCollidedEntity, getAddress())
        End Get
    End Property
    Public ReadOnly Property DamagedEntity() As Int32
        Get
            Return GetInt(EntityOffset.LastDamagedEntity, getAddress())
        End Get
    End Property
    Public ReadOnly Property DamagedWeapon() As GTA.Weapon
        Get
            Return DirectCast(GetInt(EntityOffset.LastDamagedWeapon, getAddress()), GTA.Weapon)
        End Get
    End Property
    Public ReadOnly Property CollistionVector() As [GTA].Vector3
        Get
            Dim x As Single = GetFloat(EntityOffset.LastDamageVectorX, getAddress())
            Dim y As Single = GetFloat(EntityOffset.LastDamageVectorY, getAddress())
            Dim z As Single = GetFloat(EntityOffset.LastDamageVectorZ, getAddress())

            Return New GTA.Vector3(x, y, z)
        End Get
    End Property
    Public ReadOnly Property ClassType() As EntityType
        Get
            ' The byte read is widened into EntityType; a value matching no member still comes
            ' back, as a bare number.
            Return GetByte(EntityOffset.EntityType, getAddress())
        End Get
    End Property


    ''' <summary>
    ''' These take any EntityOffset member, reaching fields that have no dedicated property.
    ''' </summary>
    Public Function getEntityByte(Param As EntityOffset) As Byte
        Return GetByte(Param, getAddress())
    End Function
    Public Function getEntityInt(Param As EntityOffset) As Int32
        Return GetInt(Param, getAddress())
    End Function
    Public Function getEntityFloat(Param As EntityOffset) As Single
        Return GetFloat(Param, getAddress())
    End Function

    Private Function getAddress() As Int32
        ' If the lookup at construction gave zero or less, every later call searches the pool
        ' again.
        If Address > Nothing Then
            Return Address
        Else
            Return GetAddressOfItemInPool(&H15C17B0, Handle)
        End If
    End Function
End Class
