' The host's part and no more, standing in for the game and its script host so the script can be tried by hand: a
' window that builds a small world, constructs FlappyBird, steps the world and ticks the script, forwards keys and mouse
' movement, draws the world from above with the script's frame over it, and passes each line of standard input to the
' script as a console command. Its folder is the game's folder: scripts\FlappyBird.ini and the sounds are found there.
Module Runner
    Sub Main()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Host.Reset()
        ' The game camera faces +Y from behind the player: the peds and the cop stand ahead, the car is parked aside.
        Host.AddPed(New Vector3(0, 4, 0), PedType.Cop).Money = 50
        Host.AddPed(New Vector3(-3, 7, 0), PedType.Civilian).Money = 20
        Host.AddPed(New Vector3(3, 9, 0), PedType.Civilian).Money = 20
        Host.AddPed(New Vector3(-1, 14, 0), PedType.Civilian).Money = 20
        Host.AddVehicle(New Vector3(6, 5, 0))
        Application.Run(New HostWindow())
    End Sub
End Module

Class HostWindow
    Inherits Form

    Private ReadOnly script As Script
    Private ReadOnly clock As New Timer
    Private lastStep As Date = Now
    Private lastMouse As Point?
    Private mouseMoved As Point

    Sub New()
        Text = "FlappyBird runner"
        ClientSize = Host.Resolution
        DoubleBuffered = True
        BackColor = Color.DarkOliveGreen
        script = New FlappyBird()
        clock.Interval = script.Interval
        AddHandler clock.Tick, AddressOf tickWorld
        clock.Start()
    End Sub

    ''' <summary>Standard input is read once the window exists, so each line can be passed to it.</summary>
    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        Dim reader As New Threading.Thread(AddressOf readConsole) With {.IsBackground = True}
        reader.Start()
    End Sub

    Private Sub tickWorld(ByVal sender As Object, ByVal e As EventArgs)
        Host.Step(CSng(Now.Subtract(lastStep).TotalSeconds))
        lastStep = Now
        Host.MouseMovement = mouseMoved
        mouseMoved = Point.Empty
        script.DoTick()
        Invalidate()
    End Sub

    ''' <summary>The world from above, 10 px a metre around the player, then the script's frame.</summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim center As Vector3 = Host.Player.Character.Position
        Dim toScreen As Func(Of Vector3, PointF) = Function(p) New PointF(ClientSize.Width / 2 + (p.X - center.X) * 10, ClientSize.Height / 2 - (p.Y - center.Y) * 10)
        For Each v As Vehicle In Host.Vehicles
            e.Graphics.FillRectangle(Brushes.SlateGray, toScreen(v.Position).X - 22, toScreen(v.Position).Y - 22, 44, 44)
        Next
        For Each p As Ped In Host.Peds
            Dim brush As Brush = If(p.Health < 0, Brushes.DarkRed, If(p Is Host.Player.Character, Brushes.Lime, If(p.PedType = PedType.Cop, Brushes.Blue, Brushes.LightGray)))
            e.Graphics.FillEllipse(brush, toScreen(p.Position).X - 4, toScreen(p.Position).Y - 4, 8, 8)
        Next
        For Each o As GTA.Object In Host.Objects
            e.Graphics.DrawString(o.Position.Z.ToString("0.0"), Font, Brushes.Orange, toScreen(o.Position))
        Next
        script.DoPerFrameDrawing(e.Graphics)
    End Sub

    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
        Return True
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As System.Windows.Forms.KeyEventArgs)
        Host.KeysDown.Add(e.KeyCode)
        script.DoKeyDown(e.KeyCode)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As System.Windows.Forms.KeyEventArgs)
        Host.KeysDown.Remove(e.KeyCode)
        script.DoKeyUp(e.KeyCode)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        If lastMouse.HasValue Then mouseMoved += New Size(e.X - lastMouse.Value.X, e.Y - lastMouse.Value.Y)
        lastMouse = e.Location
    End Sub

    Private Sub readConsole()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim command As String = line
            BeginInvoke(Sub() script.DoConsoleCommand(command))
            line = Console.ReadLine()
        End While
    End Sub
End Class
