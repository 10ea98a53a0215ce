Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Each test runs the host stand-in, with the script loaded, from its own copy of the host's output
''' folder, types commands on its standard input and reads what it prints.
''' </summary>
Public Class KillingSpreeTests
    Implements IDisposable

    Private Const Settings As String = "Cooldown=1" & vbLf & "Radius=50" & vbLf & "HighScore=99" & vbLf & "keyEnable=F10"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly _settingsPath As String = Path.Combine(_folder, "scripts", "KillingSpree", "setting.cfg")

    Public Sub New()
        ' The host's output folder is found by swapping the test project's path part for
        ' stubs/GameHost; the trailing separator is trimmed so each relative part cut below starts
        ' with one.
        Dim source As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar).Replace(Path.Combine("tests", "KillingSpree2.Tests"), Path.Combine("stubs", "GameHost"))
        For Each sourceFile As String In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim target As String = _folder & sourceFile.Substring(source.Length)
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(sourceFile, target)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    Private Function RunHost(ByVal cfg As String, ByVal ParamArray commands As String()) As String
        ' WriteAllText creates no folders, so the copied output must already hold
        ' scripts/KillingSpree.
        File.WriteAllText(_settingsPath, cfg)
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(_folder, "GameHost.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        ' MONO_IOMAP=all lets Mono match paths case-insensitively and with either slash.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using host As Process = Process.Start(info)
            ' stderr is drained in the background so a full stderr pipe cannot stall the host
            ' while stdout is read to its end.
            host.StandardError.ReadToEndAsync()
            host.StandardInput.Write(String.Join(vbLf, commands) & vbLf)
            ' Closing stdin makes the host's ReadLine return Nothing after the last command,
            ' ending its loop so ReadToEnd can finish.
            host.StandardInput.Close()
            Dim output As String = host.StandardOutput.ReadToEnd()
            host.WaitForExit()
            ' CRs are stripped so the patterns can match line ends with \n alone.
            Return output.Replace(vbCr, "")
        End Using
    End Function

    <Fact>
    Public Sub KeyEnableTogglesTheScript()
        Dim output As String = RunHost(Settings, "key F10", "kill 1", "key F10", "kill 1")
        Dim disabledAt As Integer = output.IndexOf("notify: ~r~Killing Spree Mod ~s~Disabled.")
        ' Each InRange checks both that the text is present (index 0 or more) and that it comes
        ' before the bound's text.
        Assert.InRange(output.IndexOf("notify: ~r~Killing Spree Mod ~s~Enabled."), 0, output.IndexOf("""1 Combo"""))
        Assert.InRange(output.IndexOf("""1 Combo"""), 0, disabledAt)
        Assert.DoesNotContain("Combo", output.Substring(disabledAt))
        Assert.EndsWith(": nothing", output.Trim)
    End Sub

    <Fact>
    Public Sub KillsAreCountedOnceEachWithCounterThenBanner()
        Dim output As String = RunHost(Settings, "key F10", "kill 1", "hurt 1", "wait 300", "kill 1", "kill 10")
        ' The hurt ped and the same body seen on later frames add nothing between the first two kills.
        Assert.Matches("frame @\d+:\n  ""1 Combo"" 0 0.01388889 0.8 #FFFF00\nframe @\d+:\n  ""2 KILL!"" 0.5 0.1388889 2 #87CEFA centre\n  ""2 Combo""", output)
        Assert.Matches("""(COMBO WHORE|DOMINATING|GOD LIKE|HOLY SHIT|KILLING SPREE|MEGA KILL!|MONSTER KILL!|RAMPAGE!!!|WICKED SICK|ULTRA KILL|UNSTOPPABLE)"" .*\n  ""12 Combo""", output)
    End Sub

    <Fact>
    Public Sub WreckWithinRadiusKeepsTheStreakAndOneBeyondDoesNot()
        Dim output As String = RunHost(Settings, "key F10", "kill 1", "wait 700", "wreck 1", "wait 700", "kill 1",
                                       "wait 700", "wreck 1 200", "wait 700", "kill 1")
        ' [^@]* allows no frame between the "2 Combo" line and the empty frame, and .*\n$ makes
        ' the "1 Combo" frame the last output.
        Assert.Matches("""2 Combo""[^@]*@\d+: nothing\nframe @\d+:\n  ""1 Combo"".*\n$", output)
    End Sub

    <Fact>
    Public Sub StreakEndsAfterCooldownAndAtOnceOnDeath()
        ' The 1500 ms wait is expected to outlast Cooldown=1; die then empties the screen with no
        ' wait.
        Dim output As String = RunHost(Settings, "key F10", "kill 2", "wait 1500", "kill 1", "die")
        Assert.Matches("""2 Combo""[^@]*@\d+: nothing\nframe @\d+:\n  ""1 Combo"".*\nframe @\d+: nothing\n$", output)
    End Sub

    <Fact>
    Public Sub BeatingTheRecordShowsBannerAndSavesItButATieDoesNot()
        ' With HighScore=2 the first 3-kill streak is a record, while the second only ties the
        ' saved 3, so one message is allowed.
        Dim output As String = RunHost(Settings.Replace("HighScore=99", "HighScore=2"),
                                       "key F10", "kill 3", "die", "wait 4500", "respawn", "kill 3", "die")
        Assert.Single(Regex.Matches(output, "SHOW_MISSION_PASSED_MESSAGE"))
        ' In a VB literal "\\n" is two backslashes, so the pattern matches the literal \n that
        ' Scaleform.CallFunction prints for each line feed.
        Assert.Matches("scaleform: SHOW_MISSION_PASSED_MESSAGE New Record!\\n~w~~r~3 Kills!.*\n(.*\n)*  movie MP_BIG_MESSAGE_FREEMODE\n(.*\n)*scaleform: TRANSITION_OUT\n(.*\n)*frame @\d+: nothing\n", output)
        ' WriteCfgValue rewrites only the matching line, so the other lines keep their text and
        ' order.
        Assert.Equal({"Cooldown=1", "Radius=50", "HighScore=3", "keyEnable=F10"}, File.ReadAllLines(_settingsPath))
    End Sub

    <Fact>
    Public Sub KeyEnableComesFromSettingsAndAnUnknownKeyFailsTheScript()
        Dim output As String = RunHost(Settings.Replace("F10", "F9"), "key F10", "key F9", "key F10")
        Assert.Equal({"notify: ~r~Killing Spree Mod ~s~Enabled."}, output.Split(vbLf(0)).Where(Function(line) line.StartsWith("notify:")))
        ' The test expects the F1O setting to fail the script's construction, leaving the host
        ' nothing to tick.
        output = RunHost(Settings.Replace("F10", "F1O"), "key F10", "kill 2")
        Assert.StartsWith("failed: KillingSpree2.KillingSpree: ", output)
        ' With no script, every picture is empty and equals the initial _lastPicture, so RunFrame
        ' never prints a frame.
        Assert.DoesNotContain("frame", output)
    End Sub

End Class
