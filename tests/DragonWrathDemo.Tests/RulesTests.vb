Imports System.Threading

''' <summary>
''' Tests Sprite directly on bitmaps, without starting the game.
''' </summary>
Public Class SpriteRules

    Private Shared Function Cell(ByVal col As Integer, ByVal row As Integer) As Color
        ' A distinct colour for each sheet cell, red from the column and green from the row, e.g.
        ' Cell(3, 1) is (180, 120, 40).
        Return Color.FromArgb(255, col * 60, row * 120, 40)
    End Function

    <Fact>
    Public Sub LoadCutsFramesRowByRowWithXBackAtZero()
        Dim sheet As New Bitmap(64, 16)
        Using g As Graphics = Graphics.FromImage(sheet)
            For col As Integer = 0 To 3
                For row As Integer = 0 To 1
                    ' Four columns and two rows of 16×8 cells fill the 64×16 sheet.
                    g.FillRectangle(New SolidBrush(Cell(col, row)), col * 16, row * 8, 16, 8)
                Next
            Next
        End Using
        Dim spr As New Sprite
        spr.Load(sheet, 16, 0, 5, 16, 8, 3)      ' x 16, 32, 48, then 0 and 16 one row down

        ' A canvas the size of one frame; its centre pixel (8, 4) shows which cell was drawn.
        Dim canvas As New Bitmap(16, 8)
        Dim cells As Color() = {Cell(1, 0), Cell(2, 0), Cell(3, 0), Cell(0, 1), Cell(1, 1)}
        For frame As Integer = 0 To 4
            spr.CurrentFrame = frame
            Using g As Graphics = Graphics.FromImage(canvas)
                spr.Display(g)
            End Using
            ' ToArgb compares only the colour value, because Color equality also compares how the
            ' colour was made.
            Assert.Equal(cells(frame).ToArgb(), canvas.GetPixel(8, 4).ToArgb())
        Next

        spr.Load(sheet, 0, 0, 2, 16, 8, 4)      ' a new sheet of two frames replaces the five
        spr.CurrentFrame = 1
        spr.NextFrame()
        ' NextFrame wraps from frame 1 to 0, so the reload replaced the frame count instead of
        ' keeping five.
        Assert.Equal(0, CInt(spr.CurrentFrame))
    End Sub

    <Fact>
    Public Sub AnimateMovesByDirectionAndVelocityAndCountsTheLifetimeDown()
        Dim spr As New Sprite
        spr.Load(New Bitmap(4, 2), 0, 0, 2, 2, 2, 2)
        spr.FrameSpeed = 1
        spr.X = 100
        spr.Y = 100
        spr.Velocity = 5
        spr.Direction = 90
        spr.LifeTimeCounter = 3

        ' Speed 5 at 90 moves y from 100 to 95, and at 180 it moves x from 100 to 95. With
        ' FrameSpeed 1, each call also advances the frame, wrapping after the second.
        spr.Animate()
        Assert.Equal(New Point(100, 95), New Point(spr.X, spr.Y))      ' 90 is up the screen
        Assert.Equal(1, CInt(spr.CurrentFrame))
        spr.Direction = 180
        spr.Animate()
        Assert.Equal(New Point(95, 95), New Point(spr.X, spr.Y))
        Assert.Equal(0, CInt(spr.CurrentFrame))
        Assert.False(spr.MarkedForDelete)
        spr.Animate()
        ' The third call with LifeTimeCounter 3 marks the sprite for deletion, while IsActive
        ' stays True.
        Assert.True(spr.MarkedForDelete)
        Assert.True(spr.IsActive)
    End Sub

    <Fact>
    Public Sub StayInBoundsClampsAndIntersectsPointLeavesTheEdgesOut()
        Dim spr As New Sprite
        spr.Load(New Bitmap(20, 20), 0, 0, 1, 20, 20, 1)
        spr.MinX = -50
        spr.MaxX = 218
        spr.MinY = 10
        spr.MaxY = 235
        spr.X = -60
        spr.Y = 300
        ' Each coordinate is clamped to its own limits: (-60, 300) becomes (-50, 235) and (300, 0)
        ' becomes (218, 10).
        spr.StayInBounds()
        Assert.Equal(New Point(-50, 235), New Point(spr.X, spr.Y))
        spr.X = 300
        spr.Y = 0
        spr.StayInBounds()
        Assert.Equal(New Point(218, 10), New Point(spr.X, spr.Y))

        spr.X = 10
        spr.Y = 10
        ' A 20×20 sprite at (10, 10) contains only points with 10 < x < 30 and 10 < y < 30, so the
        ' edge lines at 10 and 30 are outside.
        Assert.True(spr.IntersectsPoint(11, 11))
        Assert.True(spr.IntersectsPoint(29, 29))
        Assert.False(spr.IntersectsPoint(10, 15))
        Assert.False(spr.IntersectsPoint(15, 10))
        Assert.False(spr.IntersectsPoint(30, 15))
        Assert.False(spr.IntersectsPoint(15, 30))
    End Sub

    <Fact>
    Public Sub ProjectilesLeaveByTheEdgesOfTheirOwner()
        ' Returns whether Projectile_inBounds marks a 9×23 projectile at (x, y) for deletion.
        Dim leaves = Function(owner As Projectile.enumOwner, x As Integer, y As Integer) As Boolean
                         Dim p As Projectile = NewProjectile(owner, x, y)
                         p.Load(New Bitmap(9, 23), 0, 0, 1, 9, 23, 1)
                         p.Projectile_inBounds()
                         Return p.MarkedForDelete
                     End Function
        Dim player As Projectile.enumOwner = Projectile.enumOwner.Player
        Dim enemy As Projectile.enumOwner = Projectile.enumOwner.Enemy
        ' A player's shot leaves only by the top: y -46 stays and -47 leaves, while x 1000 or y
        ' 400 do not remove it.
        Assert.Equal({False, True, False, False}, {leaves(player, 100, -46), leaves(player, 100, -47), leaves(player, 1000, 100), leaves(player, 100, 400)})
        ' An enemy's shot leaves by any edge: below at y 321, above at -15, right at x 291 and
        ' left at -15.
        Assert.Equal({False, True, True, True, True}, {leaves(enemy, 100, 100), leaves(enemy, 100, 321), leaves(enemy, 100, -15), leaves(enemy, 291, 100), leaves(enemy, -15, 100)})
    End Sub

End Class

''' <summary>
''' Tests Enemy's steering and lifetime on their own, with no game window.
''' </summary>
Public Class EnemyRules

    Private Shared Function Heading(ByVal x As Integer, ByVal y As Integer, ByVal fightX As Short, ByVal fightY As Short) As Integer
        Dim e As New Enemy
        e.X = x
        e.Y = y
        e.StartingX = fightX
        e.StartingY = fightY
        ' GetInitialAngle's result, turned into an Integer.
        Return CInt(e.GetInitialAngle())
    End Function

    <Fact>
    Public Sub TheInitialAngleHeadsForTheFightPosition()
        Assert.Equal(270, Heading(100, -50, 100, 100))     ' straight down
        ' Screen y grows downward. From (0, -50) the fight position lies 100 right and 150 down,
        ' 56.3° below the horizontal, so 360 − 56.3 ≈ 304; the mirrored case gives 180 + 56.3 ≈
        ' 236.
        Assert.Equal(304, Heading(0, -50, 100, 100))       ' down and right
        Assert.Equal(236, Heading(200, -50, 100, 100))     ' down and left
    End Sub

    Private Shared Function Arriving(ByVal pattern As Enemy.enumMovement) As Enemy
        ' A 20-px enemy at (100, 50), moving down at 5 toward the fight position (100, 100) on a
        ' 240×280 screen.
        Dim e As Enemy = NewEnemy(100, 50, 20)
        e.ScreenSize(240, 280)
        e.StartingX = 100
        e.StartingY = 100
        e.Velocity = 5
        e.Direction = 270
        e.Pattern = pattern
        Return e
    End Function

    <Fact>
    Public Sub MoveEnemyHoldsUntilTheFightPositionThenSwingsBetweenItsLimits()
        Dim e As Enemy = Arriving(Enemy.enumMovement.ZigZagDownNarrow)
        ' Above its fight position the enemy keeps heading down, and its firing counter stays 0.
        e.MoveEnemy()
        Assert.Equal(270, e.Direction)
        Assert.Equal(0, e.m_intcurFiringInterval)

        e.Y = 100
        ' Reaching StartingY sets the pattern's limits to 225 and 315, starts the heading at 225
        ' and sets the firing counter to 1.
        e.MoveEnemy()
        Assert.Equal({225, 225, 315, 1}, {e.Direction, e.VectorMin, e.VectorMax, e.m_intcurFiringInterval})
        Dim headings As New List(Of Integer)
        For i As Integer = 1 To 22
            e.MoveEnemy()
            headings.Add(e.Direction)
        Next
        ' The arrival move and the next ten calls head 225, the next eleven head 315, then 225
        ' again, so the heading flips every eleven calls.
        Assert.Equal({225, 315, 315, 225}, {headings(9), headings(10), headings(20), headings(21)})
    End Sub

    <Fact>
    Public Sub AnEnemyLeavesAfterItsTimeAndIsDeletedBelowTheScreen()
        Dim e As Enemy = Arriving(Enemy.enumMovement.Circles)
        Dim lasting As Enemy = Arriving(Enemy.enumMovement.Circles)
        lasting.SecsToLive = 0                              ' no time limit
        e.SecsToLive = 1
        e.CanFire = True
        e.Y = 100
        lasting.Y = 100
        e.MoveEnemy()
        lasting.MoveEnemy()
        Assert.InRange(CInt(e.SecsToLive), 0, 1)            ' the second left, not the deadline
        e.MoveEnemy()
        ' Before its time is up, a Circles enemy turns away from 270.
        Assert.NotEqual(270, e.Direction)
        Thread.Sleep(1100)
        ' Over a second later its time is up: the enemy heads straight down at 15 and stops
        ' firing, while the one with no limit keeps its speed.
        e.MoveEnemy()
        lasting.MoveEnemy()
        Assert.Equal({270, 15}, {e.Direction, e.Velocity})
        Assert.False(e.CanFire)
        Assert.NotEqual(15, lasting.Velocity)
        Assert.False(e.MarkedForDelete)
        ' y 281 is one past the 280 screen height given by ScreenSize, and that deletes the enemy.
        e.Y = 281
        e.MoveEnemy()
        Assert.True(e.MarkedForDelete)
    End Sub

