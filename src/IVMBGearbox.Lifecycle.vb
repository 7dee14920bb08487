Imports GTA

''' <summary>
''' The rest of the gearbox script: its start, its settings and its tick.
''' </summary>
Partial Public Class IVMBGearbox
    ''' <summary>
    ''' Settings are loaded before the three HUD texts are built, so the texts take their positions,
    ''' fonts and RSIZE from the INI. The file read here is chosen by the vehicle the player sits in
    ''' when the script is created, or is the global file if the player is on foot.
    ''' </summary>
    Public Sub New()
        loadINI()
        GUI_GEAR = DrawString.AtScreenPercent(HUD_GEAR_Vector, GEAR_FONT, RSIZE)
        GUI_SPEED = DrawString.AtScreenPercent(HUD_SPEED_Vector, SPEED_FONT, RSIZE)
        GUI_INFO = DrawString.AtScreenPercent(HUD_LAST_VECTOR2, GEAR_FONT, RSIZE)
        joystick = New GtaJoypad(0)
        firstSound(1)
        firstSound(2)
        AddHandler KeyDown, AddressOf IVMBGearbox_KeyDown
        AddHandler KeyUp, AddressOf IVMBGearbox_KeyUp
        BindConsoleCommand("map", AddressOf map)
        BindConsoleCommand("save", AddressOf save)
        BindConsoleCommand("dohash", AddressOf dohash)
    End Sub

    Private Sub IVMBGearbox_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        ' On foot the whole tick is skipped, so there is no gear change, traction, horn, animation
        ' or key mapping, and no HUD text is drawn.
        If Not Player.Character.isSittingInVehicle Then
            Return
        End If
        changeGear()
        TractionControl()
        hookHorn()
        AnimateGearbox()
        mapKey()
        If HUD_GEAR_DISPLAY Then
            GUI_GEAR.DrawText()
        End If
        If HUD_SPEED_DISPLAY Then
            GUI_SPEED.DrawText()
        End If
        ' showInfo's message stays until INFO_TIME passes.
        If INFO_TIME > Common.getTimerA() Then
            GUI_INFO.DrawText()
        End If
    End Sub

    ''' <summary>
    ''' Reads section GEAR of scripts\mbgearbox\[model hash].ini when the player's vehicle has one,
    ''' else of scripts\mbgearbox.ini, the same choice that save makes. Each setting is under its
    ''' field's name, and one missing from the file keeps its value.
    ''' </summary>
    Sub loadINI()
        ' The hash stays 0 on foot, so the per-model file looked for is scripts\mbgearbox\0.ini. A
        ' hash is written as a signed number, so -1234 gives -1234.ini.
        Dim achash As Integer = 0
        If Player.Character.isSittingInVehicle Then
            achash = Player.Character.CurrentVehicle.Model.Hash
        End If
        ' The model's file replaces the global one instead of layering over it, so a setting
        ' absent from the model file keeps the field's current value, not the global file's.
        Dim ini As SettingsFile = SettingsFile.Open(Game.InstallFolder & "\scripts\mbgearbox.ini")
        If IO.File.Exists(Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini") Then
            ini = SettingsFile.Open(Game.InstallFolder & "\scripts\mbgearbox\" & achash & ".ini")
        End If
        ' The file is read once here, and every GetValue call below answers from what was read.
        ini.Load()

        ' Each read passes the field itself as its default, so if loadINI runs again, a name
        ' missing from the newer file keeps the value from the earlier one.
        KEY_GEAR_UP = ini.GetValueInteger("KEY_GEAR_UP", "GEAR", KEY_GEAR_UP)
        KEY_GEAR_DOWN = ini.GetValueInteger("KEY_GEAR_DOWN", "GEAR", KEY_GEAR_DOWN)
        KEY_AUTO_ENABLE = ini.GetValueInteger("KEY_AUTO_ENABLE", "GEAR", KEY_AUTO_ENABLE)
        KEY_CUSTOM_AUTO = ini.GetValueInteger("KEY_CUSTOM_AUTO", "GEAR", KEY_CUSTOM_AUTO)
        KEY_TRACTION = ini.GetValueInteger("KEY_TRACTION", "GEAR", KEY_TRACTION)
        KEY_GEAR_CLUTCH = ini.GetValueInteger("KEY_GEAR_CLUTCH", "GEAR", KEY_GEAR_CLUTCH)
        KEY_GEAR_UP_JOY = ini.GetValueInteger("KEY_GEAR_UP_JOY", "GEAR", KEY_GEAR_UP_JOY)
        KEY_GEAR_DOWN_JOY = ini.GetValueInteger("KEY_GEAR_DOWN_JOY", "GEAR", KEY_GEAR_DOWN_JOY)

        GEAR_MAX = ini.GetValueInteger("GEAR_MAX", "GEAR", GEAR_MAX)
        GEARS = readFloats(ini, "GEARS", GEARS)
        AUTOMATIC_MIN_RPM = ini.GetValueFloat("AUTOMATIC_MIN_RPM", "GEAR", AUTOMATIC_MIN_RPM)
        GEAR_SWITCH_RPM = ini.GetValueFloat("GEAR_SWITCH_RPM", "GEAR", GEAR_SWITCH_RPM)
        GEAR_TUNE_1 = ini.GetValueFloat("GEAR_TUNE_1", "GEAR", GEAR_TUNE_1)
        SHIFT_TIME = ini.GetValueInteger("SHIFT_TIME", "GEAR", SHIFT_TIME)
        SHIFT_FRICTION = ini.GetValueFloat("SHIFT_FRICTION", "GEAR", SHIFT_FRICTION)
        SHIFT_FRICTION2 = ini.GetValueFloat("SHIFT_FRICTION2", "GEAR", SHIFT_FRICTION2)
        SUPER_CAR = ini.GetValueBool("SUPER_CAR", "GEAR", SUPER_CAR)

        TRACTION_MIN_COEF = ini.GetValueFloat("TRACTION_MIN_COEF", "GEAR", TRACTION_MIN_COEF)
        TRACTION_MAX_COEF = ini.GetValueFloat("TRACTION_MAX_COEF", "GEAR", TRACTION_MAX_COEF)
        TRACTION_MIN_SPD = ini.GetValueFloat("TRACTION_MIN_SPD", "GEAR", TRACTION_MIN_SPD)
        TRACTION_FIX_FRONT = ini.GetValueFloat("TRACTION_FIX_FRONT", "GEAR", TRACTION_FIX_FRONT)
        TRACTION_FIX_REAR = ini.GetValueFloat("TRACTION_FIX_REAR", "GEAR", TRACTION_FIX_REAR)
        TRACTION_GRASS = ini.GetValueFloat("TRACTION_GRASS", "GEAR", TRACTION_GRASS)
        TRACTION_MUD = ini.GetValueFloat("TRACTION_MUD", "GEAR", TRACTION_MUD)
        TRACTION_SAND = ini.GetValueFloat("TRACTION_SAND", "GEAR", TRACTION_SAND)

        GEAR_SOUND_DEFAULT = ini.GetValueString("GEAR_SOUND_DEFAULT", "GEAR", GEAR_SOUND_DEFAULT)
        GEAR_DAMAGE_SOUND = ini.GetValueString("GEAR_DAMAGE_SOUND", "GEAR", GEAR_DAMAGE_SOUND)
        HORN_SOUND = ini.GetValueString("HORN_SOUND", "GEAR", HORN_SOUND)
        animBank = ini.GetValueString("animBank", "GEAR", animBank)
        animName = ini.GetValueString("animName", "GEAR", animName)
        CLUTCH_ENABLED = ini.GetValueBool("CLUTCH_ENABLED", "GEAR", CLUTCH_ENABLED)
        DAMAGE_ENABLED = ini.GetValueBool("DAMAGE_ENABLED", "GEAR", DAMAGE_ENABLED)

        HUD_GEAR_TEXT = ini.GetValueString("HUD_GEAR_TEXT", "GEAR", HUD_GEAR_TEXT)
        HUD_GEAR_MPH = ini.GetValueBool("HUD_GEAR_MPH", "GEAR", HUD_GEAR_MPH)
        HUD_GEAR_DISPLAY = ini.GetValueBool("HUD_GEAR_DISPLAY", "GEAR", HUD_GEAR_DISPLAY)
        HUD_SPEED_DISPLAY = ini.GetValueBool("HUD_SPEED_DISPLAY", "GEAR", HUD_SPEED_DISPLAY)
        ' Positions and RSIZE are written as two numbers, such as HUD_GEAR_Vector=0.9,0.85, and
        ' are parsed by readVector.
        HUD_GEAR_Vector = readVector(ini, "HUD_GEAR_Vector", HUD_GEAR_Vector)
        HUD_SPEED_Vector = readVector(ini, "HUD_SPEED_Vector", HUD_SPEED_Vector)
        HUD_LAST_VECTOR2 = readVector(ini, "HUD_LAST_VECTOR2", HUD_LAST_VECTOR2)
        RSIZE = readVector(ini, "RSIZE", RSIZE)
        GEAR_FONT = ini.GetValueInteger("GEAR_FONT", "GEAR", GEAR_FONT)
        SPEED_FONT = ini.GetValueInteger("SPEED_FONT", "GEAR", SPEED_FONT)
        INFO_TIME_DELAY = ini.GetValueInteger("INFO_TIME_DELAY", "GEAR", INFO_TIME_DELAY)
    End Sub

    ''' <summary>
    ''' A comma-separated list of numbers, such as GEARS=0.95,0.9,0.92.
    ''' </summary>
    Private Function readFloats(ByVal ini As SettingsFile, ByVal name As String, ByVal current As Single()) As Single()
        ' A missing value and an empty one both return current unchanged.
        Dim text As String = ini.GetValueString(name, "GEAR", "")
        If text = "" Then
            Return current
        End If
        ' Each entry is parsed with the invariant culture, so the decimal mark is a point in any
        ' locale. GEARS=0.95,0.9 gives {0.95, 0.9}, and spaces around an entry are allowed. An
        ' empty or non-numeric entry, as in 0.9,,1, throws FormatException.
        Return Array.ConvertAll(text.Split(","c), Function(number) Single.Parse(number, Globalization.CultureInfo.InvariantCulture))
    End Function

    Private Function readVector(ByVal ini As SettingsFile, ByVal name As String, ByVal current As Vector2) As Vector2
        ' The current X and Y serve as the default list. Only the first two numbers are used, so a
        ' third is ignored, and a single number throws IndexOutOfRangeException at xy(1).
        Dim xy As Single() = readFloats(ini, name, {current.X, current.Y})
        Return New Vector2(xy(0), xy(1))
    End Function
End Class
