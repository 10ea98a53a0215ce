' Stand-in for the game with its script hook. It loads the scripts, runs frames and turns typed
' commands into what would happen in the game; what the game would show is printed.
Imports System.IO
Imports System.Numerics
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports GTA

Module GameHost

    Private ReadOnly Scripts As New List(Of Script)
    Private _lastPicture As String = ""

    ''' <summary>
    ''' Creates every Script in the .dll files of the scripts folder beside this program, then runs
    ''' one frame after each command read from standard input.
    ''' </summary>
    Sub Main()
        Dim player As Ped = Game.Player.Character
        For Each dll As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "scripts"), "*.dll")
            For Each scriptType As Type In Assembly.LoadFrom(dll).GetTypes()
                If scriptType.IsSubclassOf(GetType(Script)) AndAlso Not scriptType.IsAbstract Then
                    Try
                        Scripts.Add(CType(Activator.CreateInstance(scriptType), Script))
                        Console.WriteLine("loaded: " & scriptType.FullName)
                    Catch ex As Exception
                        Console.WriteLine("failed: " & scriptType.FullName & ": " & ex.GetBaseException().Message)
                    End Try
                End If
            Next
        Next

        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing OrElse line.Trim = "quit"
            Dim words As String() = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case If(words.Length = 0, "", words(0))
                Case "key"
                    Dim e As New KeyEventArgs(CType([Enum].Parse(GetType(Keys), words(1)), Keys))
                    For Each script As Script In Scripts
                        script.RaiseKeyDown(e)
                    Next
                Case "kill", "hurt"
                    For n As Integer = 1 To CInt(words(1))
                        Dim ped As New Ped With {.IsDead = (words(0) = "kill"), .Position = player.Position}
                        ped.Attackers.Add(player)
                        World.Entities.Add(ped)
                    Next
                Case "wreck"
                    Dim metres As Single = If(words.Length > 2, CSng(words(2)), 5.0F)
                    For n As Integer = 1 To CInt(words(1))
                        Dim vehicle As New Vehicle With {.IsDriveable = False, .Position = player.Position + New Vector3(metres, 0, 0)}
                        vehicle.Attackers.Add(player)
                        World.Entities.Add(vehicle)
                    Next
                Case "wait"
                    Dim endTime As Integer = Game.GameTime + CInt(words(1))
                    Do While Game.GameTime < endTime
                        RunFrame()
                        Thread.Sleep(30)
                    Loop
                Case "die"
                    player.IsDead = True
                Case "respawn"
                    player.IsDead = False
                Case Else
                    Console.WriteLine("unknown: " & line)
            End Select
            RunFrame()
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' One Tick of every script. The frame is printed when its picture differs from the last one.
    ''' </summary>
    Private Sub RunFrame()
        Renderer.Frame.Clear()
        For Each script As Script In Scripts
            script.RaiseTick()
        Next
        Dim picture As String = String.Join("", Renderer.Frame.Select(Function(item) Environment.NewLine & "  " & item))
        If picture <> _lastPicture Then
            Console.WriteLine("frame @" & Game.GameTime & ":" & If(picture = "", " nothing", picture))
            _lastPicture = picture
        End If
    End Sub

End Module
