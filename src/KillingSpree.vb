' Tracks a kill streak inside a game script. On each tick, while the configured key has toggled it
' on, it scans for dead peds the player has damaged and for wrecked vehicles near the player. Each
' one is counted once, and every new kill restarts a cooldown stopwatch. When the stopwatch passes
' the configured cooldown, or the player dies, the streak ends and both tallies go to zero. A
' beaten high score is then shown in a big-message scaleform, played as a sound and written back
' to the settings file. During a streak, a combo count and a headline are drawn every tick; past
' 11 kills, the headline and sound are chosen by one random index that UpdateDeadPeds and
' UpdateText share.
Imports System.Drawing
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports GTA.NaturalMotion
Imports System.Windows.Forms
Imports System.Threading.Thread
Imports Microsoft.VisualBasic
Imports KillingSpree2.Resources
Imports KillingSpree2.CFGread

''' <summary>
''' The Script base class supplies the Tick and KeyDown events handled below. All streak state is
''' held in Shared fields that the tick methods read and write in the order OnTick calls them.
''' </summary>
Public Class KillingSpree
    Inherits Script


    ''' <summary>
    ''' Refreshed at the start of every tick, before any scan or streak check reads it.
    ''' </summary>
    Public Shared Player As Ped

    ''' <summary>
    ''' Holds the GetHashCode value of every ped already counted, so the same corpse is not counted
    ''' on later ticks. Nothing here removes entries, so a ped counted once is never counted again,
    ''' even in a later streak.
    ''' </summary>
    Public Shared PedList As New List(Of Integer)
    ''' <summary>
    ''' Holds the GetHashCode value of every wrecked vehicle already counted; like PedList, it is
    ''' only ever added to.
    ''' </summary>
    Public Shared VehList As New List(Of Integer)
    ''' <summary>
    ''' Number of ped kills in the current streak. It chooses the on-screen text and the sounds, is
    ''' compared with highscore, and CheckStreak sets it back to 0.
    ''' </summary>
    Public Shared PedTally As Integer = 0
    ''' <summary>
    ''' Number of wrecked vehicles in the current streak. CheckStreak zeroes it but does not use it
    ''' for the high score.
    ''' </summary>
    Public Shared VehTally As Integer = 0
    ''' <summary>
    ''' One-shot flags set when a new kill is counted and cleared the next time UpdateUI runs.
    ''' </summary>
    Public Shared PedZap As Boolean = False
    Public Shared VehZap As Boolean = False
    ''' <summary>
    ''' Becomes True with the first counted kill and False when CheckStreak ends the streak; OnTick
    ''' calls UpdateUI only while it is True.
    ''' </summary>
    Public Shared _KillStreak As Boolean = False
    ''' <summary>
    ''' One movie handle is shared: the constructor creates it, CheckStreak fills it with the record
    ''' message, and OnTick renders it.
    ''' </summary>
    Public Shared _scaleform As GTA.Scaleform
    ''' <summary>
    ''' The two timers run in sequence: while the display timer is enabled the message is shown, and
    ''' after it expires the fade timer keeps rendering during the transition out. OnTick compares
    ''' each timer's Waiter with Game.GameTime to end its phase.
    ''' </summary>
    Public Shared _displayTimer As Timer
    Public Shared _fadeTimer As Timer
    ''' <summary>
    ''' Index from 0 to 11, drawn at random in UpdateDeadPeds on each new kill past 11. UpdateText
    ''' reads it every tick, so the headline stays the same until the next kill picks a new one.
    ''' </summary>
    Public Shared rDrawText As Integer = 0
    ''' <summary>
    ''' Measures the time since the last counted kill in milliseconds; CheckStreak compares it with
    ''' Cooldown, which is in seconds.
    ''' </summary>
    Public Shared mTimer As New System.Diagnostics.Stopwatch
    ''' <summary>
    ''' Both paths end in a backslash, so file names such as setting.cfg or double.wav can be
    ''' appended directly.
    ''' </summary>
    Public Shared SettingsPath As String = Application.StartupPath & "\scripts\KillingSpree\"
    Public Shared SoundsPath As String = Application.StartupPath & "\scripts\KillingSpree\sounds\"



    ''' <summary>
    ''' These Shared initializers run before the constructor and read setting.cfg once; the result
    ''' of ReadCfgValue is converted implicitly to each field's type. Cooldown is in seconds,
    ''' because CheckStreak multiplies it by 1000.
    ''' </summary>
    Public Shared Cooldown As Integer = ReadCfgValue("Cooldown", SettingsPath & "setting.cfg")
    ''' <summary>
    ''' Used only as the search radius for vehicles; peds are scanned across the whole world.
    ''' </summary>
    Public Shared Radius As Single = Convert.ToSingle(ReadCfgValue("Radius", SettingsPath & "setting.cfg"))
    ''' <summary>
    ''' The in-memory best score. CheckStreak compares the tally with it and updates it together
    ''' with the file.
    ''' </summary>
    Public Shared highscore As Integer = ReadCfgValue("HighScore", SettingsPath & "setting.cfg")

    Public Sub New()
        ' The numbers given to the timers are kept as passed; OnTick only watches Enabled and
        ' Waiter.
        _displayTimer = New Timer(2200)
        _fadeTimer = New Timer(2000)
        ' Requests the big-message movie by name and wraps the handle it returns, so CallFunction
        ' and Render2D can use it later.
        _scaleform = New Scaleform(Native.Function.Call(Of Integer)(Hash.REQUEST_SCALEFORM_MOVIE, "MP_BIG_MESSAGE_FREEMODE"))
        ' Enum.Parse is called with ignoreCase False, so the configured name must match a Keys
        ' member exactly, including case; an unknown name throws and the constructor fails.
        My.Settings.keyEnable = [Enum].Parse(GetType(Keys), CFGread.ReadCfgValue("keyEnable", SettingsPath & "setting.cfg"), False)
        ' Copies the high score from the file into My.Settings and saves it. OnKeyDown reads the
        ' toggle key from My.Settings.keyEnable, not from the file.
        My.Settings.Highscore = CFGread.ReadCfgValue("HighScore", SettingsPath & "setting.cfg")
        My.Settings.Save()
    End Sub


    ''' <summary>
    ''' The mod starts disabled; only OnKeyDown changes this flag.
    ''' </summary>
    Public Shared modEnable As Boolean = False

    Public Shared ComboStay As Integer = 10
    Public Shared ComboText As String = Nothing
    Public Shared KillstreakStay As Integer = 10
    Public Shared KillstreakText As String = Nothing

    ''' <summary>
    ''' Runs once per game frame. Scaleform output has to be re-rendered on every frame it should
    ''' stay visible, which is why both timer blocks call Render2D on each tick.
    ''' </summary>
    Sub OnTick(o As Object, e As EventArgs) Handles MyBase.Tick
        Player = Game.Player.Character
        If _displayTimer.Enabled Then
            _scaleform.Render2D()
            ' When the display phase expires, the movie is told to play its exit transition and
            ' the fade timer starts, so the transition keeps being rendered until that timer also
            ' expires.
            If Game.GameTime > _displayTimer.Waiter Then
                _scaleform.CallFunction("TRANSITION_OUT")
                _displayTimer.Enabled = False
                _fadeTimer.Start()
            End If
        End If
        If _fadeTimer.Enabled Then
            _scaleform.Render2D()
            If Game.GameTime > _fadeTimer.Waiter Then
                _fadeTimer.Enabled = False
            End If
        End If
        ' Nothing below runs while the mod is toggled off. The tallies and the stopwatch then keep
        ' whatever values they had, and the check resumes when the mod is toggled back on.
        If modEnable = True Then
            ' UpdateUI runs before the scans, so a zap flag set by this tick's scan is read and
            ' cleared on the next tick, which gives exactly one red frame per new kill.
            If _KillStreak = True Then
                UpdateUI()
            End If
            UpdateDeadPeds()
            UpdateDeadVehicles()
            ' CheckStreak comes after both scans, so a kill found on this tick restarts the
            ' stopwatch before the cooldown is tested.
            CheckStreak()
            UpdateText()
        End If

    End Sub

    ''' <summary>
    ''' Chooses the headline and combo line from PedTally. The exact values 1 to 11 come first, then
    ''' the thresholds from largest to smallest, so each tally matches only one branch. A tally of 0
    ''' draws nothing.
    ''' </summary>
    Public Shared Sub UpdateText()
        ' A single kill shows only the combo counter in the top-left corner, without a centered
        ' headline.
        If PedTally = 1 Then
            DrawText("1 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 2 Then
            ' The X of UI.WIDTH / 2 combined with Center alignment puts the headline in the middle
            ' of the screen, 100 units from the top. DrawText converts these to screen fractions.
            DrawText("2 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LightSkyBlue, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("2 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 3 Then
            DrawText("3 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LightSkyBlue, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("3 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 4 Then
            DrawText("4 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LightGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("4 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 5 Then
            DrawText("5 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LightGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("5 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 6 Then
            DrawText("6 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("6 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 7 Then
            DrawText("7 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("7 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 8 Then
            DrawText("8 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Orange, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("8 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 9 Then
            DrawText("9 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Orange, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("9 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 10 Then
            DrawText("10 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Red, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("10 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally = 11 Then
            DrawText("11 KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Red, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("11 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally > 9999 Then
            DrawText("ULTRA KILL", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.DarkRed, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
            DrawText("9999 Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
        ElseIf PedTally > 999 Then
            ' Uses the index that UpdateDeadPeds drew for the latest kill. A value of 0 has no
            ' Case, so only the headlines for 1 to 11 are ever drawn here.
            Select Case rDrawText
                Case 1
                    DrawText("COMBO WHORE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    ' In this range the tally has four digits, and first, second, third and last
                    ' together rebuild it; for example, 1234 becomes "1" & "2" & "3" & "4", which
                    ' is "1234 Combo".
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 2
                    DrawText("DOMINATING", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LimeGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 3
                    DrawText("GOD LIKE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Blue, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 4
                    DrawText("HOLY SHIT", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Violet, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 5
                    DrawText("KILLING SPREE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 6
                    DrawText("MEGA KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 7
                    DrawText("MONSTER KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Red, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 8
                    DrawText("RAMPAGE!!!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.YellowGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 9
                    DrawText("WICKED SICK", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Purple, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 10
                    DrawText("ULTRA KILL", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.DarkRed, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 11
                    DrawText("UNSTOPPABLE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Orange, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Substring(2, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
            End Select

        ElseIf PedTally > 99 Then
            ' Same headline table as the four-digit branch, with the counter built for three
            ' digits.
            Select Case rDrawText
                Case 1
                    DrawText("COMBO WHORE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    ' For a tally from 100 to 999, first, second and last give all three digits;
                    ' for example, 357 becomes "357 Combo".
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 2
                    DrawText("DOMINATING", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LimeGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 3
                    DrawText("GOD LIKE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Blue, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 4
                    DrawText("HOLY SHIT", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Violet, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 5
                    DrawText("KILLING SPREE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 6
                    DrawText("MEGA KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 7
                    DrawText("MONSTER KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Red, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 8
                    DrawText("RAMPAGE!!!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.YellowGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 9
                    DrawText("WICKED SICK", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Purple, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 10
                    DrawText("ULTRA KILL", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.DarkRed, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 11
                    DrawText("UNSTOPPABLE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Orange, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Substring(1, 1) & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
            End Select
        ElseIf PedTally > 11 Then
            ' Reached for tallies from 12 to 99, which have two digits.
            Select Case rDrawText
                Case 1
                    DrawText("COMBO WHORE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    ' First and last are the only two digits; for example, 47 becomes "4" & "7",
                    ' which is "47 Combo".
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 2
                    DrawText("DOMINATING", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.LimeGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 3
                    DrawText("GOD LIKE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Blue, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 4
                    DrawText("HOLY SHIT", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Violet, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 5
                    DrawText("KILLING SPREE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Aqua, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 6
                    DrawText("MEGA KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 7
                    DrawText("MONSTER KILL!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Red, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 8
                    DrawText("RAMPAGE!!!", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.YellowGreen, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 9
                    DrawText("WICKED SICK", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Purple, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 10
                    DrawText("ULTRA KILL", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.DarkRed, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
                Case 11
                    DrawText("UNSTOPPABLE", New PointF(UI.WIDTH / 2, 100), 2.0F, Color.Orange, GTAFont.Pricedown, GTAFontAlign.Center, GTAFontStyleOptions.Outline)
                    DrawText(PedTally.ToString.First & PedTally.ToString.Last & " Combo", New PointF(0, 10), 0.8F, Color.Yellow, GTAFont.Pricedown, GTAFontAlign.Left, GTAFontStyleOptions.Outline)
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Draws one line of text through the native text API. The font, scale, colour, style flags and
    ''' justification must all be set before the draw call, because each call applies only to the
    ''' next piece of text drawn.
    ''' </summary>
    Public Shared Sub DrawText(ByVal Text As String, ByVal Position As PointF, ByVal Scale As Single, ByVal color As Color, ByVal Font As GTAFont, ByVal Alignment As GTAFontAlign, ByVal Options As GTAFontStyleOptions)
        'Alignment (for Center, do not use Right
        Native.Function.Call(Hash.SET_TEXT_FONT, Font)
        ' The horizontal scale is fixed at 1.0; only the vertical scale comes from the caller.
        Native.Function.Call(Hash.SET_TEXT_SCALE, 1.0F, Scale)
        ' The alpha channel is passed as well, so a colour built with transparency draws
        ' translucent.
        Native.Function.Call(Hash.SET_TEXT_COLOUR, color.R, color.G, color.B, color.A)

        ' Options is a flags value, so drop shadow and outline can both be applied together.
        If Options.HasFlag(GTAFontStyleOptions.DropShadow) Then
            Native.Function.Call(Hash.SET_TEXT_DROP_SHADOW)
        End If

        If Options.HasFlag(GTAFontStyleOptions.Outline) Then
            Native.Function.Call(Hash.SET_TEXT_OUTLINE)
        End If

        ' Center is tested before Right, so a value with both flags set is centred.
        If Alignment.HasFlag(GTAFontAlign.Center) Then
            Native.Function.Call(Hash.SET_TEXT_CENTRE, 1)
        ElseIf Alignment.HasFlag(GTAFontAlign.Right) Then
            Native.Function.Call(Hash.SET_TEXT_RIGHT_JUSTIFY, 1)
        End If

        ' Starts a text entry with this label, adds the caller's text through
        ' Resources.PushBigString, and then draws it; the draw call uses what the two previous
        ' calls set up.
        Native.Function.Call(Hash._SET_TEXT_ENTRY, "jamyfafi")
        Resources.PushBigString(Text)
        ' The native call takes screen fractions, so the position is divided by the UI size; for
        ' example, UI.WIDTH / 2 becomes 0.5, the horizontal middle.
        Native.Function.Call(Hash._DRAW_TEXT, Position.X / UI.WIDTH, Position.Y / UI.HEIGHT)

    End Sub

    ''' <summary>
    ''' Counts each newly dead ped that the player has damaged, restarts the cooldown, flags the
    ''' counter for a red flash, and plays a sound for the new tally.
    ''' </summary>
    Private Sub UpdateDeadPeds()
        ' Takes every ped in the world, not only nearby ones, so kills count at any distance.
        Dim pedArray As Ped() = World.GetAllPeds
        For counter As Integer = 0 To pedArray.Length - 1
            If pedArray(counter).Exists Then
                ' A ped is counted when it has been damaged by the player and is dead; the code
                ' does not check who dealt the final blow.
                If pedArray(counter).HasBeenDamagedBy(Player) Then
                    If pedArray(counter).IsDead Then
                        ' PedList prevents a corpse that stays in the world from being counted
                        ' again on every tick.
                        If PedList.Contains(pedArray(counter).GetHashCode) = False Then
                            PedTally = PedTally + 1
                            PedList.Add(pedArray(counter).GetHashCode)
                            ' Restarts the stopwatch on every new kill, so the streak lasts until
                            ' Cooldown seconds pass without one.
                            ResetCooldown()
                            PedZap = True

                            ' Tallies from 2 to 11 each have a fixed sound, and a tally of 1 plays
                            ' nothing. The thresholds after 11 are tested from largest to
                            ' smallest, as in UpdateText.
                            If PedTally = 2 Then
                                My.Computer.Audio.Play(SoundsPath & "double.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 3 Then
                                My.Computer.Audio.Play(SoundsPath & "triple.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 4 Then
                                My.Computer.Audio.Play(SoundsPath & "dominating.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 5 Then
                                My.Computer.Audio.Play(SoundsPath & "mega.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 6 Then
                                My.Computer.Audio.Play(SoundsPath & "unstoppable.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 7 Then
                                My.Computer.Audio.Play(SoundsPath & "sick.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 8 Then
                                My.Computer.Audio.Play(SoundsPath & "monster.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 9 Then
                                My.Computer.Audio.Play(SoundsPath & "god.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 10 Then
                                My.Computer.Audio.Play(SoundsPath & "killing.wav", AudioPlayMode.Background)
                            ElseIf PedTally = 11 Then
                                My.Computer.Audio.Play(SoundsPath & "holy.wav", AudioPlayMode.Background)
                            ElseIf PedTally > 9999 Then
                                My.Computer.Audio.Play(SoundsPath & "ultra.wav", AudioPlayMode.Background)
                            ElseIf PedTally > 999 Then
                                ' Rnd() lies in [0, 1), so Rnd() * 11 + 0.5 lies in [0.5, 11.5),
                                ' and CInt rounds that to a whole number from 0 to 11. For
                                ' example, 0.4 gives 4.9, which rounds to 5. Exact halves round to
                                ' the even number, so 2.5 becomes 2.
                                rDrawText = CInt(Rnd() * 11 + 0.5)
                                ' The same index chooses the matching headline in UpdateText, so
                                ' sound and text agree; for example, 8 plays rampage.wav and shows
                                ' RAMPAGE!!!.
                                Select Case rDrawText
                                    Case 1
                                        My.Computer.Audio.Play(SoundsPath & "combo.wav", AudioPlayMode.Background)
                                    Case 2
                                        My.Computer.Audio.Play(SoundsPath & "dominating.wav", AudioPlayMode.Background)
                                    Case 3
                                        My.Computer.Audio.Play(SoundsPath & "god.wav", AudioPlayMode.Background)
                                    Case 4
                                        My.Computer.Audio.Play(SoundsPath & "holy.wav", AudioPlayMode.Background)
                                    Case 5
                                        My.Computer.Audio.Play(SoundsPath & "killing.wav", AudioPlayMode.Background)
                                    Case 6
                                        My.Computer.Audio.Play(SoundsPath & "mega.wav", AudioPlayMode.Background)
                                    Case 7
                                        My.Computer.Audio.Play(SoundsPath & "monster.wav", AudioPlayMode.Background)
                                    Case 8
                                        My.Computer.Audio.Play(SoundsPath & "rampage.wav", AudioPlayMode.Background)
                                    Case 9
                                        My.Computer.Audio.Play(SoundsPath & "sick.wav", AudioPlayMode.Background)
                                    Case 10
                                        My.Computer.Audio.Play(SoundsPath & "ultra.wav", AudioPlayMode.Background)
                                    Case 11
                                        My.Computer.Audio.Play(SoundsPath & "unstoppable.wav", AudioPlayMode.Background)
                                End Select
                            ElseIf PedTally > 99 Then
                                ' Same random pick as the four-digit branch; only the PedTally
                                ' range differs, and UpdateText uses that range to format the
                                ' counter.
                                rDrawText = CInt(Rnd() * 11 + 0.5)
                                Select Case rDrawText
                                    Case 1
                                        My.Computer.Audio.Play(SoundsPath & "combo.wav", AudioPlayMode.Background)
                                    Case 2
                                        My.Computer.Audio.Play(SoundsPath & "dominating.wav", AudioPlayMode.Background)
                                    Case 3
                                        My.Computer.Audio.Play(SoundsPath & "god.wav", AudioPlayMode.Background)
                                    Case 4
                                        My.Computer.Audio.Play(SoundsPath & "holy.wav", AudioPlayMode.Background)
                                    Case 5
                                        My.Computer.Audio.Play(SoundsPath & "killing.wav", AudioPlayMode.Background)
                                    Case 6
                                        My.Computer.Audio.Play(SoundsPath & "mega.wav", AudioPlayMode.Background)
                                    Case 7
                                        My.Computer.Audio.Play(SoundsPath & "monster.wav", AudioPlayMode.Background)
                                    Case 8
                                        My.Computer.Audio.Play(SoundsPath & "rampage.wav", AudioPlayMode.Background)
                                    Case 9
                                        My.Computer.Audio.Play(SoundsPath & "sick.wav", AudioPlayMode.Background)
                                    Case 10
                                        My.Computer.Audio.Play(SoundsPath & "ultra.wav", AudioPlayMode.Background)
                                    Case 11
                                        My.Computer.Audio.Play(SoundsPath & "unstoppable.wav", AudioPlayMode.Background)
                                End Select
                            ElseIf PedTally > 11 Then
                                ' First random pick of a streak, reached from the 12th kill up to
                                ' 99.
                                rDrawText = CInt(Rnd() * 11 + 0.5)
                                Select Case rDrawText
                                    Case 1
                                        My.Computer.Audio.Play(SoundsPath & "combo.wav", AudioPlayMode.Background)
                                    Case 2
                                        My.Computer.Audio.Play(SoundsPath & "dominating.wav", AudioPlayMode.Background)
                                    Case 3
                                        My.Computer.Audio.Play(SoundsPath & "god.wav", AudioPlayMode.Background)
                                    Case 4
                                        My.Computer.Audio.Play(SoundsPath & "holy.wav", AudioPlayMode.Background)
                                    Case 5
                                        My.Computer.Audio.Play(SoundsPath & "killing.wav", AudioPlayMode.Background)
                                    Case 6
                                        My.Computer.Audio.Play(SoundsPath & "mega.wav", AudioPlayMode.Background)
                                    Case 7
                                        My.Computer.Audio.Play(SoundsPath & "monster.wav", AudioPlayMode.Background)
                                    Case 8
                                        My.Computer.Audio.Play(SoundsPath & "rampage.wav", AudioPlayMode.Background)
                                    Case 9
                                        My.Computer.Audio.Play(SoundsPath & "sick.wav", AudioPlayMode.Background)
                                    Case 10
                                        My.Computer.Audio.Play(SoundsPath & "ultra.wav", AudioPlayMode.Background)
                                    Case 11
                                        My.Computer.Audio.Play(SoundsPath & "unstoppable.wav", AudioPlayMode.Background)
                                End Select
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts each vehicle near the player that the player has damaged and that can no longer be
    ''' driven. Vehicles add only to VehTally and the red flash, not to the sounds or the high
    ''' score.
    ''' </summary>
    Private Sub UpdateDeadVehicles()
        ' Only vehicles within Radius of the player are considered, so a wreck outside that
        ' distance is never counted.
        Dim vehArray As Vehicle() =
               World.GetNearbyVehicles(Player, Radius)
        For counter As Integer = 0 To vehArray.Length - 1
            If vehArray(counter).Exists Then
                If vehArray(counter).HasBeenDamagedBy(Player) Then
                    ' Being undriveable is what this code treats as destroyed.
                    If Not vehArray(counter).IsDriveable Then
                        If VehList.Contains(vehArray(counter).GetHashCode) = False Then
                            VehTally = VehTally + 1
                            VehList.Add(vehArray(counter).GetHashCode)
                            ' A wrecked vehicle also restarts the cooldown, so it keeps the ped
                            ' streak alive.
                            ResetCooldown()
                            VehZap = True
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes the score to setting.cfg under HighScore, the same key that the highscore field and
    ''' the constructor read at start-up.
    ''' </summary>
    Public Shared Sub saveHighScore(ByVal newScore As Integer)
        WriteCfgValue("HighScore", newScore, SettingsPath & "setting.cfg")
    End Sub

    ''' <summary>
    ''' Ends the streak when the cooldown has run out or the player is dead, records a new best if
    ''' PedTally beats it, and then clears the tallies and the stopwatch.
    ''' </summary>
    Private Sub CheckStreak()
        ' Cooldown is in seconds, so a value of 5 ends the streak once more than 5000 ms have
        ' passed since the last kill. After a reset the stopwatch reads 0, so between streaks this
        ' is true only while the player is dead; on those ticks the tallies, already zero, are
        ' simply zeroed again.
        If (mTimer.ElapsedMilliseconds > Cooldown * 1000) OrElse (Player.IsDead) Then
            _KillStreak = False

            ' Only a strictly higher tally counts, so equalling the record shows nothing.
            If PedTally > highscore Then
                ' The message uses the game's colour codes; for a tally of 15 it reads "New
                ' Record!", a line break, then "~w~~r~15 Kills!".
                _scaleform.CallFunction("SHOW_MISSION_PASSED_MESSAGE", String.Format("New Record!" & vbLf & "~w~{0}", "~r~" & PedTally & " Kills!"), "", 100, True, 0, True)
                ' Starts the display phase that OnTick renders and later fades out.
                _displayTimer.Start()
                My.Computer.Audio.Play(SoundsPath & "roundclear.wav", AudioPlayMode.Background)
                ' The in-memory value is updated as well as the file, so the next streak is
                ' compared with the new record without reading the file again.
                highscore = PedTally
                saveHighScore(PedTally)
            End If

            VehTally = 0
            PedTally = 0
            ' Stopping and resetting makes ElapsedMilliseconds read 0 until ResetCooldown starts
            ' the stopwatch again on the next kill.
            mTimer.Stop()
            mTimer.Reset()

        End If
    End Sub


    ''' <summary>
    ''' Restarts the streak stopwatch from zero and marks the streak as live, so that UpdateUI runs
    ''' from the next tick.
    ''' </summary>
    Private Sub ResetCooldown()
        ' A running stopwatch is stopped, reset and started, so the elapsed time starts again from
        ' zero; a stopped one was already reset by CheckStreak and only needs starting.
        If mTimer.IsRunning Then
            mTimer.Stop()
            mTimer.Reset()
            mTimer.Start()
        Else
            mTimer.Start()
        End If
        _KillStreak = True
    End Sub

    ''' <summary>
    ''' Works out the sizes, flash colours and remaining cooldown for the streak display from the
    ''' current UI size, the zap flags and the stopwatch. OnTick calls it only while _KillStreak is
    ''' True.
    ''' </summary>
    Private Sub UpdateUI()
        Dim UIHeight, UIWidth As Integer
        UIHeight = UI.HEIGHT
        UIWidth = UI.WIDTH

        ' Sizes are fractions of the UI; for example, a 1280 by 720 UI gives MeterWidth =
        ' round(92.8) = 93, MeterHeight = 180 and FontHeight = CInt(52.92) = 53.
        Dim MeterWidth As Integer = CInt(Math.Round(UIWidth * 0.0725))
        Dim MeterHeight As Integer = CInt(Math.Round(UIHeight * 0.25))
        Dim FontHeight As Integer = CInt(UIHeight * 0.0735)

        Dim PedScaleColor As Color = Color.Ivory
        ' Reading a zap flag also clears it, so each new kill or wreck turns the colour red for
        ' one call only.
        If PedZap = True Then
            PedScaleColor = Color.Red
            PedZap = False
        End If

        Dim VehScaleColor As Color = Color.Ivory
        If VehZap = True Then
            VehScaleColor = Color.Red
            VehZap = False
        End If

        ' The remaining seconds are rounded to two places; for example, Cooldown 5 and 3250 ms
        ' elapsed give 5 - 3.25 = 1.75.
        Dim cTimer As Decimal = Math.Round(Cooldown - (mTimer.ElapsedMilliseconds / 1000D), 2)
        ' Between the cooldown running out and CheckStreak ending the streak the result could go
        ' negative, so it is held at zero.
        If cTimer < Decimal.Zero Then
            cTimer = Decimal.Zero
        End If
    End Sub

    ''' <summary>
    ''' The configured key flips modEnable and shows a notification for the new state. Both branches
    ''' test the same key, so each press toggles exactly once.
    ''' </summary>
    Sub OnKeyDown(ByVal o As Object, ByVal e As KeyEventArgs) Handles MyBase.KeyDown

        If e.KeyCode = My.Settings.keyEnable AndAlso modEnable = False Then
            UI.Notify("~r~Killing Spree Mod ~s~Enabled.")
            modEnable = True
        ElseIf e.KeyCode = My.Settings.keyEnable AndAlso modEnable = True Then
            UI.Notify("~r~Killing Spree Mod ~s~Disabled.")
            modEnable = False
        End If

    End Sub


End Class
