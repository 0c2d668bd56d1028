' A stand-in of the game and its script hook: the Script base class that the game creates and
' raises events on, and the game's own state that scripts read.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    Public Delegate Sub ScriptCommandDelegate(ByVal sender As Script, ByVal Parameter As ObjectCollection)

    Public Class ObjectCollection
        Inherits List(Of Object)

        Public Sub New(ByVal items() As Object)
            MyBase.New(items)
        End Sub
    End Class

    Public MustInherit Class Script
        Friend Shared all As New List(Of Script)
        Friend nextTick As DateTime
        Private commands As New Dictionary(Of String, ScriptCommandDelegate)

        Public Property Interval As Integer = 0
        Public Property GUID As Guid = Guid.NewGuid()

        Public Event Tick As EventHandler
        Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Public Event ConsoleCommand(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)

        Public Sub New()
            all.Add(Me)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        ''' <summary>
        ''' Sleeps; the stand-in runs no other script meanwhile.
        ''' </summary>
        Public Sub Wait(ByVal ms As Integer)
            Threading.Thread.Sleep(Math.Max(0, ms))
        End Sub

        Public Function Exists(ByVal o As Object) As Boolean
            If o Is Nothing Then Return False
            If TypeOf o Is TThing Then Return CType(o, TThing).bExists
            Return True
        End Function

        Public Sub BindScriptCommand(ByVal command As String, ByVal handler As ScriptCommandDelegate)
            commands(command) = handler
        End Sub

        ''' <summary>
        ''' Hands the command to the handler that the script with that GUID bound to it.
        ''' </summary>
        Public Sub SendScriptCommand(ByVal scriptGUID As String, ByVal command As String, ByVal ParamArray args() As Object)
            For Each s As Script In all.ToArray()
                If s.GUID = New Guid(scriptGUID) AndAlso s.commands.ContainsKey(command) Then
                    s.commands(command)(Me, New ObjectCollection(args))
                End If
            Next
        End Sub

        Friend Sub raiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub raiseKey(ByVal key As Keys, ByVal bDown As Boolean)
            If bDown Then
                RaiseEvent KeyDown(Me, New KeyEventArgs(key))
            Else
                RaiseEvent KeyUp(Me, New KeyEventArgs(key))
            End If
        End Sub

        Friend Sub raiseConsoleCommand(ByVal command As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(command))
        End Sub

        Friend Sub raisePerFrameDrawing(ByVal g As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(g))
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(ByVal pKey As Keys)
            Key = pKey
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String

        Public Sub New(ByVal pCommand As String)
            Command = pCommand
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics

        Public Sub New(ByVal g As Graphics)
            Graphics = g
        End Sub
    End Class

    ''' <summary>
    ''' What scripts draw in one frame; the host prints the texts when they differ from the
    ''' frame before.
    ''' </summary>
    Public Class Graphics
        Friend texts As New List(Of String)

        ''' <summary>
        ''' Only records the text and its rounded position for the host to print. The colour is
        ''' ignored and nothing is drawn, where the script hook draws the text on the game's screen.
        ''' </summary>
        Public Sub DrawText(ByVal text As String, ByVal x As Single, ByVal y As Single, ByVal c As Color)
            texts.Add(text & " @ " & CInt(x) & "," & CInt(y))
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped
            Get
                Return World.player
            End Get
        End Property

        Public ReadOnly Property WantedLevel As Integer
            Get
                Return World.wantedLevel
            End Get
        End Property
    End Class

    Public Class GameConsole
        Public Sub Print(ByVal text As String)
            ' Writes to the process's standard output rather than to the script hook's in-game
            ' console.
            System.Console.WriteLine(text)
        End Sub
    End Class

    Public Enum GameEpisode
        GTAIV = 0
        TLAD = 1
        TBOGT = 2
    End Enum

    Public Enum GameKey
        Attack
        NavEnter
    End Enum

    Public Class Game
        Friend Shared keysPressed As New List(Of Keys)
        Friend Shared gameKeysPressed As New List(Of GameKey)

        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly LocalPlayer As New Player
        ''' <summary>
        ''' Always the base game here, whereas the script hook reports the episode that is running.
        ''' </summary>
        Public Shared ReadOnly CurrentEpisode As GameEpisode = GameEpisode.GTAIV
        ''' <summary>
        ''' A fixed 1280 by 720 whatever the screen, where the script hook reports the game's own
        ''' resolution.
        ''' </summary>
        Public Shared ReadOnly Resolution As New Size(1280, 720)

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return keysPressed.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return gameKeysPressed.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            Threading.Thread.Sleep(Math.Max(0, ms))
        End Sub

        ''' <summary>
        ''' The active scripted camera, or else the game's own, 4 units behind the player and
        ''' 1.5 up, looking the way the player faces.
        ''' </summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If Not World.activeCamera Is Nothing Then Return World.activeCamera
                World.gameCamera.pos = World.player.GetOffsetPosition(New Vector3(0, -4, 1.5))
                World.gameCamera.rot = New Vector3(-10, 0, World.player.Rotation.Z)
                Return World.gameCamera
            End Get
        End Property
    End Class

End Namespace
