' Stand-in for the script hook's game, script, timer and settings types (GTA IV and its .NET script
' hook can't be had here). Game answers from the stand-in world that Host keeps; SettingsFile is a
' real INI file.
Imports System.Globalization
Imports System.Windows.Forms

Namespace GTA
    Public NotInheritable Class Game
        Public Shared Property InstallFolder As String
        ''' <summary>
        ''' The resolution is fixed at 1280×720 unless a test sets it, whereas the script hook
        ''' reports the game's actual resolution.
        ''' </summary>
        Public Shared Property Resolution As New Drawing.Size(1280, 720)
        Public Shared Property TimeScale As Single = 1
        Public Shared ReadOnly Property Console As New GameConsole

        Public Shared Sub DisplayText(text As String)
            Host.CallNative("DisplayText", {text})
        End Sub
        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Host.HeldKeys.Contains(key)
        End Function
        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return Host.HeldGameKeys.Contains(key)
        End Function
        ''' <summary>
        ''' Any non-null object counts as existing here, even one the game would have deleted,
        ''' whereas the script hook also checks that the entity is still in the world.
        ''' </summary>
        Public Shared Function Exists(thing As base.HandleObject) As Boolean
            Return thing IsNot Nothing
        End Function
    End Class

    Public Class GameConsole
        Public Sub Print(text As String)
            Host.CallNative("Print", {text})
        End Sub
    End Class

    ''' <summary>
    ''' The host creates every subclass and raises Tick on each game tick, and KeyDown and KeyUp
    ''' for the keys.
    ''' </summary>
    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Public Event KeyUp(sender As Object, e As KeyEventArgs)

        Public Sub New()
            Host.Scripts.Add(Me)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property

        Protected Sub BindConsoleCommand(command As String, handler As Action(Of ParameterCollection))
            Host.Commands(command) = handler
        End Sub

        Friend Sub OnTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
        Friend Sub OnKey(down As Boolean, e As KeyEventArgs)
            If down Then RaiseEvent KeyDown(Me, e) Else RaiseEvent KeyUp(Me, e)
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Property Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ParameterCollection
        Inherits ObjectModel.Collection(Of String)
        Public Sub New(ParamArray values As Object())
            For Each value In values
                Add(CStr(value))
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A started timer raises Tick on every game tick, whatever its interval.
    ''' </summary>
    Public Class Timer
        Public Event Tick As EventHandler
        Public Sub New(interval As Integer)
        End Sub
        Public Sub Start()
            Host.Timers.Add(Me)
        End Sub
        Public Sub [Stop]()
            Host.Timers.Remove(Me)
        End Sub
        Friend Sub OnTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' An INI file: [CATEGORY] lines, then name=value lines. A value missing from the file gives
    ''' the default that the caller passes.
    ''' </summary>
    Public Class SettingsFile
        Private ReadOnly path As String
        Private ReadOnly categories As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Private Sub New(path As String)
            Me.path = path
        End Sub

        Public Shared Function Open(path As String) As SettingsFile
            Return New SettingsFile(path)
        End Function

        Public Sub Load()
            categories.Clear()
            If Not IO.File.Exists(path) Then Return
            Dim category As String = ""
            For Each line In IO.File.ReadAllLines(path)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    Dim at As Integer = line.IndexOf("="c)
                    Values(category)(line.Substring(0, at).Trim()) = line.Substring(at + 1).Trim()
                End If
            Next
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each category In categories
                lines.Add("[" & category.Key & "]")
                For Each pair In category.Value
                    lines.Add(pair.Key & "=" & pair.Value)
                Next
            Next
            IO.File.WriteAllLines(path, lines)
        End Sub

        Public Sub SetValue(name As String, category As String, value As Object)
            Values(category)(name) = Convert.ToString(value, CultureInfo.InvariantCulture)
        End Sub

        Public Function GetValueString(name As String, category As String, defaultValue As String) As String
            Dim value As String = Nothing
            If categories.ContainsKey(category) AndAlso categories(category).TryGetValue(name, value) Then Return value
            Return defaultValue
        End Function
        Public Function GetValueInteger(name As String, category As String, defaultValue As Integer) As Integer
            Return Integer.Parse(GetValueString(name, category, CStr(defaultValue)), CultureInfo.InvariantCulture)
        End Function
        Public Function GetValueFloat(name As String, category As String, defaultValue As Single) As Single
            Return Single.Parse(GetValueString(name, category, defaultValue.ToString(CultureInfo.InvariantCulture)), CultureInfo.InvariantCulture)
        End Function
        Public Function GetValueBool(name As String, category As String, defaultValue As Boolean) As Boolean
            Return Boolean.Parse(GetValueString(name, category, CStr(defaultValue)))
        End Function

        Private Function Values(category As String) As Dictionary(Of String, String)
            If Not categories.ContainsKey(category) Then categories(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Return categories(category)
        End Function
    End Class
End Namespace
