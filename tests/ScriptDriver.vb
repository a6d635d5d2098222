<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the real FlappyBird through the stand-in host as the runner does: a new world, then steps, ticks, keys and frames.</summary>
Public MustInherit Class ScriptDriver
    Protected Const IniPath As String = "scripts/FlappyBird.ini"
    Protected script As FlappyBird

    ''' <summary>A new world and a new script, which reads the ini: the one given, the one kept, or none.</summary>
    Protected Sub Load(Optional ByVal iniText As String = Nothing, Optional ByVal keepIni As Boolean = False)
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        If iniText IsNot Nothing Then
            IO.File.WriteAllText(IniPath, iniText)
        ElseIf Not keepIni Then
            IO.File.Delete(IniPath)
        End If
        Host.Reset()
        script = New FlappyBird()
    End Sub

    Protected Function IniValue(ByVal name As String) As String
        Return IO.File.ReadAllLines(IniPath).First(Function(l) l.StartsWith(name & "=")).Substring(name.Length + 1)
    End Function

    Protected Sub Ticks(ByVal count As Integer)
        For i As Integer = 1 To count
            Host.Step(0.01F)
            script.DoTick()
        Next
    End Sub

    Protected Sub Press(ByVal ParamArray keys() As Keys)
        For Each key As Keys In keys
            script.DoKeyDown(key)
        Next
    End Sub

    ''' <summary>The texts drawn in one frame.</summary>
    Protected Function Frame() As List(Of String)
        script.DoPerFrameDrawing(Nothing)
        Return Host.Texts
    End Function

    ''' <summary>Chooses the mode at index in the menu; the flight begins.</summary>
    Protected Function StartMode(ByVal index As Integer) As GTA.Object
        Press(Keys.K)
        For i As Integer = 1 To index
            Press(Keys.Down)
        Next
        Press(Keys.Enter)
        Ticks(1)
        Return Flier
    End Function

    Protected ReadOnly Property Flier As GTA.Object
        Get
            Return ObjectOf("cj_fileing_cab_1")
        End Get
    End Property

    Protected Function ObjectOf(ByVal model As String) As GTA.Object
        Return Host.Objects.Find(Function(o) o.Model = model)
    End Function

    Protected ReadOnly Property PlayerPed As Ped
        Get
            Return Host.Player.Character
        End Get
    End Property

    Protected Function OnFlier() As Boolean
        Return Native.Function.Call(Of Boolean)("IS_PED_ATTACHED_TO_OBJECT", PlayerPed, Flier)
    End Function

    ''' <summary>Puts the ped against the flier; the next step records the touch.</summary>
    Protected Sub HitWith(ByVal ped As Ped)
        ped.Position = Flier.Position - New Vector3(0, 0, 1)
        Ticks(1)
    End Sub

    ''' <summary>A flap, with the 100 ms since the last one already past.</summary>
    Protected Sub Flap()
        SetField("timeWaitFlapAgain", Now.AddSeconds(-1))
        Press(Keys.Space)
    End Sub

    Protected Function GetField(ByVal name As String, Optional ByVal owner As Object = Nothing) As Object
        owner = If(owner, script)
        Return owner.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Static).GetValue(owner)
    End Function

    Protected Sub SetField(ByVal name As String, ByVal value As Object, Optional ByVal owner As Object = Nothing)
        owner = If(owner, script)
        owner.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance).SetValue(owner, value)
    End Sub
End Class
