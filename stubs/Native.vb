' Stand-in for the script hook's native calls (GTA IV and its .NET script hook can't be had here).
' Every call is recorded in Host.Calls, name and arguments; Host.CallNative answers those whose
' answer the scripts read, from the stand-in world.
Namespace GTA.Native
    Public NotInheritable Class [Function]
        Public Shared Sub [Call](name As String, ParamArray arguments As Object())
            Host.CallNative(name, arguments)
        End Sub
        Public Shared Function [Call](Of T)(name As String, ParamArray arguments As Object()) As T
            Return CType(Host.CallNative(name, arguments), T)
        End Function
    End Class

    ''' <summary>
    ''' An out argument: the native that answers through it sets Value.
    ''' </summary>
    Public Class Pointer
        Public ReadOnly Property Value As Object
        Public Sub New(type As Type)
        End Sub
        Public Sub SetValue(newValue As Object)
            _Value = newValue
        End Sub
    End Class

    Public Class NativeCall
        Public ReadOnly Name As String
        Public ReadOnly Arguments As Object()
        Public Sub New(name As String, arguments As Object())
            Me.Name = name
            Me.Arguments = arguments
        End Sub
        Public Overrides Function ToString() As String
            Return Name & " " & String.Join(" ", Arguments)
        End Function
    End Class
End Namespace
