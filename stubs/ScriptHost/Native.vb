' Stand-in for the game's script host API: calling the game's natives by name.
Namespace GTA.Native

    Public Class Parameter
        Public Value As Object
    End Class

    ''' <summary>A value that a native fills in.</summary>
    Public Class Pointer
        Inherits Parameter

        Public Sub New(ByVal type As Type)
            Value = Activator.CreateInstance(type)
        End Sub
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray arguments() As Object)
            Host.CallNative(name, arguments)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray arguments() As Object) As T
            Return CType(Host.CallNative(name, arguments), T)
        End Function
    End Class

End Namespace
