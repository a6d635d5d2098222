' Stand-in for the game's script host: the host's side, which the runner and the tests drive and read.
' It holds the small world (the player, peds, vehicles, objects, cameras, explosions), steps it, keeps the input
' and answers the natives from that state. The script reaches it only through the API in the other files.

Namespace GTA

    Public NotInheritable Class Host
        Public Shared Player As Player
        Public Shared ReadOnly Peds As New List(Of Ped), Vehicles As New List(Of Vehicle), Objects As New List(Of [Object])
        Public Shared GameCamera, ActiveCamera As Camera
        Public Shared Resolution As New Size(1280, 720)
        Public Shared ReadOnly KeysDown As New HashSet(Of Keys)
        Public Shared MouseMovement As Point
        Public Shared PadInUse As Boolean
        Public Shared ReadOnly PadButtons As New HashSet(Of Integer)
        Public Shared LeftStick As Point
        Public Shared WantedLevel As Integer
        ''' <summary>Each native called, by name and arguments.</summary>
        Public Shared ReadOnly NativeLog As New List(Of String)
        ''' <summary>The texts drawn in the last frame, and the lines printed on the game console.</summary>
        Public Shared ReadOnly Texts As New List(Of String), ConsoleLines As New List(Of String)
        Private Shared ReadOnly explosions As New List(Of KeyValuePair(Of Vector3, Date))
        Private Shared padHeld As New HashSet(Of Integer), padJustPressed As New HashSet(Of Integer)
        Private Shared textures As Integer

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>A new world: the player stands at the origin facing +Y with the game camera behind; settings are read anew.</summary>
        Public Shared Sub Reset()
            For Each list As IList In New IList() {Peds, Vehicles, Objects, NativeLog, Texts, ConsoleLines, explosions}
                list.Clear()
            Next
            KeysDown.Clear()
            PadButtons.Clear()
            padHeld.Clear()
            padJustPressed.Clear()
            PadInUse = False
            LeftStick = Point.Empty
            MouseMovement = Point.Empty
            WantedLevel = 0
            SettingsFile.Opened.Clear()
            Player = New Player(AddPed(Vector3.Zero, PedType.Civilian))
            GameCamera = New Camera With {.Position = New Vector3(0, -6, 2)}
            ActiveCamera = Nothing
        End Sub

        Public Shared Function AddPed(ByVal position As Vector3, ByVal type As PedType) As Ped
            Dim ped As New Ped(position, type)
            Peds.Add(ped)
            Return ped
        End Function

        Public Shared Function AddVehicle(ByVal position As Vector3) As Vehicle
            Dim vehicle As New Vehicle(position)
            Vehicles.Add(vehicle)
            Return vehicle
        End Function

        ''' <summary>
        ''' Moves the world on: free bodies fall, slow down and stop on the ground; attached ones are carried. An object
        ''' that records collisions records one when it lands or starts to touch a ped or a vehicle.
        ''' </summary>
        Public Shared Sub [Step](ByVal seconds As Single)
            padJustPressed = New HashSet(Of Integer)(PadButtons.Except(padHeld))
            padHeld = New HashSet(Of Integer)(PadButtons)

            Dim bodies As List(Of Entity) = Peds.Cast(Of Entity).Concat(Vehicles).Concat(Objects).ToList()
            For Each body As Entity In bodies.Where(Function(b) Not b.FreezePosition AndAlso b.AttachedTo Is Nothing)
                Dim velocity As Vector3 = body.Velocity * (1 - 2 * seconds) + Vector3.WorldDown * (9.8F * seconds)
                Dim position As Vector3 = body.Position + velocity * seconds
                If position.Z <= 0 Then
                    Dim landing As [Object] = TryCast(body, [Object])
                    If landing IsNot Nothing AndAlso landing.RecordsCollisions AndAlso body.Position.Z > 0 Then landing.Collided = True
                    position.Z = 0
                    velocity = Vector3.Zero
                End If
                body.Position = position
                body.Velocity = velocity
            Next

            For Each thing As [Object] In Objects
                Dim touched As [Object] = thing
                Dim touching As List(Of Entity) = bodies.Where(Function(b) touched.Collision AndAlso b.Collision AndAlso TypeOf b IsNot [Object] AndAlso b.AttachedTo IsNot touched AndAlso touched.Touches(b)).ToList()
                If thing.RecordsCollisions AndAlso touching.Except(thing.Touching).Any() Then thing.Collided = True
                thing.Touching = touching
            Next
        End Sub

        Friend Shared Function CallNative(ByVal name As String, ByVal a() As Object) As Object
            NativeLog.Add(name & " " & String.Join(" ", a))
            Select Case name.ToUpperInvariant()
                Case "LOAD_TXD", "GET_TEXTURE"
                    ' No texture is loaded: each call returns the next number of a counter as the
                    ' handle, while the game loads the texture and returns its handle.
                    textures += 1
                    Return textures
                Case "ATTACH_PED_TO_OBJECT"
                    DirectCast(a(0), Ped).AttachTo(DirectCast(a(1), Entity), New Vector3(CSng(a(3)), CSng(a(4)), CSng(a(5))))
                Case "IS_PED_ATTACHED_TO_OBJECT"
                    Return DirectCast(a(0), Ped).AttachedTo Is a(1)
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    DirectCast(a(0), [Object]).RecordsCollisions = CBool(a(1))
                    DirectCast(a(0), [Object]).Collided = False
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Return DirectCast(a(0), [Object]).Collided
                Case "IS_VEHICLE_TOUCHING_OBJECT"
                    Return DirectCast(a(0), Entity).Touches(DirectCast(a(1), Entity))
                Case "DAMAGE_CHAR"
                    DirectCast(a(0), Entity).Health -= CInt(a(1))
                Case "DAMAGE_CAR"
                    DirectCast(a(0), Entity).Health -= CInt(a(4))
                Case "IS_PED_FLEEING"
                    Return Now < DirectCast(a(0), Ped).Task.FleeUntil
                Case "FIRE_PED_WEAPON"
                    Dim weapons As WeaponCollection = DirectCast(a(0), Ped).Weapons
                    ' Only a rocket launcher with ammo has any effect here, adding an explosion at
                    ' the target point; other weapons fire nothing, unlike the game.
                    If weapons.Current Is weapons.RocketLauncher AndAlso weapons.RocketLauncher.Ammo > 0 Then
                        weapons.RocketLauncher.Ammo -= 1
                        explosions.Add(New KeyValuePair(Of Vector3, Date)(New Vector3(CSng(a(1)), CSng(a(2)), CSng(a(3))), Now))
                    End If
                Case "IS_EXPLOSION_IN_SPHERE"
                    Dim center As New Vector3(CSng(a(1)), CSng(a(2)), CSng(a(3)))
                    Return explosions.Any(Function(e) Now.Subtract(e.Value).TotalSeconds < 1.5 AndAlso e.Key.DistanceTo(center) <= CSng(a(4)))
                Case "ATTACH_CAM_TO_PED"
                    DirectCast(a(0), Camera).Target = DirectCast(a(1), Ped)
                Case "SET_CAM_ATTACH_OFFSET"
                    DirectCast(a(0), Camera).Offset = New Vector3(CSng(a(1)), CSng(a(2)), CSng(a(3)))
                Case "UNATTACH_CAM"
                    Dim camera As Camera = DirectCast(a(0), Camera)
                    camera.Position = camera.Position
                    camera.Target = Nothing
                Case "SET_CHAR_COLLISION"
                    DirectCast(a(0), Ped).Collision = CBool(a(1))
                Case "STORE_WANTED_LEVEL"
                    DirectCast(a(1), Parameter).Value = WantedLevel
                Case "ALTER_WANTED_LEVEL"
                    WantedLevel = CInt(a(1))
                Case "IS_USING_CONTROLLER"
                    Return PadInUse
                Case "IS_BUTTON_PRESSED"
                    ' The pad number in a(0) is ignored, so every pad reads the same buttons,
                    ' while the game reads each pad on its own.
                    Return PadButtons.Contains(CInt(a(1)))
                Case "IS_BUTTON_JUST_PRESSED"
                    Return padJustPressed.Contains(CInt(a(1)))
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    ' Only the left stick is filled and the right stick's pointers are left unset,
                    ' unlike the game, which writes all four.
                    DirectCast(a(1), Parameter).Value = LeftStick.X
                    DirectCast(a(2), Parameter).Value = LeftStick.Y
            End Select
            ' Any native not named above, such as the anim speed, sound and effect calls, is only
            ' logged and returns Nothing, while the game carries it out.
            Return Nothing
        End Function
    End Class

End Namespace
