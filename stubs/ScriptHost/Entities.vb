' Stand-in for the game's script host API: the things of the world (peds, vehicles, objects, cameras, the player).

Namespace GTA

    Public Enum Bone
        Head
    End Enum

    Public Enum PedType
        Civilian
        Cop
    End Enum

    Public Enum AnimationFlags
        Unknown01 = 1
        Unknown05 = 16
    End Enum

    ''' <summary>What peds, vehicles and objects share: a place on the ground (z = 0) or above it, a velocity, a body.</summary>
    Public MustInherit Class Entity
        Private ownPosition As Vector3
        Public Velocity As Vector3
        Public Rotation As Vector3
        Public Health As Integer = 100
        Public FreezePosition As Boolean
        Public Collision As Boolean = True
        Public Visible As Boolean = True
        Friend AttachedTo As Entity
        Friend AttachOffset As Vector3
        Friend ReadOnly Radius, Height As Single

        Protected Sub New(ByVal position As Vector3, ByVal radius As Single, ByVal height As Single)
            ownPosition = position
            Me.Radius = radius
            Me.Height = height
        End Sub

        ''' <summary>An attached entity is carried: its place is its parent's plus the offset.</summary>
        Public Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Position + AttachOffset
                Return ownPosition
            End Get
            Set(ByVal value As Vector3)
                ownPosition = value
            End Set
        End Property

        Public Sub ApplyForce(ByVal force As Vector3)
            Velocity += force
        End Sub

        Public Sub Detach()
            ownPosition = Position
            AttachedTo = Nothing
        End Sub

        Friend Sub AttachTo(ByVal parent As Entity, ByVal offset As Vector3)
            AttachedTo = parent
            AttachOffset = offset
        End Sub

        Friend Function Touches(ByVal other As Entity) As Boolean
            Dim a As Vector3 = Position, b As Vector3 = other.Position
            Return a.DistanceTo2D(b) < Radius + other.Radius AndAlso a.Z < b.Z + other.Height AndAlso b.Z < a.Z + Height
        End Function
    End Class

    Public Class Ped
        Inherits Entity

        Public Money As Integer
        Public PedType As PedType
        Public CurrentVehicle As Vehicle
        Public PreventRagdoll As Boolean
        Public Accuracy As Integer
        Public ReadOnly Animation As New PedAnimation
        Public ReadOnly Task As PedTasks
        Public ReadOnly Weapons As New WeaponCollection
        Private ragdollUntil As Date

        Public Sub New(ByVal position As Vector3, ByVal type As PedType)
            MyBase.New(position, 0.4F, 1.8F)
            PedType = type
            Task = New PedTasks(Me)
        End Sub

        Public Shared Operator =(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a IsNot b
        End Operator

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(New Vector3(0, 0, Rotation.Z))
            End Get
        End Property

        Public ReadOnly Property isRagdoll As Boolean
            Get
                Return Now < ragdollUntil
            End Get
        End Property

        Public Sub ForceRagdoll(ByVal milliseconds As Integer, ByVal untilStill As Boolean)
            If Not PreventRagdoll Then ragdollUntil = Now.AddMilliseconds(milliseconds)
        End Sub

        Public Function GetBonePosition(ByVal bone As Bone) As Vector3
            ' The bone is ignored: every bone is 1.7 above the ped's position here, even when it
            ' lies down, while the game gives the bone's real place on the body.
            Return Position + New Vector3(0, 0, 1.7F)
        End Function

        Public Function isTouching(ByVal thing As Entity) As Boolean
            Return Touches(thing)
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity

        Public Sub New(ByVal position As Vector3)
            MyBase.New(position, 2.2F, 1.5F)
            Health = 1000
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity

        Public ReadOnly Model As String
        Friend RecordsCollisions, Collided As Boolean
        ''' <summary>The peds and vehicles it touched at the last world step.</summary>
        Friend Touching As New List(Of Entity)

        Public Sub New(ByVal model As String, ByVal position As Vector3)
            MyBase.New(position, 0.5F, 1.0F)
            Me.Model = model
        End Sub

        Public Sub AttachToPed(ByVal ped As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rotation As Vector3)
            ' The rotation is ignored and the offset never turns with the ped, unlike the game,
            ' where an attached object follows the bone's place and turn.
            AttachTo(ped, ped.GetBonePosition(bone) - ped.Position + offset)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public Money As Integer
        Public CanControlCharacter As Boolean = True

        Public Sub New(ByVal character As Ped)
            Me.Character = character
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The one animation a ped plays, until another replaces it or its tasks are cleared at once.</summary>
    Public Class PedAnimation
        Friend Playing As String = ""

        Public Sub Play(ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Single, Optional ByVal flags As AnimationFlags = 0)
            ' Speed and flags are ignored and nothing moves: only the name is kept for isPlaying,
            ' whereas the game plays the animation at the given speed.
            Playing = animSet.Name & "/" & name
        End Sub

        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal name As String) As Boolean
            Return Playing = animSet.Name & "/" & name
        End Function
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Friend FleeUntil As Date
        Friend AimTarget As Ped

        Friend Sub New(ByVal ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub ClearAll()
            FleeUntil = Date.MinValue
            AimTarget = Nothing
        End Sub

        Public Sub ClearAllImmediately()
            ClearAll()
            ped.Animation.Playing = ""
        End Sub

        ''' <summary>A duration of -1 flees until the tasks are cleared.</summary>
        Public Sub FleeFromChar(ByVal from As Ped, Optional ByVal onFoot As Boolean = True, Optional ByVal duration As Integer = -1)
            ' Only the end time is kept, for IS_PED_FLEEING; the ped does not move and from and
            ' onFoot are ignored, unlike the game, where the ped runs from that ped.
            FleeUntil = If(duration < 0, Date.MaxValue, Now.AddMilliseconds(duration))
        End Sub

        Public Sub AimAt(ByVal target As Ped, ByVal duration As Integer)
            AimTarget = target
        End Sub
    End Class

    Public Class Weapon
        Private ReadOnly owner As WeaponCollection
        Public Ammo As Integer

        Friend Sub New(ByVal owner As WeaponCollection)
            Me.owner = owner
        End Sub

        Public Sub [Select]()
            owner.Current = Me
        End Sub
    End Class

    Public Class WeaponCollection
        Public ReadOnly AssaultRifle_M4, RocketLauncher As Weapon
        Friend Current As Weapon

        Friend Sub New()
            AssaultRifle_M4 = New Weapon(Me)
            RocketLauncher = New Weapon(Me)
        End Sub

        Public Sub RemoveAll()
            AssaultRifle_M4.Ammo = 0
            RocketLauncher.Ammo = 0
            Current = Nothing
        End Sub
    End Class

    ''' <summary>A camera shows the world while active; attached to a ped it keeps its offset, turned with its heading.</summary>
    Public Class Camera
        Private ownPosition As Vector3
        Public Rotation As Vector3
        Public FOV As Single = 45.0F
        Friend Target As Ped
        Friend Offset As Vector3

        Public Property Position As Vector3
            Get
                If Target Is Nothing Then Return ownPosition
                Dim heading As Double = Helper.DegreeToRadian(Rotation.Z)
                Return Target.Position + New Vector3(CSng(Offset.X * Math.Cos(heading) - Offset.Y * Math.Sin(heading)), CSng(Offset.X * Math.Sin(heading) + Offset.Y * Math.Cos(heading)), Offset.Z)
            End Get
            Set(ByVal value As Vector3)
                ownPosition = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return Host.ActiveCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            Host.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If isActive Then Host.ActiveCamera = Nothing
        End Sub

        Public Sub LookAt(ByVal thing As Entity)
            Dim d As Vector3 = thing.Position - Position
            Rotation = New Vector3(CSng(Math.Atan2(d.Z, New Vector3(d.X, d.Y, 0).Length()) * 180 / Math.PI), 0, CSng(Math.Atan2(-d.X, d.Y) * 180 / Math.PI))
        End Sub
    End Class

End Namespace
