Imports System.IO
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The rules of the helper classes that the script rests on.
''' </summary>
Public Class RuleTests

    Private Function tempFile(ByVal name As String) As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mw2sg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub headingDiffTakesTheShortWayRoundWithItsSign()
        ' headingDiff returns the first heading minus the second, wrapped into a half turn either
        ' way: 350 - 10 = 340 becomes -20, and -170 - 160 = -330 becomes 30; the 6 is the decimal
        ' precision of the comparison.
        Assert.Equal(-20, SomeNativeCalls.headingDiff(350, 10), 6)
        Assert.Equal(20, SomeNativeCalls.headingDiff(10, 350), 6)
        Assert.Equal(30, SomeNativeCalls.headingDiff(-170, 160), 6)
        Assert.Equal(45, SomeNativeCalls.headingDiff(90, 45), 6)
    End Sub

    <Fact>
    Public Sub settingsGiveDefaultsForMissingOrUnreadableValuesAndKeepWhatIsWritten()
        ' tempFile makes a new folder named with a fresh GUID, so each call's file starts out
        ' absent.
        Dim file As String = tempFile("MW2SentryGun.ini")
        System.IO.File.WriteAllText(file, "[general]" & vbLf & "attackMode=abc" & vbLf & "[hotkeys]" & vbLf & "hkInteract=F6" & vbLf)
        Dim settings As New SomeNativeCalls.TSettings(file)
        ' lastTypeCreated is absent, so the default 7 comes back; passing True also writes it to
        ' the file, as the second reader below shows.
        Assert.Equal(7, settings.settingsGetInt32("lastTypeCreated", "general", 7, True))
        ' abc does not parse as a number, so the default 0 is returned.
        Assert.Equal(0, settings.settingsGetInt32("attackMode", "general", 0, True))
        Assert.Equal(Keys.F6, settings.settingsGetKey("hkInteract", "hotkeys", Keys.E, True))
        ' The key exists only under hotkeys, so this section gives the default; with False nothing
        ' is written, which the last assert checks.
        Assert.Equal(Keys.None, settings.settingsGetKey("hkInteract", "general", Keys.None, False))
        settings.WriteINI("attackMode", "general", "666")
        Dim again As New SomeNativeCalls.TSettings(file)
        Assert.Equal(7, again.settingsGetInt32("lastTypeCreated", "general", 1, False))
        Assert.Equal(666, again.settingsGetInt32("attackMode", "general", 0, False))
        Assert.Equal(Keys.F6, again.settingsGetKey("hkInteract", "hotkeys", Keys.E, False))
        Assert.DoesNotContain("hkInteract=None", System.IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub clothesDefinitionsKeepOneLinePerModelHoweverOftenTheScriptLoads()
        Dim file As String = tempFile("clothes.ide")
        ' Two rounds stand for two loads of the script against the same file.
        For i As Integer = 1 To 2
            SomeNativeCalls.insertLineIntoClothesIDE(file, "mw2_sentrygun_base", 200, 5)
            SomeNativeCalls.insertLineIntoClothesIDE(file, "mw2_sentrygun_top", 200, 5)
        Next
        Assert.Equal({"mw2_sentrygun_base, mw2_sentrygun_base, 200, 5", "mw2_sentrygun_top, mw2_sentrygun_top, 200, 5"}, System.IO.File.ReadAllLines(file))
    End Sub

End Class
