' Stand-in for the game's script hook: the script base class, the player, the world and its
' entities, and the on-screen notifications. GameHost drives it; nothing here is the real API.
Imports System.Numerics
Imports System.Windows.Forms

''' <summary>
''' Base of every script. The host raises Tick once a frame and KeyDown on each key press.
''' </summary>
Public MustInherit Class Script

    Public Event Tick As EventHandler
    Public Event KeyDown As KeyEventHandler

    Public Sub RaiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseKeyDown(ByVal e As KeyEventArgs)
        RaiseEvent KeyDown(Me, e)
    End Sub

End Class

''' <summary>
''' Anything in the world. Its handle is unique, and GetHashCode returns it.
''' </summary>
Public MustInherit Class Entity

    Private Shared _lastHandle As Integer = 0
    Private ReadOnly _handle As Integer
    Public Position As Vector3
    ''' <summary>
    ''' Every entity that has damaged this one.
    ''' </summary>
    Public ReadOnly Attackers As New List(Of Entity)

    Protected Sub New()
        _lastHandle += 1
        _handle = _lastHandle
    End Sub

    Public Function Exists() As Boolean
        Return World.Entities.Contains(Me)
    End Function

    Public Function HasBeenDamagedBy(ByVal entity As Entity) As Boolean
        Return Attackers.Contains(entity)
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return _handle
    End Function

End Class

Public Class Ped
    Inherits Entity

    Public IsDead As Boolean = False
End Class

Public Class Vehicle
    Inherits Entity

    Public IsDriveable As Boolean = True
End Class

Public Class Player
    Public ReadOnly Character As New Ped()
End Class

Public NotInheritable Class Game

    Private Shared ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
    Public Shared ReadOnly Player As New Player()

    ''' <summary>
    ''' Milliseconds since the host started.
    ''' </summary>
    Public Shared ReadOnly Property GameTime As Integer
        Get
            Return CInt(Clock.ElapsedMilliseconds)
        End Get
    End Property

End Class

Public NotInheritable Class World

    ''' <summary>
    ''' Everything in the world, the player's ped first.
    ''' </summary>
    Public Shared ReadOnly Entities As New List(Of Entity) From {Game.Player.Character}

    Public Shared Function GetAllPeds() As Ped()
        Return Entities.OfType(Of Ped).ToArray()
    End Function

    ''' <summary>
    ''' The vehicles within radius metres of the ped.
    ''' </summary>
    Public Shared Function GetNearbyVehicles(ByVal ped As Ped, ByVal radius As Single) As Vehicle()
        Return Entities.OfType(Of Vehicle).Where(Function(v) Vector3.Distance(v.Position, ped.Position) <= radius).ToArray()
    End Function

End Class

''' <summary>
''' The screen is a 1280 x 720 canvas. Notifications are printed.
''' </summary>
Public NotInheritable Class UI

    Public Const WIDTH As Integer = 1280
    Public Const HEIGHT As Integer = 720

    Public Shared Sub Notify(ByVal text As String)
        Console.WriteLine("notify: " & text)
    End Sub

End Class
