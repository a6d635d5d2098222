
''' <summary>
''' The script's helper for its settings, the natives it calls, its messages and its sounds. It is a script itself, so it
''' shares the script's settings file and can wait.
''' </summary>
Public Class SomeNativeCalls
    Inherits Script

    Public scriptName As String = "Flappy Bird"
    ''' <summary>Every ped scarePeds has scared, each once.</summary>
    Public scaredPedsList As New List(Of Ped)

    ' The menu layout is drawn for this resolution.
    Private Const layoutWidth As Double = 1280.0
    Private Const layoutHeight As Double = 720.0
    Private Shared ReadOnly scoreKey As Byte() = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("Flappy Bird best scores"))

    ''' <summary>The value from the script's settings. A missing key gets the default stored, so the next save writes it.</summary>
    Public Function settingsGetString(ByVal name As String, ByVal category As String, ByVal defaultValue As String) As String
        Dim value As String = Settings.GetValueString(name, category, Nothing)
        If value Is Nothing Then
            value = defaultValue
            Settings.SetValue(name, category, value)
        End If
        Return value
    End Function

    ''' <summary>AES with a new IV each time, written before the cipher text, all in Base64.</summary>
    Public Function Encrypt(ByVal value As String) As String
        Using cipher As Aes = Aes.Create()
            cipher.Key = scoreKey
            Dim plain As Byte() = Encoding.UTF8.GetBytes(value)
            Dim encrypted As Byte() = cipher.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
            Return Convert.ToBase64String(cipher.IV.Concat(encrypted).ToArray())
        End Using
    End Function

    Public Function Decrypt(ByVal text As String) As String
        Dim data As Byte() = Convert.FromBase64String(text)
        Using cipher As Aes = Aes.Create()
            cipher.Key = scoreKey
            cipher.IV = data.Take(16).ToArray()
            Return Encoding.UTF8.GetString(cipher.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        End Using
    End Function

    Public Function getWidthCoef() As Double
        Return Game.Resolution.Width / layoutWidth
    End Function

    Public Function getHeightCoef() As Double
        Return Game.Resolution.Height / layoutHeight
    End Function

    Public Sub waitEx(ByVal milliseconds As Integer)
        Wait(milliseconds)
    End Sub

    ''' <summary>The camera the game shows now.</summary>
    Public ReadOnly Property game_camera As Camera
        Get
            Return Game.CurrentCamera
        End Get
    End Property

    Public Sub setAnimSpeed(ByVal ped As Ped, ByVal animSet As String, ByVal animName As String, ByVal speed As Double)
        Native.Function.Call("SET_CHAR_ANIM_SPEED", ped, animSet, animName, CSng(speed))
    End Sub

    Public Sub setAnimPercent(ByVal ped As Ped, ByVal animSet As String, ByVal animName As String, ByVal time As Double)
        Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", ped, animSet, animName, CSng(time))
    End Sub

    Public Sub setPedCollision(ByVal ped As Ped, ByVal enabled As Boolean)
        Native.Function.Call("SET_CHAR_COLLISION", ped, enabled)
    End Sub

    Public Sub playSoundFromPed(ByVal sound As String, ByVal ped As Ped, ByVal soundId As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_PED", soundId, sound, ped)
    End Sub

    Public Sub playSoundFromPos(ByVal sound As String, ByVal pos As Vector3, ByVal soundId As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundId, sound, pos.X, pos.Y, pos.Z)
    End Sub

    Public Sub triggerPTFX(ByVal effect As String, ByVal pos As Vector3, ByVal rot As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX", effect, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, CSng(scale))
    End Sub

    Public Function getWantedLevel() As Integer
        Dim level As New Native.Pointer(GetType(Integer))
        Native.Function.Call("STORE_WANTED_LEVEL", Player, level)
        Return level.Value
    End Function

    Public Sub changeWantedLevel(ByVal level As Integer, ByVal applyNow As Boolean)
        Native.Function.Call("ALTER_WANTED_LEVEL", Player, level)
        If applyNow Then Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
    End Sub

    ''' <summary>
    ''' Every living ped on foot within radius, the player aside, flees from the player for level seconds (with 0 it
    ''' stays, only scared) and is kept once in scaredPedsList.
    ''' </summary>
    Public Sub scarePeds(ByVal center As Vector3, ByVal radius As Double, ByVal level As Integer)
        For Each p As Ped In World.GetPeds(center, radius)
            If Exists(p) AndAlso p <> Player.Character AndAlso p.Health >= 0 AndAlso Not Exists(p.CurrentVehicle) Then
                If level > 0 Then p.Task.FleeFromChar(Player.Character, True, level * 1000)
                If Not scaredPedsList.Contains(p) Then scaredPedsList.Add(p)
            End If
        Next
    End Sub

    ''' <summary>The pixel position of a world point, projected through the game camera onto the screen.</summary>
    Public Function CoordToScreen(ByVal worldPos As Vector3) As Vector2
        Dim cam As Camera = game_camera
        Dim heading As Double = Helper.DegreeToRadian(cam.Rotation.Z)
        Dim forward As Vector3 = cam.Direction
        Dim right As New Vector3(Math.Cos(heading), Math.Sin(heading), 0)
        Dim up As New Vector3(right.Y * forward.Z - right.Z * forward.Y, right.Z * forward.X - right.X * forward.Z, right.X * forward.Y - right.Y * forward.X)
        Dim d As Vector3 = worldPos - cam.Position
        Dim depth As Double = d.X * forward.X + d.Y * forward.Y + d.Z * forward.Z
        Dim focal As Double = (Game.Resolution.Height / 2) / Math.Tan(Helper.DegreeToRadian(cam.FOV) / 2)
        Return New Vector2(Game.Resolution.Width / 2 + (d.X * right.X + d.Y * right.Y) * focal / depth, _
                           Game.Resolution.Height / 2 - (d.X * up.X + d.Y * up.Y + d.Z * up.Z) * focal / depth)
    End Function

    ''' <summary>A message on screen for its time; a new one replaces it and "" clears it.</summary>
    Public Class TDisplayMsg
        Private text As String = ""
        Private shownUntil As Date
        Private ReadOnly font As New GTA.Font(24, FontScaling.Pixel)

        Public Sub Display(ByVal text As String, ByVal milliseconds As Integer)
            Me.text = text
            shownUntil = Now.AddMilliseconds(milliseconds)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If text <> "" AndAlso Now < shownUntil Then
                e.Graphics.DrawText(text, New RectangleF(0, Game.Resolution.Height * 0.8F, Game.Resolution.Width, 40), TextAlignment.Center, font)
            End If
        End Sub
    End Class

    Public Class NIBSoundPlayer
        Private ReadOnly player As System.Media.SoundPlayer

        ''' <summary>The alias names the sound for the caller; System.Media needs only the file.</summary>
        Public Sub New(ByVal path As String, ByVal soundAlias As String)
            player = New System.Media.SoundPlayer(path)
        End Sub

        ''' <summary>Plays the wav file from its start; restart stops a sound still playing first.</summary>
        Public Sub play(ByVal restart As Boolean)
            If restart Then player.Stop()
            player.Play()
        End Sub
    End Class
End Class
