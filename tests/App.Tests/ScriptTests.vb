Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' What the player can do with the script, each tried through the host's typed lines.
''' </summary>
Public Class ScriptTests

    <Fact>
    Public Sub loadsRegistersAndWritesItsDefaults()
        Dim g As New TGame()
        Assert.Contains("MW2 Sentry Gun mod v1.0 by Sam Doe, Lee Roe & Kim Poe", g.printed())
        Assert.Contains("mod menu: added MW2 Sentry Gun", g.printed())
        Assert.True(Directory.Exists(Path.Combine(g.folder, "MW2 Sentry Gun files")))
        Assert.Contains("hkInteract=E", g.settingsFile())
        Assert.True(File.Exists(Path.Combine(g.folder, "common", "data", "clothes.ide")))
    End Sub

    <Fact>
    Public Sub runsInPartyAndLanModeButRefusesOtherNetworkSessions()
        Assert.Contains("mod menu: added", New TGame(network:="party").printed())
        Assert.Contains("mod menu: added", New TGame(network:="lan").printed())
        Dim g As New TGame(network:="on")
        Assert.Contains("You can't use this script in multiplayer because this is considered cheating.", g.printed())
        Assert.DoesNotContain("mod menu: added", g.printed())
        ' Neither the mod menu command nor the console command draws the menu in this session.
        Assert.DoesNotContain("COD Sentry guns", g.play("modmenu menu", "console mw2sg", "key Return", "wait 100"))
    End Sub

    <Fact>
    Public Sub mainMenuOpensMovesChoosesAndCloses()
        Dim g As New TGame()
        Dim shown As String = g.play("modmenu menu", "wait 50")
        ' The leading "> " marks the highlighted item, which is the first item when the menu is
        ' first opened.
        For Each item As String In {"COD Sentry guns", "> Create MW2 Sentry Gun", "  Create COD Ghosts .50 Sentry Gun", "  Create COD Ghosts GL Sentry Gun", "  Close"}
            Assert.Contains(item, shown)
        Next
        Assert.Contains("> Create COD Ghosts .50 Sentry Gun", g.play("key Down", "wait 50"))
        ' Earlier frames in the output still show the menu, so only the last drawn frame tells
        ' whether Back closed it.
        Assert.DoesNotContain("COD Sentry guns", g.lastFrame(g.play("key Back", "wait 50")))
        g.play("modmenu menu", "wait 50")
        Assert.DoesNotContain("COD Sentry guns", g.lastFrame(g.play("modmenu closemenu", "wait 50")))
        ' Three Downs from the first item reach Close, so Return closes the menu without creating
        ' anything, and no model starting with mw is left in the world.
        Assert.DoesNotContain("COD Sentry guns", g.lastFrame(g.play("modmenu menu", "key Down", "key Down", "key Down", "key Return", "wait 50")))
        Assert.Equal("", g.thing("mw\w+"))
        ' The game's own accept control chooses the highlighted item as Return does.
        g.play("modmenu menu", "key Up", "key Up", "gamekey NavEnter on", "wait 100")
        ' The new .50 gun is carried by the player, which shows the accept control ran the
        ' highlighted item.
        Assert.Contains("parent ped #0", g.thing("mwg_sentrygun_base"))
    End Sub

    <Fact>
    Public Sub createsEachTypeOfGunCarriedAndSavesTheType()
        ' One model list per gun type, in menu order; the first model of each list is the base,
        ' whose parent is checked below.
        Dim models()() As String = {New String() {"mw2_sentrygun_base", "mw2_sentrygun_pivot1", "mw2_sentrygun_top", "mw2_sentrygun_barrel", "mw2_sentrygun_lb"},
                                   New String() {"mwg_sentrygun_base", "mwg_sentrygun_block", "mwg_sentrygun_head", "mwg_sentrygun_barrel"},
                                   New String() {"mwg_sg_basegl", "mwg_sg_blockgl", "mwg_sg_headgl", "mwg_sg_barrelgl", "mwg_sg_grenade"}}
        For type As Integer = 1 To 3
            Dim g As New TGame()
            g.play("modmenu menu")
            ' The loop runs type - 1 times, so type 1 needs no Down and type 3 needs two.
            For i As Integer = 2 To type
                g.play("key Down")
            Next
            g.play("key Return", "wait 100")
            For Each model As String In models(type - 1)
                Assert.NotEqual("", g.thing(model))
            Next
            Assert.Contains("parent ped #0", g.thing(models(type - 1)(0)))
            ' Creating a gun stores its type as lastTypeCreated in the settings file.
            Assert.Contains("lastTypeCreated=" & type, g.settingsFile())
        Next
    End Sub

    <Fact>
    Public Sub createHotkeyMakesTheTypeLastCreatedOnceTheSettingsNameIt()
        Dim g As New TGame()
        g.play("key F5", "wait 100")
        ' With the default settings, F5 creates no gun.
        Assert.Equal("", g.thing("mw\w+"))
        ' These settings bind F5 to creation and name type 3 as the last created, so F5 makes a GL
        ' gun carried by the player.
        g = New TGame("[general]" & vbLf & "lastTypeCreated=3" & vbLf & "[hotkeys]" & vbLf & "hkCreateSentryGun=F5" & vbLf)
        g.play("key F5", "wait 100")
        Assert.Contains("parent ped #0", g.thing("mwg_sg_basegl"))
    End Sub

    <Fact>
    Public Sub carriedGunIsFoldedHalfTransparentWithTheBagAndPlacedWithE()
        Dim g As New TGame()
        Dim carrying As String = g.play("modmenu menu", "key Return", "wait 300")
        ' While carried, object #2 is drawn at alpha 150, and the hint to place it is shown.
        Assert.Contains("SET_OBJECT_ALPHA(object #2, 150)", carrying)
        Assert.Contains("Press E to set the Sentry Gun in this position...", carrying)
        Assert.Contains("SET_CHAR_COMPONENT_VARIATION(ped #0, 3, 3, 0)", carrying)
        ' The carried barrel is pitched to -70 while it hangs from the player at (0, 1, 0).
        Assert.Contains("at (0.00, 1.00, 0.00) rotation (-70.00, 0.00, -180.00) parent ped #0", g.thing("mw2_sentrygun_barrel"))
        ' Placing with E switches component 3 of the player from variation 3 back to 0.
        Assert.Contains("SET_CHAR_COMPONENT_VARIATION(ped #0, 3, 0, 0)", g.play("key E", "wait 300"))
        ' The placed base stands free at (0, 1, 0), turned 180 to face away from the player.
        Assert.Contains("at (0.00, 1.00, 0.00) rotation (0.00, 0.00, 180.00) parent none", g.thing("mw2_sentrygun_base"))
    End Sub

    <Fact>
    Public Sub gunPlacedOnAVehicleIsMountedOnIt()
        Dim g As New TGame()
        ' The vehicle is created at (0, 1, 0) as vehicle #2, and the player is moved up onto it,
        ' so the gun is placed where the vehicle is.
        Assert.Contains("vehicle #2", g.play("vehicle 0 1 0", "player 0 0 0.8"))
        g.placeGun()
        Assert.Contains("parent vehicle #2", g.thing("mw2_sentrygun_base"))
        Assert.Contains("parent vehicle #2", g.thing("mw2_sentrygun_barrel"))
    End Sub

    <Fact>
    Public Sub enemiesOnlyModeShootsAnAttackerButNotAPlainPed()
        Dim g As New TGame()
        g.placeGun()
        ' A lastShotMiss of -1 means no bullet was fired at all during the wait.
        Assert.Equal(-1, g.lastShotMiss(g.play("ped 0 15 0", "wait 2500"), 0, 15, 0.6))
        Dim shooting As String = g.play("ped 3 15 0 attacker", "wait 2500")
        ' The last bullet's line passes within 0.5 of the attacker's body point at height 0.6.
        Assert.InRange(g.lastShotMiss(shooting, 3, 15, 0.6), 0, 0.5)
        ' Once the shooting starts, a flee task is issued to ped #8.
        Assert.Contains("TASK_SMART_FLEE_POINT(ped #8,", shooting)
    End Sub

    <Fact>
    Public Sub enemiesOnlyModeShootsCopsOnlyWhileThePlayerIsWantedAndHostilePeds()
        Dim g As New TGame()
        g.placeGun()
        ' In the default mode a cop is left alone while the player is not wanted.
        Assert.Equal(-1, g.lastShotMiss(g.play("ped 3 15 0 cop", "wait 2000"), 3, 15, 0.6))
        ' At wanted level 2 the same cop is shot.
        Assert.InRange(g.lastShotMiss(g.play("wanted 2", "wait 2500"), 3, 15, 0.6), 0, 0.5)
        g = New TGame()
        g.placeGun()
        ' A fresh game, so that the cop from the first game cannot be the target.
        Assert.InRange(g.lastShotMiss(g.play("ped -3 15 0 enemy", "wait 2500"), -3, 15, 0.6), 0, 0.5)
    End Sub

    <Fact>
    Public Sub copsAndAllModesChooseTheirTargetsButNeverThePlayer()
        ' attackMode=1 is the cops mode: a plain ped is left alone and a cop is shot.
        Dim g As New TGame("[general]" & vbLf & "attackMode=1" & vbLf)
        g.placeGun()
        Assert.Equal(-1, g.lastShotMiss(g.play("ped 0 15 0", "wait 2000"), 0, 15, 0.6))
        Assert.InRange(g.lastShotMiss(g.play("ped 3 15 0 cop", "wait 2500"), 3, 15, 0.6), 0, 0.5)
        ' With attackMode=666, a plain ped is shot, but a second player standing in front of the
        ' gun is not.
        g = New TGame("[general]" & vbLf & "attackMode=666" & vbLf)
        g.placeGun()
        Assert.Equal(-1, g.lastShotMiss(g.play("player 0 10 0", "wait 2000"), 0, 10, 0.6))
        Assert.InRange(g.lastShotMiss(g.play("ped -3 15 0", "wait 2500"), -3, 15, 0.6), 0, 0.5)
    End Sub

    <Fact>
    Public Sub grenadeGunFiresAGrenadeThatExplodesAwayFromTheGun()
        Dim g As New TGame()
        g.placeGun(3)
        ' Group 2 captures the explosion's y; the gun stands at y = 1 and the target at y = 15.
        Dim explosion As Match = Regex.Match(g.play("ped 0 15 0 attacker", "wait 2500"), "explosion at \(([-\d.]+), ([-\d.]+),")
        Assert.True(explosion.Success)
        ' An explosion at y 9 or more is at least 8 away from the gun.
        Assert.InRange(Double.Parse(explosion.Groups(2).Value, Globalization.CultureInfo.InvariantCulture), 9, 1000)
        ' Dismounting releases the grenade too.
        g.openOptions()
        ' Two moves down from the first option reach Dismount.
        g.chooseOption(2)
        Assert.Equal("", g.thing("mwg_sg_grenade"))
    End Sub

    <Fact>
    Public Sub optionsMenuTogglesTheLaserCyclesTheModeRepositionsAndDismounts()
        Dim g As New TGame()
        g.placeGun()
        Dim opened As String = g.openOptions()
        Assert.Contains("Hold E to setup this Sentry Gun...", opened)
        Assert.Contains("> Redefine position", opened)
        ' The text "Sentry gun options @ 40,40" is not drawn.
        Assert.DoesNotContain("Sentry gun options @ 40,40", opened)
        ' A mouse move of 40 moves the highlight one item down, from Redefine position to Toggle
        ' Laser.
        Assert.Contains("> Toggle Laser", g.play("mouse 0 40", "wait 50"))
        g.play("release E", "wait 100")
        ' Toggling turns the laser off and saves laser_on=0 in a section named after the base
        ' model.
        Assert.Matches("\[mw2_sentrygun_base\]\s+laser_on=0", g.settingsFile())

        g.openOptions()
        ' The options menu opens with its highlight where the last choice left it, so two moves
        ' down from Toggle Laser reach the attack mode, which cycles from 0 to 1.
        Assert.Contains("Attack mode: Attack cops", g.chooseOption(2))
        Assert.Contains("attackMode=1", g.settingsFile())

        g.openOptions()
        ' Three moves up from the attack mode item return to Redefine position, which hands the
        ' gun back to the player.
        g.chooseOption(-3)
        Assert.Contains("parent ped #0", g.thing("mw2_sentrygun_base"))

        ' E places the gun again before it is dismounted.
        g.play("key E")
        g.openOptions()
        g.chooseOption(2)
        Assert.Equal("", g.thing("mw2_sentrygun_base"))
        ' Dismounting removes the ig_luis thing together with the gun.
        Assert.Equal("", g.thing("ig_luis"))
    End Sub

    <Fact>
    Public Sub directControlPutsTheCameraOnTheGunFiresWithAttackAndEndsWithE()
        Dim g As New TGame()
        g.placeGun()
        g.openOptions()
        ' Four moves down from the first option reach direct control.
        Dim taking As String = g.chooseOption(4)
        Assert.Matches("ATTACH_CAM_TO_OBJECT\(camera #\d+, object #2\)", taking)
        Assert.Contains("activated", taking)
        ' While under direct control, holding the game's Attack control fires bullets from the
        ' gun.
        Assert.Contains("FIRE_SINGLE_BULLET", g.play("gamekey Attack on", "wait 300", "gamekey Attack off"))
        Assert.Contains("the game camera is back", g.play("key E", "wait 100"))
        ' Ending with E gives the player back free and visible.
        Assert.Contains("parent none visible True", g.thing("player"))
    End Sub

    <Fact>
    Public Sub consoleHelpLineAndCommand()
        Dim g As New TGame()
        ' The console's ? lists the command together with its help line.
        Assert.Contains("mw2sg - Show MW2 Sentry Gun menu", g.play("console ?"))
        Assert.Contains("COD Sentry guns", g.play("console mw2sg", "wait 50"))
    End Sub

    <Fact>
    Public Sub deathOrArrestPutsTheCarriedGunDownAndClosesTheMenus()
        Dim g As New TGame()
        ' A gun is created and carried, then the main menu is opened on top of it.
        g.play("modmenu menu", "key Return", "wait 200", "modmenu menu", "wait 50")
        ' Setting health to -1 kills the player.
        Dim dying As String = g.play("health 0 -1", "wait 200")
        Assert.Contains("parent none", g.thing("mw2_sentrygun_base"))
        ' Death closes the menu in the last drawn frame, and the carried gun is put down.
        Assert.DoesNotContain("COD Sentry guns", g.lastFrame(dying))
        ' Health is restored, a .50 gun is created and carried, and an arrest puts it down as
        ' death did.
        g.play("health 0 200", "modmenu menu", "key Down", "key Return", "wait 200", "arrest", "wait 200")
        Assert.Contains("parent none", g.thing("mwg_sentrygun_base"))
        ' Dying under direct control gives the camera and the player back.
        g.openOptions()
        g.chooseOption(4)
        Assert.Contains("the game camera is back", g.play("health 0 -1", "wait 200"))
        Assert.Contains("parent none visible True", g.thing("player"))
    End Sub

End Class
