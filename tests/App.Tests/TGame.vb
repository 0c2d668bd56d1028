Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One game in the stand-in, in a new game folder: the script is created and ticked as the host
''' does it, and driven with the host's typed lines.
''' </summary>
Public Class TGame
    Public folder As String
    Private output As New StringWriter

    ''' <summary>
    ''' settings, where given, is the settings file that the game folder starts with.
    ''' </summary>
    Public Sub New(Optional ByVal settings As String = "", Optional ByVal network As String = "off")
        folder = Path.Combine(Path.GetTempPath(), "mw2sg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "scripts"))
        If settings <> "" Then File.WriteAllText(Path.Combine(folder, "scripts", "MW2SentryGun.ini"), settings)
        Environment.CurrentDirectory = folder
        Console.SetOut(output)
        THost.reset()
        THost.runLine("network " & network)
        THost.loadScripts(GetType(MW2SentryGun).Assembly)
        THost.runLine("wait 800")
    End Sub

    ''' <summary>
    ''' Runs the lines and returns what they printed.
    ''' </summary>
    Public Function play(ByVal ParamArray lines() As String) As String
        Dim start As Integer = output.GetStringBuilder().Length
        For Each l As String In lines
            THost.runLine(l)
        Next
        Return output.ToString().Substring(start)
    End Function

    Public Function printed() As String
        Return output.ToString()
    End Function

    Public Function settingsFile() As String
        Return File.ReadAllText(Path.Combine(folder, "scripts", "MW2SentryGun.ini"))
    End Function

    ''' <summary>
    ''' The world line of the thing with that model, or "" when there is none.
    ''' </summary>
    Public Function thing(ByVal model As String) As String
        Dim m As Match = Regex.Match(play("world"), "^\w+ #\d+ " & model & " at .*$", RegexOptions.Multiline)
        Return m.Value
    End Function

    ''' <summary>
    ''' Creates a gun of the type from the main menu (1 MW2, 2 .50, 3 GL) and places it with E.
    ''' The player stands at the origin facing north, so the gun stands at (0, 1, 0).
    ''' </summary>
    Public Sub placeGun(Optional ByVal type As Integer = 1)
        play("modmenu menu")
        For i As Integer = 2 To type
            play("key Down")
        Next
        play("key Return", "wait 200", "key E", "wait 200")
    End Sub

    ''' <summary>
    ''' Holds E by a placed gun, once the script has had the time to find it, so that its options
    ''' menu opens.
    ''' </summary>
    Public Function openOptions() As String
        Return play("wait 1500", "hold E", "wait 100")
    End Function

    ''' <summary>
    ''' Moves the open options menu's highlight by mouse, an item a move (up where moves is below
    ''' 0), then releases E so that the highlighted item runs.
    ''' </summary>
    Public Function chooseOption(ByVal moves As Integer) As String
        For i As Integer = 1 To Math.Abs(moves)
            play("mouse 0 " & 40 * Math.Sign(moves), "wait 50")
        Next
        Return play("release E", "wait 200")
    End Function

    ''' <summary>
    ''' The texts of the last frame that the text shows drawn.
    ''' </summary>
    Public Function lastFrame(ByVal text As String) As String
        Return Regex.Match(text, "^frame:(\n  .*)*(?![\s\S]*^frame:)", RegexOptions.Multiline).Value
    End Function

    ''' <summary>
    ''' How far the last bullet's line passes from the point; -1 when no bullet was fired.
    ''' </summary>
    Public Function lastShotMiss(ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
        Dim shots As MatchCollection = Regex.Matches(text, "FIRE_SINGLE_BULLET\(([-\d.]+), ([-\d.]+), ([-\d.]+), ([-\d.]+), ([-\d.]+), ([-\d.]+),")
        If shots.Count = 0 Then Return -1
        Dim v(5) As Double
        For i As Integer = 0 To 5
            v(i) = Double.Parse(shots(shots.Count - 1).Groups(i + 1).Value, Globalization.CultureInfo.InvariantCulture)
        Next
        Dim d() As Double = {v(3) - v(0), v(4) - v(1), v(5) - v(2)}, p() As Double = {x - v(0), y - v(1), z - v(2)}
        Dim t As Double = (p(0) * d(0) + p(1) * d(1) + p(2) * d(2)) / (d(0) ^ 2 + d(1) ^ 2 + d(2) ^ 2)
        Return Math.Sqrt((p(0) - t * d(0)) ^ 2 + (p(1) - t * d(1)) ^ 2 + (p(2) - t * d(2)) ^ 2)
    End Function
End Class
