Imports GTA

''' <summary>
''' A countdown in game time. Start sets Waiter to the GameTime at which the interval has passed
''' and turns Enabled on; the caller compares Game.GameTime with Waiter and turns Enabled off.
''' </summary>
Public Class Timer

    Public Enabled As Boolean = False
    Public Waiter As Integer = 0
    Private ReadOnly _interval As Integer

    ''' <summary>
    ''' The interval is in milliseconds.
    ''' </summary>
    Public Sub New(ByVal interval As Integer)
        _interval = interval
    End Sub

    Public Sub Start()
        Waiter = Game.GameTime + _interval
        Enabled = True
    End Sub

End Class
