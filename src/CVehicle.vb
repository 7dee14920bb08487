''' <summary>
''' Extends CEntity with vehicle-specific memory fields, keeping its own Handle and address
''' alongside the base copies. Both constructors run the base constructor first, then record the
''' handle and settle the vehicle address, either from the caller or from the pool lookup in this
''' class's own getAddress. The Car Ports properties read and write Single values at offsets from
''' the nested EntityOffset enum through GetFloat and SetFloat. They resolve the address through the
''' shadowing getAddress, so they use vehAddress rather than the base Address field. Inherited
''' members such as Health still go through the base class's address.
''' </summary>
Public Class CVehicle
    Inherits CEntity
    ''' <summary>
    ''' Declares a new field that hides CEntity.Handle; code in this class, including getAddress,
    ''' sees this one, which the constructors set only after the base constructor has run.
    ''' </summary>
    Public ReadOnly Handle As Int32 = 0

    ''' <summary>
    ''' Zero means no address is known, and getAddress then searches the pool by Handle on each
    ''' call.
    ''' </summary>
    Private vehAddress As Int32 = 0

    ''' <summary>
    ''' Hides the base EntityOffset, repeating its entity offsets and adding vehicle ones; an
    ''' unqualified EntityOffset inside this class means this enum.
    ''' </summary>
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
        EngineSoundVol = &H2B4
        EngineSoundVol2 = &H2BC
        EngineSoundVol3 = &H2C0
        EngineSoundVol4 = &H680
        EngineSoundVol5 = &H688
        EngineSoundVolHighMod2 = &H6B8
        EngineSoundVolHighMod3 = &H6BC
        EngineSoundVolHighMod4 = &H6C0
        EngineSoundVolHighMod5 = &H710
        Unresolved = &H6E8
        SqueakSoundVol = &H764
        CurrentFrictionAmount = &H768
        SqueakToggle = &H784
        EngineLowSound = &H8C8
        EngineLowReduce = &H8CC
        WheelSurface0 = &HBD4
        WheelSurface1 = &HBD8
        WheelSurface2 = &HBDC
        WheelSurface3 = &HBE0
        RPMSomething = &HC64
        Handbrake = &HF64
        IndicatorLeft = &HF6B
        IndicatorRight = &HF6C
        DoorsCount = &HFDC
        CurrentGear = &H10E0
        EngineCurrentRPM = &H10E4
        RPMLockAt = &H10F0
        EngineForward = &H10F4
        SoundBurning = &H1100
        CarMilage = &H1118
        GasTankHealth = &H1128
        RPMSomething2 = &H1294
        LightIntensity = &H1330
        Horn = &H133C
        EngineSmth = &H1344
        VehicleType = &H1354
        GasPedalOn = &H10C8
        StopLightOn = &H10CC
        ''' <summary>
        ''' Several members share a value, such as RearWheelsWidth and Wheel0RealWidth at
        ''' &amp;H1530, so they name the same field, and converting that number back to a member
        ''' name cannot tell them apart.
        ''' </summary>
        RearWheelsWidth = &H1530
        Wheel0OffsetZ = &H1528
        Wheel0RealWidth = &H1530
        Wheel0CurrentZ = &H1534
        Wheel0SuspB = &H1538
        Wheel0Friction = &H1548
        Wheel0SuspStif = &H153C
        Wheel0OffsetY = &H1540
        Wheel0SuspC = &H1544
        Wheel0BreakForce = &H154C
        Wheel0ScaleX = &H1560
        Wheel0ScaleY = &H1568
        Wheel0SuspD = &H1570
        ChasisYCenter = &H1574
        Wheel0PositionX = &H1580
        Wheel0SuspensionHeight = &H1588
        Wheel0AxlePos = &H158E
        Wheel0SuspE = &H1590
        Wheel0Pressure = &H1594
        Wheel0CurrentY = &H1598
        Wheel0Rotation = &H159C
        Wheel0Speed = &H15A0
        Wheel0WorldPosX1 = &H15B0
        Wheel0WorldPosY1 = &H15B4
        Wheel0WorldPosZ1 = &H15B8
        Wheel0WorldPosX2 = &H15C0
        Wheel0WorldPosY2 = &H15C4
        Wheel0WorldPosZ2 = &H15C8
        Wheel0WorldPosX3 = &H15D0
        Wheel0WorldPosY3 = &H15D4
        Wheel0WorldPosZ3 = &H15D8
        Wheel0IntertiaPressure = &H15E4
        Wheel0BlockStrength = &H1678
        Wheel0SuspHealth = &H167C
        ''' <summary>
        ''' For members such as OffsetZ, Friction and SuspHealth the wheel blocks sit &amp;H170
        ''' apart: Wheel0OffsetZ &amp;H1528 plus &amp;H170 gives Wheel1OffsetZ &amp;H1698, and
        ''' another &amp;H170 gives Wheel2OffsetZ &amp;H1808.
        ''' </summary>
        Wheel1OffsetZ = &H1698
        Wheel1RealWidth = &H16A0
        Wheel1CurrentZ = &H16A4
        Wheel1SuspB = &H16A8
        Wheel1Friction = &H16B8
        Wheel1SuspStif = &H16AC
        Wheel1SkidmarkWidth = &H16A0
        Wheel1SuspSomething = &H16A8
        Wheel1SuspSomething2 = &H16AC
        Wheel1SuspSomething3 = &H16B0
        Wheel1OffsetY = &H16AC
        Wheel1SuspC = &H16B4
        Wheel1ScaleX = &H16D0
        Wheel1ScaleY = &H16D8
        Wheel1SuspD = &H16E0
        Wheel1PositionX = &H16F0
        Wheel1SuspensionHeight = &H16F8
        Wheel1AxlePos = &H16FE
        Wheel1SuspE = &H1700
        Wheel1CurrentY = &H1708
        Wheel1Rotation = &H170C
        Wheel1BlockStrength = &H17E8
        Wheel1SuspHealth = &H17EC
        Wheel2OffsetZ = &H1808
        Wheel2RealWidth = &H1810
        Wheel2CurrentZ = &H1814
        Wheel2SuspB = &H1818
        Wheel2Friction = &H1828
        Wheel2SuspStif = &H181C
        Wheel2OffsetY = &H181C
        Wheel2SuspC = &H1824
        Wheel2ScaleX = &H1840
        Wheel2ScaleY = &H1848
        Wheel2SuspD = &H1850
        Wheel2PositionX = &H1860
        Wheel2SuspensionHeight = &H1868
        Wheel2AxlePos = &H186E
        Wheel2SuspE = &H1870
        Wheel2CurrentY = &H1878
        Wheel2Rotation = &H187C
        Wheel2BlockStrength = &H1958
        Wheel2SuspHealth = &H195C
        Wheel3OffsetZ = &H1978
        Wheel3RealWidth = &H1980
        Wheel3CurrentZ = &H1984
        Wheel3SuspB = &H1988
        Wheel3Friction = &H1998
        Wheel3SuspStif = &H198C
        Wheel3OffsetY = &H198C
        Wheel3SuspC = &H1994
        Wheel3ScaleX = &H19B0
        Wheel3ScaleY = &H19B8
        Wheel3SuspD = &H19C0
        Wheel3PositionX = &H19D0
        Wheel3SuspensionHeight = &H19D8
        Wheel3AxlePos = &H19DE
        Wheel3SuspE = &H19E0
        Wheel3CurrentY = &H19E8
        Wheel3Rotation = &H19EC
        Wheel3BlockStrength = &H1AC8
        Wheel3SuspHealth = &H1ACC
        ChasisRotate = &H16E0
    End Enum

    ''' <summary>
    ''' A separate enum of vehicle-level offsets only, with aliases such as CurrentGear and GearCurr
    ''' or engineRPM and EngineSoundSmt sharing one value.
    ''' </summary>
    Public Enum VehicleOffset
        EngineSoundVol = &H2B4
        EngineSoundVol2 = &H2BC
        EngineSoundVol3 = &H2C0
        EngineSoundVol4 = &H680
        EngineSoundVol6 = &H684
        EngineSoundVol5 = &H688
        Unresolved = &H6E8
        SpeekSound = &H764
        EngineLowSound = &H8C8
        EngineLowReduce = &H8CC
        SqueekToggle = &H784
        WheelSurface = &HBD4
        RPMSomething = &HC64
        IndicatorLeft = &HF6B
        IndicatorRight = &HF6C
        accPedal2 = &H10C8
        accPedal = &H10CC
        CurrentGear = &H10E0
        GearCurr = &H10E0
        EngineSoundSmt = &H10E4
        engineRPM = &H10E4
        RPMLockAt = &H10F0
        GearForce = &H10F0
        EngineForward = &H10F4
        SoundBurning = &H1100
        CarMilage = &H1118
        GasTankHealth = &H1128
        RPMSomething2 = &H1294
        LightIntensity = &H1330
        Horn = &H133C
        EngineSmth = &H1344
        GearAuto = &H1354
    End Enum

    Public Enum WheelSurface
        Zebra = &H5
        Grass = &H25
        Mud = &H22
        Sand = &H20
        Pavement = &H3
        Pavement2 = &H10
        Pavement4 = &HC
        Pavement3 = &HD
        Ventilation = &H39
        Gravel = &H8
        Sideroad = &H1D
        Hole = &H3B
        Shaft = &H3E
        BasicRoad = &H0
    End Enum

    ''' <summary>
    ''' Hides the base Address field with a read-only property returning vehAddress, so reading
    ''' Address through a CVehicle variable and through a CEntity variable can give different
    ''' values.
    ''' </summary>
    Public ReadOnly Property Address() As Int32
        Get
            Return vehAddress
        End Get
    End Property

    Public Sub New(carHandle As Int32, Optional carAddress As Int32 = Nothing)
        ' The base constructor runs first and fills CEntity's own Handle and Address; the lines
        ' below repeat that work for this class's fields.
        MyBase.New(carHandle, carAddress)

        Handle = carHandle
        ' A zero carAddress, the default, sends the lookup through getAddress, which relies on
        ' Handle having been assigned on the line above.
        If carAddress = 0 Then
            vehAddress = getAddress()
        Else
            vehAddress = carAddress
        End If
    End Sub

    Public Sub New(car As GTA.Vehicle)
        MyBase.New(car)

        Handle = car.Handle
        ' vehAddress is still zero here, so this is a pool lookup by the vehicle's handle.
        vehAddress = getAddress()
    End Sub

