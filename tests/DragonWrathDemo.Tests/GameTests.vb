Imports System.Diagnostics

''' <summary>
''' Each test plays the real game through Game.Play with real key presses and taps. Most first clear
''' the stored settings so the game starts as a first run. HeldButtonsChooseTheDirection and
''' EnemyWavesSpawnAndFire do not, so they start with whatever an earlier run stored.
''' </summary>
Public Class GameTests

    Private Shared Function StartNewGame(ByVal frm As Form1) As IEnumerable(Of Func(Of Boolean))
        ' The menu starts with New Game highlighted, so button 1 starts a game; the second
        ' condition waits for the game window to exist and be visible.
        Return {Press("1"), Function() GameWindow(frm) IsNot Nothing AndAlso GameWindow(frm).Visible}
    End Function

    Private Shared Function CurY(ByVal frm As Form1) As Integer
        ' Read from the game window's own member, which must hold an Integer.
        Return Member(Of Integer)(GameWindow(frm), "CurY")
    End Function

    <Fact>
    Public Sub NewGameStartsLevelOneWithTheHudAndMusic()
        StoreSettings(Nothing)
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      Assert.True(Member(Of Panel)(frm, "pnlHud").Visible)
                      ' Lives, score and health, as Hud joins them.
                      Assert.Equal("x3 0 100%", Hud(frm))
                      For Each name As String In {"lblLives", "lblScore", "lblHealth"}   ' Mono leaves out a line the label can't hold
                          Dim label As Label = Member(Of Label)(frm, name)
                          Assert.True(label.Height > label.Font.Height, name & " is lower than its font's line")
                      Next
                      Assert.Equal(2, Engine(frm).GetPlayingChannelMod())   ' L1.mod's 4 channels, capped by the engine's 2
                      Dim startY As Integer = CurY(frm)
                      ' Passes only once CurY has fallen at least 30 below its value at the start,
                      ' so the step times out if CurY stops decreasing.
                      Yield Function() CurY(frm) <= startY - 30
                  End Function)
    End Sub

    <Fact>
    Public Sub TheDragonFliesInsideItsBoundsAndFiresOncePer600ms()
        StoreSettings(Nothing)
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      ' The same Player object is read throughout the test, so later asserts see
                      ' its live position.
                      Dim dragon As Player = GameWindow(frm).Dragon
                      Yield Press(2.5, "Left")
                      ' Two and a half seconds of Left must end on the left limit, the same -50
                      ' the rules tests give as MinX; four seconds of Right must end on MaxX 218.
                      Assert.Equal(-50, dragon.X)
                      Yield Press(4, "Right")
                      Assert.Equal(218, dragon.X)
                      Yield Press(0.5, "Up")
                      ' An inclusive range.
                      Assert.InRange(dragon.Y, 10, 240)

                      Dim fireballs As New HashSet(Of Projectile)
                      Dim heard As Boolean = False
                      ' Press starts holding button 1 at once; the condition below runs on every
                      ' tick until the key is released.
                      Dim fire As Func(Of Boolean) = Press(1.5, "1")
                      Yield Function()
                                ' Fireballs leave the list again, so each poll adds what is there
                                ' now and the set keeps each one seen, once.
                                For Each p As Projectile In Projectiles(frm, Projectile.enumOwner.Player)
                                    fireballs.Add(p)
                                Next
                                ' Latches True once any poll sees a fireball while an effect
                                ' channel plays.
                                heard = heard OrElse (fireballs.Count > 0 AndAlso Engine(frm).GetPlayingChannelSfx() > 0)
                                Return fire()
                            End Function
                      ' 1.5 s of firing at one shot per 600 ms gives two or three, depending on
                      ' when the first shot falls.
                      Assert.InRange(fireballs.Count, 2, 3)
                      Assert.True(heard)
                  End Function)
    End Sub

    <Fact>
    Public Sub HeldButtonsChooseTheDirection()
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      Dim dragon As Player = GameWindow(frm).Dragon
                      ' With 90 up and 180 left, as in the Animate rule, the cases say that a held
                      ' pair of opposite keys resolves to Down and to Right, and that Up with Left
                      ' and Right heads up and right.
                      Dim cases As New Dictionary(Of String(), Integer) From {
                          {{"Up", "Left"}, 135}, {{"Down", "Right"}, 315}, {{"Up", "Down"}, 270}, {{"Left", "Right"}, 0}, {{"Up", "Left", "Right"}, 45}}
                      For Each held In cases
                          ' The keys go down here, before the first condition below is polled.
                          Dim keys As Func(Of Boolean) = Press(0.8, held.Key)
                          ' While the keys are held the dragon must head that way at speed 6;
                          ' after xdotool releases them it must stop.
                          Yield Function() dragon.Direction = held.Value AndAlso dragon.Velocity = 6
                          Yield keys
                          Yield Function() dragon.Velocity = 0
                      Next
                  End Function)
    End Sub

    <Fact>
    Public Sub EnemyWavesSpawnAndFire()
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      ' Waits for the first wave, with no input.
                      Yield Function() Enemies(frm).Count > 0
                      Assert.InRange(Enemies(frm).Count, 1, 4)
                      ' Every enemy must be worth one of these four scores.
                      Assert.All(Enemies(frm), Sub(e) Assert.Contains(CInt(e.ScoreValue), {25, 50, 75, 100}))
                      Yield Function() Projectiles(frm, Projectile.enumOwner.Enemy).Count > 0
                  End Function)
    End Sub

    <Fact>
    Public Sub HitsScoreAndCostHealthUntilTheGameIsOver()
        StoreSettings(Nothing)
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      Dim gw As GameWindow = GameWindow(frm)
                      ' an enemy of the test's own, far from the dragon, holds the waves back
                      gw.AddEnemy(NewEnemy(0, 5, 10))

                      ' Holds fire for one second, starting now.
                      Dim fire As Func(Of Boolean) = Press(1.0, "1")
                      Yield Function() Projectiles(frm, Projectile.enumOwner.Player).Count > 0
                      Dim fireball As Projectile = Projectiles(frm, Projectile.enumOwner.Player)(0)
                      ' A 20-px target placed 12 px above an 8-px fireball at (x, y) overlaps it
                      ' from y−12+20 = y+8 upward, so the fireball flies into it.
                      Dim target As Enemy = NewEnemy(fireball.X, fireball.Y - 12, 20)   ' above the dragon's own box
                      target.ScoreValue = 40
                      gw.AddEnemy(target)
                      ' Waits for the score and for a sprite 32 px wide among the window's
                      ' sprites.
                      Yield Function() Member(Of Label)(frm, "lblScore").Text = "40" AndAlso gw.Sprites.Cast(Of Sprite)().Any(Function(s) s.Width = 32)
                      Assert.True(target.MarkedForDelete)
                      ' Waits for the fire key's release before the hits begin.
                      Yield fire

                      Dim health As Label = Member(Of Label)(frm, "lblHealth")
                      Dim colours As New List(Of Color)
                      ' Four lives of four hits each: odd hits drop an enemy body onto the
                      ' dragon's collision box and even hits drop an enemy shot there.
                      For life As Integer = 3 To 0 Step -1
                          For hit As Integer = 1 To 4
                              ' After a lost life the dragon may be inactive, so the next hit is
                              ' placed only once it is active again.
                              Yield Function() gw.Dragon.IsActive
                              Dim box As Rectangle = gw.Dragon.Collision_Rectangle
                              If hit Mod 2 = 0 Then
                                  gw.AddProjectile(NewProjectile(Projectile.enumOwner.Enemy, box.X, box.Y))
                              Else
                                  gw.AddEnemy(NewEnemy(box.X, box.Y, 10))
                              End If
                              Dim before As String = Hud(frm)
                              ' Waits for any HUD change, then records the health label's colour
                              ' for this hit.
                              Yield Function() Hud(frm) <> before
                              colours.Add(health.ForeColor)
                              ' Hits 1 to 3 cost 25 % each, e.g. hit 2 on the third life gives "x3
                              ' 40 50%". Hit 4 takes a life and refills health, except on the last
                              ' life, where health stays at 0 %.
                              If hit < 4 Then
                                  Assert.Equal("x" & life & " 40 " & (100 - 25 * hit) & "%", Hud(frm))
                              ElseIf life > 0 Then
                                  Assert.Equal("x" & (life - 1) & " 40 100%", Hud(frm))
                              Else
                                  Assert.Equal("x0 40 0%", Hud(frm))
                              End If
                          Next
                      Next
                      ' The first life's colours at 75 %, 50 % and 25 % health, then at full
                      ' health on the next life.
                      Assert.Equal({Color.SeaGreen, Color.Orange, Color.Red, Color.DarkGreen}, colours.Take(4))
                      Assert.True(Member(Of Panel)(frm, "PnlGameOver").Visible)
                      ' With the stored settings cleared, the score of 40 is stored as the high
                      ' score.
                      Assert.Equal("40", StoredSetting("HighScore"))
                  End Function)
    End Sub

    <Fact>
    Public Sub TheLevelEndsAfterTheMapHasScrolledAndATapReturnsToTheMenu()
        ' A stored high score and level above anything the test reaches, so neither may change.
        StoreSettings(New Dictionary(Of String, String) From {
            {"SoundEffects", "true"}, {"Music", "true"}, {"EffectVolume", "20"}, {"MusicVolume", "20"}, {"HighScore", "100000"}, {"HighLevel", "3"}})
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      GameWindow(frm).AddEnemy(NewEnemy(0, 5, 10))      ' holds the waves back
                      Dim gameOver As Panel = Member(Of Panel)(frm, "PnlGameOver")
                      ' The level's end is awaited with no input at all.
                      Yield Function() gameOver.Visible
                      Dim frozen As Integer = CurY(frm)
                      Yield Wait(300)
                      ' Once the game is over, CurY must no longer change.
                      Assert.Equal(frozen, CurY(frm))
                      Assert.Equal("100000", StoredSetting("HighScore"))  ' a lower score leaves the stored one
                      Assert.Equal("3", StoredSetting("HighLevel"))

                      ' A tap inside the game-over picture returns to the menu.
                      Yield Tap(Member(Of PictureBox)(frm, "PicGameOver"), 100, 70)
                      Yield Function() Not gameOver.Visible AndAlso GameMenu(frm) IsNot Nothing
                      Assert.Equal(Highlighted("mnuMainNew"), MenuState(frm))
                      Assert.False(Member(Of Panel)(frm, "pnlHud").Visible)
                  End Function)
    End Sub

    <Fact>
    Public Sub PauseStopsTheGameAndTheMusicUntilResumedOrQuit()
        StoreSettings(Nothing)
        Game.Play(Iterator Function(frm As Form1)
                      For Each condition In StartNewGame(frm)
                          Yield condition
                      Next
                      Dim pause As Panel = Member(Of Panel)(frm, "PnlPause")
                      Dim sound As HekkusNet.HekkusSound = Engine(frm)
                      ' Button 2 pauses the game: the scrolling and the music both stop.
                      Yield Press("2")
                      Yield Function() pause.Visible
                      Dim frozen As Integer = CurY(frm)
                      Yield Wait(300)
                      Assert.Equal(frozen, CurY(frm))
                      Assert.Equal(0, sound.GetPlayingChannelMod())

                      Yield Press("2")
                      ' Pressing 2 again resumes: the panel hides, CurY decreases again and the
                      ' music plays on both channels.
                      Yield Function() Not pause.Visible AndAlso CurY(frm) < frozen
                      Assert.Equal(2, sound.GetPlayingChannelMod())

                      Yield Press("2")
                      Yield Function() pause.Visible
                      ' Tapping PicNo on the pause panel resumes the game with its music.
                      Yield Tap(Member(Of PictureBox)(frm, "PicNo"), 10, 7)
                      Yield Function() Not pause.Visible AndAlso sound.GetPlayingChannelMod() = 2

                      Yield Press("2")
                      Yield Function() pause.Visible
                      Yield Tap(Member(Of PictureBox)(frm, "PicYes"), 16, 8)   ' another point than PicNo's: one point twice is a double click to Mono
                      ' Tapping PicYes quits to the main menu with New Game highlighted and the
                      ' music silent.
                      Yield Function() Not pause.Visible AndAlso GameMenu(frm) IsNot Nothing
                      Assert.Equal(Highlighted("mnuMainNew"), MenuState(frm))
                      Assert.Equal(0, sound.GetPlayingChannelMod())
                  End Function)
    End Sub

End Class
