' A stand-in of the game and its script hook: the host that loads script assemblies, creates
' their scripts and runs the game in real time while it takes typed lines (see README.md).
Imports System.Collections.Concurrent
Imports System.Windows.Forms
Imports GTA

Public Class THost
    Private Shared lastFrame As DateTime
    Private Shared lastTexts As New List(Of String)
    Friend Shared modMenu As TModMenu

    Public Shared Sub Main(ByVal args() As String)
        reset()
        For Each path As String In args
            loadScripts(Reflection.Assembly.LoadFrom(path))
        Next
        Dim lines As New BlockingCollection(Of String)
        Dim reader As New Threading.Thread(Sub()
                                               Dim line As String = System.Console.ReadLine()
                                               While Not line Is Nothing
                                                   lines.Add(line)
                                                   line = System.Console.ReadLine()
                                               End While
                                               lines.CompleteAdding()
                                           End Sub)
        reader.IsBackground = True
        reader.Start()
        Do
            Dim line As String = Nothing
            If lines.TryTake(line, 10) Then
                Try
                    If Not runLine(line) Then Exit Do
                Catch ex As Exception
                    System.Console.WriteLine("bad line: " & line & " (" & ex.Message & ")")
                End Try
            ElseIf lines.IsCompleted Then
                Exit Do
            Else
                frame()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' A new game: an empty world with the player at the origin, and the mod menu as the only
    ''' script.
    ''' </summary>
    Public Shared Sub reset()
        Script.all.Clear()
        Game.keysPressed.Clear()
        Game.gameKeysPressed.Clear()
        World.reset()
        Native.Function.reset()
        lastTexts.Clear()
        lastFrame = Now
        modMenu = New TModMenu()
    End Sub

    ''' <summary>
    ''' Creates every Script subclass in the assembly, as the game does with a script it loads.
    ''' </summary>
    Public Shared Sub loadScripts(ByVal asm As Reflection.Assembly)
        For Each t As Type In asm.GetTypes()
            If t.IsSubclassOf(GetType(Script)) AndAlso Not t.IsAbstract Then Activator.CreateInstance(t)
        Next
    End Sub

    ''' <summary>
    ''' Runs one typed line; returns False for quit.
    ''' </summary>
    Public Shared Function runLine(ByVal line As String) As Boolean
        Dim w() As String = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If w.Length = 0 Then Return True
        Dim rest As String = line.Trim().Substring(w(0).Length).Trim()
        Select Case w(0)
            Case "wait"
                Dim t0 As DateTime = Now
                Do
                    frame()
                    Threading.Thread.Sleep(5)
                Loop While Now.Subtract(t0).TotalMilliseconds < CInt(w(1))
            Case "key"
                Dim k As Keys = parseKey(w(1))
                forEachScript(Sub(s) s.raiseKey(k, True))
                forEachScript(Sub(s) s.raiseKey(k, False))
            Case "hold"
                Dim k As Keys = parseKey(w(1))
                Game.keysPressed.Add(k)
                forEachScript(Sub(s) s.raiseKey(k, True))
            Case "release"
                Dim k As Keys = parseKey(w(1))
                Game.keysPressed.Remove(k)
                forEachScript(Sub(s) s.raiseKey(k, False))
            Case "gamekey"
                Dim k As GameKey = [Enum].Parse(GetType(GameKey), w(1), True)
                Game.gameKeysPressed.Remove(k)
                If w(2) = "on" Then Game.gameKeysPressed.Add(k)
            Case "mouse"
                World.mouse.X += CInt(w(1))
                World.mouse.Y += CInt(w(2))
            Case "console"
                forEachScript(Sub(s) s.raiseConsoleCommand(rest))
            Case "modmenu"
                modMenu.sendToMods(rest)
            Case "player"
                World.player.Position = vec(w, 1)
                If w.Length > 4 Then World.player.rot = New Vector3(0, 0, num(w(4)))
            Case "ped"
                Dim p As Ped = World.CreatePed("m_y_pcool_01", vec(w, 1))
                If w.Contains("cop") Then p.PedType = PedType.Cop
                p.bEnemy = w.Contains("enemy")
                If w.Contains("attacker") Then World.player.damagedBy = p
                System.Console.WriteLine(p.ToString())
            Case "vehicle"
                Dim v As New Vehicle("admiral", vec(w, 1))
                If w.Length > 4 Then v.rot = New Vector3(0, 0, num(w(4)))
                System.Console.WriteLine(v.ToString())
            Case "health"
                World.things.First(Function(t) t.number = CInt(w(1))).Health = CInt(w(2))
            Case "wanted"
                World.wantedLevel = CInt(w(1))
            Case "arrest"
                World.arrestedUntil = Now.AddMilliseconds(100)
            Case "network"
                World.session = w(1)
            Case "world"
                World.print()
            Case "quit"
                Return False
            Case Else
                System.Console.WriteLine("unknown line: " & line)
        End Select
        Return True
    End Function

    Private Shared Function parseKey(ByVal name As String) As Keys
        Return [Enum].Parse(GetType(Keys), name, True)
    End Function

    Private Shared Function num(ByVal s As String) As Single
        Return Single.Parse(s, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function vec(ByVal w() As String, ByVal i As Integer) As Vector3
        Return New Vector3(num(w(i)), num(w(i + 1)), num(w(i + 2)))
    End Function

    ''' <summary>
    ''' Runs a handler of each script; an error in one is printed and the game goes on.
    ''' </summary>
    Private Shared Sub forEachScript(ByVal handler As Action(Of Script))
        For Each s As Script In Script.all.ToArray()
            Try
                handler(s)
            Catch ex As Exception
                System.Console.WriteLine("script error in " & s.GetType().Name & ": " & ex.ToString())
            End Try
        Next
    End Sub

    ''' <summary>
    ''' One frame: the world moves, each script whose Interval has passed ticks, then every script
    ''' draws.
    ''' </summary>
    Private Shared Sub frame()
        World.update(CSng(Now.Subtract(lastFrame).TotalSeconds))
        lastFrame = Now
        forEachScript(Sub(s)
                          If Now >= s.nextTick Then
                              s.nextTick = Now.AddMilliseconds(s.Interval)
                              s.raiseTick()
                          End If
                      End Sub)
        Dim g As New Graphics
        forEachScript(Sub(s) s.raisePerFrameDrawing(g))
        If Not g.texts.SequenceEqual(lastTexts) Then
            System.Console.WriteLine("frame:" & String.Concat(g.texts.Select(Function(t) vbLf & "  " & t)))
            lastTexts = g.texts
        End If
    End Sub
End Class

''' <summary>
''' A stand-in of the mod menu that scripts register with: it answers "add" with "added", keeps
''' the list of added mods, and sends them the player's commands.
''' </summary>
Public Class TModMenu
    Inherits Script
    Private modsList As New List(Of String)

    Public Sub New()
        GUID = New Guid("54934b85-ffff-ffff-ffff-1051db2f6b29")
        BindScriptCommand("add", AddressOf add)
    End Sub

    Private Sub add(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        If Not modsList.Contains(Parameter(0)) Then
            modsList.Add(Parameter(0))
            System.Console.WriteLine("mod menu: added " & Parameter(1))
        End If
        SendScriptCommand(Parameter(0), "added")
    End Sub

    Friend Sub sendToMods(ByVal command As String)
        For Each modGUID As String In modsList
            SendScriptCommand(modGUID, command)
        Next
    End Sub
End Class