#Region "Car Ports"
    Public Property GasTankHealth() As Single
        Get
            Return GetFloat(EntityOffset.GasTankHealth, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.GasTankHealth, getAddress(), value)
        End Set
    End Property

    Public Property HeadLightsIntensity() As Single
        Get
            Return GetFloat(EntityOffset.LightIntensity, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.LightIntensity, getAddress(), value)
        End Set
    End Property

    Public Property EngineVolumeModifier1() As Single
        Get
            Return GetFloat(EntityOffset.EngineSoundVol, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.EngineSoundVol, getAddress(), value)
        End Set
    End Property

    Public Property EngineVolumeModifier2() As Single
        Get
            Return GetFloat(EntityOffset.EngineSoundVol2, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.EngineSoundVol2, getAddress(), value)
        End Set
    End Property

    Public Property RPMModifier1() As Single
        Get
            ' Despite the property name, this maps to the RPMLockAt offset.
            Return GetFloat(EntityOffset.RPMLockAt, getAddress())
        End Get
        Set(value As Single)
            SetFloat(EntityOffset.RPMLockAt, getAddress(), value)
        End Set
    End Property

#End Region

#Region "Fetch Addresses - in case if object was created with handle"
    ''' <summary>
    ''' Shadows the base getAddress, so calls made from this class use vehAddress and this class's
    ''' Handle, with the same pool argument as CEntity.
    ''' </summary>
    Private Shadows Function getAddress() As Int32
        If vehAddress > Nothing Then
            Return vehAddress
        Else
            Return GetAddressOfItemInPool(&H15C17B0, Handle)
        End If
    End Function
#End Region
End Class
