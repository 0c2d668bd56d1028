Imports System.Math
Imports GTA
Imports GTA.Native
Imports System.Drawing

''' <summary>
''' The project's helper library: small wrappers around the game's natives, shared by the script
''' and its sentry guns.
''' </summary>
Public Class SomeNativeCalls

    Public mainSettings As TSettings

    ''' <summary>
    ''' This tick's mouse movement. The game hands the movement out once, so it is read on the
    ''' first call of a tick and kept until tick() runs at the end of it.
    ''' </summary>
    Shared mouseMovement As Point
    Shared bMouseMovementRead As Boolean = False

    Public Sub New()
        mainSettings = New TSettings(System.IO.Path.Combine("scripts", getScriptName() & ".ini"))
    End Sub

    Public Function getScriptName() As String
        getScriptName = scriptName()
    End Function

    ''' <summary>
    ''' The script's name is its assembly's, less the ".net" that the script hook asks for.
    ''' </summary>
    Private Shared Function scriptName() As String
        scriptName = System.IO.Path.GetFileNameWithoutExtension(Reflection.Assembly.GetExecutingAssembly().GetName().Name)
    End Function

    Public Shared Function getMyHash() As Integer
        getMyHash = scriptName().GetHashCode()
    End Function

    Public Shared Sub waitEx(ByVal ms As Integer)
        Game.WaitInCurrentScript(ms)
    End Sub

    ''' <summary>
    ''' Moves a toward b by amount of the gap. The last argument is not used.
    ''' </summary>
    Public Shared Function Lerp(ByVal a As Double, ByVal b As Double, ByVal amount As Double, ByVal x As Double) As Double
        Lerp = a + (b - a) * amount
    End Function

    ''' <summary>
    ''' The signed difference h1 - h2 in degrees, the short way round (-180 to 180).
    ''' </summary>
    Public Shared Function headingDiff(ByVal h1 As Double, ByVal h2 As Double) As Double
        headingDiff = h1 - h2
        headingDiff -= 360 * Floor((headingDiff + 180) / 360)
    End Function

    ''' <summary>
    ''' New objects are made this far below the player, out of sight, before they are attached.
    ''' </summary>
    Public Shared Function getCreationPos(ByVal distance As Double) As Vector3
        getCreationPos = Game.LocalPlayer.Character.Position + Vector3.WorldDown * distance
    End Function

    ''' <summary>
    ''' Shows an error on screen for ms and, when bConsole, in the game console. A log file is
    ''' appended to when one is named.
    ''' </summary>
    Public Shared Sub debugMsg(ByVal text As String, ByVal ms As Integer, ByVal bScreen As Boolean, ByVal bConsole As Boolean, ByVal logFile As String)
        If bScreen Then Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", text, ms, 1)
        If bConsole Then Game.Console.Print(text)
        If logFile <> "" Then System.IO.File.AppendAllText(logFile, text & vbCrLf)
    End Sub

    ''' <summary>
    ''' Deletes the objects of this model left in the world, for example by an earlier load of
    ''' the script. The flag is not used.
    ''' </summary>
    Public Shared Sub clearObject(ByVal model As String, ByVal b As Boolean)
        For Each o As GTA.Object In World.GetAllObjects(model)
            o.Delete()
        Next
    End Sub

    ''' <summary>
    ''' Makes sure the item definition file defines the model, once, so that the game knows it.
    ''' An empty file name means the game's clothes definitions.
    ''' </summary>
    Public Shared Sub insertLineIntoClothesIDE(ByVal file As String, ByVal model As String, ByVal drawDistance As Integer, ByVal flags As Integer)
        If file = "" Then file = System.IO.Path.Combine("common", "data", "clothes.ide")
        Dim lines As New List(Of String)
        If System.IO.File.Exists(file) Then
            lines.AddRange(System.IO.File.ReadAllLines(file))
        Else
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file))
        End If
        For Each l As String In lines
            If l.Split(","c)(0).Trim() = model Then Exit Sub
        Next
        lines.Add(model & ", " & model & ", " & drawDistance & ", " & flags)
        System.IO.File.WriteAllLines(file, lines)
    End Sub

    ''' <summary>
    ''' The rotation is in radians, as the game takes it.
    ''' </summary>
    Public Shared Sub attachObjectToObject(ByVal obj As GTA.Object, ByVal parent As GTA.Object, ByVal offset As Vector3, ByVal rotation As Vector3)
        Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", obj, parent, 0, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z)
    End Sub

    Public Shared Sub setObjectMass(ByVal obj As GTA.Object, ByVal mass As Double, ByVal x As Object)
        Native.Function.Call("SET_OBJECT_PHYSICS_PARAMS", obj, CSng(mass), -1.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, -1.0F, -1.0F, -1.0F)
    End Sub

    Public Shared Sub object_setRecordCollisions(ByVal obj As GTA.Object, ByVal bOn As Boolean)
        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", obj, bOn)
    End Sub

    Public Shared Function object_hasCollided(ByVal obj As GTA.Object) As Boolean
        object_hasCollided = Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", obj)
    End Function

    ''' <summary>
    ''' A sound id of -1 plays a sound of its own that nobody needs to stop.
    ''' </summary>
    Public Shared Sub playSoundFromObject(ByVal name As String, ByVal obj As GTA.Object, ByVal id As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", id, name, obj)
    End Sub

    Public Shared Sub playSoundFromPos(ByVal name As String, ByVal pos As Vector3, ByVal id As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", id, name, pos.X, pos.Y, pos.Z)
    End Sub

    Public Shared Function getSoundID() As Integer
        getSoundID = Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Shared Sub stopSound(ByVal id As Integer)
        Native.Function.Call("STOP_SOUND", id)
    End Sub

    Public Shared Sub triggerPTFXOnObject(ByVal name As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX_ON_OBJ", name, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, CSng(scale))
    End Sub

    Public Shared Sub triggerPTFXOnObjectBone(ByVal name As String, ByVal obj As GTA.Object, ByVal bone As Integer, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX_ON_OBJ_BONE", name, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, bone, CSng(scale))
    End Sub

    ''' <summary>
    ''' Starts a lasting effect and returns its id for stopPTFX.
    ''' </summary>
    Public Shared Function startPTFXOnObject(ByVal name As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Double) As Integer
        startPTFXOnObject = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", name, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, CSng(scale))
    End Function

    Public Shared Sub stopPTFX(ByVal id As Integer)
        Native.Function.Call("STOP_PTFX", id)
    End Sub

    ''' <summary>
    ''' This tick's mouse movement in pixels. The flag is not used.
    ''' </summary>
    Public Shared Function getMouseMovementPixel(ByVal b As Boolean) As Point
        If Not bMouseMovementRead Then
            Dim x As New Pointer(GetType(Integer)), y As New Pointer(GetType(Integer))
            Native.Function.Call("GET_MOUSE_INPUT", x, y)
            mouseMovement = New Point(x, y)
            bMouseMovementRead = True
        End If
        getMouseMovementPixel = mouseMovement
    End Function

    Public Shared Function getCharDrawableVariation(ByVal ped As Ped, ByVal component As Integer) As Integer
        getCharDrawableVariation = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", ped, component)
    End Function

    Public Shared Function getCharTextureVar(ByVal ped As Ped, ByVal component As Integer) As Integer
        getCharTextureVar = Native.Function.Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", ped, component)
    End Function

    Public Shared Sub setCharDrawableVar(ByVal ped As Ped, ByVal component As Integer, ByVal drawable As Integer, ByVal texture As Integer)
        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", ped, component, drawable, texture)
    End Sub

    ''' <summary>
    ''' pos with Z at the ground below it. The flag is not used.
    ''' </summary>
    Public Shared Function getGroundPos(ByVal pos As Vector3, ByVal b As Boolean) As Vector3
        Dim z As New Pointer(GetType(Single))
        Native.Function.Call("GET_GROUND_Z_FOR_3D_COORD", pos.X, pos.Y, pos.Z, z)
        getGroundPos = New Vector3(pos.X, pos.Y, z)
    End Function

    Public Shared Sub unattachCamera(ByVal cam As Camera)
        Native.Function.Call("UNATTACH_CAM", cam)
    End Sub

    Public Shared Sub attachCameraToObject(ByVal cam As Camera, ByVal obj As GTA.Object)
        Native.Function.Call("ATTACH_CAM_TO_OBJECT", cam, obj)
    End Sub

    Public Shared Sub attachCameraToVehicle(ByVal cam As Camera, ByVal veh As Vehicle)
        Native.Function.Call("ATTACH_CAM_TO_VEHICLE", cam, veh)
    End Sub

    Public Shared Sub setAttachCamIsRelative(ByVal cam As Camera, ByVal bRelative As Boolean)
        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", cam, bRelative)
    End Sub

    Public Shared Sub setCamAttachOffset(ByVal cam As Camera, ByVal offset As Vector3)
        Native.Function.Call("SET_CAM_ATTACH_OFFSET", cam, offset.X, offset.Y, offset.Z)
    End Sub

    ''' <summary>
    ''' The menus were laid out for a 1280 x 720 screen.
    ''' </summary>
    Public Function getWidthCoef() As Double
        getWidthCoef = Game.Resolution.Width / 1280
    End Function

    Public Function getHeightCoef() As Double
        getHeightCoef = Game.Resolution.Height / 720
    End Function

    ''' <summary>
    ''' Requests the animation set and waits up to ms for it. Returns True once it is loaded.
    ''' </summary>
    Public Function loadAnimSet(ByVal name As String, ByVal ms As Integer) As Boolean
        Native.Function.Call("REQUEST_ANIMS", name)
        Dim t0 As DateTime = Now
        While Not Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", name) AndAlso Now.Subtract(t0).TotalMilliseconds < ms
            waitEx(10)
        End While
        loadAnimSet = Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", name)
    End Function

    ''' <summary>
    ''' Plays the animation once its set is loaded, waiting at most ms for it.
    ''' </summary>
    Public Sub securePlayObjAnim(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String, ByVal speed As Double, ByVal x As Integer, ByVal bLoop As Boolean, ByVal ms As Integer)
        If loadAnimSet(animSet.Name, ms) Then
            Native.Function.Call("PLAY_OBJECT_ANIM", obj, anim, animSet.Name, CSng(speed), bLoop, x)
        End If
    End Sub

    Public Function isObjPlayingAnim(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String, ByVal x As Integer) As Boolean
        isObjPlayingAnim = Native.Function.Call(Of Boolean)("IS_OBJECT_PLAYING_ANIM", obj, anim, animSet.Name)
    End Function

    ''' <summary>
    ''' How far the animation has played, from 0 to 1.
    ''' </summary>
    Public Function getObjAnimCurrentTime(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String) As Double
        Dim t As New Pointer(GetType(Single))
        Native.Function.Call("GET_OBJECT_ANIM_CURRENT_TIME", obj, anim, animSet.Name, t)
        getObjAnimCurrentTime = CSng(t)
    End Function

    Public Sub setObjAnimSpeed(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String, ByVal speed As Double)
        Native.Function.Call("SET_OBJECT_ANIM_SPEED", obj, anim, animSet.Name, CSng(speed))
    End Sub

    ''' <summary>
    ''' Lets the game delete the object, detaching it first when bDetach. An object that no longer
    ''' exists is left alone.
    ''' </summary>
    Public Sub NoLongerNeededSafely(ByVal obj As GTA.Object, ByVal bDetach As Boolean)
        Try
            If obj Is Nothing Then Exit Sub
            If bDetach Then obj.Detach()
            obj.NoLongerNeeded()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The screen position, in pixels, of a world point.
    ''' </summary>
    Public Function CoordToScreen(ByVal pos As Vector3) As PointF
        Dim x As New Pointer(GetType(Single)), y As New Pointer(GetType(Single))
        Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, 2, x, y)
        CoordToScreen = New PointF(x, y)
    End Function

    ''' <summary>
    ''' A cross of two bars at the screen position, size times 20 pixels wide.
    ''' </summary>
    Public Sub drawGameCrosshair(ByVal screenPos As PointF, ByVal size As Double, ByVal colour As Color)
        Dim w As Double = Game.Resolution.Width, h As Double = Game.Resolution.Height
        Native.Function.Call("DRAW_RECT", CSng(screenPos.X / w), CSng(screenPos.Y / h), CSng(20 * size / w), CSng(2 / h), CInt(colour.R), CInt(colour.G), CInt(colour.B), CInt(colour.A))
        Native.Function.Call("DRAW_RECT", CSng(screenPos.X / w), CSng(screenPos.Y / h), CSng(2 / w), CSng(20 * size / h), CInt(colour.R), CInt(colour.G), CInt(colour.B), CInt(colour.A))
    End Sub

    ''' <summary>
    ''' True when the point is in front of the camera and on the screen. The radius and the flag
    ''' are not used.
    ''' </summary>
    Public Function isCoordVisible(ByVal pos As Vector3, ByVal radius As Double, ByVal b As Boolean) As Boolean
        Dim x As New Pointer(GetType(Single)), y As New Pointer(GetType(Single))
        isCoordVisible = Native.Function.Call(Of Boolean)("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, 2, x, y) _
            AndAlso CSng(x) >= 0 AndAlso CSng(x) <= Game.Resolution.Width AndAlso CSng(y) >= 0 AndAlso CSng(y) <= Game.Resolution.Height
    End Function

    Public Function getWantedLevel() As Integer
        getWantedLevel = Game.LocalPlayer.WantedLevel
    End Function

    Public Function playerWasArrested() As Boolean
        playerWasArrested = Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED")
    End Function

    Public Sub setPedCollision(ByVal ped As Ped, ByVal bOn As Boolean)
        Native.Function.Call("SET_CHAR_COLLISION", ped, bOn)
    End Sub

    ''' <summary>
    ''' Makes the peds within radius, but the excluded and the player, react to the shooting:
    ''' level 1 makes them cower, higher levels make them flee level times the radius away.
    ''' The flag is not used.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Double, ByVal level As Integer, ByVal excludedPeds As List(Of Ped), ByVal b As Boolean)
        If level <= 0 Then Exit Sub
        For Each p As Ped In World.GetPeds(pos, radius)
            If excludedPeds.Contains(p) OrElse p = Game.LocalPlayer.Character Then Continue For
            If level = 1 Then
                Native.Function.Call("TASK_COWER", p)
            Else
                Native.Function.Call("TASK_SMART_FLEE_POINT", p, pos.X, pos.Y, pos.Z, CSng(radius * level), 10000)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs at the end of each of the script's ticks: the next tick reads the mouse anew.
    ''' </summary>
    Public Sub tick()
        bMouseMovementRead = False
    End Sub

    ''' <summary>
    ''' Shows one message on screen until its time has passed; a newer message replaces it.
    ''' </summary>
    Public Class TDisplayMsg
        Private text As String = ""
        Private timerEnd As DateTime

        Public Sub Display(ByVal smsg As String, ByVal ms As Integer)
            text = smsg
            timerEnd = Now.AddMilliseconds(ms)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If Now < timerEnd Then
                e.Graphics.DrawText(text, 100, Game.Resolution.Height - 100, Color.White)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' An INI settings file: [section] lines, then key=value lines. The file is read on every
    ''' request and written at once, so the next load sees what was stored.
    ''' </summary>
    Public Class TSettings
        Private file As String

        Public Sub New(ByVal pFile As String)
            file = pFile
            If Not System.IO.File.Exists(file) Then
                System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(file))
                System.IO.File.WriteAllText(file, "")
            End If
        End Sub

        ''' <summary>
        ''' The stored value, or Nothing where the key is missing.
        ''' </summary>
        Private Function readINI(ByVal key As String, ByVal section As String) As String
            Dim currentSection As String = ""
            For Each l As String In System.IO.File.ReadAllLines(file)
                l = l.Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    currentSection = l.Substring(1, l.Length - 2)
                ElseIf currentSection = section AndAlso l.Contains("=") AndAlso l.Substring(0, l.IndexOf("=")).Trim() = key Then
                    Return l.Substring(l.IndexOf("=") + 1).Trim()
                End If
            Next
            Return Nothing
        End Function

        Public Sub WriteINI(ByVal key As String, ByVal section As String, ByVal value As String)
            Dim lines As New List(Of String)(System.IO.File.ReadAllLines(file))
            Dim currentSection As String = ""
            Dim sectionEnd As Integer = -1
            For i As Integer = 0 To lines.Count - 1
                Dim l As String = lines(i).Trim()
                If l.StartsWith("[") AndAlso l.EndsWith("]") Then
                    currentSection = l.Substring(1, l.Length - 2)
                    If currentSection = section Then sectionEnd = i + 1
                ElseIf currentSection = section Then
                    If l.Contains("=") AndAlso l.Substring(0, l.IndexOf("=")).Trim() = key Then
                        lines(i) = key & "=" & value
                        System.IO.File.WriteAllLines(file, lines)
                        Exit Sub
                    End If
                    If l <> "" Then sectionEnd = i + 1
                End If
            Next
            If sectionEnd = -1 Then
                lines.Add("[" & section & "]")
                sectionEnd = lines.Count
            End If
            lines.Insert(sectionEnd, key & "=" & value)
            System.IO.File.WriteAllLines(file, lines)
        End Sub

        Public Function settingsGetString(ByVal key As String, ByVal section As String, ByVal defaultValue As String, ByVal writeDefault As Boolean) As String
            settingsGetString = readINI(key, section)
            If settingsGetString Is Nothing Then
                settingsGetString = defaultValue
                If writeDefault Then WriteINI(key, section, defaultValue)
            End If
        End Function

        Public Function settingsGetInt32(ByVal key As String, ByVal section As String, ByVal defaultValue As Integer, ByVal writeDefault As Boolean) As Integer
            If Not Integer.TryParse(settingsGetString(key, section, CStr(defaultValue), writeDefault), settingsGetInt32) Then
                settingsGetInt32 = defaultValue
            End If
        End Function

        ''' <summary>
        ''' Reads a System.Windows.Forms.Keys name, such as E or F5.
        ''' </summary>
        Public Function settingsGetKey(ByVal key As String, ByVal section As String, ByVal defaultValue As System.Windows.Forms.Keys, ByVal writeDefault As Boolean) As System.Windows.Forms.Keys
            If Not [Enum].TryParse(settingsGetString(key, section, defaultValue.ToString(), writeDefault), True, settingsGetKey) Then
                settingsGetKey = defaultValue
            End If
        End Function
    End Class

End Class
