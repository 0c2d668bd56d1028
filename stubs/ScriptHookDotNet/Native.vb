' A stand-in of the game and its script hook: the game's natives. Every call is printed with its
' arguments; the natives that the script's branches read answer from the world, the rest with their
' type's default.
Imports System.Drawing

Namespace GTA.Native

    ''' <summary>
    ''' An output argument: the native writes its answer into Value.
    ''' </summary>
    Public Class Pointer
        Public Value As Object

        Public Sub New(ByVal type As Type)
            Value = Activator.CreateInstance(type)
        End Sub

        Public Shared Widening Operator CType(ByVal p As Pointer) As Single
            Return CSng(p.Value)
        End Operator

        Public Shared Widening Operator CType(ByVal p As Pointer) As Integer
            Return CInt(p.Value)
        End Operator
    End Class

    Public Class [Function]
        Private Shared lastPrinted As New Dictionary(Of String, String)
        Private Shared nextID As Integer = 0
        Private Shared animSetsLoaded As New List(Of String)

        Friend Shared Sub reset()
            lastPrinted.Clear()
            nextID = 0
            animSetsLoaded.Clear()
        End Sub

        ''' <summary>
        ''' Unlike the script hook, which invokes the game's native of that name, only the names
        ''' that answer handles change or read anything here. Any other call is just printed and
        ''' gives Nothing, which Call(Of T) passes on as T's default.
        ''' </summary>
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As Object)
            run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
            Dim result As Object = run(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function

        ''' <summary>
        ''' A thing that no longer exists can't be handed to a native.
        ''' </summary>
        Private Shared Function run(ByVal name As String, ByVal args() As Object) As Object
            For Each a As Object In args
                If TypeOf a Is TThing Then CType(a, TThing).checkExists()
            Next
            Dim line As String = name & "(" & String.Join(", ", args.Select(Function(a) formatArg(a))) & ")"
            ' A call is printed only when it differs from the last call of the same native, so a
            ' native called on each tick shows once until its arguments change. The script hook
            ' itself prints nothing.
            If Not lastPrinted.ContainsKey(name) OrElse lastPrinted(name) <> line Then
                lastPrinted(name) = line
                System.Console.WriteLine(line)
            End If
            Return answer(name, args)
        End Function

        Private Shared Function formatArg(ByVal a As Object) As String
            If TypeOf a Is String Then Return """" & a & """"
            If TypeOf a Is Pointer Then Return "&"
            If TypeOf a Is Single OrElse TypeOf a Is Double Then Return CDbl(a).ToString("0.00", Globalization.CultureInfo.InvariantCulture)
            Return Convert.ToString(a)
        End Function

        Private Shared Function vec(ByVal a() As Object, ByVal i As Integer) As Vector3
            Return New Vector3(CSng(a(i)), CSng(a(i + 1)), CSng(a(i + 2)))
        End Function

        Private Shared Function answer(ByVal name As String, ByVal a() As Object) As Object
            Select Case name
                Case "IS_NETWORK_SESSION"
                    Return World.session <> "off"
                Case "IS_PARTY_MODE"
                    Return World.session = "party"
                Case "IS_IN_LAN_MODE"
                    Return World.session = "lan"
                Case "IS_PLAYER_BEING_ARRESTED"
                    Return Now < World.arrestedUntil
                Case "HAS_CHAR_SPOTTED_CHAR"
                    Return a(0).Position.DistanceTo(a(1).Position) <= 45
                Case "ARE_ENEMY_PEDS_IN_AREA"
                    Return World.things.OfType(Of Ped).Any(Function(p) p.bEnemy AndAlso Not p Is a(0) AndAlso p.Position.DistanceTo(vec(a, 1)) <= a(4))
                Case "HAS_CHAR_BEEN_DAMAGED_BY_CHAR"
                    Return CType(a(0), Ped).damagedBy Is a(1)
                Case "CLEAR_CHAR_LAST_DAMAGE_ENTITY"
                    CType(a(0), Ped).damagedBy = Nothing
                Case "IS_CHAR_FATALLY_INJURED"
                    Return a(0).Health < 0
                Case "IS_VEHICLE_TOUCHING_OBJECT"
                    Return CType(a(0), Vehicle).isTouching(a(1).Position)
                Case "SET_CHAR_COLLISION"
                    a(0).Collision = a(1)
                Case "GET_CHAR_DRAWABLE_VARIATION"
                    Return CType(a(0), Ped).drawable(a(1))
                Case "GET_CHAR_TEXTURE_VARIATION"
                    Return CType(a(0), Ped).texture(a(1))
                Case "SET_CHAR_COMPONENT_VARIATION"
                    CType(a(0), Ped).drawable(a(1)) = a(2)
                    CType(a(0), Ped).texture(a(1)) = a(3)
                Case "GET_MOUSE_INPUT"
                    a(0).Value = World.mouse.X
                    a(1).Value = World.mouse.Y
                    World.mouse = Point.Empty
                Case "GET_GROUND_Z_FOR_3D_COORD"
                    ' The ground height is always 0 here, whatever the coordinate, where the game
                    ' gives the height of the ground under the point.
                    a(3).Value = 0.0F
                Case "GET_SOUND_ID", "START_PTFX_ON_OBJ"
                    nextID += 1
                    Return nextID
                Case "REQUEST_ANIMS"
                    If Not animSetsLoaded.Contains(a(0)) Then animSetsLoaded.Add(a(0))
                Case "HAVE_ANIMS_LOADED"
                    Return animSetsLoaded.Contains(a(0))
                Case "PLAY_OBJECT_ANIM"
                    Dim o As [Object] = a(0)
                    o.anim = a(1)
                    o.animStart = Now
                    o.bAnimLoop = a(4)
                Case "IS_OBJECT_PLAYING_ANIM"
                    Dim o As [Object] = a(0)
                    Return o.anim = a(1) AndAlso (o.bAnimLoop OrElse Now.Subtract(o.animStart).TotalSeconds < 1)
                Case "GET_OBJECT_ANIM_CURRENT_TIME"
                    a(3).Value = CSng(Math.Min(1, Now.Subtract(CType(a(0), [Object]).animStart).TotalSeconds))
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    CType(a(0), [Object]).bRecordCollisions = a(1)
                    CType(a(0), [Object]).bCollided = False
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Return CType(a(0), [Object]).bCollided
                Case "ATTACH_OBJECT_TO_OBJECT"
                    CType(a(0), TThing).attachTo(a(1), vec(a, 3), vec(a, 6))
                Case "ATTACH_PED_TO_OBJECT"
                    CType(a(0), Ped).attachTo(a(1), vec(a, 3), New Vector3(0, 0, a(6)))
                Case "SET_ROTATION_FOR_ATTACHED_PED"
                    CType(a(0), Ped).attachRotation = vec(a, 1)
                Case "ATTACH_CAM_TO_OBJECT", "ATTACH_CAM_TO_VEHICLE"
                    CType(a(0), Camera).attachTo(a(1), Vector3.Zero, Vector3.Zero)
                Case "UNATTACH_CAM"
                    CType(a(0), Camera).Detach()
                Case "SET_CAM_ATTACH_OFFSET_IS_RELATIVE"
                    CType(a(0), Camera).bRelative = a(1)
                Case "SET_CAM_ATTACH_OFFSET"
                    CType(a(0), Camera).attachOffset = vec(a, 1)
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Return toScreen(vec(a, 0), a(4), a(5))
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Projects a world point through the current camera (70 degrees wide) to screen pixels.
        ''' Returns False for a point behind the camera.
        ''' </summary>
        Private Shared Function toScreen(ByVal p As Vector3, ByVal x As Pointer, ByVal y As Pointer) As Boolean
            Dim cam As Camera = Game.CurrentCamera
            Dim l As Vector3 = cam.matrix().applyInverse(p - cam.Position)
            Dim f As Double = Game.Resolution.Width / 2 / Math.Tan(Helper.DegreeToRadian(35))
            If l.Y <= 0 Then Return False
            x.Value = CSng(Game.Resolution.Width / 2 + l.X * f / l.Y)
            y.Value = CSng(Game.Resolution.Height / 2 - l.Z * f / l.Y)
            Return True
        End Function
    End Class

End Namespace
