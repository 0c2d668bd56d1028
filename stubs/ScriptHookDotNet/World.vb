' A stand-in of the game and its script hook: the small world of objects, peds, vehicles and
' cameras that the script's calls act on. Its ground is flat at height 0.
Imports System.Drawing

Namespace GTA

    ''' <summary>
    ''' Anything the world holds. An attached thing follows its parent: the offset is in the
    ''' parent's frame and the attach rotation is in radians, as the game takes them.
    ''' </summary>
    Public MustInherit Class TThing
        Friend number As Integer
        Friend modelName As String
        Friend pos As Vector3
        Friend rot As Vector3
        Friend parent As TThing = Nothing
        Friend attachOffset As Vector3
        Friend attachRotation As Vector3
        Friend bExists As Boolean = True
        Public Velocity As Vector3
        Public Visible As Boolean = True
        Public Collision As Boolean = True
        Public Health As Integer = 200

        Friend Sub New(ByVal pModel As String, ByVal pPos As Vector3)
            modelName = pModel
            pos = pPos
            World.add(Me)
        End Sub

        Friend Sub checkExists()
            If Not bExists Then Throw New InvalidOperationException(Me.ToString() & " does not exist")
        End Sub

        Public Overridable Property Position As Vector3
            Get
                checkExists()
                If parent Is Nothing Then Return pos
                Return parent.GetOffsetPosition(attachOffset)
            End Get
            Set(ByVal value As Vector3)
                checkExists()
                pos = value
            End Set
        End Property

        Friend Overridable Function matrix() As TMatrix
            If parent Is Nothing Then Return TMatrix.fromRotation(rot)
            Return parent.matrix().times(TMatrix.fromRotation(New Vector3(Helper.RadianToDegree(attachRotation.X),
                Helper.RadianToDegree(attachRotation.Y), Helper.RadianToDegree(attachRotation.Z))))
        End Function

        Public Property Rotation As Vector3
            Get
                checkExists()
                Return matrix().toRotation()
            End Get
            Set(ByVal value As Vector3)
                rot = value
            End Set
        End Property

        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return Position + matrix().apply(offset)
        End Function

        Friend Sub attachTo(ByVal pParent As TThing, ByVal offset As Vector3, ByVal rotation As Vector3)
            checkExists()
            parent = pParent
            attachOffset = offset
            attachRotation = rotation
        End Sub

        ''' <summary>
        ''' Keeps the thing where it is now, in world terms.
        ''' </summary>
        Public Sub Detach()
            If parent Is Nothing Then Exit Sub
            pos = Position
            rot = Rotation
            parent = Nothing
        End Sub

        Public Sub Delete()
            World.remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return Me.GetType().Name.ToLower() & " #" & number
        End Function
    End Class

    Public Class [Object]
        Inherits TThing
        Friend anim As String = ""
        Friend animStart As DateTime
        Friend bAnimLoop As Boolean
        Friend bRecordCollisions As Boolean = False
        Friend bCollided As Boolean = False

        Friend Sub New(ByVal pModel As String, ByVal pPos As Vector3)
            MyBase.New(pModel, pPos)
        End Sub

        ''' <summary>
        ''' The bone is ignored, so the offset is taken from the ped's position and rotation, where
        ''' the game attaches to that bone.
        ''' </summary>
        Public Sub AttachToPed(ByVal p As Ped, ByVal bone As Bone, ByVal offset As Vector3, ByVal rotation As Vector3)
            attachTo(p, offset, rotation)
        End Sub

        Public Sub AttachToVehicle(ByVal v As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            attachTo(v, offset, rotation)
        End Sub

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return Not parent Is Nothing
            End Get
        End Property

        ''' <summary>
        ''' The force is added straight to the velocity with no mass, where the game hands it to its
        ''' physics.
        ''' </summary>
        Public Sub ApplyForce(ByVal force As Vector3)
            Velocity = Velocity + force
        End Sub

        ''' <summary>
        ''' The game frees an object that no script needs; this world does it at once.
        ''' </summary>
        Public Sub NoLongerNeeded()
            World.remove(Me)
        End Sub
    End Class

    Public Class Ped
        Inherits TThing
        Public PedType As PedType = PedType.CivMale
        Public Invincible As Boolean = False
        Public CurrentVehicle As Vehicle = Nothing
        Public ReadOnly Task As New PedTasks
        Public ReadOnly Weapons As New WeaponCollection
        Friend bEnemy As Boolean = False
        Friend damagedBy As Ped = Nothing
        Friend drawable(10) As Integer
        Friend texture(10) As Integer

        Friend Sub New(ByVal pModel As String, ByVal pPos As Vector3)
            MyBase.New(pModel, pPos)
        End Sub

        Public ReadOnly Property isInjured As Boolean
            Get
                Return Health < 0
            End Get
        End Property

        ''' <summary>
        ''' Every bone of a ped stands at its chest, 0.6 units above its position.
        ''' </summary>
        Public Function GetBonePosition(ByVal b As Bone) As Vector3
            Return Position + Vector3.WorldUp * 0.6F
        End Function

        ''' <summary>
        ''' Does nothing, so the ped stays open to every kind of damage, where the script hook sets
        ''' these proofs on the ped.
        ''' </summary>
        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal falls As Boolean, ByVal melee As Boolean)
        End Sub

        Public Sub CancelAmbientSpeech()
        End Sub

        Public Shared Operator =(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As Ped, ByVal b As Ped) As Boolean
            Return Not a Is b
        End Operator
    End Class

    Public Class PedTasks
        ''' <summary>
        ''' Does nothing, where the game gives the ped a wait task.
        ''' </summary>
        Public Sub Wait(ByVal ms As Integer)
        End Sub
    End Class

    Public Class WeaponCollection
        Public ReadOnly Unarmed As New Weapon
    End Class

    Public Class Weapon
        ''' <summary>
        ''' Does nothing, so the ped keeps whatever it holds, where the script hook makes the ped
        ''' select this weapon.
        ''' </summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class Vehicle
        Inherits TThing
        Public ReadOnly Model As New Model

        Friend Sub New(ByVal pModel As String, ByVal pPos As Vector3)
            MyBase.New(pModel, pPos)
        End Sub

        ''' <summary>
        ''' A world position in the vehicle's own frame.
        ''' </summary>
        Public Function GetOffset(ByVal worldPos As Vector3) As Vector3
            Return matrix().applyInverse(worldPos - Position)
        End Function

        Public ReadOnly Property isUpsideDown As Boolean
            Get
                Return matrix().apply(Vector3.WorldUp).Z < 0
            End Get
        End Property

        ''' <summary>
        ''' True when the point lies within the vehicle's box, with a margin of 0.1.
        ''' </summary>
        Friend Function isTouching(ByVal p As Vector3) As Boolean
            Dim l As Vector3 = GetOffset(p), d As Vector3 = Model.GetDimensions()
            Return Math.Abs(l.X) <= d.X / 2 + 0.1 AndAlso Math.Abs(l.Y) <= d.Y / 2 + 0.1 AndAlso Math.Abs(l.Z) <= d.Z / 2 + 0.1
        End Function
    End Class

    Public Class Model
        Public Function GetDimensions() As Vector3
            ' Every vehicle has the same fixed size here, where the game gives the size of the
            ' vehicle's model.
            Return New Vector3(2, 5, 1.5)
        End Function
    End Class

    ''' <summary>
    ''' A camera. Attached without relative offset, it keeps its own rotation and sits at its
    ''' parent's position plus the offset in world axes.
    ''' </summary>
    Public Class Camera
        Inherits TThing
        Friend bRelative As Boolean = True

        Public Sub New()
            MyBase.New("camera", Vector3.Zero)
        End Sub

        Friend Sub New(ByVal pModel As String)
            MyBase.New(pModel, Vector3.Zero)
        End Sub

        Public Overrides Property Position As Vector3
            Get
                If parent Is Nothing OrElse bRelative Then Return MyBase.Position
                Return parent.Position + attachOffset
            End Get
            Set(ByVal value As Vector3)
                MyBase.Position = value
            End Set
        End Property

        Friend Overrides Function matrix() As TMatrix
            Return TMatrix.fromRotation(rot)
        End Function

        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(ByVal value As Vector3)
                rot = Helper.DirectionToRotation(value, 0)
            End Set
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return World.activeCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            World.activeCamera = Me
            System.Console.WriteLine(Me.ToString() & " activated")
        End Sub

        Public Sub Deactivate()
            If World.activeCamera Is Me Then World.activeCamera = Nothing
            System.Console.WriteLine(Me.ToString() & " deactivated, the game camera is back")
        End Sub
    End Class

    Public Class Blip
        ''' <summary>
        ''' Does nothing, where the script hook removes the blip from the map.
        ''' </summary>
        Public Sub Delete()
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(ByVal pName As String)
            Name = pName
        End Sub
    End Class

    Public Enum PedType
        CivMale = 0
        Cop = 6
    End Enum

    Public Enum Bone
        Root = 0
    End Enum

    Public Enum ExplosionType
        Grenade = 0
    End Enum

    Public Class World
        Friend Shared things As New List(Of TThing)
        Friend Shared counter As Integer = 0
        Friend Shared player As Ped
        Friend Shared gameCamera As Camera
        Friend Shared activeCamera As Camera = Nothing
        Friend Shared session As String = "off"
        Friend Shared wantedLevel As Integer = 0
        Friend Shared arrestedUntil As DateTime
        Friend Shared mouse As Point

        ''' <summary>
        ''' Empties the world and puts the player, number 0, at the origin facing north.
        ''' </summary>
        Friend Shared Sub reset()
            For Each t As TThing In things
                t.bExists = False
            Next
            things.Clear()
            counter = 0
            player = New Ped("player", Vector3.Zero)
            gameCamera = New Camera("game camera")
            activeCamera = Nothing
            session = "off"
            wantedLevel = 0
            arrestedUntil = DateTime.MinValue
            mouse = Point.Empty
        End Sub

        Friend Shared Sub add(ByVal t As TThing)
            t.number = counter
            counter += 1
            things.Add(t)
        End Sub

        Friend Shared Sub remove(ByVal t As TThing)
            For Each other As TThing In things
                If other.parent Is t Then other.Detach()
            Next
            t.bExists = False
            things.Remove(t)
        End Sub

        Public Shared Function CreateObject(ByVal model As String, ByVal pos As Vector3) As [Object]
            Return New [Object](model, pos)
        End Function

        Public Shared Function CreatePed(ByVal model As String, ByVal pos As Vector3) As Ped
            Return New Ped(model, pos)
        End Function

        Public Shared Function GetPeds(ByVal pos As Vector3, ByVal radius As Single) As Ped()
            Return things.OfType(Of Ped).Where(Function(p) p.Position.DistanceTo(pos) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(ByVal pos As Vector3, ByVal radius As Single) As Vehicle()
            Return things.OfType(Of Vehicle).Where(Function(v) v.Position.DistanceTo(pos) <= radius).ToArray()
        End Function

        Public Shared Function GetAllObjects(ByVal model As String) As [Object]()
            Return things.OfType(Of [Object]).Where(Function(o) o.modelName = model).ToArray()
        End Function

        Public Shared Sub AddExplosion(ByVal pos As Vector3, ByVal type As ExplosionType, ByVal power As Single, ByVal playSound As Boolean, ByVal noVisual As Boolean, ByVal camShake As Single)
            ' Only prints. Nothing is damaged, moved or destroyed, unlike an explosion in the
            ' game.
            System.Console.WriteLine("explosion at " & pos.ToString())
        End Sub

        ''' <summary>
        ''' Moves every detached object that has a velocity. One that records collisions notes a
        ''' hit when it goes below the ground, into a vehicle or within one unit of a ped that has
        ''' collision.
        ''' </summary>
        Friend Shared Sub update(ByVal seconds As Single)
            For Each o As [Object] In things.OfType(Of [Object]).ToArray()
                If Not o.parent Is Nothing OrElse o.Velocity.Length() = 0 Then Continue For
                Dim a As Vector3 = o.pos
                ' The velocity stays the same from step to step. No gravity or drag acts on it,
                ' unlike the game's physics, so a thrown object keeps a straight line.
                o.pos = a + o.Velocity * seconds
                If Not o.bRecordCollisions Then Continue For
                If o.pos.Z < 0 OrElse things.OfType(Of Vehicle).Any(Function(v) v.isTouching(o.pos)) _
                    OrElse things.OfType(Of Ped).Any(Function(p) p.Collision AndAlso distanceToSegment(p.Position, a, o.pos) < 1) Then
                    o.bCollided = True
                End If
            Next
        End Sub

        Private Shared Function distanceToSegment(ByVal p As Vector3, ByVal a As Vector3, ByVal b As Vector3) As Single
            Dim ab As Vector3 = b - a, ap As Vector3 = p - a
            Dim t As Single = (ap.X * ab.X + ap.Y * ab.Y + ap.Z * ab.Z) / Math.Max(ab.Length() ^ 2, 0.000001)
            Return p.DistanceTo(a + ab * Math.Max(0, Math.Min(1, t)))
        End Function

        ''' <summary>
        ''' Lists every thing with its number, model, position, rotation, parent, visibility and
        ''' health.
        ''' </summary>
        Friend Shared Sub print()
            For Each t As TThing In things
                System.Console.WriteLine(t.ToString() & " " & t.modelName & " at " & t.Position.ToString() & " rotation " & t.Rotation.ToString() _
                    & " parent " & If(t.parent Is Nothing, "none", t.parent.ToString()) & " visible " & t.Visible & " health " & t.Health)
            Next
        End Sub
    End Class

End Namespace
