''' <summary>The game pad, read through the host's pad natives.</summary>
Public Class XControls
    ''' <summary>
    ''' Button numbers as the pad natives take them, passed as the button argument of isButtonDown
    ''' and isButtonJustPressed.
    ''' </summary>
    Public ReadOnly BUTTON_A As Integer = 16
    Public ReadOnly BUTTON_B As Integer = 17
    ''' <summary>The left stick, filled by UpdateAnalogueSticksData.</summary>
    Public leftStick_x As New Native.Pointer(GetType(Integer))
    Public leftStick_y As New Native.Pointer(GetType(Integer))

    Public ReadOnly Property usingController As Boolean
        Get
            Return Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
        End Get
    End Property

    Public Function isButtonDown(ByVal button As Integer, ByVal pad As Integer) As Boolean
        ' The native takes the pad before the button, the reverse of this method's parameter
        ' order.
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, button)
    End Function

    Public Function isButtonJustPressed(ByVal button As Integer, ByVal pad As Integer) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_BUTTON_JUST_PRESSED", pad, button)
    End Function

    Public Sub UpdateAnalogueSticksData(ByVal pad As Integer)
        ' The last two pointers receive the right stick and are dropped after the call, so only
        ' the left stick is kept, in leftStick_x and leftStick_y, until the next call.
        Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", pad, leftStick_x, leftStick_y, New Native.Pointer(GetType(Integer)), New Native.Pointer(GetType(Integer)))
    End Sub
End Class
