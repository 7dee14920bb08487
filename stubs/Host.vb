' Stand-in host (GTA IV and its .NET script hook can't be had here): it keeps a small world, the
' player sitting in a vehicle and other peds, in real memory of this process; creates the scripts
' of the assemblies in the game folder's scripts folder; and runs typed commands, one a line, that
' stand for the game's ticks, keys, console and physics, printing what the player would see and
' hear. Tests drive it through Reset, CreateScripts and Execute.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace GTA
    Public NotInheritable Class Host
        Public Const DefaultModel As Integer = 1000
        Private Const PoolPointer As Integer = &H15C17B0
        Private Const PoolPage As Integer = &H15C1000
        Private Const World As Integer = &H10000000
        Private Const WorldSize As Integer = &H400000
        Private Const SlotSize As Integer = &H2000
        Private Const VehicleSlots As Integer = 64

        Public Shared ReadOnly Calls As New List(Of Native.NativeCall)
        Public Shared ReadOnly Screen As New List(Of String)
        Public Shared ReadOnly Scripts As New List(Of Script)
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Peds As New List(Of Ped)
        Public Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly HeldGameKeys As New HashSet(Of GameKey)
        Friend Shared ReadOnly Timers As New List(Of Timer)
        Friend Shared ReadOnly Commands As New Dictionary(Of String, Action(Of ParameterCollection))
        Public Shared Player As Player
        Public Shared Clock As Integer
        Public Shared Random As New Random()
        Public Shared MouseWheel As Integer
        Public Shared MousePosition As Vector2
        Public Shared CopModel As New Model(7001)
        Public Shared BasicCopModel As New Model(7002)
        Private Shared lastHandle, sounds, effects, blocks As Integer
        Private Shared mapped As Boolean
        ''' <summary>
        ''' The calls that the player sees or hears, printed after each command.
        ''' </summary>
        Private Shared ReadOnly Shown As New HashSet(Of String) From {"DisplayText", "Print", "PLAY_SOUND_FROM_VEHICLE", "PLAY_SOUND_FRONTEND",
            "TASK_PLAY_ANIM_WITH_FLAGS", "Task.ClearAll", "Task.FleeFromChar", "Task.FightAgainst", "Task.TurnTo", "SayAmbientSpeech"}

        <DllImport("libc")>
        Private Shared Function mmap(address As IntPtr, length As IntPtr, protection As Integer, flags As Integer, file As Integer, offset As IntPtr) As IntPtr
        End Function
        Public Declare Sub SetPad Lib "winmm.dll" (buttons As Integer, count As Integer, pov As Integer, x As Integer, y As Integer)

        ''' <summary>
        ''' A new world: the game's memory zeroed (mapped the first time at fixed addresses below
        ''' 2 GiB, as the 32-bit game's is), the vehicle pool, the pad at rest, no script, and the
        ''' player sitting in a vehicle of DefaultModel.
        ''' </summary>
        Public Shared Sub Reset()
            If Not mapped Then
                Map(PoolPage, &H1000)
                Map(World, WorldSize)
                mapped = True
            End If
            Marshal.Copy(New Byte(&HFFF) {}, 0, New IntPtr(PoolPage), &H1000)
            Marshal.Copy(New Byte(WorldSize - 1) {}, 0, New IntPtr(World), WorldSize)
            ' The pool: its objects' base, its flag bytes' base, its count and its entry size.
            Marshal.WriteInt32(New IntPtr(PoolPage), World)
            Marshal.WriteInt32(New IntPtr(PoolPage + 4), PoolPage + &H100)
            Marshal.WriteInt32(New IntPtr(PoolPage + 8), VehicleSlots)
            Marshal.WriteInt32(New IntPtr(PoolPage + 12), SlotSize)
            Marshal.WriteInt32(New IntPtr(PoolPointer), PoolPage)
            Calls.Clear()
            Screen.Clear()
            Scripts.Clear()
            Vehicles.Clear()
            Peds.Clear()
            HeldKeys.Clear()
            HeldGameKeys.Clear()
            Timers.Clear()
            Commands.Clear()
            Clock = 0
            Random = New Random()
            lastHandle = 0
            sounds = 0
            effects = 0
            blocks = 0
            SetPad(0, 0, 65535, 32767, 32767)
            Player = New Player With {.Character = New Ped(New Model(1))}
            Enter(DefaultModel)
        End Sub

        Private Shared Sub Map(address As Integer, size As Integer)
            ' PROT_READ | PROT_WRITE; MAP_PRIVATE | MAP_ANONYMOUS | MAP_FIXED_NOREPLACE
            If mmap(New IntPtr(address), New IntPtr(size), 3, &H100022, -1, IntPtr.Zero) <> New IntPtr(address) Then
                Throw New InvalidOperationException("The world's memory can't be mapped at &H" & Hex(address))
            End If
        End Sub

        Friend Shared Function NextVehicleHandle() As Integer
            Marshal.WriteByte(New IntPtr(PoolPage + &H100 + Vehicles.Count), 1)
            Return Vehicles.Count * 256 + 1
        End Function
        Friend Shared Function VehicleSlot() As Integer
            Return World + Vehicles.Count * SlotSize
        End Function
        Friend Shared Function Block() As Integer
            blocks += 1
            Return World + (VehicleSlots + blocks) * SlotSize
        End Function
        Friend Shared Function NextHandle() As Integer
            lastHandle += 1
            Return lastHandle
        End Function

        Public Shared Sub CreateScripts(assembly As Reflection.Assembly, names As String())
            For Each type In assembly.GetTypes()
                If type.IsSubclassOf(GetType(Script)) AndAlso (names.Length = 0 OrElse names.Contains(type.Name)) Then Activator.CreateInstance(type)
            Next
        End Sub

        Public Shared Sub Tick()
            ' Every tick advances the clock by exactly 50, whereas the game's frame time varies
            ' from tick to tick.
            Clock += 50
            Screen.Clear()
            For Each ped In Peds
                ped.Speaking = False
            Next
            For Each timer In Timers.ToArray()
                timer.OnTick()
            Next
            For Each script In Scripts.ToArray()
                script.OnTick()
            Next
        End Sub

        Public Shared Sub Key(pressed As Keys, down As Boolean)
            If down Then HeldKeys.Add(pressed) Else HeldKeys.Remove(pressed)
            For Each script In Scripts.ToArray()
                script.OnKey(down, New KeyEventArgs(pressed))
            Next
        End Sub

        Public Shared Function Enter(model As Integer) As Vehicle
            Player.Character.CurrentVehicle = New Vehicle(New Model(model))
            Return Player.Character.CurrentVehicle
        End Function

        Friend Shared Function CallNative(name As String, arguments As Object()) As Object
            Calls.Add(New Native.NativeCall(name, arguments))
            Select Case name
                ' Every script reads the same shared Clock, whereas in the game each script has
                ' its own TIMERA, which it can reset.
                Case "TIMERA"
                    Return Clock
                Case "GET_SOUND_ID"
                    sounds += 1
                    Return sounds
                Case "GENERATE_RANDOM_INT_IN_RANGE"
                    Answer(arguments(2), Random.Next(CInt(arguments(0)), CInt(arguments(1))))
                Case "GET_CLOSEST_CHAR"
                    Dim at As New Vector3(CSng(arguments(0)), CSng(arguments(1)), CSng(arguments(2)))
                    Answer(arguments(6), Peds.Where(Function(ped) ped IsNot Player.Character AndAlso Distance(ped.Position, at) <= CSng(arguments(3))).
                        OrderBy(Function(ped) Distance(ped.Position, at)).FirstOrDefault())
                Case "IS_CHAR_MALE"
                    Return DirectCast(arguments(0), Ped).isMale
                Case "IS_AMBIENT_SPEECH_PLAYING"
                    Return DirectCast(arguments(0), Ped).Speaking
                Case "GET_STRING_WIDTH_WITH_STRING"
                    ' Each character is a hundredth of the screen wide.
                    Return Len(CStr(arguments(1))) / 100.0F
                Case "GET_MOUSE_WHEEL"
                    Answer(arguments(0), MouseWheel)
                Case "GET_MOUSE_POSITION"
                    Answer(arguments(0), MousePosition.X)
                    Answer(arguments(1), MousePosition.Y)
                ' The argument comes back unchanged as text, whereas the game returns the model's
                ' display name.
                Case "GET_DISPLAY_NAME_FROM_VEHICLE_MODEL"
                    Return CStr(arguments(0))
                Case "GET_CURRENT_COP_MODEL"
                    Answer(arguments(0), CopModel)
                Case "GET_CURRENT_BASIC_COP_MODEL"
                    Answer(arguments(0), BasicCopModel)
                Case "START_PTFX", "START_PTFX_ON_PED_BONE", "START_PTFX_ON_VEH", "START_PTFX_ON_OBJ", "TRIGGER_PTFX"
                    effects += 1
                    Return effects
                ' Only EngineHealth is restored to 1000, whereas the game repairs all of the car's
                ' damage.
                Case "FIX_CAR"
                    DirectCast(arguments(0), Vehicle).EngineHealth = 1000
                Case "TASK_PLAY_ANIM_WITH_FLAGS"
                    With DirectCast(arguments(0), Ped)
                        .AnimName = CStr(arguments(1))
                        .AnimBank = CStr(arguments(2))
                        .AnimTime = 0
                    End With
                Case "SET_CHAR_ANIM_CURRENT_TIME"
                    DirectCast(arguments(0), Ped).AnimTime = CSng(arguments(3))
                Case "DISPLAY_TEXT_WITH_LITERAL_STRING"
                    Screen.Add(CStr(arguments(3)))
            End Select
            Return Nothing
        End Function

        Private Shared Sub Answer(pointer As Object, value As Object)
            DirectCast(pointer, Native.Pointer).SetValue(value)
        End Sub

        Private Shared Function Distance(a As Vector3, b As Vector3) As Single
            Return CSng(Math.Sqrt((a.X - b.X) ^ 2 + (a.Y - b.Y) ^ 2 + (a.Z - b.Z) ^ 2))
        End Function

        ''' <summary>
        ''' Runs one typed command and returns what the player saw and heard: the texts drawn in the
        ''' last tick, then the shown calls since the command before, a peeked value last.
        ''' </summary>
        Public Shared Function Execute(line As String) As String
            Calls.Clear()
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim car As Vehicle = Player.Character.CurrentVehicle
            Dim peeked As String = Nothing
            Select Case If(words.Length > 0, words(0), "")
                Case "tick"
                    For i = 1 To If(words.Length > 1, CInt(words(1)), 1)
                        Tick()
                    Next
                Case "down", "up"
                    Key(KeyNamed(words(1)), words(0) = "down")
                Case "press"
                    Key(KeyNamed(words(1)), True)
                    Key(KeyNamed(words(1)), False)
                Case "gamekey"
                    If words(2) = "down" Then HeldGameKeys.Add(CType(CInt(words(1)), GameKey)) Else HeldGameKeys.Remove(CType(CInt(words(1)), GameKey))
                Case "console"
                    Commands(words(1))(New ParameterCollection(words.Skip(2).ToArray()))
                Case "enter"
                    Enter(If(words.Length > 1, CInt(words(1)), DefaultModel))
                Case "leave"
                    Player.Character.CurrentVehicle = Nothing
                Case "speed"
                    car.Speed = Number(words(1))
                Case "health"
                    car.EngineHealth = Number(words(1))
                Case "poke"
                    Dim at As New IntPtr(car.MemoryAddress + CInt(words(2)))
                    Select Case words(1)
                        Case "byte"
                            Marshal.WriteByte(at, CByte(words(3)))
                        Case "int"
                            Marshal.WriteInt32(at, CInt(words(3)))
                        Case "float"
                            Marshal.WriteInt32(at, BitConverter.ToInt32(BitConverter.GetBytes(Number(words(3))), 0))
                    End Select
                Case "peek"
                    Dim at As New IntPtr(car.MemoryAddress + CInt(words(2)))
                    Select Case words(1)
                        Case "byte"
                            peeked = "= " & Marshal.ReadByte(at)
                        Case "int"
                            peeked = "= " & Marshal.ReadInt32(at)
                        Case "float"
                            peeked = "= " & BitConverter.ToSingle(BitConverter.GetBytes(Marshal.ReadInt32(at)), 0).ToString(CultureInfo.InvariantCulture)
                    End Select
                Case "ped"
                    Dim near As Vector3 = Player.Character.Position
                    Dim bystander As New Ped(New Model(2)) With {.Position = New Vector3(near.X + 2, near.Y, near.Z)}
                Case "pad"
                    SetPad(CInt(words(1)), CInt(words(2)), If(words.Length > 3, CInt(words(3)), 65535),
                           If(words.Length > 5, CInt(words(4)), 32767), If(words.Length > 5, CInt(words(5)), 32767))
                Case ""
                Case Else
                    Return "unknown command: " & words(0)
            End Select
            Dim output As List(Of String) = Report()
            If peeked IsNot Nothing Then output.Add(peeked)
            Return String.Join(Environment.NewLine, output)
        End Function

        Private Shared Function KeyNamed(name As String) As Keys
            Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
        End Function

        Private Shared Function Number(text As String) As Single
            Return Single.Parse(text, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' A call repeated in a row is printed once, with its count.
        ''' </summary>
        Private Shared Function Report() As List(Of String)
            Dim lines As New List(Of String)
            If Screen.Count > 0 Then lines.Add("screen: " & String.Join(" | ", Screen))
            Dim previous As String = Nothing
            Dim times As Integer = 0
            For Each said In Calls.Where(Function(shownCall) Shown.Contains(shownCall.Name)).Select(Function(shownCall) shownCall.ToString())
                If said = previous Then
                    times += 1
                    lines(lines.Count - 1) = said & " (x" & times & ")"
                Else
                    previous = said
                    times = 1
                    lines.Add(said)
                End If
            Next
            Return lines
        End Function

        Public Shared Sub Main(args As String())
            Game.InstallFolder = IO.Path.GetDirectoryName(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c))
            Reset()
            For Each file In IO.Directory.GetFiles(IO.Path.Combine(Game.InstallFolder, "scripts"), "*.dll")
                CreateScripts(Reflection.Assembly.LoadFrom(file), args)
            Next
            Console.WriteLine(String.Join(Environment.NewLine, Report()))
            Dim line As String = Console.ReadLine()
            Do While line IsNot Nothing AndAlso line.Trim() <> "quit"
                Try
                    Console.WriteLine(Execute(line))
                Catch ex As Exception
                    Console.WriteLine("error: " & ex.Message)
                End Try
                line = Console.ReadLine()
            Loop
        End Sub
    End Class
End Namespace
