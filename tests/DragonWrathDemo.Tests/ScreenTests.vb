Imports System.Diagnostics
Imports System.Threading

Public Class ScreenTests

    ''' <summary>
    ''' Both sound switches are stored as lowercase "true", while the game writes "True". The casing
    ''' therefore shows which settings the game rewrote and which it left untouched.
    ''' </summary>
    Private Shared Function Settings(ByVal effectVolume As String, ByVal musicVolume As String, ByVal highScore As String, ByVal highLevel As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"SoundEffects", "true"}, {"Music", "true"}, {"EffectVolume", effectVolume}, {"MusicVolume", musicVolume}, {"HighScore", highScore}, {"HighLevel", highLevel}}
    End Function

    ''' <summary>
    ''' The order matches the expected arrays in the settings assertions, because each name is
    ''' looked up through StoredSetting in turn.
    ''' </summary>
    Private Shared ReadOnly SettingNames As String() = {"SoundEffects", "Music", "EffectVolume", "MusicVolume", "HighScore", "HighLevel"}

    <Fact>
    Public Sub OptionsSaveOnlyChangedSettingsAndSetTheEngineVolumes()
        ' The menu starts on mnuMainNew. Two Downs pass High Score and land on Options, and "1"
        ' opens it, making mnuOptionsCancel the exit item.
        StoreSettings(Settings("20", "20", "0", "1"))
        Game.Play(Iterator Function(frm As Form1)
                      Yield Press("Down")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainHighScore")
                      Yield Press("Down")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainOptions")
                      Yield Press("1")
                      Yield Function() MenuState(frm) = "Exit mnuOptionsCancel"
                      Dim sfx As TrackBar = Member(Of TrackBar)(frm, "SliderSfx")
                      Assert.True(sfx.Visible AndAlso Member(Of TrackBar)(frm, "SliderMusic").Visible AndAlso Member(Of CheckBox)(frm, "chkMusic").Visible)
                      Assert.Equal(20, sfx.Value)
                      ' The slider must end at or above y = 204, or it overlaps the caption below
                      ' it.
                      Assert.True(sfx.Bottom <= 204, "the SFX slider covers the Music Volume caption")

                      ' Setting Value directly runs the slider's change handling. The engine's
                      ' effect volume follows at once, and exactly one effect channel is playing
                      ' afterwards.
                      sfx.Value = 30                                        ' as a drag of the slider leaves it
                      Assert.Equal(30, Engine(frm).VolumeSFX)
                      Assert.Equal(1, Engine(frm).GetPlayingChannelSfx())  ' the beep

                      ' Tapping menu sprite 1 leaves Options. At this point only SoundEffects
                      ' ("True") and EffectVolume ("30") have been rewritten. Music keeps its
                      ' lowercase "true", and MusicVolume, HighScore and HighLevel keep their
                      ' stored values.
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 1))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")
                      Assert.Equal({"True", "true", "30", "20", "0", "1"}, SettingNames.Select(AddressOf StoredSetting))
                      Assert.Equal(30, Engine(frm).VolumeSFX)
                      Assert.Equal(20, Engine(frm).VolumeMod)

                      ' Leaving Options highlights mnuMainNew again, so the same two Downs and "1"
                      ' reopen it.
                      Yield Press("Down")                                  ' the music slider beeps at its own level
                      Yield Press("Down")
                      Yield Press("1")
                      Yield Function() MenuState(frm) = "Exit mnuOptionsCancel"
                      sfx.Value = 40
                      Member(Of TrackBar)(frm, "SliderMusic").Value = 12
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 1))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")
                      ' Changing the music slider makes the game rewrite Music as "True" and
                      ' MusicVolume as "12". The effect values carry the new 40.
                      Assert.Equal({"True", "True", "40", "12", "0", "1"}, SettingNames.Select(AddressOf StoredSetting))
                  End Function)
    End Sub

    <Fact>
    Public Sub AboutShowsItsTextAndCancelReturns()
        Game.Play(Iterator Function(frm As Form1)
                      ' Up from mnuMainNew wraps to Exit, and a second Up reaches About.
                      Yield Press("Up")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainExit")
                      Yield Press("Up")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainAbout")
                      Yield Press("1")
                      Yield Function() MenuState(frm) = "Exit mnuCancel"
                      Dim font As New Font("Times New Roman", 9, FontStyle.Bold)
                      ' The about text must be drawn in bold 9-point black at (39, 80).
                      Assert.True(Shows(frm, "Selsavia Software Inc", font, Brushes.Black, 39, 80))
                      ' On this screen "4" acts as cancel and returns to the main menu with New
                      ' highlighted.
                      Yield Press("4")
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")
                  End Function)
    End Sub

    <Fact>
    Public Sub HighScoreShowsTheStoredScoreAndLevel()
        StoreSettings(Settings("20", "20", "1234", "2"))
        Game.Play(Iterator Function(frm As Form1)
                      ' The first tap on sprite 2 only highlights High Score. The second tap, kept
                      ' apart by the wait, opens it.
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 2))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainHighScore")
                      Yield Wait(600)                                       ' two taps on one point at once make a double click
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 2))
                      Yield Function() MenuState(frm) = "Exit mnuCancel"
                      Dim font As New Font("Times New Roman", 11, FontStyle.Bold)
                      Dim brush As New SolidBrush(Color.DarkBlue)
                      ' The stored "1234" and "2" must appear in dark blue, at y = 110 and y = 145
                      ' respectively.
                      Assert.True(Shows(frm, "High Score: 1234", font, brush, 60, 110))
                      Assert.True(Shows(frm, "Highest Level: 2", font, brush, 60, 145))
                      Yield Tap(GameMenu(frm), MenuSprite(frm, 1))
                      Yield Function() MenuState(frm) = Highlighted("mnuMainNew")
                      ' The same screen is also reached by keyboard: one Down from New, then "1".
                      Yield Press("Down")
                      Yield Press("1")
                      Yield Function() MenuState(frm) = "Exit mnuCancel"
                  End Function)
    End Sub

    <Fact>
    Public Sub TheFirstRunStoresDefaultSettingsAndLaterRunsReadThemBack()
        ' With no stored settings, this run counts as the first. The game must write the defaults:
        ' both switches on, both volumes 32, high score 0 and level 1.
        StoreSettings(Nothing)
        Game.Play(Iterator Function(frm As Form1)
                      Assert.Equal({"true", "true", "32", "32", "0", "1"}, SettingNames.Select(AddressOf StoredSetting))
                  End Function)
        ' The second run starts from effects 40, music 12 and Music "False". The sliders and check
        ' boxes must show those values straight after start-up.
        Dim stored As Dictionary(Of String, String) = Settings("40", "12", "0", "1")
        stored("Music") = "False"
        StoreSettings(stored)
        Game.Play(Iterator Function(frm As Form1)
                      Assert.Equal(40, Member(Of TrackBar)(frm, "SliderSfx").Value)
                      Assert.Equal(12, Member(Of TrackBar)(frm, "SliderMusic").Value)
                      Assert.True(Member(Of CheckBox)(frm, "chkSFX").Checked)
                      Assert.False(Member(Of CheckBox)(frm, "chkMusic").Checked)
                  End Function)
    End Sub

    ''' <summary>Runs the built game as its user starts it, and ends it with the given keys or tap.</summary>
    Private Shared Function RunAndExit(ByVal xdotool As String) As Integer
        ' The built executable is started under mono from the test output directory, with no shell
        ' in between.
        Dim start As New ProcessStartInfo("mono", "DragonWrathDemo.exe")
        start.UseShellExecute = False
        start.WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' The windows already open are recorded first, so the game's window is the one that
        ' appears only after start.
        Dim others As String() = Windows()
        Using game As Process = Process.Start(start)
            Dim window As String = Nothing
            ' The search polls up to 200 times, 100 ms apart, so it gives up after about 20
            ' seconds. It stops early once the window appears or the process has ended.
            For tries As Integer = 1 To 200
                window = Windows().Except(others).FirstOrDefault()
                If window IsNot Nothing OrElse game.HasExited Then Exit For
                Thread.Sleep(100)
            Next
            ' The pointer is moved to the window's top-left corner, so relative mouse moves in the
            ' given script are measured from that point.
            Process.Start("xdotool", "mousemove --window " & window & " 0 0").WaitForExit()
            Thread.Sleep(1500)
            ' The script runs only after a 1.5-second pause following the pointer move, giving the
            ' game time before input arrives.
            Process.Start("xdotool", xdotool).WaitForExit()
            ' A game that has not exited after 20 seconds is killed and reported as -1, so the
            ' caller's check for 0 fails instead of hanging.
            If Not game.WaitForExit(20000) Then
                game.Kill()
                Return -1
            End If
            Return game.ExitCode
        End Using
    End Function

    ''' <summary>The game windows on the display, so that a new one is told from those already there.</summary>
    Private Shared Function Windows() As String()
        ' The search matches only visible windows whose title is exactly Form1, because the
        ' pattern is anchored at both ends.
        Dim search As New ProcessStartInfo("xdotool", "search --onlyvisible --name ^Form1$")
        search.UseShellExecute = False
        search.RedirectStandardOutput = True
        Using xdotool As Process = Process.Start(search)
            ' Output is read to the end before waiting, so a full output pipe cannot stall the
            ' child process.
            Dim found As String = xdotool.StandardOutput.ReadToEnd()
            xdotool.WaitForExit()
            ' Window ids come one per line. Empty pieces are dropped, so a search with no results
            ' yields an empty array.
            Return found.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    <Fact>
    Public Sub ExitClosesTheWindowAndEndsTheProcessWithCodeZero()
        ' The keyboard path is Up to Exit, then "1". The mouse path clicks at (227, 13) from the
        ' window corner. Both must end the process with code 0.
        Assert.Equal(0, RunAndExit("keydown Up sleep 0.2 keyup Up sleep 0.3 keydown 1 sleep 0.2 keyup 1"))
        Assert.Equal(0, RunAndExit("mousemove_relative 227 13 click 1"))
    End Sub

    <Fact>
    Public Sub SoundPlayAndMemoryStatusAnswerFromThisMachine()
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' An existing file plays and gives 1, while a missing one gives 0. The overload that takes
        ' the file's bytes must also give 1.
        Assert.Equal(1, CInt(Sound.Play("beep.wav")))
        Assert.Equal(0, CInt(Sound.Play("missing.wav")))
        Dim wav As Byte() = IO.File.ReadAllBytes("beep.wav")
        Assert.Equal(1, CInt(Sound.Play(wav)))

        Dim status As New MemoryStatus.MEMORYSTATUS
        ' dwLength must already be 32 when the structure is created, before any call fills it.
        Assert.Equal(32, status.dwLength)
        MemoryStatus.GlobalMemoryStatus(status)
        Dim pageSize As Long = Environment.SystemPageSize
        ' MemTotal is read in kB and multiplied by 1024 to get bytes.
        Dim total As Long = Long.Parse(IO.File.ReadAllLines("/proc/meminfo").First(Function(l) l.StartsWith("MemTotal:")).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)(1)) * 1024
        ' Only the low 32 bits of dwTotalPhys are compared, against the total clamped to
        ' UInteger.MaxValue. A 16 GiB machine, for example, must report 4294967295.
        Assert.Equal(Math.Min(total, UInteger.MaxValue), status.dwTotalPhys And &HFFFFFFFFL)
        Assert.InRange(status.dwMemoryLoad, 1, 100)

        Dim storePages, ramPages, size As Integer
        MemoryStatus.GetSystemMemoryDivision(storePages, ramPages, size)
        Assert.Equal(pageSize, size)
        ' The RAM page count is the total divided by the page size, capped at Integer.MaxValue.
        ' For example, 8 GiB with 4096-byte pages gives 2097152.
        Assert.Equal(Math.Min(total \ pageSize, Integer.MaxValue), ramPages)
    End Sub

End Class
