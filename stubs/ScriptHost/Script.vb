' Stand-in for the game's script host API: the script base class, its settings file, the game, the world and drawing.

Namespace GTA

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(ByVal key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String

        Public Sub New(ByVal command As String)
            Me.Command = command
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics

        Public Sub New(ByVal graphics As Graphics)
            Me.Graphics = graphics
        End Sub
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    Public Delegate Sub ScriptCommandDelegate(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    Public Class Script
        ''' <summary>
        ''' Interval has no effect in this stub: Tick is raised only when the host calls DoTick,
        ''' whereas the real script host raises Tick about every Interval milliseconds.
        ''' </summary>
        Public Interval As Integer = 100
        Public Event Tick As EventHandler
        Public Event KeyDown As EventHandler(Of KeyEventArgs)
        Public Event KeyUp As EventHandler(Of KeyEventArgs)
        Public Event ConsoleCommand As EventHandler(Of ConsoleEventArgs)
        Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)
        Private ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)

        ''' <summary>The game goes on while a script waits; here the script's thread sleeps.</summary>
        Protected Sub Wait(ByVal milliseconds As Integer)
            Threading.Thread.Sleep(milliseconds)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Host.Player
            End Get
        End Property

        ''' <summary>scripts\(assembly name).ini in the game's folder, one object for every script of the assembly.</summary>
        Public ReadOnly Property Settings As SettingsFile
            Get
                Return SettingsFile.Open(Path.Combine("scripts", [GetType]().Assembly.GetName().Name & ".ini"))
            End Get
        End Property

        Public Shared Function Exists(ByVal thing As Object) As Boolean
            ' This stub only tests for Nothing. The real Exists also asks the game whether the
            ' object is still there, so here a ped or object that the game has removed still
            ' counts as existing.
            Return thing IsNot Nothing
        End Function

        Protected Sub BindScriptCommand(ByVal name As String, ByVal handler As ScriptCommandDelegate)
            commands(name) = handler
        End Sub

        ' ---- Host side: what the host (the runner, the tests) calls to raise the script's events. ----

        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub DoKeyDown(ByVal key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Public Sub DoKeyUp(ByVal key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub DoConsoleCommand(ByVal line As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(line))
        End Sub

        ''' <summary>Draws one frame; the texts drawn are kept in Host.Texts.</summary>
        Public Sub DoPerFrameDrawing(ByVal target As Drawing.Graphics)
            Host.Texts.Clear()
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(New Graphics(target)))
        End Sub

        ''' <summary>A command sent by another script; one that this script did not bind is ignored.</summary>
        Public Sub DoScriptCommand(ByVal sender As Script, ByVal name As String, ByVal ParamArray parameters() As Object)
            Dim collection As New ObjectCollection
            collection.AddRange(parameters)
            If commands.ContainsKey(name) Then commands(name)(sender, collection)
        End Sub
    End Class

    ''' <summary>An INI file: [category] then name=value lines.</summary>
    Public Class SettingsFile
        Friend Shared ReadOnly Opened As New Dictionary(Of String, SettingsFile)
        Private ReadOnly fileName As String
        Private ReadOnly values As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

        Friend Shared Function Open(ByVal fileName As String) As SettingsFile
            Dim key As String = Path.GetFullPath(fileName)
            If Not Opened.ContainsKey(key) Then Opened(key) = New SettingsFile(key)
            Return Opened(key)
        End Function

        Private Sub New(ByVal fileName As String)
            Me.fileName = fileName
            If Not File.Exists(fileName) Then Return
            Dim category As String = ""
            For Each line As String In File.ReadAllLines(fileName).Select(Function(l) l.Trim())
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    SetValue(line.Substring(0, line.IndexOf("=")).Trim(), category, line.Substring(line.IndexOf("=") + 1).Trim())
                End If
            Next
        End Sub

        Public Function GetValueString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
            If values.ContainsKey(category) AndAlso values(category).ContainsKey(name) Then Return values(category)(name)
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal name As String, ByVal category As String, ByVal value As String)
            If Not values.ContainsKey(category) Then values(category) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            values(category)(name) = value
        End Sub

        Public Sub Save()
            Dim lines As New List(Of String)
            For Each category As KeyValuePair(Of String, Dictionary(Of String, String)) In values
                lines.Add("[" & category.Key & "]")
                lines.AddRange(category.Value.Select(Function(v) v.Key & "=" & v.Value))
            Next
            Directory.CreateDirectory(Path.GetDirectoryName(fileName))
            File.WriteAllLines(fileName, lines)
        End Sub
    End Class

    Public Class GameConsole
        ''' <summary>The game's console; here, standard output.</summary>
        Public Sub Print(ByVal text As String)
            Host.ConsoleLines.Add(text)
            Console.WriteLine(text)
        End Sub
    End Class

    Public Class Mouse
        Public ReadOnly Property MovementPixel As Point
            Get
                Return Host.MouseMovement
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly Mouse As New Mouse

        Public Shared ReadOnly Property Resolution As Size
            Get
                Return Host.Resolution
            End Get
        End Property

        ''' <summary>The active script camera, else the game's own.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(Host.ActiveCamera, Host.GameCamera)
            End Get
        End Property

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return Host.KeysDown.Contains(key)
        End Function
    End Class

    Public NotInheritable Class World
        Public Shared Function GetPeds(ByVal center As Vector3, ByVal radius As Single) As Ped()
            Return Host.Peds.Where(Function(p) p.Position.DistanceTo(center) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(ByVal center As Vector3, ByVal radius As Single) As Vehicle()
            Return Host.Vehicles.Where(Function(v) v.Position.DistanceTo(center) <= radius).ToArray()
        End Function

        Public Shared Function GetAllObjects(ByVal model As String) As [Object]()
            Return Host.Objects.Where(Function(o) String.Equals(o.Model, model, StringComparison.OrdinalIgnoreCase)).ToArray()
        End Function

        Public Shared Function CreateObject(ByVal model As String, ByVal position As Vector3) As [Object]
            Dim created As New [Object](model, position)
            Host.Objects.Add(created)
            Return created
        End Function
    End Class

    Public Enum FontScaling
        Pixel
    End Enum

    Public Enum FontEffect
        None
        Outline
    End Enum

    Public Enum TextAlignment
        Center
    End Enum

    Public Class Font
        Implements IDisposable
        Public ReadOnly Size As Single
        Public Color As Color = Color.White
        Public Effect As FontEffect
        Public EffectSize As Integer
        Public EffectColor As Color

        Public Sub New(ByVal size As Single, ByVal scaling As FontScaling)
            Me.Size = size
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>Draws on the runner's window where it gives one, and keeps every text drawn in Host.Texts.</summary>
    Public Class Graphics
        Private ReadOnly target As Drawing.Graphics

        Friend Sub New(ByVal target As Drawing.Graphics)
            Me.target = target
        End Sub

        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal font As Font)
            DrawText(text, New RectangleF(x, y, Host.Resolution.Width, font.Size * 1.5F), Nothing, font)
        End Sub

        Public Sub DrawText(ByVal text As String, ByVal area As RectangleF, ByVal alignment As TextAlignment?, ByVal font As Font)
            Host.Texts.Add(text)
            If target Is Nothing OrElse font.Size < 1 Then Return
            Using drawn As New Drawing.Font(FontFamily.GenericSansSerif, font.Size, GraphicsUnit.Pixel), brush As New SolidBrush(font.Color)
                Dim format As New StringFormat()
                If alignment.HasValue Then format.Alignment = StringAlignment.Center
                target.DrawString(text, drawn, brush, area, format)
            End Using
        End Sub

        ''' <summary>The rectangle is centred on x, y.</summary>
        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single, ByVal color As Color)
            If target Is Nothing Then Return
            Using brush As New SolidBrush(color)
                target.FillRectangle(brush, x - width / 2, y - height / 2, width, height)
            End Using
        End Sub
    End Class

End Namespace
