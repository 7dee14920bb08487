''' <summary>
''' Polls one joystick through the Windows multimedia joyGetPosEx call on a GTA.Timer, and turns
''' each successful reading into latched button, D-pad and stick state plus events. The constructor
''' fills the size and flag fields of the joy structure, starts the timer and stores the pad index.
''' Each tick reads into that same structure and passes it to HandleJoyPadInput. That handler
''' updates the private latches and stick positions that the read-only properties and
''' IsJoypadButtonPressed report, and raises JoystickButtonPressed, ButtonDown, DPad and
''' Analog_Sticks. It also resets GTA.Game.TimeScale and copies the raw button mask into a Shared
''' field, and Clear stops polling for good.
''' </summary>
Public Class GtaJoypad


    ''' <summary>
    ''' Public button identifiers for IsJoypadButtonPressed. Only the members numbered 1 to 10 and
    ''' 21 to 24 have a case there, so the stick members fall through to that function's default
    ''' False.
    ''' </summary>
    Public Enum GameButtons
        Button1Pressed = 1
        Button2Pressed = 2
        Button3Pressed = 3
        Button4Pressed = 4
        BackButton1Pressed = 5
        BackButton2Pressed = 6
        BackButton3Pressed = 7
        BackButton4Pressed = 8
        StartPressed = 9
        SelectPressed = 10
        LeftStick_B1 = 11
        LeftStick_B2 = 12
        LeftPressed = 21
        RightPressed = 22
        DownPressed = 23
        UpPressed = 24
        LeftStickUp = 41
        LeftStickDown = 42
        LeftStickL_L = 43
        LeftStick_R = 44
        RighStick_U = 45
        RightStick_D = 46
        RightStick_L = 47
        RightStick_R = 49
    End Enum

    ''' <summary>
    ''' Raw axis extremes on the default 0 to 65535 joystick range. Up and Left share 0, and Down
    ''' and Right share &amp;HFFFF&amp;, so a value of this enum cannot tell the vertical names from
    ''' the horizontal ones.
    ''' </summary>
    Public Enum JoyPadAxis
        Up = &H0
        Down = &HFFFF&
        Left = &H0
        Right = &HFFFF&
    End Enum

    ''' <summary>
    ''' Managed mirror of the winmm JOYINFOEX record: thirteen 32-bit fields, 52 bytes, in the order
    ''' the native call fills them. dwSize must hold that byte count and dwFlags must name the
    ''' fields to return before joyGetPosEx is called, which New does.
    ''' </summary>
    Private Structure JOYINFOEX
        Dim dwSize As Integer
        Dim dwFlags As Integer
        Dim dwXpos As Integer
        Dim dwYpos As Integer
        Dim dwZpos As Integer
        Dim dwRpos As Integer
        Dim dwUpos As Integer
        Dim dwVpos As Integer
        Dim dwButtons As Integer
        Dim dwButtonNumber As Integer
        Dim dwPOV As Integer
        Dim dwReserved1 As Integer
        Dim dwReserved2 As Integer
    End Structure

    'Joystick flags
    Public Const JOY_BUTTON1 As Integer = &H1S
    ''' <summary>
    ''' Like JOY_BUTTON1, each constant is one bit of dwButtons; the S suffix makes it a Short
    ''' literal widened to Integer. HandleJoyPadInput compares the whole mask against these, so each
    ''' value also stands for that button held alone.
    ''' </summary>
    Public Const JOY_BUTTON2 As Integer = &H2S
    Public Const JOY_BUTTON3 As Integer = &H4S
    Public Const JOY_BUTTON4 As Integer = &H8S
    Public Const JOY_BUTTON_LEFT_2 As Integer = &H10S
    Public Const JOY_BUTTON_RIGHT_2 As Integer = &H20S
    Public Const JOY_BUTTON_LEFT_1 As Integer = &H40S
    Public Const JOY_BUTTON_RIGHT_1 As Integer = &H80S
    ''' <summary>
    ''' START is the higher bit &amp;H200 and SELECT is &amp;H100, the reverse of their declaration
    ''' order here.
    ''' </summary>
    Public Const JOY_BUTTON_START As Integer = &H200S
    Public Const JOY_BUTTON_SELECT As Integer = &H100S
    Public Const JOY_BUTTON8 As Integer = &H400S

    ' Default values
    Public Const JOY_BUTTON_MOVE_LEFT As Integer = &H0S
    Public Const JOY_BUTTON_MOVE_RIGHT As Integer = &HFFFF
    Public Const JOY_BUTTON_MOVE_TOP As Integer = &H0S
    Public Const JOY_BUTTON_MOVE_BOTTOM As Integer = &HFFFF
    Public Const JOY_BUTTON_MOVE_DEFAULT As Integer = &H7EFF
    ''' <summary>
    ''' Resting centre used to normalise every axis. A raw reading p becomes (p - 32767) / 32767 as
    ''' a Double: 0 gives -1, 32767 gives exactly 0, and 65535 gives 32768 / 32767, about 1.00003. A
    ''' pad resting at 32768 yields about 0.00003, which the code treats as off centre.
    ''' </summary>
    Public Const JOY_BUTTON_MOVE_DEFAULT_ANALOG As Integer = 32767
    Public Const JOY_RETURNBUTTONS As Long = &H80&
    Public Const JOY_RETURNCENTERED As Long = &H400&
    Public Const JOY_RETURNPOV As Long = &H40&
    Public Const JOY_RETURNR As Long = &H8&
    Public Const JOY_RETURNU As Integer = &H10
    Public Const JOY_RETURNV As Integer = &H20
    Public Const JOY_RETURNX As Long = &H1&
    Public Const JOY_RETURNY As Long = &H2&
    Public Const JOY_RETURNZ As Long = &H4&
    ''' <summary>
    ''' OR of the X, Y, Z, R, U, V, POV and button request bits, &amp;H1 through &amp;H80. It leaves
    ''' out JOY_RETURNCENTERED, and New narrows it from Long to Integer when storing it in dwFlags.
    ''' </summary>
    Public Const JOY_RETURNALL As Long = &HFF&


    ''' <summary>
    ''' Returns 0 on success, and the tick handler ignores any other result. The Integer pad index
    ''' is converted to the unsigned parameter at each call.
    ''' </summary>
    Private Declare Function joyGetPosEx Lib "winmm.dll" (ByVal uJoyID As UInt32, ByRef pji As JOYINFOEX) As Integer
    Private joy As JOYINFOEX
    Private Speedy As Integer = 0
    Private JoyPadID As Integer = 0
    ''' <summary>
    ''' New replaces this instance with a fresh timer before starting it. WithEvents moves the
    ''' Handles wiring to whichever timer the field holds at the time.
    ''' </summary>
    Private WithEvents JoyPadTimer As GTA.Timer = New GTA.Timer(1)

    Sub JoyPadTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles JoyPadTimer.Tick
        ' Reads into the shared joy field, so the size and flags set in New are reused on every
        ' tick. A reading that fails (no pad, or unplugged) is not handled.
        If joyGetPosEx(JoyPadID, joy) = 0 Then HandleJoyPadInput(joy)
    End Sub

    ''' <summary>
    ''' Setting the WithEvents field to Nothing detaches JoyPadTimer_Tick. A second call finds no timer and
    ''' fails on Stop. The instance cannot be restarted afterwards.
    ''' </summary>
    Public Sub Clear()
        JoyPadTimer.Stop()
        JoyPadTimer = Nothing
        ' Resetting the structure also zeroes dwSize and dwFlags; with the timer detached, nothing
        ' reads it again.
        joy = Nothing
        JoyPadID = Nothing
    End Sub

    ''' <summary>
    ''' Takes the pad index passed to joyGetPosEx.
    ''' </summary>
    Public Sub New(ByVal JOYPADINDEX As Integer)
        JoyPadTimer = New GTA.Timer(1)
        JoyPadTimer.Start()
        joy.dwFlags = JOY_RETURNALL
        ' Len of the structure yields its 52-byte size, which the native call requires in dwSize.
        joy.dwSize = Len(joy)
        ' Priming read whose result is discarded; HandleJoyPadInput first sees data on a timer
        ' tick.
        joyGetPosEx(JOYPADINDEX, joy)
        JoyPadID = JOYPADINDEX
    End Sub

    ''' <summary>
    ''' Set once the centred-hat event has fired, so DPad(-1, True) goes out once per release rather
    ''' than on every idle tick. Each direction case clears it again.
    ''' </summary>
    Private ClearedAll As Boolean = False
    Private Sub HandleJoyPadInput(ByVal joyStickInfo As JOYINFOEX)
        ' Joy0Buttonz is Shared, so with several instances it holds the mask from whichever
        ' instance ticked last.
        Joy0Buttonz = joyStickInfo.dwButtons
        ' dwButtonNumber is the count of buttons held. With none held and SpeedUp False, TimeScale
        ' is set to 1 and SpeedUp goes True; exactly one held button sets it back to False. Trace:
        ' idle, press A, release A sets TimeScale on the first idle tick and again after the
        ' release, while holding two buttons changes nothing.
        If joyStickInfo.dwButtonNumber = 0 And SpeedUp = False Then
            SpeedUp = True
            GTA.Game.TimeScale = 1.0F
        ElseIf SpeedUp = True And joyStickInfo.dwButtonNumber = 1 Then
            SpeedUp = False
        End If
        Select Case joyStickInfo.dwFlags
            Case 0
            Case 1
        End Select
        ' dwPOV is in hundredths of a degree clockwise from up. Held directions raise DPad on
        ' every tick. Each diagonal raises both of its directions.
        Select Case joyStickInfo.dwPOV
            Case 0 'Button Up Pressed 
                UpPressed = True
                LeftPressed = False
                DownPressed = False
                RightPressed = False
                ClearedAll = False
                ' Direction codes are 0 up, 1 right, 2 down and 3 left, and State is always True.
                ' A POV value not listed here, such as 2250, matches no case and leaves the flags
                ' and ClearedAll as they were.
                RaiseEvent DPad(0, True)
            Case 4500 'Button Right + Button Up Pressed 
                RightPressed = True
                UpPressed = True
                LeftPressed = False
                DownPressed = False
                ClearedAll = False
                RaiseEvent DPad(0, True)
                RaiseEvent DPad(1, True)
            Case 9000 'Button Right Pressed 
                RightPressed = True
                UpPressed = False
                LeftPressed = False
                DownPressed = False
                ClearedAll = False
                RaiseEvent DPad(1, True)
            Case 13500 'Button Right + Button Down Pressed 
                LeftPressed = False
                UpPressed = False
                RightPressed = True
                DownPressed = True
                ClearedAll = False
                RaiseEvent DPad(2, True)
                RaiseEvent DPad(1, True)
            Case 18000 'Button Down Pressed 
                LeftPressed = False
                UpPressed = False
                RightPressed = False
                DownPressed = True
                ClearedAll = False
                RaiseEvent DPad(2, True)
            Case 22500 'Button Left + Down Pressed
                LeftPressed = True
                UpPressed = False
                RightPressed = False
                DownPressed = True
                ClearedAll = False
                RaiseEvent DPad(2, True)
                RaiseEvent DPad(3, True)
            Case 27000 'Button Left Pressed 
                RightPressed = False
                UpPressed = False
                LeftPressed = True
                DownPressed = False
                ClearedAll = False
                RaiseEvent DPad(3, True)
            Case 31500 'Button Up + Button Left Pressed
                LeftPressed = True
                UpPressed = True
                DownPressed = False
                RightPressed = False
                ClearedAll = False
                RaiseEvent DPad(0, True)
                RaiseEvent DPad(3, True)
            ' 65535 is the centred-hat reading. All four flags drop, and ClearedAll limits the -1
            ' event to the first centred tick.
            Case 65535
                LeftPressed = False
                UpPressed = False
                DownPressed = False
                RightPressed = False
                If ClearedAll = False Then
                    RaiseEvent DPad(-1, True)
                    ClearedAll = True
                End If

        End Select
        ' Change check for X. The first branch raises when the normalised value is non-zero and
        ' its Single form differs from the stored one. The else branch catches a return to exactly
        ' 0 from a non-zero stored value. Trace: stored 0.5 and raw 32767 give 0, so the first
        ' test fails, the stored value differs and is non-zero, 0 is stored, and Analog_Sticks(0,
        ' 0) fires once. An unchanged reading raises nothing.
        If ((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And CSng((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) <> StickPositionX Then
            StickPositionX = (joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
            RaiseEvent Analog_Sticks(0, StickPositionX)
        Else
            If ((StickPositionX = CSng((joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)) = False) And StickPositionX <> 0 Then

                StickPositionX = (joyStickInfo.dwXpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(0, StickPositionX)

            End If
        End If
        ' Same scheme for Y, reported as axis 1.
        If ((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And CSng((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) <> StickPositionY Then
            StickPositionY = (joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
            RaiseEvent Analog_Sticks(1, StickPositionY)
        Else
            If ((StickPositionY = CSng((joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)) = False) And StickPositionY <> 0 Then

                StickPositionY = (joyStickInfo.dwYpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(1, StickPositionY)

            End If
        End If
        ' Z is tracked only for AnalogueZ and raises no event.
        If ((joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> 0) And (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767 <> StickPositionZ Then
            StickPositionZ = (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
        Else
            If ((StickPositionZ = ((joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)) = False) And StickPositionZ <> 0 Then

                StickPositionZ = (joyStickInfo.dwZpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767

            End If
        End If
        ' Event axis 2 is raised on every tick while R is off centre, with no change check.
        ' StickPositionR only decides whether the zero event below fires.
        Select Case (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
            Case Is < 0 'Small to Left
                StickPositionR = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(2, (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)
            Case Is > 0 'Small to Right
                StickPositionR = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                RaiseEvent Analog_Sticks(2, (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767)
            ' Reached only on an exact 0, meaning raw 32767. The zero event fires when the stored
            ' R position was non-zero, and storing 0 keeps it from repeating.
            Case 0
                If ((joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767) = 0 And StickPositionR <> 0 Then
                    StickPositionR = (joyStickInfo.dwRpos - JOY_BUTTON_MOVE_DEFAULT_ANALOG) / 32767
                    RaiseEvent Analog_Sticks(2, 0)
                End If
        End Select
        ' This is the only place the button latches clear: each one when its button is no longer held.
        Button1Pressed = Button1Pressed And (joyStickInfo.dwButtons And JOY_BUTTON1) <> 0
        Button2Pressed = Button2Pressed And (joyStickInfo.dwButtons And JOY_BUTTON2) <> 0
        Button3Pressed = Button3Pressed And (joyStickInfo.dwButtons And JOY_BUTTON3) <> 0
        Button4Pressed = Button4Pressed And (joyStickInfo.dwButtons And JOY_BUTTON4) <> 0
        BackButton1Pressed = BackButton1Pressed And (joyStickInfo.dwButtons And JOY_BUTTON_LEFT_2) <> 0
        BackButton2Pressed = BackButton2Pressed And (joyStickInfo.dwButtons And JOY_BUTTON_RIGHT_2) <> 0
        BackButton3Pressed = BackButton3Pressed And (joyStickInfo.dwButtons And JOY_BUTTON_LEFT_1) <> 0
        BackButton4Pressed = BackButton4Pressed And (joyStickInfo.dwButtons And JOY_BUTTON_RIGHT_1) <> 0
        StartPressed = StartPressed And (joyStickInfo.dwButtons And JOY_BUTTON_START) <> 0
        SelectPressed = SelectPressed And (joyStickInfo.dwButtons And JOY_BUTTON_SELECT) <> 0
        ' Exact match on the whole bitmask, so only a single held button reaches a case. Chords
        ' such as &H3 match nothing, so their latches stay as they were until released.
        Select Case joyStickInfo.dwButtons
            Case JOY_BUTTON1 '#1 Button Pressed
                ' Each single-button case also requires a held count of exactly 1. Its latch lets
                ' a press raise JoystickButtonPressed(index, -1) and then ButtonDown(index) only
                ' on the first tick of a hold, and the latch-clearing lines rearm it after
                ' release.
                If joyStickInfo.dwButtonNumber = 1 Then
                    If Button1Pressed = False Then
                        RaiseEvent JoystickButtonPressed(1, -1)
                        RaiseEvent ButtonDown(1)
                        ' Button 1 sets its latch after raising its events, while the other
                        ' buttons set theirs first, so a handler that reads Button1 during these
                        ' events still sees False.
                        Button1Pressed = True
                    End If
                End If
            Case JOY_BUTTON2 '#2 Button Pressed
                If joyStickInfo.dwButtonNumber = 1 Then
                    If Button2Pressed = False Then
                        Button2Pressed = True
                        RaiseEvent JoystickButtonPressed(2, -1)
                        RaiseEvent ButtonDown(2)
                    End If
                End If
            Case JOY_BUTTON3 '#3 Button Pressed
                If joyStickInfo.dwButtonNumber = 1 Then
                    If Button3Pressed = False Then
                        Button3Pressed = True
                        RaiseEvent JoystickButtonPressed(3, -1)
                        RaiseEvent ButtonDown(3)
                    End If
                End If
            Case JOY_BUTTON4 '#4 Button Pressed
                If joyStickInfo.dwButtonNumber = 1 Then
                    If Button4Pressed = False Then
                        Button4Pressed = True
                        RaiseEvent JoystickButtonPressed(4, -1)
                        RaiseEvent ButtonDown(4)
                    End If
                End If
            Case JOY_BUTTON_LEFT_2 'Back Left Button
                If joyStickInfo.dwButtonNumber = 1 Then
                    If BackButton1Pressed = False Then
                        BackButton1Pressed = True
                        RaiseEvent JoystickButtonPressed(5, -1)
                        RaiseEvent ButtonDown(5)
                    End If
                End If
            Case JOY_BUTTON_RIGHT_2 'Back Right Button
                If joyStickInfo.dwButtonNumber = 1 Then
                    If BackButton2Pressed = False Then
                        BackButton2Pressed = True
                        RaiseEvent JoystickButtonPressed(6, -1)
                        RaiseEvent ButtonDown(6)
                    End If
                End If
            Case JOY_BUTTON_LEFT_1 'Return Button (Top Left)
                If joyStickInfo.dwButtonNumber = 1 Then
                    If BackButton3Pressed = False Then
                        BackButton3Pressed = True
                        RaiseEvent JoystickButtonPressed(7, -1)
                        RaiseEvent ButtonDown(7)
                    End If
                End If
            Case JOY_BUTTON_RIGHT_1 'Join Button (Top Right)
                If joyStickInfo.dwButtonNumber = 1 Then
                    If BackButton4Pressed = False Then
                        BackButton4Pressed = True
                        RaiseEvent JoystickButtonPressed(8, -1)
                        RaiseEvent ButtonDown(8)
                    End If
                End If
            ' JOY_BUTTON_SELECT sets SelectPressed with index 9.
            Case JOY_BUTTON_SELECT 'Back Button
                If joyStickInfo.dwButtonNumber = 1 Then
                    If SelectPressed = False Then
                        SelectPressed = True
                        RaiseEvent JoystickButtonPressed(9, -1)
                        RaiseEvent ButtonDown(9)
                    End If
                End If
            Case JOY_BUTTON_START 'Start Button
                If joyStickInfo.dwButtonNumber = 1 Then
                    If StartPressed = False Then
                        StartPressed = True
                        RaiseEvent JoystickButtonPressed(10, -1)
                        RaiseEvent ButtonDown(10)
                    End If
                End If
            ' JOY_BUTTON8 and 2048 have no latch and skip the count test. While either is held
            ' alone, it raises JoystickButtonPressed with the raw mask and count on every tick,
            ' for example (1024, 1).
            Case JOY_BUTTON8 '"Wiggen"
                RaiseEvent JoystickButtonPressed(joyStickInfo.dwButtons, joyStickInfo.dwButtonNumber)
            Case 2048
                RaiseEvent JoystickButtonPressed(joyStickInfo.dwButtons, joyStickInfo.dwButtonNumber)
            Case 0

        End Select

    End Sub

    ''' <summary>
    ''' Button is the 1 to 10 index for latched buttons or the raw mask for the unlatched ones.
    ''' State is -1 for latched presses and the held-button count otherwise.
    ''' </summary>
    Public Event JoystickButtonPressed(ByVal Button As Integer, ByVal State As Integer)

    ''' <summary>
    ''' Each Boolean property returns True from its latch and otherwise falls off the end of the
    ''' Get, which yields False. A face or back latch stays set from its press tick until a reading
    ''' without that bit.
    ''' </summary>
    Public ReadOnly Property Button1() As Boolean
        Get
            If Button1Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property Button2() As Boolean
        Get
            If Button2Pressed = True Then Return True
        End Get
    End Property
    Public ReadOnly Property Button3() As Boolean
        Get
            If Button3Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property Button4() As Boolean
        Get
            If Button4Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property BackButton1() As Boolean
        Get
            If BackButton1Pressed = True Then Return True
        End Get
    End Property
    Public ReadOnly Property BackButton2() As Boolean
        Get
            If BackButton2Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property BackButton3() As Boolean
        Get
            If BackButton3Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property BackButton4() As Boolean
        Get
            If BackButton4Pressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property SelectButton() As Boolean
        Get
            If SelectPressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property StartButton() As Boolean
        Get
            If StartPressed = True Then Return True
        End Get
    End Property

    ''' <summary>
    ''' The four direction properties mirror the flags set by the last matched hat reading, so a
    ''' diagonal reports two of them True.
    ''' </summary>
    Public ReadOnly Property LeftButton() As Boolean
        Get
            If LeftPressed = True Then Return True
        End Get
    End Property
    Public ReadOnly Property RightButton() As Boolean
        Get
            If RightPressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property UpButton() As Boolean
        Get
            If UpPressed = True Then Return True
        End Get
    End Property

    Public ReadOnly Property DownButton() As Boolean
        Get
            If DownPressed = True Then Return True
        End Get
    End Property

    ''' <summary>
    ''' Latches written only by HandleJoyPadInput and read by the properties and
    ''' IsJoypadButtonPressed.
    ''' </summary>
    Private Button1Pressed As Boolean = False
    Private Button2Pressed As Boolean = False
    Private Button3Pressed As Boolean = False
    Private Button4Pressed As Boolean = False
    Private BackButton1Pressed As Boolean = False
    Private BackButton2Pressed As Boolean = False
    Private BackButton3Pressed As Boolean = False
    Private BackButton4Pressed As Boolean = False
    Private StartPressed As Boolean = False
    Private SelectPressed As Boolean = False
    Private LeftPressed As Boolean = False
    Private RightPressed As Boolean = False
    Private DownPressed As Boolean = False
    Private UpPressed As Boolean = False
    ''' <summary>
    ''' Last normalised positions, roughly -1 to 1; the X and Y change checks compare against these.
    ''' </summary>
    Private StickPositionX As Single = 0.0F
    Private StickPositionY As Single = 0.0F
    Private StickPositionZ As Single = 0.0F
    Private StickPositionR As Single = 0.0F
    Private Widgen As Boolean = False
    ''' <summary>
    ''' Returns the value stored by the last tick, not a fresh read.
    ''' </summary>
    Public ReadOnly Property AnalogueX() As Single
        Get
            Return StickPositionX
        End Get
    End Property

    Public ReadOnly Property AnalogueY() As Single
        Get
            Return StickPositionY
        End Get
    End Property

    Public ReadOnly Property AnalogueZ() As Single
        Get
            Return StickPositionZ
        End Get
    End Property

    ''' <summary>
    ''' Maps each handled GameButtons member to its latch, and returns False for the rest through
    ''' the function's default. StartPressed and SelectPressed are matched by member name to their
    ''' latches, not by the event index numbers.
    ''' </summary>
    Public Function IsJoypadButtonPressed(ByVal iButton As GameButtons) As Boolean
        Select Case iButton
            Case GameButtons.Button1Pressed
                If Button1Pressed = True Then Return True
            Case GameButtons.Button2Pressed
                If Button2Pressed = True Then Return True
            Case GameButtons.Button3Pressed
                If Button3Pressed = True Then Return True
            Case GameButtons.Button4Pressed
                If Button4Pressed = True Then Return True
            Case GameButtons.BackButton1Pressed
                If BackButton1Pressed = True Then Return True
            Case GameButtons.BackButton2Pressed
                If BackButton2Pressed = True Then Return True
            Case GameButtons.BackButton3Pressed
                If BackButton3Pressed = True Then Return True
            Case GameButtons.BackButton4Pressed
                If BackButton4Pressed = True Then Return True
            Case GameButtons.StartPressed
                If StartPressed = True Then Return True
            Case GameButtons.SelectPressed
                If SelectPressed = True Then Return True
            Case GameButtons.UpPressed
                If UpPressed = True Then Return True
            Case GameButtons.DownPressed
                If DownPressed = True Then Return True
            Case GameButtons.LeftPressed
                If LeftPressed = True Then Return True
            Case GameButtons.RightPressed
                If RightPressed = True Then Return True
        End Select
    End Function

    ''' <summary>
    ''' Handles this instance's own JoystickButtonPressed. The Integer State converts to Boolean, so
    ''' -1 arrives as True and a count of 0 as False.
    ''' </summary>
    Public Sub ButtonEvent(ByVal Button As Integer, ByVal State As Boolean) Handles Me.JoystickButtonPressed
        Select Case Button
            Case JOY_BUTTON1
            Case JOY_BUTTON2
            Case JOY_BUTTON3
            Case JOY_BUTTON4
            Case JOY_BUTTON_LEFT_2
            Case JOY_BUTTON_RIGHT_2
            Case JOY_BUTTON_LEFT_1
            Case JOY_BUTTON_RIGHT_1
            Case JOY_BUTTON_SELECT
            Case JOY_BUTTON_START
            Case JOY_BUTTON8
            Case 2048

        End Select

    End Sub

    Public Event JoystickAxisMove(ByVal Axis As Integer, ByVal State As Integer)


    Public Sub AxisEvent(ByVal Axis As Integer, ByVal State As Integer) Handles Me.JoystickAxisMove
    End Sub
    ''' <summary>
    ''' Raised right after JoystickButtonPressed, with the same 1 to 10 index, for latched buttons
    ''' only.
    ''' </summary>
    Public Event ButtonDown(ByVal Button As Integer)
    Public Event ButtonUp(ByVal Button As Integer)
    ''' <summary>
    ''' Axis 0 is X, 1 is Y and 2 is R. Strenght is the normalised value, and 0 is sent once when an
    ''' axis returns to exact centre.
    ''' </summary>
    Public Event Analog_Sticks(ByVal Axis As Integer, ByVal Strenght As Single)
    ''' <summary>
    ''' Direction is 0 to 3 clockwise from up, or -1 once when the hat centres.
    ''' </summary>
    Public Event DPad(ByVal Direction As Integer, ByVal State As Boolean)
    Public Shared Joy0Buttonz As Integer = 0
    ''' <summary>
    ''' Starts False, so the first idle reading sets TimeScale to 1.
    ''' </summary>
    Private SpeedUp As Boolean = False
End Class
