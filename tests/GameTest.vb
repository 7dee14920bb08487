Imports System.IO
Imports GTA
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets a new stand-in world, the player sitting in a vehicle of Host.DefaultModel, and a
''' game folder of its own that holds the shipped settings.
''' </summary>
Public MustInherit Class GameTest
    Implements IDisposable
    Protected ReadOnly Scripts As String

    Protected Sub New()
        Game.InstallFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Scripts = Path.Combine(Game.InstallFolder, "scripts")
        Directory.CreateDirectory(Path.Combine(Scripts, "mbgearbox"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mbgearbox.ini"), Path.Combine(Scripts, "mbgearbox.ini"))
        Host.Reset()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Game.InstallFolder, True)
    End Sub

    Protected ReadOnly Property Car As Vehicle
        Get
            Return Host.Player.Character.CurrentVehicle
        End Get
    End Property

    ''' <summary>
    ''' Creates the named script of the built assembly, as the host does.
    ''' </summary>
    Protected Sub Start(name As String)
        Host.CreateScripts(GetType(IVMBGearbox).Assembly, {name})
    End Sub

    ''' <summary>
    ''' Runs typed commands as the host does, and returns all that they showed.
    ''' </summary>
    Protected Function Run(ParamArray commands As String()) As String
        Return String.Join(Environment.NewLine, commands.Select(Function(command) Host.Execute(command)))
    End Function

    ''' <summary>
    ''' Writes scripts\mbgearbox\[model].ini: the shipped settings with the given name=value changes.
    ''' </summary>
    Protected Sub ModelSettings(model As Integer, ParamArray changes As String())
        Dim target As String = Path.Combine(Scripts, "mbgearbox", model & ".ini")
        File.Copy(Path.Combine(Scripts, "mbgearbox.ini"), target)
        Dim ini As SettingsFile = SettingsFile.Open(target)
        ini.Load()
        For Each change In changes
            ini.SetValue(change.Split("="c)(0), "GEAR", change.Split("="c)(1))
        Next
        ini.Save()
    End Sub
End Class