End Class

''' <summary>
''' Drives GameWindow one frame per DrawFlipBackBuffer call, without showing it.
''' </summary>
Public Class GameWindowRules

    Private Shared Function NewWindow() As GameWindow
        Dim gw As New GameWindow
        gw.Width = 240
        gw.Height = 280
        gw.DrawInit(Nothing)
        Dim dragon As New Player
        dragon.Load(New Bitmap(72, 45), 0, 0, 1, 72, 45, 1)
        dragon.MinX = -50
        dragon.MaxX = 218
        dragon.MinY = 10
        dragon.MaxY = 235
        dragon.X = 100
        dragon.Y = 200
        ' The collision box is 24×40 at offset (24, 3), much smaller than the 72×45 image.
        dragon.Collision_Rectangle_Width = 24
        dragon.Collision_Rectangle_Height = 40
        dragon.Collision_Rectangle_Xoffset = 24
        dragon.Collision_Rectangle_Yoffset = 3
        gw.AddDragon(dragon)
        Return gw
    End Function

    <Fact>
    Public Sub AFireballHitsOnlyTheFirstEnemyUnderItAndNotAtTheTopEdge()
        Dim gw As GameWindow = NewWindow()
        Dim first As Enemy = NewEnemy(50, 100, 20)
        gw.AddEnemy(first)
        ' Two enemies on the same spot; only the first one added may be reported.
        gw.AddEnemy(NewEnemy(50, 100, 20))
        gw.AddEnemy(NewEnemy(150, -5, 20))
        gw.AddProjectile(NewProjectile(Projectile.enumOwner.Player, 55, 105))
        ' This fireball lies inside an enemy at y -5 that reaches over the top edge, and no hit
        ' may be reported for it.
        gw.AddProjectile(NewProjectile(Projectile.enumOwner.Player, 155, 0))
        Dim hits As New List(Of Enemy)
        AddHandler gw.EnemyHit, Sub(p, e) hits.Add(e)
        gw.DrawFlipBackBuffer()
        Assert.Equal({first}, hits)
    End Sub

    <Fact>
    Public Sub EnemyShotsAndBodiesHitTheDragon()
        Dim gw As GameWindow = NewWindow()
        Dim box As Rectangle = gw.Dragon.Collision_Rectangle
        Dim shot As Projectile = NewProjectile(Projectile.enumOwner.Enemy, box.X, box.Y)
        Dim body As Enemy = NewEnemy(box.X, box.Y + 20, 10)
        gw.AddProjectile(shot)
        ' A player's own fireball inside the dragon's box must not hit the dragon.
        gw.AddProjectile(NewProjectile(Projectile.enumOwner.Player, box.X + 10, box.Y + 10))
        gw.AddEnemy(body)
        Dim hits As New List(Of Object)
        AddHandler gw.PlayerHit, Sub(p) hits.Add(p)
        AddHandler gw.PlayerEnemyHit, Sub(e) hits.Add(e)
        gw.DrawFlipBackBuffer()
        ' The shot is reported before the body within the one frame.
        Assert.Equal({CObj(shot), body}, hits)
    End Sub

    <Fact>
    Public Sub EnemiesFireAtTheirInterval()
        Dim gw As GameWindow = NewWindow()
        Dim gunner As Enemy = NewEnemy(50, 100, 20)
        gunner.CanFire = True
        ' NewEnemy leaves CanFire False, so quiet never fires; at an interval of 3, ten frames
        ' give the gunner three shots.
        gunner.FiringInterval = 3
        Dim quiet As Enemy = NewEnemy(150, 100, 20)
        quiet.FiringInterval = 3
        gw.AddEnemy(gunner)
        gw.AddEnemy(quiet)
        Dim shots As New List(Of Enemy)
        AddHandler gw.EnemyFire, Sub(e) shots.Add(e)
        For frame As Integer = 1 To 10
            gw.DrawFlipBackBuffer()
        Next
        Assert.Equal({gunner, gunner, gunner}, shots)
    End Sub

    <Fact>
    Public Sub TheDragonFiresOncePer600msWhileFiring()
        Dim gw As GameWindow = NewWindow()
        Dim shots As Integer = 0
        AddHandler gw.DragonFire, Sub(p, x, y) shots += 1
        gw.Firing = True
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Frames come every 20 ms for 1.3 s; three shots means one on the first frame and one each
        ' at 600 and 1200 ms.
        While watch.ElapsedMilliseconds < 1300
            gw.DrawFlipBackBuffer()
            Thread.Sleep(20)
        End While
        Assert.Equal(3, shots)
    End Sub

    <Fact>
    Public Sub TheLevelEndsAfterOnePassOfTheMapWithAMapTickEvery20Frames()
        Dim gw As GameWindow = NewWindow()
        gw.Read_map(1)
        gw.TileOn = True
        Dim map As New Bitmap(GetType(GameWindow).Assembly.GetManifestResourceStream("Dragon_Wrath_Demo.Level1.jpg"))
        ' The expected last frame, e.g. a map 880 px high gives (880 − 280) \ 3 + 1 = 201.
        Dim lastFrame As Integer = (map.Height - 280) \ 3 + 1
        Dim frame As Integer = 0
        Dim ends As New List(Of Integer)
        Dim ticks As New List(Of Point)
        ' Both handlers read frame, which the For below reuses as its counter, so they record the
        ' frame in which each event was raised.
        AddHandler gw.EndLevel, Sub() ends.Add(frame)
        AddHandler gw.MapTick, Sub(count, position) ticks.Add(New Point(frame, position))
        For frame = 1 To lastFrame + 10
            gw.DrawFlipBackBuffer()
        Next
        ' EndLevel must come once, on lastFrame, and not again in the ten frames after it.
        Assert.Equal({lastFrame}, ends)
        ' The tick raised in call 19 reports position 20, and one follows every 20 calls after
        ' that.
        Assert.Equal({New Point(19, 20), New Point(39, 40), New Point(59, 60)}, ticks.Take(3))
    End Sub

End Class

''' <summary>
''' Tests menu taps through OnMouseDown, with no display.
''' </summary>
Public Class MenuRules

    Private Class TappedMenu
        Inherits Menu
        Public Sub Tap(ByVal x As Integer, ByVal y As Integer)
            ' Calls the protected handler with a left click at (x, y) in client coordinates.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub ATapReportsTheFirstActiveSpriteUnderIt()
        Dim menu As New TappedMenu
        For Each name As String In {"hidden", "first", "second"}
            Dim spr As New Sprite
            spr.Load(New Bitmap(50, 50), 0, 0, 1, 50, 50, 1)
            spr.Name = name
            ' "hidden" sits at (0, 0) and the other two are stacked at (10, 10), all 50×50.
            spr.X = If(name = "hidden", 0, 10)
            spr.Y = spr.X
            spr.IsActive = name <> "hidden"
            menu.AddSprite(spr)
        Next
        Dim reported As New List(Of String)
        AddHandler menu.SpriteCollisionMouse, Sub(spr) reported.Add(spr.Name)
        menu.Tap(20, 20)
        menu.Tap(5, 5)
        ' (20, 20) lies in all three sprites, but only "first" is reported: hidden is inactive and
        ' only one sprite is reported per tap. (5, 5) lies only in hidden and reports nothing.
        Assert.Equal({"first"}, reported)
    End Sub

End Class
