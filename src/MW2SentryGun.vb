' Runs placeable sentry guns: the player spawns one of three gun types from a menu, carries it,
' sets it down on the ground or on a touching vehicle, and can reconfigure or steer it from a
' setup menu. general_tick drives everything every 10 ms: it first loads the mod once (settings,
' menus, animation set, model setup), then ticks each TSentryGun in the shared sentryGunsList,
' refreshes the shared TPedsAround scans once a second and finds the gun the player is standing
' next to. Each TSentryGun owns its part objects and a hidden helper ped used for sight checks,
' picks enemies from the shared ped scans by attack mode, aims by re-attaching its parts at eased
' rotations and fires bullets or a grenade. Key and console handlers do nothing until loadMod has
' set bModLoaded with bModOK true, script commands are bound only after the mode check passes, and
' a gun stays carried from reposition until setPos puts it down.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports System.Drawing

Public Class MW2SentryGun
    Inherits Script

    ''' <summary>
    ''' The numeric values are what the attackMode setting holds, except that
    ''' attackEverythingThatMoves is written and read as 666 rather than 2 (see loadMod and the
    ''' "mode" menu item); any other stored number leaves the default, attackEnemiesOnly.
    ''' </summary>
    Public Enum TAttackMode
        attackEnemiesOnly = 0
        attackCops = 1
        attackEverythingThatMoves = 2
    End Enum

    ''' <summary>
    ''' scriptCommandLine is the console command that opens the main menu; sGUID becomes this
    ''' script's GUID in waitForModMenuResponse before it announces itself to the menu script.
    ''' </summary>
    Private scriptDisplayName As String = "MW2 Sentry Gun"
    Private scriptCommandLine As String = "mw2sg"
    Private sGUID As String = "a132767f-e2f5-462b-b6e9-d8039937a13b"

    ''' <summary>
    ''' Shared so the nested TSentryGun and TPedsAround instances can reach them; all are created in
    ''' loadMod, so no gun may be built before loading has finished.
    ''' </summary>
    Shared myRandom As Random
    Shared myNative As SomeNativeCalls
    Shared myObjectsHandler As ObjectsHandler
    Shared myControl As XControls
    Shared DisplayMessage As SomeNativeCalls.TDisplayMsg

    ''' <summary>
    ''' mMenu is the gun-type menu and mSentryGunMenu the per-gun setup menu; showMenu and the
    ''' interact key hide one before showing the other, so only one is open at a time.
    ''' </summary>
    Private mMenu As Menuz
    Private mSentryGunMenu As Menuz
    ''' <summary>
    ''' bModLoaded is set only at the very end of loadMod. bModOK is false in a network session that
    ''' is neither party nor LAN mode, and then loadMod returns before bModLoaded is set, so the
    ''' handlers stay inactive.
    ''' </summary>
    Private bModLoaded As Boolean = False

    Private modFilesFolder As String = "MW2 Sentry Gun files"

    Private bModOK As Boolean = False
    ''' <summary>
    ''' Set in New; loadMod refuses to run until more than 300 ms have passed since then.
    ''' </summary>
    Private timerLoadMod As DateTime
    ''' <summary>
    ''' True while the player's component 3 shows its own saved variation; false while general_tick
    ''' has swapped it because a gun is carried, so the saved values are restored exactly once.
    ''' </summary>
    Private showBag As Boolean = True
    ''' <summary>
    ''' Laser visibility per gun type, read from a settings section named after each type's base
    ''' model and rewritten when the setup menu toggles a gun's laser, so the next gun of that type
    ''' starts with the same state.
    ''' </summary>
    Private bLaserEnabledMW2 As Boolean = True
    Private bLaserEnabled50 As Boolean = True
    Private bLaserEnabledGL As Boolean = True

    ''' <summary>
    ''' Defaults for the interact and create keys; loadMod replaces them with the values stored
    ''' under "hotkeys". hkCreateSentryGun defaults to Keys.None.
    ''' </summary>
    Private hkInteract As System.Windows.Forms.Keys = System.Windows.Forms.Keys.E
    Private hkCreateSentryGun As System.Windows.Forms.Keys = System.Windows.Forms.Keys.None
    ''' <summary>
    ''' Mode given to every new gun in createObjects. It is loaded from settings and, while a setup
    ''' menu is open, holds that gun's mode so the "mode" item cycles from it.
    ''' </summary>
    Shared defaultMode As TAttackMode = TAttackMode.attackEnemiesOnly

    Private bAddedToModsList As Boolean = False

    Shared animSet As AnimationSet

    ''' <summary>
    ''' Counts up in 100 ms steps in general_tick; on reaching 1000 it is reset and the shared ped
    ''' scans are reloaded, so scans refresh about once a second.
    ''' </summary>
    Private timeCounterReloadPedsAround As Int16
    Private timer100ms As DateTime

    ''' <summary>
    ''' Scare level passed, floored, to scarePeds on every shot. It starts at 2.0, grows by 0.1
    ''' whenever a target is found dead in aimingTick and is reset to 2.0 when the player dies or is
    ''' arrested; after five such kills it is about 2.5, which Floor turns into 2.
    ''' </summary>
    Shared wantedLevel As Double = 2.0
    ''' <summary>
    ''' Gun type 1, 2 or 3 as createSG dispatches it (MW2, Ghosts .50, Ghosts GL). It is persisted,
    ''' used by the create hotkey and picks the texture passed for component 3 while carrying, so
    ''' type 2 gives texture 1.
    ''' </summary>
    Shared lastTypeCreated As Int16 = 1

    ''' <summary>
    ''' currentPlayerSentryGun is the gun the player is carrying or steering directly;
    ''' tempCurrentPlayerSentryGun is a placed gun within 1.5 m that the setup menu acts on. Menu
    ''' actions hand a gun from the second to the first ("repos", "control") or just clear the
    ''' second.
    ''' </summary>
    Private currentPlayerSentryGun As TSentryGun = Nothing
    Private tempCurrentPlayerSentryGun As TSentryGun = Nothing
    ''' <summary>
    ''' Vertical mouse motion summed while the setup menu is open; once it passes 35 pixels scaled
    ''' by the height coefficient it moves the selection by one item and restarts from zero.
    ''' </summary>
    Private mouseMoveYAmount As Double = 0.0
    ''' <summary>
    ''' Component 3 drawable and texture saved before general_tick changes them and restored when no
    ''' gun is carried; changeSuse3 enables that swap only when the current episode is GTAIV.
    ''' </summary>
    Private prevSuseDrawVar As Int16 = 0
    Private prevSuseTexVar As Int16 = 0
    Private changeSuse3 As Boolean = False
    ''' <summary>
    ''' Scripted camera for direct control: camRotation is the steered rotation and camRotationShake
    ''' a recoil offset that camTick adds and halves each tick; bResetCamControl remembers that game
    ''' camera controls were switched off for the setup menu.
    ''' </summary>
    Private controlCam As Camera
    Private camRotation, camRotationShake As Vector3
    Private bResetCamControl As Boolean = False

    ''' <summary>
    ''' sentryGunsList holds every successfully created gun (added in createObjects, removed in
    ''' remove); tpedsAroundList holds every cached ped scan, each added by its own constructor.
    ''' </summary>
    Shared sentryGunsList As New List(Of TSentryGun)
    Shared tpedsAroundList As New List(Of TPedsAround)

    ''' <summary>
    ''' Runs from general_tick until it completes. Order matters: the mode check decides whether
    ''' anything else is set up; menus, settings and the animation set must exist before a gun can
    ''' be created; the mod-menu announcement comes near the end, and bModLoaded is set only after
    ''' all of it.
    ''' </summary>
    Private Sub loadMod()
        If bModLoaded Then Exit Sub
        ' Delays loading until at least 300 ms after the script was constructed, since
        ' timerLoadMod is set in New.
        If Now.Subtract(timerLoadMod).TotalMilliseconds <= 300 Then Exit Sub

        myRandom = New Random(Now.Millisecond)
        ' Random pause of 110 to 199 ms, because Next(10, 100) returns 10 to 99.
        Wait(100 + myRandom.Next(10, 100))

        SomeNativeCalls.getMyHash()

        DisplayMessage = New SomeNativeCalls.TDisplayMsg()

        bModOK = False
        ' Outside a network session the check passes. Inside one it passes only in party or LAN
        ' mode, since those two empty branches fall through to bModOK = True, while any other
        ' session jumps past it with bModOK still False.
        If (Native.Function.Call(Of Boolean)("IS_NETWORK_SESSION")) Then
            If (Native.Function.Call(Of Boolean)("IS_PARTY_MODE")) Then
            ElseIf Native.Function.Call(Of Boolean)("IS_IN_LAN_MODE") Then
            Else
                bModOK = False
                GoTo modeChecked
            End If
        End If
        bModOK = True
modeChecked:

        myRandom = New Random(Now.Millisecond)
        myNative = New SomeNativeCalls()
        myControl = New XControls

        ' The early exit leaves menus, command bindings and bModLoaded unset, so every key and
        ' console handler keeps returning at its guard.
        If Not bModOK Then
            msg(myNative.getScriptName() & ": You can't use this script in this kind of MP mode, only in party mode.")
            Game.Console.Print(myNative.getScriptName() & ": You can't use this script in multiplayer because this is considered cheating.")
            Exit Sub
        End If

        ' Item names here are matched in fakeKeyDown: createmw2sg, createghostssg and
        ' createghostsglsg build gun types 1, 2 and 3, and close only hides the menu.
        mMenu = New Menuz("COD Sentry guns")
        mMenu.addItem("createmw2sg", "Create MW2 Sentry Gun", "", "", "", Nothing)
        mMenu.addItem("createghostssg", "Create COD Ghosts .50 Sentry Gun", "", "", "", Nothing)
        mMenu.addItem("createghostsglsg", "Create COD Ghosts GL Sentry Gun", "", "", "", Nothing)
        mMenu.addItem("close", "Close", "", "", "", Nothing)
        mMenu.startUp(myNative.getWidthCoef, myNative.getHeightCoef)

        ' A stored value of 0, 1 or 666 selects the mode; any other number matches no branch and
        ' defaultMode keeps its initial attackEnemiesOnly.
        If myNative.mainSettings.settingsGetInt32("attackMode", "general", 0, True) = TAttackMode.attackEnemiesOnly Then
            defaultMode = TAttackMode.attackEnemiesOnly
        ElseIf myNative.mainSettings.settingsGetInt32("attackMode", "general", 0, True) = TAttackMode.attackCops Then
            defaultMode = TAttackMode.attackCops
        ElseIf myNative.mainSettings.settingsGetInt32("attackMode", "general", 0, True) = 666 Then
            defaultMode = TAttackMode.attackEverythingThatMoves
        End If
        ' The previously built type is the default here, so a missing entry keeps type 1.
        lastTypeCreated = myNative.mainSettings.settingsGetInt32("lastTypeCreated", "general", lastTypeCreated, True)

        ' Per-gun menu opened by holding the interact key near a placed gun; general_tick applies
        ' the highlighted item by its name when the key is released. The "mode" item's extra text
        ' is refreshed each time the menu opens.
        mSentryGunMenu = New Menuz("Sentry gun options")
        mSentryGunMenu.addItem("repos", "Redefine position", "", "", "", Nothing)
        mSentryGunMenu.addItem("laser", "Toggle Laser", "", "", "", Nothing)
        mSentryGunMenu.addItem("hide", "Dismount", "", "", "", Nothing)
        mSentryGunMenu.addItem("mode", "Mode: ", getAttackModeStr(defaultMode), "", "", Nothing)
        mSentryGunMenu.addItem("control", "Take control", "", "", "", Nothing)
        mSentryGunMenu.addItem("close", "Close menu", "", "", "", Nothing)
        mSentryGunMenu.startUp(myNative.getWidthCoef, myNative.getHeightCoef)

        ' Commands from other scripts: "menu" and "closemenu" open and close the menus, and
        ' "added" confirms the registration that waitForModMenuResponse is waiting for.
        BindScriptCommand("menu", AddressOf mainMenuShow)
        BindScriptCommand("closemenu", AddressOf mainMenuClose)
        BindScriptCommand("added", AddressOf modMenuAdded)

        ' The values returned by these two reads are not used here.
        myNative.mainSettings.settingsGetString("Help", "hotkeys", "http://mods.example/2014/04/how-to-customize-keyboard-controls.html", True)
        myNative.mainSettings.settingsGetString("Help", "xbox_buttons", "http://mods.example/2014/04/how-to-customize-xbox-controlls.html", True)

        hkInteract = myNative.mainSettings.settingsGetKey("hkInteract", "hotkeys", hkInteract, True)
        hkCreateSentryGun = myNative.mainSettings.settingsGetKey("hkCreateSentryGun", "hotkeys", hkCreateSentryGun, True)

        changeSuse3 = (Game.CurrentEpisode = GameEpisode.GTAIV)

        ' Each section name equals the base model field of the matching gun type, which is the
        ' same key the setup menu's laser item writes to; any stored value other than "1" turns
        ' the laser off.
        bLaserEnabledMW2 = myNative.mainSettings.settingsGetString("laser_on", "mw2_sentrygun_base", "1", True) = "1"
        bLaserEnabled50 = myNative.mainSettings.settingsGetString("laser_on", "mwg_sentrygun_base", "1", True) = "1"
        bLaserEnabledGL = myNative.mainSettings.settingsGetString("laser_on", "mwg_sg_basegl", "1", True) = "1"

        ' Failures to check or create the folder are ignored and loading continues.
        Try
            If modFilesFolder <> "" Then
                If Not System.IO.Directory.Exists(modFilesFolder) Then
                    System.IO.Directory.CreateDirectory(modFilesFolder)
                End If
            End If
        Catch ex As Exception
        End Try

        ' animSet is shared: every gun plays its lights, laser, spin, start and stop animations
        ' from it.
        animSet = New AnimationSet("mw2_sentrygun")
        myNative.loadAnimSet("mw2_sentrygun", 1000)

        ' The part models are passed through clearObject, and the main part models through
        ' insertLineIntoClothesIDE, before any gun can be created.
        SomeNativeCalls.clearObject("mw2_sentrygun_base", False)
        SomeNativeCalls.clearObject("mw2_sentrygun_pivot1", False)
        SomeNativeCalls.clearObject("mw2_sentrygun_top", False)
        SomeNativeCalls.clearObject("mw2_sentrygun_barrel", False)
        SomeNativeCalls.clearObject("mw2_sentrygun_lb", False)

        SomeNativeCalls.clearObject("mwg_sentrygun_barrel", False)
        SomeNativeCalls.clearObject("mwg_sentrygun_base", False)
        SomeNativeCalls.clearObject("mwg_sentrygun_head", False)
        SomeNativeCalls.clearObject("mwg_sentrygun_block", False)
        SomeNativeCalls.clearObject("mwg_sg_basegl", False)
        SomeNativeCalls.clearObject("mwg_sg_barrelgl", False)
        SomeNativeCalls.clearObject("mwg_sg_blockgl", False)
        SomeNativeCalls.clearObject("mwg_sg_headgl", False)
        SomeNativeCalls.clearObject("mwg_sg_grenade", False)

        SomeNativeCalls.insertLineIntoClothesIDE("", "mw2_sentrygun_base", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mw2_sentrygun_pivot1", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mw2_sentrygun_top", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mw2_sentrygun_barrel", 200, 5)

        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sentrygun_barrel", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sentrygun_base", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sentrygun_head", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sentrygun_block", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sg_basegl", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sg_barrelgl", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sg_blockgl", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sg_headgl", 200, 5)
        SomeNativeCalls.insertLineIntoClothesIDE("", "mwg_sg_grenade", 200, 5)

        ' Blocks for up to about one second while the mod menu script confirms the registration.
        waitForModMenuResponse()

        bModLoaded = True
        Game.Console.Print(scriptDisplayName & " mod v1.0 by Sam Doe, Lee Roe & Kim Poe")
    End Sub

    ''' <summary>
    ''' Display text for the setup menu and messages; any value other than the two checked falls
    ''' back to "Attack enemies only".
    ''' </summary>
    Private Function getAttackModeStr(ByVal mode As TAttackMode) As String
        If mode = TAttackMode.attackCops Then
            getAttackModeStr = "Attack cops"
        ElseIf mode = TAttackMode.attackEverythingThatMoves Then
            getAttackModeStr = "Attack all"
        Else
            getAttackModeStr = "Attack enemies only"
        End If

    End Function

    ''' <summary>
    ''' Interval = 10 makes the Tick handler run about every 10 ms; all real initialisation is
    ''' deferred to loadMod on the first ticks.
    ''' </summary>
    Public Sub New()
        Interval = 10
        bModLoaded = False
        timerLoadMod = Now
    End Sub

    ''' <summary>
    ''' Sets the script GUID, then repeats the "add" command to another script, addressed by its
    ''' GUID, every 100 ms for at most one second, stopping early once modMenuAdded sets
    ''' bAddedToModsList. A failure, such as a bad GUID string, is reported through debugMsg and
    ''' loading goes on.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Try
            Me.GUID = New Guid(sGUID)
            Dim t0 As DateTime = Now
            While (Not bAddedToModsList AndAlso (Now.Subtract(t0).TotalMilliseconds < 1000))
                SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", Me.GUID.ToString(), scriptDisplayName, "")
                Wait(100)
            End While

        Catch ex As Exception
            SomeNativeCalls.debugMsg(myNative.getScriptName() & " error adding menu item: " & ex.Message, 5000, True, True, "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills pedsList from the cached scan whose centre is nearest pos. A scan is reused if its
    ''' centre lies within 35 m; since each scan covers 45 m, a gun 20 m from the centre still sees
    ''' every ped within 25 m of itself. The list is cleared first, so callers receive only this
    ''' scan's peds.
    ''' </summary>
    Public Shared Sub getPedsAroundList(ByVal pos As Vector3, ByRef pedsList As List(Of Ped))
        pedsList.Clear()

        Dim nearestScan As TPedsAround = Nothing
        Dim nearestDist As Double = 1000000

        For Each pa As TPedsAround In tpedsAroundList
            If (pa.position.DistanceTo(pos) < nearestDist) Then
                nearestScan = pa
                nearestDist = pa.position.DistanceTo(pos)
            End If
        Next

        ' Also true when the cache is empty, because nearestDist starts at 1,000,000. The new entry
        ' adds itself to tpedsAroundList in its constructor, and from then on it is reloaded every
        ' second.
        If nearestDist > 35 Then
            nearestScan = New TPedsAround(pos)
            nearestScan.reloadList()
        End If
        ' The ped references are copied into the caller's list, so later filtering by the caller
        ' does not change the shared cache.
        pedsList.AddRange(nearestScan.pedsAround)

    End Sub

    Private Sub modMenuAdded(sender As Script, Parameter As ObjectCollection)
        bAddedToModsList = True
    End Sub

    ''' <summary>
    ''' Hides the setup menu first so the two menus are never shown together.
    ''' </summary>
    Private Sub showMenu()
        mSentryGunMenu.Hide()
        mMenu.Show()
    End Sub

    Private Sub mainMenuShow(sender As Script, Parameter As ObjectCollection)
        showMenu()
    End Sub

    Private Sub mainMenuClose(sender As Script, Parameter As ObjectCollection)
        mSentryGunMenu.Hide()
        mMenu.Hide()
    End Sub

    ''' <summary>
    ''' Shared so any code in the class can post a message through DisplayMessage, which
    ''' GraphicsEventHandler ticks on each frame.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    ''' <summary>
    ''' Real key presses go through the same path as the Return presses that general_tick fakes when
    ''' a menu's main_tick reports a choice.
    ''' </summary>
    Private Sub onKeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        If (Not bModOK OrElse Not bModLoaded) Then
            Exit Sub
        End If
        fakeKeyDown(e.Key)
    End Sub

    ''' <summary>
    ''' Handles, in order: leaving direct control, main menu choices, the create hotkey and putting
    ''' down a carried gun. The order matters because leaving direct control clears
    ''' currentPlayerSentryGun, so the same press cannot also reach setPos further down.
    ''' </summary>
    Private Sub fakeKeyDown(ByVal key As System.Windows.Forms.Keys)
        If (Not bModOK OrElse Not bModLoaded) Then
            Exit Sub
        End If

        ' E is checked literally here, not hkInteract, and only while the setup menu is closed.
        ' The player is detached, given collision back and placed one direction vector behind the
        ' barrel's aim and 0.5 up, so they reappear beside the gun rather than on its base.
        If (key = System.Windows.Forms.Keys.E AndAlso Exists(currentPlayerSentryGun) AndAlso Not mSentryGunMenu.bMenuON _
            AndAlso currentPlayerSentryGun.bDirectControl) Then
            deactivateCam()
            currentPlayerSentryGun.endDirectControl()
            Player.Character.Detach()
            myNative.setPedCollision(Player.Character, True)
            Player.Character.Position = currentPlayerSentryGun.base.Position - GTA.Helper.RotationToDirection(currentPlayerSentryGun.getBarrelRotation()) + Vector3.WorldUp * 0.5F
            Player.Character.Visible = True
            currentPlayerSentryGun = Nothing
        End If

        If mMenu.bMenuON Then
            ' keydown returns True when the key picks the highlighted item; the menu is then
            ' closed whatever was chosen. Backspace closes it without a choice.
            If (mMenu.keydown(key)) Then
                If mMenu.actualItem().name = "close" Then
                    mMenu.Hide()
                ElseIf mMenu.actualItem().name = "createmw2sg" Then
                    createSG(1)
                ElseIf mMenu.actualItem().name = "createghostssg" Then
                    createSG(2)
                ElseIf mMenu.actualItem().name = "createghostsglsg" Then
                    createSG(3)
                End If
                mMenu.Hide()
            ElseIf (key = System.Windows.Forms.Keys.Back) Then
                mMenu.Hide()
            End If
        End If

        ' Works whether or not a menu is open and always builds the last type used.
        If (key = hkCreateSentryGun) Then
            createSG(lastTypeCreated)
        End If

        ' A carried gun is put down where it stands and released from the player.
        If Exists(currentPlayerSentryGun) Then
            If key = hkInteract Then
                currentPlayerSentryGun.setPos()
                currentPlayerSentryGun = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Persists the type, puts down any gun already carried so only one is carried at a time, then
    ''' builds the new gun. The mode method spawns the parts; only when bOk is set is the player
    ''' protected from it, the gun picked up and its laser set from the per-type flag. A type other
    ''' than 1 to 3 builds nothing but is still stored.
    ''' </summary>
    Private Sub createSG(ByVal type As Int16)
        lastTypeCreated = type
        myNative.mainSettings.WriteINI("lastTypeCreated", "general", CStr(lastTypeCreated))
        If Exists(currentPlayerSentryGun) Then
            currentPlayerSentryGun.setPos()
            currentPlayerSentryGun = Nothing
        End If
        If (type = 1) Then
            Dim sg As New TSentryGun(Player.Character)
            sg.mw2Mode()
            If sg.bOk Then
                sg.protectedPeds.Add(Player.Character)
                sg.reposition(Player.Character)
                sg.setLaser(bLaserEnabledMW2)
                currentPlayerSentryGun = sg
            Else
                msg("Error creating Sentry Gun objects...")
            End If
        ElseIf (type = 2) Then
            Dim sg As New TSentryGun(Player.Character)
            sg.dot50GhostsMode()
            If sg.bOk Then
                sg.protectedPeds.Add(Player.Character)
                sg.reposition(Player.Character)
                sg.setLaser(bLaserEnabled50)
                currentPlayerSentryGun = sg
            Else
                msg("Error creating Sentry Gun objects...")
            End If
        ElseIf (type = 3) Then
            Dim sg As New TSentryGun(Player.Character)
            sg.glGhostsMode()
            If sg.bOk Then
                sg.protectedPeds.Add(Player.Character)
                sg.reposition(Player.Character)
                sg.setLaser(bLaserEnabledGL)
                currentPlayerSentryGun = sg
            Else
                msg("Error creating Sentry Gun objects...")
            End If
        End If

    End Sub

    Private Sub onKeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If (Not bModOK OrElse Not bModLoaded) Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Works in three stages across ticks: the first call only creates the camera at the game
    ''' camera's place; the next call, with the camera still inactive, attaches it to the gun, aims
    ''' it along the barrel, activates it and hides the player on the base; later calls steer it
    ''' from mouse movement.
    ''' </summary>
    Private Sub camTick()
        If Not Exists(controlCam) Then
            controlCam = New Camera
            controlCam.Position = Game.CurrentCamera.Position
            controlCam.Direction = Game.CurrentCamera.Direction
            Exit Sub
        End If
        If Not controlCam.isActive Then
            SomeNativeCalls.unattachCamera(controlCam)
            ' The offset reduces to (0, 0, camOffset): X and Y are zeroed and the barrel's Z is
            ' subtracted again, so with camOffset 0.5 the camera sits 0.5 above the attachment
            ' point, plus vehAttachOffset on a vehicle.
            Dim offset As Vector3 = currentPlayerSentryGun.barrel.GetOffsetPosition(Vector3.Zero) + Vector3.WorldUp * currentPlayerSentryGun.camOffset
            offset.X = 0.0
            offset.Y = 0
            offset.Z = offset.Z - currentPlayerSentryGun.barrel.GetOffsetPosition(Vector3.Zero).Z
            If Exists(currentPlayerSentryGun.vehToAttach) Then
                SomeNativeCalls.attachCameraToVehicle(controlCam, currentPlayerSentryGun.vehToAttach)
                SomeNativeCalls.setAttachCamIsRelative(controlCam, False)
                SomeNativeCalls.setCamAttachOffset(controlCam, currentPlayerSentryGun.vehAttachOffset + offset)
            Else
                SomeNativeCalls.attachCameraToObject(controlCam, currentPlayerSentryGun.base)
                SomeNativeCalls.setAttachCamIsRelative(controlCam, False)
                SomeNativeCalls.setCamAttachOffset(controlCam, offset)
            End If
            ' Y is zeroed so the view starts level along the barrel's yaw and pitch; camRotation
            ' is then taken from that view.
            Dim rot As Vector3 = currentPlayerSentryGun.getBarrelRotation
            rot.Y = 0
            controlCam.Direction = GTA.Helper.RotationToDirection(rot)
            camRotation = controlCam.Rotation

            controlCam.Activate()

            ' These steps are undone in fakeKeyDown on the E key and in general_tick on death or
            ' arrest.
            Player.Character.Visible = False
            Player.Character.Detach()
            Native.Function.Call("ATTACH_PED_TO_OBJECT", Player.Character,
                                 currentPlayerSentryGun.base, False, 0, 1.0, 0,
                                 0, 0, False, False)
            myNative.setPedCollision(Player.Character, False)
        Else
            ' The shake adds on top of the steered rotation and halves every tick, e.g. 0.8, 0.4,
            ' 0.2. Each mouse pixel turns the view by 0.1 with the sign inverted, so 30 pixels to
            ' the right lower Z by 3; pitch is clamped to -50..50.
            controlCam.Direction = GTA.Helper.RotationToDirection(camRotation + camRotationShake)
            camRotationShake.X = camRotationShake.X * 0.5
            camRotationShake.Z = camRotationShake.Z * 0.5
            camRotation.Z += SomeNativeCalls.getMouseMovementPixel(False).X * -0.1
            camRotation.X += SomeNativeCalls.getMouseMovementPixel(False).Y * -0.1
            If (camRotation.X < -50) Then
                camRotation.X = -50
            ElseIf (camRotation.X > 50) Then
                camRotation.X = 50
            End If
        End If
    End Sub

    Private Sub deactivateCam()
        If Exists(controlCam) AndAlso controlCam.isActive Then controlCam.Deactivate()
    End Sub

    ''' <summary>
    ''' Order per tick: load, menu ticks, gun ticks, 100 ms housekeeping, setup menu, carried or
    ''' steered gun, menu mouse control, then death or arrest handling.
    ''' </summary>
    Private Sub general_tick(sender As Object, e As EventArgs) Handles Me.Tick
        If Not bModLoaded Then
            loadMod()
            Exit Sub
        End If
        If (Not bModOK OrElse Not bModLoaded) Then
            Exit Sub
        End If

        ' A menu's main_tick returning True is treated as a Return press and routed through
        ' fakeKeyDown.
        If (mMenu.main_tick()) Then
            fakeKeyDown(System.Windows.Forms.Keys.Return)
        End If

        If (mSentryGunMenu.main_tick()) Then
            fakeKeyDown(System.Windows.Forms.Keys.Return)
        End If

        ' Runs backwards because a gun's tick can call remove, which takes it out of
        ' sentryGunsList during the loop.
        For i As Int16 = sentryGunsList.Count - 1 To 0 Step -1
            sentryGunsList.Item(i).tick()
        Next

        Dim bPlayerInVehicle As Boolean = Exists(Player.Character.CurrentVehicle)

        If (Now.Subtract(timer100ms).TotalMilliseconds > 100) Then
            timer100ms = Now
            timeCounterReloadPedsAround += 100

            ' Work done once per second, and only while at least one gun exists.
            If (timeCounterReloadPedsAround >= 1000) Then
                timeCounterReloadPedsAround = 0
                If sentryGunsList.Count > 0 Then
                    For Each pa As TPedsAround In tpedsAroundList
                        pa.reloadList()
                    Next

                    ' Looks for the first unbroken gun whose base is within 1.5 m, but only when
                    ' no gun is carried and the player is on foot; an error from a vanished gun
                    ' just skips it. Since this runs once a second, the setup prompt appears or
                    ' disappears up to a second late.
                    If (Not Exists(currentPlayerSentryGun) AndAlso Not bPlayerInVehicle) Then
                        tempCurrentPlayerSentryGun = Nothing
                        For Each sg As TSentryGun In sentryGunsList
                            Try
                                If Not sg.broken AndAlso sg.base.GetOffsetPosition(Vector3.Zero).DistanceTo(Player.Character.Position) < 1.5 Then
                                    tempCurrentPlayerSentryGun = sg
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    Else
                        tempCurrentPlayerSentryGun = Nothing
                    End If
                End If
            End If

            ' While a gun is carried and not steered, component 3 is saved once and set to
            ' drawable 3 with texture lastTypeCreated - 1; once no gun is carried it is restored a
            ' single time.
            If changeSuse3 Then
                If Exists(currentPlayerSentryGun) AndAlso Not currentPlayerSentryGun.bDirectControl Then
                    If showBag Then
                        showBag = False
                        prevSuseDrawVar = SomeNativeCalls.getCharDrawableVariation(Player.Character, 3)
                        prevSuseTexVar = SomeNativeCalls.getCharTextureVar(Player.Character, 3)
                        SomeNativeCalls.setCharDrawableVar(Player.Character, 3, 3, lastTypeCreated - 1)
                        SomeNativeCalls.setCharDrawableVar(Player.Character, 3, 3, lastTypeCreated - 1)
                    End If
                Else
                    If Not showBag Then
                        showBag = True
                        SomeNativeCalls.setCharDrawableVar(Player.Character, 3, prevSuseDrawVar, prevSuseTexVar)
                    End If
                End If
            End If
        End If

        ' Health 0 still counts as alive; only negative health or an arrest ends it.
        Dim playerAlive As Boolean = Player.Character.Health >= 0 AndAlso Not myNative.playerWasArrested()

        ' The prompt is reposted every tick with a 50 ms lifetime, so it lasts only while the
        ' player stays near. Holding the key opens the setup menu at the gun's screen position.
        If playerAlive AndAlso Exists(tempCurrentPlayerSentryGun) Then
            msg("Hold " & hkInteract.ToString & " to setup this Sentry Gun...", 50)

            If Game.isKeyPressed(hkInteract) Then
                If (mMenu.bMenuON) Then mMenu.Hide()

                mSentryGunMenu.drawPosOffset = myNative.CoordToScreen(tempCurrentPlayerSentryGun.base.GetOffsetPosition(Vector3.Zero))
                ' On opening, defaultMode takes this gun's mode, so both the displayed text and a
                ' later "mode" cycle start from it.
                If (Not mSentryGunMenu.bMenuON) Then
                    defaultMode = tempCurrentPlayerSentryGun.attackMode
                    mSentryGunMenu.findItem("mode").descriptionAdd = getAttackModeStr(defaultMode)
                    mSentryGunMenu.Show()
                End If

            ElseIf mSentryGunMenu.bMenuON Then
                ' Releasing the key while the menu is open applies the highlighted item, and each
                ' branch below clears tempCurrentPlayerSentryGun and hides the menu. "repos" picks
                ' the gun up again as the carried gun until hkInteract puts it down.
                If mSentryGunMenu.actualItem.name = "repos" Then
                    tempCurrentPlayerSentryGun.reposition(Player.Character)
                    currentPlayerSentryGun = tempCurrentPlayerSentryGun
                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                ElseIf mSentryGunMenu.actualItem.name = "laser" Then
                    ' The new state is stored under the section named by the gun's base model and
                    ' mirrored into the matching per-type flag, so the next new gun of the same
                    ' type starts with it.
                    tempCurrentPlayerSentryGun.bLaserOn = Not tempCurrentPlayerSentryGun.bLaserOn
                    If tempCurrentPlayerSentryGun.bLaserOn Then
                        myNative.mainSettings.WriteINI("laser_on", tempCurrentPlayerSentryGun.sBaseModel, "1")
                    Else
                        myNative.mainSettings.WriteINI("laser_on", tempCurrentPlayerSentryGun.sBaseModel, "0")
                    End If
                    If tempCurrentPlayerSentryGun.sBaseModel = "mw2_sentrygun_base" Then
                        bLaserEnabledMW2 = tempCurrentPlayerSentryGun.bLaserOn
                    ElseIf tempCurrentPlayerSentryGun.sBaseModel = "mwg_sentrygun_base" Then
                        bLaserEnabled50 = tempCurrentPlayerSentryGun.bLaserOn
                    ElseIf tempCurrentPlayerSentryGun.sBaseModel = "mwg_sg_basegl" Then
                        bLaserEnabledGL = tempCurrentPlayerSentryGun.bLaserOn
                    End If

                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                ElseIf mSentryGunMenu.actualItem.name = "control" Then
                    ' Menu item "control", added in loadMod, puts the gun under direct control.
                    currentPlayerSentryGun = tempCurrentPlayerSentryGun
                    ' The player is disarmed; from the next tick general_tick runs camTick for the
                    ' steered gun, and fakeKeyDown's E check ends control.
                    currentPlayerSentryGun.directControl()
                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                    Player.Character.Weapons.Unarmed.Select()
                ElseIf mSentryGunMenu.actualItem.name = "mode" Then
                    ' Cycles enemies only, cops, all and back, storing 1, 666 and 0 respectively.
                    ' The gun's target and enemy list are cleared so the new mode applies from its
                    ' next enemy reload.
                    If defaultMode = TAttackMode.attackEnemiesOnly Then
                        defaultMode = TAttackMode.attackCops
                        myNative.mainSettings.WriteINI("attackMode", "general", CStr(TAttackMode.attackCops))
                    ElseIf defaultMode = TAttackMode.attackCops Then
                        defaultMode = TAttackMode.attackEverythingThatMoves
                        myNative.mainSettings.WriteINI("attackMode", "general", CStr(666))
                    Else
                        defaultMode = TAttackMode.attackEnemiesOnly
                        myNative.mainSettings.WriteINI("attackMode", "general", CStr(TAttackMode.attackEnemiesOnly))
                    End If
                    mSentryGunMenu.actualItem.descriptionAdd = getAttackModeStr(defaultMode)
                    tempCurrentPlayerSentryGun.attackMode = defaultMode
                    tempCurrentPlayerSentryGun.actualTarget = Nothing
                    tempCurrentPlayerSentryGun.enemiesList.Clear()
                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                    msg("Attack mode: " & getAttackModeStr(defaultMode))
                    SomeNativeCalls.waitEx(2000)
                ElseIf mSentryGunMenu.actualItem.name = "close" Then
                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                ElseIf mSentryGunMenu.actualItem.name = "hide" Then
                    ' Dismount deletes the gun's parts and helper ped and takes it off
                    ' sentryGunsList.
                    tempCurrentPlayerSentryGun.remove()
                    tempCurrentPlayerSentryGun = Nothing
                    mSentryGunMenu.Hide()
                End If
            End If
        End If

        ' Skipped while the setup menu is open. A carried gun only shows the drop prompt; a
        ' steered gun gets its camera updated and the player kept idle and hidden every tick.
        If playerAlive AndAlso Exists(currentPlayerSentryGun) AndAlso Not mSentryGunMenu.bMenuON Then
            If Not currentPlayerSentryGun.bDirectControl Then
                msg("Press " & hkInteract.ToString & " to set the Sentry Gun in this position...", 100)
            Else
                camTick()
                Player.Character.Task.Wait(500)
                Player.Character.Visible = False
                ' shoot is called inside the condition and applies its own rate limit; shake is
                ' added only when a shot was actually fired and the gun's camShake is above zero.
                If Game.isGameKeyPressed(GameKey.Attack) Then
                    If currentPlayerSentryGun.shoot AndAlso currentPlayerSentryGun.camShake > 0 Then
                        camRotationShake.X += -1 + myRandom.NextDouble * 2 * currentPlayerSentryGun.camShake
                        camRotationShake.Z += -1 + myRandom.NextDouble * 2 * currentPlayerSentryGun.camShake
                    End If
                End If
            End If
        End If

        ' While the setup menu is open the game camera ignores the mouse, which instead moves the
        ' selection; the direction comes from the sign of this tick's movement, and the index
        ' stays between 0 and the last item.
        If playerAlive AndAlso mSentryGunMenu.bMenuON Then
            msg("Move mouse up/down to select a option...", 100)
            Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 0)
            bResetCamControl = True

            Dim moveY As Double = SomeNativeCalls.getMouseMovementPixel(False).Y
            mouseMoveYAmount += moveY
            ' With a height coefficient of 1, 35 pixels of accumulated vertical movement move the
            ' selection one item.
            If Abs(mouseMoveYAmount) > 35 * myNative.getHeightCoef Then
                mouseMoveYAmount = 0
                If moveY < 0 Then
                    If mSentryGunMenu.index - 1 >= 0 Then mSentryGunMenu.index -= 1
                Else
                    If mSentryGunMenu.index + 1 <= mSentryGunMenu.items.Count - 1 Then mSentryGunMenu.index += 1
                End If
            End If
        Else
            ' Camera controls are given back once, on the first tick after the menu closes.
            If bResetCamControl Then
                bResetCamControl = False
                Native.Function.Call("SET_GAME_CAMERA_CONTROLS_ACTIVE", 1)
            End If
        End If

        If Not playerAlive Then
            ' Death or arrest resets the scare level. A carried gun is put down, and direct control
            ' is ended with the camera and the player given back.
            wantedLevel = 2.0
            If Exists(currentPlayerSentryGun) Then
                If currentPlayerSentryGun.bDirectControl Then
                    deactivateCam()
                    currentPlayerSentryGun.endDirectControl()
                    Player.Character.Detach()
                    myNative.setPedCollision(Player.Character, True)
                    Player.Character.Visible = True
                Else
                    currentPlayerSentryGun.setPos()
                End If
            End If
            ' Both references are cleared so no menu, prompt or camera refers to a gun after death
            ' or arrest.
            currentPlayerSentryGun = Nothing
            tempCurrentPlayerSentryGun = Nothing
            If mSentryGunMenu.bMenuON Then mSentryGunMenu.Hide()
            If mMenu.bMenuON Then mMenu.Hide()
        End If

        myNative.tick()

    End Sub

    ''' <summary>
    ''' "?" adds this script's command to the console help; the command itself opens the main menu.
    ''' An empty command name is never matched.
    ''' </summary>
    Private Sub console_CMD(sender As Object, e As ConsoleEventArgs) Handles Me.ConsoleCommand
        If (Not bModOK OrElse Not bModLoaded) Then
            Exit Sub
        End If

        If e.Command = "?" Then
            Game.Console.Print(scriptCommandLine & " - Show " & scriptDisplayName & " menu")
        ElseIf (scriptCommandLine.Trim() <> "" AndAlso e.Command = scriptCommandLine) Then
            showMenu()
        End If
    End Sub

    ''' <summary>
    ''' Per-frame drawing of messages and both menus; it waits for bModLoaded because the menus are
    ''' created in loadMod.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs) Handles Me.PerFrameDrawing
        If Not bModLoaded Then Exit Sub

        DisplayMessage.Tick(e)

        mMenu.Tick(e.Graphics)
        mSentryGunMenu.Tick(e.Graphics)

    End Sub

    ''' <summary>
    ''' One gun. A type method sets model names and fire settings, then createObjects spawns the
    ''' parts; afterwards the gun is either carried (bRepositioning, set by reposition) or placed by
    ''' setPos on the ground or on a vehicle. While placed, tick refreshes targets on 200, 500 and
    ''' 1000 ms steps, aimingTick turns the parts and shoot fires; break and remove end its working
    ''' life.
    ''' </summary>
    Private Class TSentryGun
        ''' <summary>
        ''' Set only when every needed part was spawned; createSG discards the gun otherwise.
        ''' </summary>
        Public bOk As Boolean = False

        ''' <summary>
        ''' Barrel, top part and laser turn together, the pivot turns only in yaw, and the base
        ''' stays fixed where it was placed.
        ''' </summary>
        Public base As GTA.Object = Nothing
        Public pivot As GTA.Object = Nothing
        Public topPart As GTA.Object = Nothing
        Public barrel As GTA.Object = Nothing
        Public laser As GTA.Object = Nothing
        ''' <summary>
        ''' headingSearch is the half-width, in degrees, of the aiming cone around the base's
        ''' forward direction; setPos sets it to 55 on the ground and 360 on a vehicle, with
        ''' minPitch -45 and -25.
        ''' </summary>
        Public maxPitch As Double = 70
        Public minPitch As Double = -25
        Public headingSearch As Double = 55 'Degrees left and right to search

        ''' <summary>
        ''' Never chosen as enemies and removed from each scan; createSG adds the creating player.
        ''' </summary>
        Public protectedPeds As New List(Of Ped)
        Public attackMode As TAttackMode
        ''' <summary>
        ''' Also names the settings section that stores this type's laser state.
        ''' </summary>
        Public sBaseModel As String = "mw2_sentrygun_base"
        Private sBarrelModel As String = "mw2_sentrygun_barrel"
        Private sTopPartModel As String = "mw2_sentrygun_top"
        Private sPivotModel As String = "mw2_sentrygun_pivot1"
        Private sLaserBeamModel As String = "mw2_sentrygun_lb"
        Private shootSound As String = "heli_minigun_shot"
        Private spinSound As String = "minigun_spin_loop"
        Private muzzleFX As String = "muz_minigun"
        ''' <summary>
        ''' Damage per bullet passed to FIRE_SINGLE_BULLET.
        ''' </summary>
        Private damage As Integer = 25
        Private muzzleFXAux As String = ""
        Private muzSize As Double = 0.25 'in game scale value
        Private muzAuxSize As Double = 0.5 'in game scale value
        Private muzRot As Vector3
        Private muzAuxRot As Vector3
        ''' <summary>
        ''' bGrenadeReady is True while the grenade sits attached and hidden, waiting to be fired,
        ''' and False while it is in flight.
        ''' </summary>
        Private bGrenadeMode As Boolean = False
        Private bGrenadeReady As Boolean = False
        ''' <summary>
        ''' Minimum milliseconds between shots: 25 allows up to 40 shots a second, the .50's 50 up
        ''' to 20. The barrel spin speed is 25 / timeBetweenShots, so 1.0 and 0.5.
        ''' </summary>
        Private timeBetweenShots As Integer = 25
        Private grenade As GTA.Object = Nothing
        ''' <summary>
        ''' Set when a grenade is fired; grenadeTick ends the flight after 1000 ms even without a
        ''' collision.
        ''' </summary>
        Private grenadeTimeOut As DateTime
        Private lightMultiplier As Double = 1
        ''' <summary>
        ''' camOffset lifts the direct-control camera above the mount point; camShake scales the
        ''' recoil added per shot.
        ''' </summary>
        Public camOffset As Double = 0.5
        Public camShake As Double = 0.1
        Public bDirectControl As Boolean = False
        Public bLaserOn As Boolean = True
        Private grenadeShootDir As Vector3
        ''' <summary>
        ''' True while carried; tick then only makes the parts translucent.
        ''' </summary>
        Private bRepositioning As Boolean = True
        Public user As Ped = Nothing

        ''' <summary>
        ''' timeCounter advances by 100 on each 100 ms step and returns to 0 at 5000, so checks on
        ''' multiples of 200, 500 and 1000 run every 0.2, 0.5 and 1 s.
        ''' </summary>
        Private timer100ms As DateTime
        Private timeCounter As Integer = 0
        ''' <summary>
        ''' Idle sweep state: turnOffset is the sweep angle in degrees and turnCoef its direction,
        ''' +1 or -1.
        ''' </summary>
        Private turnOffset As Double = 0
        Private turnCoef As Double = 1

        ''' <summary>
        ''' A sound ID of -1 means none; each stop flag is True while its sound has been started and
        ''' must later be stopped.
        ''' </summary>
        Private turnSoundID As Integer = -1
        Private stopTurnSound As Boolean = False
        Private spinSoundID As Integer = -1
        Private stopSpinSound As Boolean = False

        ''' <summary>
        ''' pedsAroundList is this gun's copy of the scan minus the helper ped and protected peds;
        ''' enemiesList is rebuilt from it every 500 ms.
        ''' </summary>
        Private pedsAroundList As List(Of Ped) = New List(Of Ped)
        Public enemiesList As List(Of Ped) = New List(Of Ped)
        Public actualTarget As Ped = Nothing
        Private targetBlip As Blip = Nothing

        ''' <summary>
        ''' When the same ped has been the target for over 5 s it becomes ignorePed, which is
        ''' cleared again at the next 5 s step.
        ''' </summary>
        Private timerAttackingSamePed As DateTime
        Private ignorePed As Ped = Nothing

        Private bStopSpinAnim As Boolean = False

        ''' <summary>
        ''' Rotation in radians of barrel, top part and laser relative to the base, eased toward the
        ''' aim each tick; the pivot uses it with X zeroed.
        ''' </summary>
        Private attachDir As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Set when a target is lost; for 1 s afterwards a bullet gun keeps firing in its last
        ''' direction.
        ''' </summary>
        Private timerKeepShooting As DateTime

        ''' <summary>
        ''' Hidden, invincible helper ped attached to the pivot; its HAS_CHAR_SPOTTED_CHAR results
        ''' decide which peds the gun can see. Every gun's helper ped is kept out of enemy lists.
        ''' </summary>
        Private pedAux As Ped = Nothing
        ''' <summary>
        ''' True when the gun is over 100 m from the camera and its position is not visible; checked
        ''' every 5 s, it suspends targeting and aiming.
        ''' </summary>
        Private bAway As Boolean = False

        ''' <summary>
        ''' Vehicle the gun is mounted on, and the mount point in that vehicle's own space.
        ''' </summary>
        Public vehToAttach As Vehicle = Nothing
        Public vehAttachOffset As Vector3

        Private timerWaitShootGrenadeAgain As DateTime
        Private timerWaitShootAgain As DateTime

        ''' <summary>
        ''' Handle of the grenade's trail effect; 0 when none has been started.
        ''' </summary>
        Private grenadeFXID As Integer = 0
        ''' <summary>
        ''' Never cleared once set; a broken gun only sparks every 5 s.
        ''' </summary>
        Public broken As Boolean = False

        ''' <summary>
        ''' Only stores the carrier; no objects exist until a type method calls createObjects.
        ''' </summary>
        Public Sub New(ByVal pUser As Ped)
            user = pUser
        End Sub

        ''' <summary>
        ''' Clears automatic targets so aimingTick follows the camera instead.
        ''' </summary>
        Sub directControl()
            bDirectControl = True
            enemiesList.Clear()
            actualTarget = Nothing
        End Sub

        Sub endDirectControl()
            bDirectControl = False
        End Sub

        Sub setLaser(ByVal bOn As Boolean)
            bLaserOn = bOn
        End Sub

        ''' <summary>
        ''' The MW2 gun is the one that the field defaults describe.
        ''' </summary>
        Sub mw2Mode()
            createObjects()
        End Sub

        ''' <summary>
        ''' The Ghosts .50 gun has no laser beam and fires at half the MW2 rate.
        ''' </summary>
        Sub dot50GhostsMode()
            ' Names must be set before createObjects, which reads them to spawn the parts; an
            ' empty laser name skips the laser in every later step.
            sBaseModel = "mwg_sentrygun_base"
            sPivotModel = "mwg_sentrygun_block"
            sTopPartModel = "mwg_sentrygun_head"
            sBarrelModel = "mwg_sentrygun_barrel"
            sLaserBeamModel = ""
            timeBetweenShots = 50
            createObjects()
        End Sub

        ''' <summary>
        ''' The Ghosts GL gun has no laser beam and fires grenades.
        ''' </summary>
        Sub glGhostsMode()
            sBaseModel = "mwg_sg_basegl"
            sPivotModel = "mwg_sg_blockgl"
            sTopPartModel = "mwg_sg_headgl"
            sBarrelModel = "mwg_sg_barrelgl"
            sLaserBeamModel = ""
            ' Makes createObjects spawn a grenade and switches shoot to launching it instead of
            ' firing bullets.
            bGrenadeMode = True
            createObjects()
        End Sub

        ''' <summary>
        ''' Calls remove first, so a repeated call releases earlier parts. The base is spawned first
        ''' and the others only if it exists. After a 50 ms wait all required parts are checked, and
        ''' only then is the gun listed, the helper ped created and attached, the animations
        ''' started, the mode copied from defaultMode and the gun picked up by its user. A missing
        ''' part releases everything and leaves bOk False.
        ''' </summary>
        Sub createObjects()
            remove()

            base = World.CreateObject(sBaseModel, SomeNativeCalls.getCreationPos(15))
            SomeNativeCalls.waitEx(50)

            If Not base Is Nothing Then
                pivot = World.CreateObject(sPivotModel, SomeNativeCalls.getCreationPos(15))
                topPart = World.CreateObject(sTopPartModel, SomeNativeCalls.getCreationPos(15))
                barrel = World.CreateObject(sBarrelModel, SomeNativeCalls.getCreationPos(15))
                If sLaserBeamModel <> "" Then
                    laser = World.CreateObject(sLaserBeamModel, SomeNativeCalls.getCreationPos(15))
                End If
                If bGrenadeMode Then
                    grenade = World.CreateObject("mwg_sg_grenade", SomeNativeCalls.getCreationPos(15))
                End If

                SomeNativeCalls.waitEx(50)

                If Not barrel Is Nothing AndAlso Not pivot Is Nothing AndAlso Not topPart Is Nothing _
                    AndAlso (sLaserBeamModel = "" OrElse Not laser Is Nothing) _
                    AndAlso (Not bGrenadeMode OrElse Not grenade Is Nothing) Then

                    sentryGunsList.Add(Me)

                    SomeNativeCalls.setObjectMass(base, 350, Nothing)

                    pedAux = World.CreatePed("ig_luis", SomeNativeCalls.getCreationPos(15))
                    If Not pedAux Is Nothing Then
                        pedAux.Visible = False
                        pedAux.Invincible = True
                        pedAux.MakeProofTo(True, True, True, True, True)
                        Native.Function.Call("SET_CHAR_COLLISION", pedAux, False)
                        ' The helper ped rides 0.3 below the pivot, turned 180 degrees, with its
                        ' collision off.
                        Native.Function.Call("ATTACH_PED_TO_OBJECT", pedAux, pivot, False, 0, 0, -0.3, 0, 0, False, False)
                        Native.Function.Call("SET_ROTATION_FOR_ATTACHED_PED", pedAux, 0, 0, GTA.Helper.DegreeToRadian(180))
                    End If

                    myNative.securePlayObjAnim(topPart, animSet, "lights_on", 8, 1, True, 0)
                    If sLaserBeamModel <> "" Then
                        myNative.securePlayObjAnim(laser, animSet, "laser_on", 8, 1, True, 0)
                        laser.Visible = bLaserOn
                    End If
                    attackMode = defaultMode
                    reposition(user)

                    bOk = True
                    timer100ms = Now
                Else
                    remove()
                End If

            Else
                remove()
            End If
        End Sub

        ''' <summary>
        ''' Picks the gun up: stops sounds and spin, turns off collision, hides the laser and
        ''' attaches each part at offset 1 on the carrier's Y axis, turned 180 degrees, with barrel,
        ''' top and laser tilted by -70 degrees. Setting bRepositioning stops tick from aiming or
        ''' targeting.
        ''' </summary>
        Sub reposition(ByVal p As Ped)
            user = p
            bRepositioning = True
            stopSounds()

            If myNative.isObjPlayingAnim(barrel, animSet, "spin", 2) Then myNative.securePlayObjAnim(barrel, animSet, "stop", 8, 1, False, 500)

            base.Detach()

            base.Collision = False
            barrel.Collision = False
            topPart.Collision = False
            pivot.Collision = False
            If sLaserBeamModel <> "" Then laser.Visible = False

            base.AttachToPed(user, 0, New Vector3(0, 1, 0), New Vector3(0.0F, 0.0F, GTA.Helper.DegreeToRadian(180)))
            barrel.AttachToPed(user, 0, New Vector3(0, 1, 0), New Vector3(GTA.Helper.DegreeToRadian(-70), 0, GTA.Helper.DegreeToRadian(180)))
            topPart.AttachToPed(user, 0, New Vector3(0, 1, 0), New Vector3(GTA.Helper.DegreeToRadian(-70), 0, GTA.Helper.DegreeToRadian(180)))
            If sLaserBeamModel <> "" Then laser.AttachToPed(user, 0, New Vector3(0, 1, 0), New Vector3(GTA.Helper.DegreeToRadian(-70), 0, GTA.Helper.DegreeToRadian(180)))
            pivot.AttachToPed(user, 0, New Vector3(0, 1, 0), New Vector3(0, 0, GTA.Helper.DegreeToRadian(180)))

        End Sub

        ''' <summary>
        ''' Puts all parts on the base with zero offset and rotation, and loads the grenade: hidden,
        ''' attached to the barrel, trail stopped, collision recording off and ready to fire.
        ''' </summary>
        Private Sub attachToBase()
            SomeNativeCalls.attachObjectToObject(barrel, base, Vector3.Zero, Vector3.Zero)
            SomeNativeCalls.attachObjectToObject(pivot, base, Vector3.Zero, Vector3.Zero)
            SomeNativeCalls.attachObjectToObject(topPart, base, Vector3.Zero, Vector3.Zero)
            If sLaserBeamModel <> "" Then
                SomeNativeCalls.attachObjectToObject(laser, base, Vector3.Zero, Vector3.Zero)
            End If
            If Not grenade Is Nothing Then
                grenade.Visible = False
                If grenadeFXID > 0 Then SomeNativeCalls.stopPTFX(grenadeFXID)
                SomeNativeCalls.attachObjectToObject(grenade, barrel, Vector3.Zero, Vector3.Zero)
                bGrenadeReady = True
                SomeNativeCalls.object_setRecordCollisions(grenade, False)
            End If
        End Sub

        ''' <summary>
        ''' Puts the gun down. Ground defaults come first; then, with a carrier, the gun is levelled
        ''' and left 500 ms to fall before vehicles within 10 m are polled every 50 ms for one lying
        ''' below the base and touching it, for at most 1 s or until the base moves slower than 0.1.
        ''' The landing effects play at four points 0.3 from the centre and 0.6 below it, and the
        ''' final attachment depends on whether a vehicle was found.
        ''' </summary>
        Sub setPos()
            vehToAttach = Nothing
            headingSearch = 55
            minPitch = -45

            bRepositioning = False

            base.Collision = True
            barrel.Collision = True
            topPart.Collision = True
            pivot.Collision = True

            If Not user Is Nothing Then
                base.Detach()
                attachToBase()
                Dim rot As Vector3 = base.Rotation
                rot.Y = 0
                rot.X = 0
                base.Velocity = Vector3.Zero
                base.Rotation = rot
                SomeNativeCalls.waitEx(500)
                Dim t0 As DateTime = Now()
                REM Check for car to attach first
                Do
                    Dim vehiclesFound() As Vehicle = World.GetVehicles(user.Position, 10)
                    For i As Integer = 0 To vehiclesFound.Length - 1
                        Try
                            If Not vehiclesFound(i) Is Nothing _
                                AndAlso base.Position.Z > vehiclesFound(i).Position.Z _
                                AndAlso Native.Function.Call(Of Boolean)("IS_VEHICLE_TOUCHING_OBJECT", vehiclesFound(i), base) Then
                                vehToAttach = vehiclesFound(i)
                                Exit For
                            End If
                        Catch
                        End Try
                    Next
                    SomeNativeCalls.waitEx(50)
                    If base.Velocity.Length < 0.1 Then Exit Do
                Loop While Now.Subtract(t0).TotalMilliseconds <= 1000
            End If

            SomeNativeCalls.playSoundFromObject("feet_feet_resident_run_on_metal_flex_1", base, -1)
            SomeNativeCalls.playSoundFromObject("metal_folding_table", base, -1)
            SomeNativeCalls.triggerPTFXOnObject("bang_concrete", base, New Vector3(0.3, 0.3, -0.6), New Vector3, 0.35)
            SomeNativeCalls.triggerPTFXOnObject("bang_concrete", base, New Vector3(-0.3, 0.3, -0.6), New Vector3, 0.35)
            SomeNativeCalls.triggerPTFXOnObject("bang_concrete", base, New Vector3(-0.3, -0.3, -0.6), New Vector3, 0.35)
            SomeNativeCalls.triggerPTFXOnObject("bang_concrete", base, New Vector3(0.3, -0.3, -0.6), New Vector3, 0.35)
            SomeNativeCalls.triggerPTFXOnObject("break_metal", base, New Vector3(0.3, 0.3, -0.6), New Vector3, 0.8)
            SomeNativeCalls.triggerPTFXOnObject("break_metal", base, New Vector3(-0.3, 0.3, -0.6), New Vector3, 0.8)
            SomeNativeCalls.triggerPTFXOnObject("break_metal", base, New Vector3(-0.3, -0.3, -0.6), New Vector3, 0.8)
            SomeNativeCalls.triggerPTFXOnObject("break_metal", base, New Vector3(0.3, -0.3, -0.6), New Vector3, 0.8)

            ' On the ground the base is levelled again, now after settling, so only its heading
            ' remains.
            If vehToAttach Is Nothing Then
                base.Detach()
                attachToBase()
                Dim rot As Vector3 = base.Rotation
                rot.Y = 0
                rot.X = 0
                base.Velocity = Vector3.Zero
                base.Rotation = rot
            Else
                ' The base's position in the vehicle's own space is stored so every part, and
                ' later aiming and the camera, attach at the same point; headingSearch 360 then
                ' lets the gun aim all around.
                vehAttachOffset = vehToAttach.GetOffset(base.GetOffsetPosition(Vector3.Zero))
                base.Detach()
                base.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                barrel.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                pivot.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                topPart.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                If sLaserBeamModel <> "" Then
                    laser.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                End If
                If Not grenade Is Nothing Then
                    grenade.Visible = False
                    grenade.AttachToVehicle(vehToAttach, vehAttachOffset, Vector3.Zero)
                    bGrenadeReady = True
                    SomeNativeCalls.object_setRecordCollisions(grenade, False)
                End If
                attachDir = Vector3.Zero

                headingSearch = 360
                minPitch = -25

                SomeNativeCalls.playSoundFromPos("f5_random_main_metal_collisions", base.Position + Vector3.WorldDown * 10, -1)
            End If

            If sLaserBeamModel <> "" Then
                laser.Visible = True
            End If
        End Sub

        ''' <summary>
        ''' Called every 10 ms. A carried gun is only made translucent. A placed one runs grenade
        ''' flight every tick, housekeeping on 100 ms steps, then aiming unless broken or away. Any
        ''' exception anywhere in it removes the gun.
        ''' </summary>
        Public Sub tick()
            Try
                If (bRepositioning) Then
                    Native.Function.Call("SET_OBJECT_ALPHA", base, 150)
                    Native.Function.Call("SET_OBJECT_ALPHA", barrel, 150)
                    Native.Function.Call("SET_OBJECT_ALPHA", topPart, 150)
                    Native.Function.Call("SET_OBJECT_ALPHA", pivot, 150)
                    Exit Sub
                End If
                ' If reading the target's Health throws, the catch drops the target.
                If Not actualTarget Is Nothing Then
                    Try
                        If actualTarget.Health < 0 Then

                        End If
                    Catch ex As Exception
                        actualTarget = Nothing
                    End Try
                End If

                grenadeTick()
                If (Now.Subtract(timer100ms).TotalMilliseconds > 100) Then
                    timer100ms = Now
                    timeCounter += 100

                    ' The helper ped is re-hidden and re-protected on every 100 ms step while the
                    ' gun is near.
                    If Not bAway AndAlso Not pedAux Is Nothing Then
                        pedAux.Visible = False
                        pedAux.Invincible = True
                        pedAux.MakeProofTo(True, True, True, True, True)
                        pedAux.CancelAmbientSpeech()
                    End If
                    If Not bAway AndAlso Not myNative.isObjPlayingAnim(topPart, animSet, "lights_on", 2) Then _
                                    myNative.securePlayObjAnim(topPart, animSet, "lights_on", 8, 1, True, 0)
                    If Not bAway AndAlso sLaserBeamModel <> "" AndAlso Not myNative.isObjPlayingAnim(laser, animSet, "laser_on", 2) Then _
                                    myNative.securePlayObjAnim(laser, animSet, "laser_on", 8, 1, True, 0)
                    If sLaserBeamModel <> "" AndAlso Not laser Is Nothing Then
                        laser.Visible = bLaserOn
                    End If

                    ' Once a second: the break check, the target sight check and a fresh copy of
                    ' the shared scan.
                    If Not bDirectControl AndAlso Not bAway AndAlso Not broken AndAlso timeCounter Mod 1000 = 0 Then
                        ' A ground gun breaks when tilted more than 70 on X or Y; a mounted one
                        ' when its vehicle is upside down and sits lower above the ground than the
                        ' model's height, e.g. a vehicle 1.5 tall whose origin is 1.2 above
                        ' ground.
                        If vehToAttach Is Nothing AndAlso (Math.Abs(base.Rotation.X) > 70 OrElse Math.Abs(base.Rotation.Y) > 70) _
                          OrElse Not vehToAttach Is Nothing AndAlso vehToAttach.isUpsideDown AndAlso (vehToAttach.Position.Z - SomeNativeCalls.getGroundPos(vehToAttach.Position, False).Z < vehToAttach.Model.GetDimensions.Z) Then
                            break()
                            Exit Sub
                        End If

                        ' The current target is kept only while the helper ped can still see it.
                        If Not actualTarget Is Nothing AndAlso Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR", pedAux, actualTarget) Then
                            'nothing to do
                        Else
                            actualTarget = Nothing
                        End If

                        pedsAroundList.Clear()
                        enemiesList.Clear()
                        ' The helper ped and protected peds are removed from the copy; a ped whose
                        ' check throws is left in.
                        getPedsAroundList(base.Position, pedsAroundList)
                        For x As Int32 = pedsAroundList.Count - 1 To 0 Step -1
                            Try
                                If pedsAroundList(x) = pedAux OrElse protectedPeds.Contains(pedsAroundList(x)) Then
                                    pedsAroundList.RemoveAt(x)
                                End If
                            Catch
                            End Try
                        Next
                    End If

                    ' Called on every 100 ms step, but it rebuilds only on multiples of 500.
                    If Not bDirectControl AndAlso Not broken AndAlso Not bAway Then reloadEnemiesTick()

                    ' Every 5 s: bAway is reassessed, a broken gun sparks and stops here, and
                    ' ignorePed is cleared so a skipped ped can be targeted again.
                    If timeCounter >= 5000 Then
                        timeCounter = 0
                        bAway = (base.Position.DistanceTo(Game.CurrentCamera.Position) > 100.0 AndAlso Not myNative.isCoordVisible(base.Position, 1, True))
                        If broken Then
                            SomeNativeCalls.triggerPTFXOnObject("dest_sparking_wires", topPart, Vector3.Zero, Vector3.Zero, 0.8)
                            Exit Sub
                        End If
                        ignorePed = Nothing
                        timerAttackingSamePed = Now
                    End If

                    ' Every 200 ms a candidate must be alive, not ignored, seen by the helper ped
                    ' and within headingSearch of the base's heading. linePos is built along the
                    ' direction to the ped itself, so lineDist is about zero and Exit For takes
                    ' the first passing ped in enemiesList order.
                    If Not bDirectControl AndAlso Not broken AndAlso Not bAway AndAlso timeCounter Mod 200 = 0 Then
                        Dim theEnemy As Ped = Nothing

                        Dim closestDist As Double = 1000 'arbitrary high value

                        'Here we are searching for the closest
                        'enemy Ped (within cone)
                        For Each p As Ped In enemiesList
                            Try
                                If Not p Is Nothing AndAlso p <> ignorePed And p.Health >= 0 _
                                AndAlso Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR", pedAux, p) _
                                    AndAlso Math.Abs(SomeNativeCalls.headingDiff(GTA.Helper.DirectionToHeading(Vector3.Normalize(p.Position - barrel.GetOffsetPosition(Vector3.Zero))),
                                    GTA.Helper.DirectionToHeading(GTA.Helper.RotationToDirection(getBaseRotation())))) < headingSearch Then

                                    Dim pedDir As Vector3 = Vector3.Normalize(p.Position - barrel.GetOffsetPosition(Vector3.Zero))
                                    Dim linePos As Vector3 = barrel.GetOffsetPosition(Vector3.Zero) + pedDir * p.Position.DistanceTo(barrel.GetOffsetPosition(Vector3.Zero))
                                    Dim lineDist As Double = linePos.DistanceTo(p.Position)
                                    If lineDist < closestDist Then
                                        theEnemy = p
                                        closestDist = lineDist
                                        Exit For
                                    End If
                                End If
                            Catch
                            End Try
                        Next

                        ' A new target restarts the same-target timer; a target kept for over 5 s
                        ' is dropped and ignored until the next 5 s step; no candidate also
                        ' restarts the timer.
                        If Not theEnemy Is Nothing Then
                            If actualTarget <> theEnemy Then
                                timerAttackingSamePed = Now
                            Else
                                If Now.Subtract(timerAttackingSamePed).TotalMilliseconds > 5000 Then
                                    timerAttackingSamePed = Now
                                    ignorePed = theEnemy
                                    theEnemy = Nothing
                                End If
                            End If

                            If Not theEnemy Is Nothing Then
                                If Not targetBlip Is Nothing Then
                                    Try
                                        targetBlip.Delete()
                                    Catch
                                    End Try
                                    targetBlip = Nothing
                                End If
                            End If

                            actualTarget = theEnemy
                        Else
                            timerAttackingSamePed = Now
                        End If

                    End If
                End If

                If broken OrElse bAway Then Exit Sub

                ' A change in attachDir's length above 0.008 per tick counts as turning and starts
                ' the turn hum; otherwise a started hum is stopped.
                Dim oldAttachDir As Vector3 = attachDir

                aimingTick()

                If Math.Abs(oldAttachDir.Length - attachDir.Length) > 0.008 Then
                    If turnSoundID > -1 AndAlso Not stopTurnSound Then
                        SomeNativeCalls.playSoundFromObject("transformer_hum", base, turnSoundID)
                        stopTurnSound = True
                    End If
                Else
                    If stopTurnSound AndAlso turnSoundID > -1 Then
                        stopTurnSound = False
                        SomeNativeCalls.stopSound(turnSoundID)
                    End If
                End If

            Catch ex As Exception
                remove()
            End Try
        End Sub

        ''' <summary>
        ''' Runs every tick while a fired grenade is detached and not yet reloaded, pushing it along
        ''' grenadeShootDir on each tick without an end condition. Flight ends on a recorded
        ''' collision, after 1000 ms, or within 1 s of the last explosion, but never within 8 m of
        ''' the base, where only collision recording is reset. On ending, the grenade is reattached
        ''' at the current aim, hidden and made ready, and an explosion of size 0.5 is added at its
        ''' last position.
        ''' </summary>
        Private Sub grenadeTick()
            If bGrenadeMode AndAlso Not bGrenadeReady AndAlso Not grenade.isAttachedSomewhere Then
                If SomeNativeCalls.object_hasCollided(grenade) OrElse Now.Subtract(grenadeTimeOut).TotalMilliseconds > 1000 OrElse (Now.Subtract(timerWaitShootGrenadeAgain).TotalMilliseconds < 1000) Then
                    Dim grenadePos As Vector3 = grenade.Position
                    If grenadePos.DistanceTo(base.Position) < 8 Then
                        SomeNativeCalls.object_setRecordCollisions(grenade, False)
                        SomeNativeCalls.object_setRecordCollisions(grenade, True)
                        Exit Sub
                    End If
                    Dim Rot As Vector3 = attachDir
                    Rot.X = GTA.Helper.RadianToDegree(Rot.X)
                    Rot.Y = GTA.Helper.RadianToDegree(Rot.Y)
                    Rot.Z = GTA.Helper.RadianToDegree(Rot.Z)
                    If Not vehToAttach Is Nothing Then
                        grenade.AttachToVehicle(vehToAttach, vehAttachOffset, Rot)
                    Else
                        SomeNativeCalls.attachObjectToObject(grenade, base, Vector3.Zero, Rot)
                    End If
                    grenade.Visible = False
                    If grenadeFXID > 0 Then SomeNativeCalls.stopPTFX(grenadeFXID)
                    bGrenadeReady = True
                    World.AddExplosion(grenadePos, CType(2, ExplosionType), 0.5, True, False, 0.3)
                    timerWaitShootGrenadeAgain = Now
                Else
                    grenade.ApplyForce(grenadeShootDir)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every 500 ms, rebuilds enemiesList from pedsAroundList. A ped counts if it is alive or
        ''' injured but not fatally, not ignored, not protected and not any gun's helper ped.
        ''' Attack-all adds every such ped; attack-cops adds cops and sends other peds through the
        ''' enemies-only checks. Those run per protected ped: the player is wanted and the ped is a
        ''' cop, ARE_ENEMY_PEDS_IN_AREA holds for a 2.0 area at the ped, or the ped damaged the
        ''' protected ped. A ped can be added once per matching protected ped.
        ''' </summary>
        Private Sub reloadEnemiesTick()
            If Not bAway AndAlso Not broken AndAlso timeCounter Mod 500 = 0 Then

                enemiesList.Clear()

                Dim bHelperPed As Boolean = False
                Dim bNotProtected As Boolean

                For Each p As Ped In pedsAroundList
                    Try
                        If Not p Is Nothing AndAlso p <> ignorePed _
                          AndAlso (p.Health >= 0 OrElse (p.isInjured AndAlso Not Native.Function.Call(Of Boolean)("IS_CHAR_FATALLY_INJURED", p))) _
                          AndAlso Not protectedPeds.Contains(p) Then
                            bHelperPed = False
                            For Each theSG As TSentryGun In sentryGunsList
                                If theSG.pedAux = p Then
                                    bHelperPed = True
                                End If
                            Next
                            If bHelperPed Then
                                Continue For
                            End If
                            If attackMode = TAttackMode.attackEverythingThatMoves Then
                                bNotProtected = True
                                For Each playerFriend As Ped In protectedPeds
                                    If playerFriend = p Then
                                        bNotProtected = False
                                        Exit For
                                    End If
                                Next
                                If bNotProtected Then
                                    enemiesList.Add(p)
                                End If
                            ElseIf attackMode = TAttackMode.attackCops AndAlso p.PedType = PedType.Cop Then
                                enemiesList.Add(p)
                            Else
                                For Each playerFriend As Ped In protectedPeds
                                    If playerFriend = GTA.Game.LocalPlayer.Character AndAlso myNative.getWantedLevel > 0 AndAlso p.PedType = PedType.Cop Then
                                        enemiesList.Add(p)
                                    ElseIf Native.Function.Call(Of Boolean)("ARE_ENEMY_PEDS_IN_AREA", playerFriend, p.Position.X, p.Position.Y, p.Position.Z, 2.0) Then
                                        enemiesList.Add(p)
                                    ElseIf Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_DAMAGED_BY_CHAR", playerFriend, p) Then
                                        Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", playerFriend)
                                        enemiesList.Add(p)
                                    End If

                                Next
                            End If
                        End If
                    Catch
                    End Try
                Next

            End If
        End Sub

        ''' <summary>
        ''' With a target or under direct control: spin the barrel up, pick an aim point and, if it
        ''' lies within headingSearch of the base, ease the parts toward it and fire automatically
        ''' once the barrel is close enough. A target outside the cone or dead is dropped. With
        ''' neither, a bullet gun keeps firing for 1 s, then spins down and sweeps back and forth.
        ''' </summary>
        Sub aimingTick()
            If Not actualTarget Is Nothing OrElse bDirectControl Then

                Try
                    If Not bGrenadeMode Then
                        ' The start animation runs first; past 95 percent it is replaced by the
                        ' looping spin, whose speed follows the fire rate.
                        If Not myNative.isObjPlayingAnim(barrel, animSet, "spin", 2) Then
                            If Not myNative.isObjPlayingAnim(barrel, animSet, "start", 2) Then
                                myNative.securePlayObjAnim(barrel, animSet, "start", 8, 1, False, 500)
                            ElseIf myNative.getObjAnimCurrentTime(barrel, animSet, "start") > 0.95 Then
                                myNative.securePlayObjAnim(barrel, animSet, "spin", 8, 2, True, 0)
                            End If
                        Else
                            If Not stopSpinSound Then
                                If spinSoundID = -1 Then
                                    spinSoundID = SomeNativeCalls.getSoundID()
                                End If
                                If spinSoundID > -1 AndAlso Not stopSpinSound Then
                                    SomeNativeCalls.playSoundFromObject(spinSound, base, spinSoundID)
                                    stopSpinSound = True
                                End If
                            End If
                            myNative.setObjAnimSpeed(barrel, animSet, "spin", (25.0 / timeBetweenShots))
                            bStopSpinAnim = True
                        End If
                    End If
                    REM We should get the target position engaged and its distance
                    Dim targetPos As Vector3
                    If Not actualTarget Is Nothing Then
                        ' The aim point is bone 417 lowered by 0.01 to 0.15, so shots spread a
                        ' little; under direct control it is 10 ahead of the camera and 1 up,
                        ' marked with a crosshair.
                        targetPos = actualTarget.GetBonePosition(CType(417, Bone))
                        targetPos += Vector3.WorldDown * Max(0.01, (0.15 * myRandom.NextDouble))
                    ElseIf bDirectControl Then
                        targetPos = Game.CurrentCamera.Position + Game.CurrentCamera.Direction * 10 + Vector3.WorldUp
                        myNative.drawGameCrosshair(myNative.CoordToScreen(targetPos), 1, Color.White)
                    End If

                    Dim pedDirAngleDiff As Double = Math.Abs(SomeNativeCalls.headingDiff(GTA.Helper.DirectionToHeading(Vector3.Normalize(targetPos - base.GetOffsetPosition(Vector3.Zero))),
                        GTA.Helper.DirectionToHeading(GTA.Helper.RotationToDirection(getBaseRotation()))))
                    If ((Not actualTarget Is Nothing AndAlso actualTarget.Health >= 0) _
                        OrElse bDirectControl) _
                        AndAlso pedDirAngleDiff < headingSearch Then
                        Dim targetDir As Vector3 = GTA.Helper.DirectionToRotation(Vector3.Normalize(targetPos - barrel.GetOffsetPosition(Vector3.Zero)), 0)

                        ' When the base is pitched by more than 1 degree, the target pitch is
                        ' corrected by the height difference and by the barrel's and the base's or
                        ' vehicle's pitch.
                        If Math.Abs(getBaseRotation.X) > 1 Then
                            If Not vehToAttach Is Nothing Then
                                targetDir.Y += vehToAttach.Rotation.Y
                                targetDir.X += targetPos.Z - barrel.GetOffsetPosition(Vector3.Zero).Z - getBarrelRotation.X + vehToAttach.Rotation.X
                            Else
                                targetDir.X += targetPos.Z - barrel.GetOffsetPosition(Vector3.Zero).Z - getBarrelRotation.X - getBaseRotation.X
                            End If

                        End If

                        ' Angles are converted to radians, with pitch negated, before the base
                        ' rotation is subtracted.
                        targetDir.X = GTA.Helper.DegreeToRadian(targetDir.X) * -1
                        If vehToAttach Is Nothing Then targetDir.Y = GTA.Helper.DegreeToRadian(targetDir.Y)
                        targetDir.Z = GTA.Helper.DegreeToRadian(targetDir.Z)

                        Dim myDirNow As Vector3 = getBaseRotation()
                        myDirNow.X = GTA.Helper.DegreeToRadian(myDirNow.X)
                        myDirNow.Y = GTA.Helper.DegreeToRadian(myDirNow.Y)
                        myDirNow.Z = GTA.Helper.DegreeToRadian(myDirNow.Z)

                        REM To express direction relative to base direction
                        targetDir -= myDirNow

                        ' With factors this small the turret closes the gap over many ticks rather
                        ' than snapping to the target.
                        attachDir.X = SomeNativeCalls.Lerp(attachDir.X, targetDir.X, 0.03, 0)
                        If vehToAttach Is Nothing Then
                            attachDir.Y = 0
                        End If
                        attachDir.Z = SomeNativeCalls.Lerp(attachDir.Z, targetDir.Z, 0.04, 0)

                        If Not vehToAttach Is Nothing Then
                            barrel.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                            topPart.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                            If sLaserBeamModel <> "" Then laser.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                            ' The pivot gets the same rotation without pitch, so it turns only
                            ' horizontally under the tilting top and barrel.
                            Dim pivotDir As Vector3 = attachDir
                            pivotDir.X = 0
                            pivot.AttachToVehicle(vehToAttach, vehAttachOffset, pivotDir)
                        Else
                            SomeNativeCalls.attachObjectToObject(barrel, base, Vector3.Zero, attachDir)
                            SomeNativeCalls.attachObjectToObject(topPart, base, Vector3.Zero, attachDir)
                            If sLaserBeamModel <> "" Then SomeNativeCalls.attachObjectToObject(laser, base, Vector3.Zero, attachDir)
                            Dim pivotDir As Vector3 = attachDir
                            pivotDir.X = 0
                            SomeNativeCalls.attachObjectToObject(pivot, base, Vector3.Zero, pivotDir)
                        End If

                        turnOffset = 0

                        ' Automatic fire needs the barrel heading within 15 degrees of the target,
                        ' or within 1 for the grenade launcher; under direct control firing comes
                        ' only from the attack key in general_tick.
                        If Not bDirectControl Then
                            Dim pedBarrelDirAngleDiff As Double = Math.Abs(SomeNativeCalls.headingDiff(GTA.Helper.DirectionToHeading(Vector3.Normalize(targetPos - barrel.GetOffsetPosition(Vector3.Zero))), _
                                                                                        GTA.Helper.DirectionToHeading(GTA.Helper.RotationToDirection(getBarrelRotation()))))
                            If Math.Abs(pedBarrelDirAngleDiff - headingSearch) < 1 Then 'The gun is a bit lerping behind
                                pedBarrelDirAngleDiff = 0
                            End If

                            If (Not bGrenadeMode AndAlso pedBarrelDirAngleDiff < 15) _
                                OrElse (bGrenadeMode AndAlso pedBarrelDirAngleDiff < 1) Then
                                shoot()
                            End If
                        End If
                    Else
                        ' Losing a target starts the 1 s keep-firing window, and a dead target
                        ' raises wantedLevel by 0.1.
                        If Not actualTarget Is Nothing Then
                            timerKeepShooting = Now()
                            If actualTarget.Health < 0 Then
                                wantedLevel += 0.1
                            End If
                            actualTarget = Nothing
                        End If
                    End If
                Catch ex As Exception
                End Try
            Else
                ' Bullet guns keep firing for 1 s after losing a target; grenade guns do not.
                If Not bGrenadeMode AndAlso (Now.Subtract(timerKeepShooting).TotalMilliseconds < 1000) Then
                    shoot()
                Else
                    If bStopSpinAnim Then
                        bStopSpinAnim = False
                        myNative.securePlayObjAnim(barrel, animSet, "stop", 8, 1, False, 500)
                    End If
                    If stopSpinSound Then
                        stopSpinSound = False
                        If spinSoundID > -1 Then
                            SomeNativeCalls.stopSound(spinSoundID)
                        End If
                    End If
                    ' The sweep moves 0.5 degrees per call and reverses past headingSearch: with
                    ' 55 it turns from 0 to past 55 in about 111 calls, then back toward -55.
                    ' basicDir uses the value from before this call's step.
                    Dim basicDir As Vector3 = Vector3.Zero
                    basicDir.Z += turnOffset
                    turnOffset += turnCoef * 0.5
                    If turnOffset > headingSearch Then
                        turnCoef = -1
                    ElseIf turnOffset < headingSearch * -1 Then
                        turnCoef = 1
                    End If

                    If Not vehToAttach Is Nothing Then
                        ' On a vehicle the pitch target comes from the height difference between a
                        ' point behind the barrel and its origin, doubled.
                        basicDir.X += GTA.Helper.RadianToDegree(barrel.GetOffsetPosition(Vector3.RelativeBack).Z - barrel.GetOffsetPosition(Vector3.Zero).Z) * 2
                    End If

                    basicDir.X = GTA.Helper.DegreeToRadian(basicDir.X)
                    basicDir.Y = 0
                    basicDir.Z = GTA.Helper.DegreeToRadian(basicDir.Z)

                    ' The very small factors make the idle return slow, especially in pitch.
                    attachDir.X = SomeNativeCalls.Lerp(attachDir.X, basicDir.X, 0.001, 0)
                    attachDir.Y = SomeNativeCalls.Lerp(attachDir.Y, basicDir.Y, 0.01, 0)
                    attachDir.Z = SomeNativeCalls.Lerp(attachDir.Z, basicDir.Z, 0.01, 0)

                    If Not vehToAttach Is Nothing Then
                        barrel.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                        topPart.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                        If sLaserBeamModel <> "" Then laser.AttachToVehicle(vehToAttach, vehAttachOffset, attachDir)
                        Dim pivotDir As Vector3 = attachDir
                        pivotDir.X = 0
                        pivot.AttachToVehicle(vehToAttach, vehAttachOffset, pivotDir)
                    Else
                        SomeNativeCalls.attachObjectToObject(barrel, base, Vector3.Zero, attachDir)
                        SomeNativeCalls.attachObjectToObject(topPart, base, Vector3.Zero, attachDir)
                        If sLaserBeamModel <> "" Then SomeNativeCalls.attachObjectToObject(laser, base, Vector3.Zero, attachDir)
                        Dim pivotDir As Vector3 = attachDir
                        pivotDir.X = 0
                        SomeNativeCalls.attachObjectToObject(pivot, base, Vector3.Zero, pivotDir)
                    End If

                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns False if the grenade is not loaded or the last shot is more recent than
        ''' timeBetweenShots; otherwise fires and returns True. Sound, muzzle effects, light and
        ''' scaring happen on every shot; bullet guns fire one bullet 100 along the barrel, and the
        ''' launcher sends the grenade off.
        ''' </summary>
        Public Function shoot() As Boolean
            If bGrenadeMode AndAlso Not bGrenadeReady Then
                Return False
            End If

            If Now.Subtract(timerWaitShootAgain).TotalMilliseconds > timeBetweenShots Then
                timerWaitShootAgain = Now

                SomeNativeCalls.playSoundFromObject(shootSound, barrel, -1)
                SomeNativeCalls.triggerPTFXOnObjectBone(muzzleFX, barrel, 2, Vector3.Zero, muzRot, muzSize)
                SomeNativeCalls.triggerPTFXOnObjectBone(muzzleFXAux, barrel, 2, Vector3.Zero, muzAuxRot, muzAuxSize)
                ' The model's back axis is its firing direction, as getBarrelRotation also uses
                ' RelativeBack; the muzzle point is 0.65 along it and 0.15 up from the top part.
                Dim muzzlePos As Vector3 = topPart.GetOffsetPosition(Vector3.RelativeBack * 0.65 + Vector3.RelativeTop * 0.15)
                Native.Function.Call("DRAW_LIGHT_WITH_RANGE", muzzlePos.X, muzzlePos.Y, muzzlePos.Z, 255, 225, 75, 3.5 * lightMultiplier, 30.0 * lightMultiplier)
                If Not bGrenadeMode Then
                    Dim targetPos As Vector3 = muzzlePos + GTA.Helper.RotationToDirection(getBarrelRotation) * 100.0
                    Native.Function.Call("FIRE_SINGLE_BULLET", muzzlePos.X, muzzlePos.Y, muzzlePos.Z, targetPos.X, targetPos.Y, targetPos.Z, damage)
                    SomeNativeCalls.triggerPTFXOnObjectBone("wpn_bullet_trace", barrel, 2, Vector3.Zero, New Vector3(90, 0, 0), 0.5 * 10)
                End If
                If bGrenadeMode Then
                    grenadeTimeOut = Now
                    grenadeFXID = SomeNativeCalls.startPTFXOnObject("shot_directed_steam", grenade, Vector3.Zero, New Vector3(0, 0, 90), 0.25)
                    grenade.Detach()
                    ' grenadeShootDir is kept so grenadeTick can push the grenade along the barrel
                    ' on each tick, with 3 upward added at launch. Collision recording is reset so
                    ' only collisions after launch end the flight.
                    grenadeShootDir = GTA.Helper.RotationToDirection(getBarrelRotation) * 50
                    grenade.ApplyForce(grenadeShootDir + Vector3.WorldUp * 3)
                    grenade.Visible = True
                    bGrenadeReady = False
                    SomeNativeCalls.object_setRecordCollisions(grenade, False)
                    SomeNativeCalls.object_setRecordCollisions(grenade, True)
                End If

                ' Every gun's helper ped is collected and passed to scarePeds with a 30 radius and
                ' Floor(wantedLevel), so a level of 2.5 gives 2.
                Dim helperPeds As New List(Of Ped)
                For Each theSG As TSentryGun In sentryGunsList
                    helperPeds.Add(theSG.pedAux)
                Next
                myNative.scarePeds(base.Position, 30, CShort(Floor(wantedLevel)), helperPeds, False)

                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' On the ground the top part drops onto the base through a physical attachment and the
        ''' barrel stays on the top part; on a vehicle all parts come loose with the barrel still on
        ''' the top part. broken stops targeting and aiming from then on.
        ''' </summary>
        Private Sub break()
            broken = True

            stopSounds()

            myNative.securePlayObjAnim(barrel, animSet, "stop", 8, 1, False, 500)

            If vehToAttach Is Nothing Then

                topPart.Detach()
                SomeNativeCalls.waitEx(50)
                Native.Function.Call("ATTACH_OBJECT_TO_OBJECT_PHYSICALLY", topPart, base, True, 0, 0, 0, 0, 0, 0, 0, 0, 0)
                barrel.Detach()
                SomeNativeCalls.attachObjectToObject(barrel, topPart, Vector3.Zero, Vector3.Zero)
            Else
                base.Detach()
                pivot.Detach()
                topPart.Detach()
                barrel.Detach()

                SomeNativeCalls.attachObjectToObject(barrel, topPart, Vector3.Zero, Vector3.Zero)

            End If
            SomeNativeCalls.triggerPTFXOnObject("dest_sparking_wires", topPart, Vector3.Zero, Vector3.Zero, 0.8)

        End Sub

        ''' <summary>
        ''' Stops both sounds but leaves the IDs and flags as they are.
        ''' </summary>
        Private Sub stopSounds()
            If spinSoundID > -1 Then
                SomeNativeCalls.stopSound(spinSoundID)
            End If
            If turnSoundID > -1 Then
                SomeNativeCalls.stopSound(turnSoundID)
            End If
        End Sub

        ''' <summary>
        ''' Yaw and pitch of the barrel's back axis in world terms, with roll 0; getBaseRotation
        ''' does the same for the base.
        ''' </summary>
        Public Function getBarrelRotation() As Vector3
            getBarrelRotation = GTA.Helper.DirectionToRotation(Vector3.Normalize(barrel.GetOffsetPosition(Vector3.RelativeBack) - barrel.GetOffsetPosition(Vector3.Zero)), 0)
        End Function

        Private Function getBaseRotation() As Vector3
            getBaseRotation = GTA.Helper.DirectionToRotation(Vector3.Normalize(base.GetOffsetPosition(Vector3.RelativeBack) - base.GetOffsetPosition(Vector3.Zero)), 0)
        End Function

        ''' <summary>
        ''' Releases the part objects and the grenade, deletes the helper ped and takes the gun out
        ''' of sentryGunsList. It is safe to call when some parts were never created.
        ''' </summary>
        Public Sub remove()
            stopSounds()
            Try
                ' The stop animation is tried inside its own Try, so a barrel that no longer
                ' exists only skips it.
                If Not barrel Is Nothing Then myNative.securePlayObjAnim(barrel, animSet, "stop", 8, 1, False, 500)
            Catch
            End Try
            myNative.NoLongerNeededSafely(barrel, True)
            myNative.NoLongerNeededSafely(pivot, True)
            myNative.NoLongerNeededSafely(topPart, True)
            myNative.NoLongerNeededSafely(base, True)
            If Not laser Is Nothing Then
                myNative.NoLongerNeededSafely(laser, True)
            End If
            myNative.NoLongerNeededSafely(grenade, True)
            Try
                If Not pedAux Is Nothing Then pedAux.Delete()
            Catch
            End Try
            ' Taking the gun off the list ends its ticks from general_tick.
            If sentryGunsList.Contains(Me) Then
                sentryGunsList.Remove(Me)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Cached ped scan around a fixed point with radius 45, shared by every gun within 35 m of it.
    ''' getPedsAroundList creates it and general_tick reloads it each second while any gun exists;
    ''' null peds, dead peds (negative Health) and peds whose checks throw are skipped.
    ''' </summary>
    Private Class TPedsAround
        Public pedsAround As New List(Of Ped)
        Public position As Vector3

        Public Sub New(ByVal pos As Vector3)
            position = pos
            tpedsAroundList.Add(Me)
        End Sub

        Public Sub reloadList()
            pedsAround.Clear()
            Dim pedsFound() As Ped = World.GetPeds(position, 45)
            For i As Integer = 0 To pedsFound.Length - 1
                Try
                    If pedsFound(i) Is Nothing OrElse pedsFound(i).Health < 0 Then Continue For
                    pedsAround.Add(pedsFound(i))
                Catch
                End Try
            Next
        End Sub
    End Class

End Class
