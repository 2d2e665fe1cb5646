Imports System.Drawing.Imaging
Imports System.ComponentModel


''' <summary>
''' Game surface that runs one frame per timer tick: scroll the map, restore the scenery under each
''' sprite, move and draw the sprites, blit the whole frame, then erase the sprites again. AddDragon
''' and DrawInit must both run before the timer starts, because every frame uses Dragon and the
''' buffers without checking them.
''' </summary>
Public Class GameWindow
    Inherits System.Windows.Forms.Control
    ' User-accessible properties, data or methods

    Private components As System.ComponentModel.IContainer

    '--- Sprite collection

    Private m_sprSprites As New ArrayList
    Private m_sprEnemys As New ArrayList
    Private m_sprProjectiles As New ArrayList

    '--- Dragons information
    Public Dragon As Player
    Dim DragonResurectionCounter = 0

    '--- image attributes for transparent blitting
    Dim imaTransparency As New ImageAttributes

    '--- private members to help with blitting
    Dim m_iBoundsWidth As Integer
    Dim m_iBoundsHeight As Integer

    ''' <summary>
    ''' Three surfaces are kept. The double buffer holds the frame being built. The background holds
    ''' the scenery under each sprite, which EraseSprite paints back. The front buffer is this
    ''' control's own surface.
    ''' </summary>
    Dim m_bmDoubleBuffer As Bitmap
    Dim m_bmBackground As Bitmap
    Public m_gFrontBuffer As Graphics
    Dim m_gDoubleBuffer As Graphics
    Dim m_gBackGround As Graphics

    ''' <summary>
    ''' These are cached for the Add methods. Sprites added before DrawSetTransparentColor, or
    ''' before it is called again, keep the old key colour.
    ''' </summary>
    Dim m_btTransRed As Byte
    Dim m_btTransGreen As Byte
    Dim m_btTransBlue As Byte

    Dim m_tmTimer As Timer                      ' System timer control
    ''' <summary>
    ''' Holds an Environment.TickCount value in milliseconds. It sets the 600 ms gap between dragon
    ''' shots.
    ''' </summary>
    Dim m_iLastFireTime As Long                 ' system tick count of when last sprite was fired
    Dim m_lTimeLastFlipBackBuffer As Long      ' system tick count of when last blit/flip occured   

    ''' <summary>
    ''' Number of pixels the map scrolls per frame. It must stay between 1 and 279, because
    ''' showtiles copies a strip of this height.
    ''' </summary>
    Public framespeed As Short = 3
    Dim CurY As Integer
    Dim CurLevelPos As Integer
    Dim CurlevelLoop As Int16
    Public TileOn As Boolean = False

    Dim TileMap As Image

    Dim m_bolFiring As Boolean                  '== Is the gun firing?
    Const FireBallXOffset As Short = 32
    Const FireBallYOffset As Short = 16 'Not really but takes the fireballs coords from 00 to 16,16
    Dim CurDirection As String = "None" 'Contains the direction of the dragon
    Public NewDirection As String = "None" 'Contains any new direction

    '--*************EVENTS*************--
    Public Delegate Sub TimerFiredHandler()
    ''' <summary>
    ''' Raised after the frame is drawn and blitted. Input read in a handler therefore takes effect
    ''' on the next frame.
    ''' </summary>
    Public Event TimerFired As TimerFiredHandler ' Raised every time the timer control fires
    Public Event EndLevel()
    ''' <summary>
    ''' Handlers of these events run while the sprite lists are being enumerated. They must not add
    ''' to or remove from the enemy or projectile lists, or the ArrayList enumerator throws. To
    ''' remove a sprite, set MarkedForDelete; it is removed at the start of the next frame.
    ''' </summary>
    Public Event MapTick(ByVal EnemyCount As Int16, ByVal MapPosition As Int16) 'Called when the Map is ticked
    Public Event DragonFire(ByVal sprProjectile As Projectile, ByVal x As Int16, ByVal y As Int16) 'After checks Fire Dragon projector
    Public Event EnemyFire(ByVal Enemy As Enemy) 'After checks Fire the Emeny projector
    Public Event PlayerEnemyHit(ByVal sprEnemy As Enemy) 'Called when the player has hit an enemy
    Public Event EnemyHit(ByVal sprProjectile As Projectile, ByVal sprEnemy As Enemy) 'When the enemy whose is sprEnemy has been hit by sprProjectile
    Public Event PlayerHit(ByVal sprProjectile As Projectile)  ' The player was hit by sprEnemy projectile

    Sub New(ByVal Container As System.ComponentModel.IContainer)
        ' TO add the instance to the container
        ' it is normal to the constructor of the control accept a container argument

        Me.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()

        m_tmTimer = New Timer                               ' Initialize the system timer control
        AddHandler m_tmTimer.Tick, AddressOf OnTimer

    End Sub 'New


    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    '----------------------------------------------------------------------------
    ' Name: TimerStartTimer
    '
    ' Starts the built-in timer.  This timer interfaces with a handler in
    ' a higher level, which gathers input and updates the sprites
    '
    Public Sub TimerStartTimer(ByVal lMilliseconds As Integer)
        ' Each tick renders one full frame, so the interval is the frame period in milliseconds.
        m_tmTimer.Interval = lMilliseconds                  ' Set the speed of the timer
        m_tmTimer.Enabled = True                            ' Enable the timer
        ' Starting the fire clock here means the first shot comes at least 600 ms after the timer
        ' starts.
        m_iLastFireTime = Environment.TickCount
    End Sub


    '----------------------------------------------------------------------------
    ' Name: TimerStopTimer
    '
    ' Stops the built-in timer.
    '
    Public Sub TimerStopTimer()
        m_tmTimer.Enabled = False
    End Sub


    '----------------------------------------------------------------------------
    ' Name: OnTimer
    '
    ' Raise an event for whatever might be interested
    '
    Protected Sub OnTimer(ByVal source As Object, ByVal e As System.EventArgs)
        ' The frame is drawn before TimerFired is raised, so handlers see the positions from this
        ' frame.
        DrawFlipBackBuffer()                                        ' flip the back buffer
        RaiseEvent TimerFired()                                     ' raise the event, so those with code can handle it
    End Sub


    '----------------------------------------------------------------------------
    ' Name: DrawInit
    '
    ' Creates screen and back buffers.
    '
    Public Sub DrawInit(ByVal frmHost As System.Windows.Forms.Form)
        m_lTimeLastFlipBackBuffer = Environment.TickCount           ' init idle time in tick counts

        ' The buffers are a fixed 240 x 280 whatever the control's size. Sprite screen sizes,
        ' background stretching and map scrolling all use these two values.
        m_iBoundsWidth = 240                                        ' Set the width of the double buffer
        m_iBoundsHeight = 280                                         ' Set the height of the double buffer

        m_bmDoubleBuffer = New Bitmap(m_iBoundsWidth, m_iBoundsHeight)              ' Create the bitmap
        m_gDoubleBuffer = Graphics.FromImage(m_bmDoubleBuffer)          ' Create the Graphics object

        ' Read_map, DrawBackgroundImage and the Add methods all need the buffers or bounds set
        ' here, so DrawInit must run before them.
        m_gFrontBuffer = Me.CreateGraphics                          ' Get the front buffer from the Form

        m_bmBackground = New Bitmap(m_iBoundsWidth, m_iBoundsHeight)                ' Create the bitmap
        m_gBackGround = Graphics.FromImage(m_bmBackground)          ' Create the Graphics object

    End Sub 'DrawInit


    '----------------------------------------------------------------------------
    ' Name: DrawFlipBackBuffer
    '
    ' Copies the off-screen bitmap to the main windows
    '
    Public Sub DrawFlipBackBuffer()
        Dim lCurrentTime As Long                                    ' current sys tick count
        Dim nSprites As Short                                       ' Sprite counts
        Dim nEnemies As Short
        Dim nProjectiles As Short
        Dim sprEnemy As Enemy
        Dim sprProjectile As Projectile
        Dim sprSprite As Sprite
        Dim enumSprites As IEnumerator
        Dim enumProjectiles As IEnumerator
        Dim enumEnemies As IEnumerator
        lCurrentTime = Environment.TickCount                       ' Retrieve the current tickcount

        ' These counts are taken before the marked sprites are deleted. They only decide whether
        ' each list is walked. Each enumerator is created inside the same count check that later
        ' guards its Reset calls, so those checks must stay identical.
        nProjectiles = m_sprProjectiles.Count()
        nEnemies = m_sprEnemys.Count()
        nSprites = m_sprSprites.Count()
        m_lTimeLastFlipBackBuffer = lCurrentTime                    ' Record the time we blitted
        'Check if dragon is dead
        If Dragon.IsActive = False Then
            ' Frames are counted only while the dragon is inactive. It respawns at (100, 250) on
            ' the 26th tick after it stops being active.
            DragonResurectionCounter += 1
            If DragonResurectionCounter > 25 Then
                DragonResurectionCounter = 0
                Dragon.IsActive = True
                Dragon.X = 100
                Dragon.Y = 250
            End If
        End If
        ' The map scrolls only while TileOn is set. Scrolling must come before the scenery copies
        ' below, because it shifts the whole double buffer.
        If TileOn = True Then 'Redraws hideedge

            showtiles()

        End If

        ' Deletions happen here, before any enumerator exists. Marks set by this frame's event
        ' handlers therefore take effect on the next frame.
        DeleteMarkedProjectiles()
        DeleteMarkedEnemys()
        DeleteMarkedSprites()

        If Dragon.IsActive = True Then

            If Firing = True Then 'Checks if gun is firing and fires
                DragonFiring()
            End If
            ' The double buffer holds sprite-free scenery at this point, because the previous
            ' frame erased every sprite. Copying each sprite's area into the background captures
            ' what EraseSprite will paint back after this frame is blitted.
            m_gBackGround.DrawImage(m_bmDoubleBuffer, Dragon.Rectangle, Dragon.Rectangle, GraphicsUnit.Pixel)

        End If
        ' Redraw the enemy backgrounds and let the enemies fire
        If nEnemies > 0 Then
            enumEnemies = m_sprEnemys.GetEnumerator()
            While enumEnemies.MoveNext()
                sprEnemy = CType(enumEnemies.Current, Enemy)
                m_gBackGround.DrawImage(m_bmDoubleBuffer, sprEnemy.Rectangle, sprEnemy.Rectangle, _
                GraphicsUnit.Pixel)
                If sprEnemy.CanFire = True Then 'Checks that the enemy is able to fire
                    ' Resetting the counter before raising the event gives one EnemyFire per
                    ' interval, even if the handler runs for a long time.
                    If sprEnemy.m_intcurFiringInterval >= sprEnemy.m_intFiringInterval Then
                        sprEnemy.m_intcurFiringInterval = 0
                        RaiseEvent EnemyFire(sprEnemy)
                    End If
                End If
            End While
        End If

        If nProjectiles > 0 Then
            enumProjectiles = m_sprProjectiles.GetEnumerator()
            While enumProjectiles.MoveNext()
                sprProjectile = CType(enumProjectiles.Current, Projectile)
                m_gBackGround.DrawImage(m_bmDoubleBuffer, sprProjectile.Rectangle, sprProjectile.Rectangle, _
                GraphicsUnit.Pixel)
            End While
            If Dragon.IsActive = True Then 'Checks if the dragon has not been killed
                ' Reset throws if the projectile list changed after enumProjectiles was created. The
                ' only such changes here would come from an event handler.
                enumProjectiles.Reset()
                While enumProjectiles.MoveNext()
                    sprProjectile = CType(enumProjectiles.Current, Projectile)
                    ' Check for hits on active sprites only
                    If sprProjectile.IsActive Then
                        ' Don't check fir hit if projectile is over top of player
                        If sprProjectile.Y > 0 Then
                            ' Projectiles at or above the top edge (Y <= 0) are never tested for
                            ' hits. Projectile_inBounds still runs for them.
                            Select Case sprProjectile.Owner
                                '== Player Projectile = Check for enemy hits
                                Case Projectile.enumOwner.Player
                                    ' Only the first active enemy found is reported. One
                                    ' projectile never raises EnemyHit twice in a frame.
                                    CheckEnemyHit(sprProjectile)

                                    '== Enemy Projectile = Check for player hits
                                Case Projectile.enumOwner.Enemy
                                    CheckPlayerProjectileHit(sprProjectile)

                                Case Else
                            End Select
                        End If
                        sprProjectile.Projectile_inBounds()
                    End If
                End While
            End If
        End If

        ' Check if the player ran into an enemy
        If Dragon.IsActive = True And nEnemies > 0 Then
            ' enumEnemies was created in the enemy pass above, under the same check, so it is
            ' never Nothing here.
            enumEnemies.Reset()
            While enumEnemies.MoveNext()
                sprEnemy = CType(enumEnemies.Current, Enemy)

                ' Check if the player hit the enemy
                If sprEnemy.IsActive Then
                    If sprEnemy.Y > 0 Then
                        CheckPlayerEnemyHit(sprEnemy)
                    End If
                End If
            End While
        End If
        If nSprites > 0 Then
            enumSprites = m_sprSprites.GetEnumerator()
            While enumSprites.MoveNext()
                sprSprite = CType(enumSprites.Current, Sprite)
                m_gBackGround.DrawImage(m_bmDoubleBuffer, sprSprite.Rectangle, sprSprite.Rectangle, _
                GraphicsUnit.Pixel)
            End While
        End If
        ' Display the Image projectile sprites
        If nProjectiles > 0 Then
            enumProjectiles.Reset()
            While enumProjectiles.MoveNext()
                sprProjectile = CType(enumProjectiles.Current, Projectile)
                ' Each sprite is drawn at its current frame before Animate advances it. MoveEnemy
                ' likewise takes effect on the next frame.
                sprProjectile.Display(m_gDoubleBuffer)
                sprProjectile.Animate()
            End While
        End If

        If nSprites > 0 Then
            enumSprites.Reset()
            While enumSprites.MoveNext()
                sprSprite = CType(enumSprites.Current, Sprite)
                sprSprite.Display(m_gDoubleBuffer)
                sprSprite.Animate()
            End While
        End If

        ' Display the Image enemy sprites
        If nEnemies > 0 Then
            enumEnemies.Reset()
            While enumEnemies.MoveNext()
                sprEnemy = CType(enumEnemies.Current, Enemy)
                sprEnemy.Display(m_gDoubleBuffer)
                sprEnemy.MoveEnemy()
                sprEnemy.Animate()
            End While

        End If

        'Check if the direction has changed
        If CurDirection <> NewDirection Then
            ' NewDirection is applied at most once per frame. CurDirection is updated even for an
            ' unrecognised string, so that string is not applied again.
            CurDirection = NewDirection
            ChangeDirection(NewDirection)


        End If

        ' Display the Image dragon sprite
        If Dragon.IsActive = True Then

            Dragon.Display(m_gDoubleBuffer)
            Dragon.Animate()
            Dragon.StayInBounds()
        End If

        '== Blit entire scene to form
        m_gFrontBuffer.DrawImage(m_bmDoubleBuffer, 0, 0)

        ' Remove the Image dragon sprite
        If Dragon.IsActive = True Then
            ' Erasing after the blit leaves the double buffer with scenery only, ready for the
            ' next scroll.
            Dragon.EraseSprite(m_gDoubleBuffer, m_bmBackground)
        End If
        ' Remove the Image projectile sprites
        If nProjectiles > 0 Then
            enumProjectiles.Reset()
            While enumProjectiles.MoveNext()
                sprProjectile = CType(enumProjectiles.Current, Projectile)
                sprProjectile.EraseSprite(m_gDoubleBuffer, m_bmBackground)
            End While
        End If
        ' Remove the Image sprites
        If nSprites > 0 Then
            enumSprites.Reset()
            While enumSprites.MoveNext()
                sprSprite = CType(enumSprites.Current, Sprite)
                sprSprite.EraseSprite(m_gDoubleBuffer, m_bmBackground)
            End While
        End If

        ' Remove the Image enemy sprites
        If nEnemies > 0 Then
            enumEnemies.Reset()
            While enumEnemies.MoveNext()
                sprEnemy = CType(enumEnemies.Current, Enemy)
                sprEnemy.EraseSprite(m_gDoubleBuffer, m_bmBackground)
            End While

        End If
        'For the tiles movement
        If CurY <> 0 Then
            ' This tests the value one step below CurY. With framespeed 3 and steady scrolling,
            ' CurY - 3 lands on a multiple of 20 once every 20 frames, which is 60 pixels of
            ' scroll, yet CurLevelPos still grows by 20. At CurY 0 the check is skipped.
            If (CurY - framespeed) Mod 20 = 0 Then
                CurLevelPos += 20
                ' CurLevelPos is narrowed to Int16 for the event, so it must stay at or below
                ' 32767. The enemy count is the one taken before this frame's deletions.
                RaiseEvent MapTick(nEnemies, CurLevelPos)
            End If

        End If

    End Sub 'DrawFlipBackBuffer


    '----------------------------------------------------------------------------
    ' Name: DrawBackgroundImage
    '
    ' Blits a background  to the off-screen bitmap (this way we
    ' can draw the background every time - it's a simple BitBlt )
    '
    Public Sub DrawBackgroundImage(ByVal bmp As Bitmap, ByVal lX As Int32, ByVal lY As Int32)
        Dim gBackground As Graphics = Graphics.FromImage(m_bmBackground)
        ' The bitmap is stretched to 240 x 280 whatever its own size. It is drawn to both
        ' surfaces, so erased sprites reveal exactly what was first shown.
        gBackground.DrawImage(bmp, New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imaTransparency)

        gBackground.Dispose()

        ' Draw the background to the double buffer            
        m_gDoubleBuffer.DrawImage(bmp, New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imaTransparency)
        ' The caller's bitmap is disposed here and must not be used after this call.
        bmp.Dispose()

    End Sub 'DrawBackgroundImage


    '----------------------------------------------------------------------------
    ' Name: DrawSetTransparentColor
    '
    ' Sets the transparent color for all sprites
    '
    Public Sub DrawSetTransparentColor(ByVal red As Byte, ByVal green As Byte, ByVal blue As Byte)
        Dim clrKey As Color = Color.FromArgb(red, green, blue)     ' create color object for trans color
        ' The same colour is the low and the high end of the key range, so only that one colour is
        ' transparent.
        imaTransparency.SetColorKey(clrKey, clrKey)                 ' set color key for image attributes

        ' cache trans information so new sprites can set it up when added
        m_btTransRed = red
        m_btTransGreen = green
        m_btTransBlue = blue
    End Sub

    '----------------------------------------------------------------------------
    '--- sprite management methods (add, delete, etc)
    '----------------------------------------------------------------------------

    '----------------------------------------------------------------------------
    ' Name: AddSprite
    '
    ' Sets up a sprite's transparency and screen size and adds it to
    ' the sprites array
    '
    Public Sub AddSprite(ByVal sprSprite As Sprite)
        ' Uses the cached key colour and the bounds set by DrawInit. Before DrawInit, the screen
        ' size passed is 0 x 0.
        sprSprite.DrawSetTransparentColor(m_btTransRed, m_btTransGreen, m_btTransBlue)
        sprSprite.ScreenSize(m_iBoundsWidth, m_iBoundsHeight)
        m_sprSprites.Add(sprSprite)

    End Sub
    Public Sub AddProjectile(ByVal sprProjectile As Projectile)
        sprProjectile.DrawSetTransparentColor(m_btTransRed, m_btTransGreen, m_btTransBlue)
        sprProjectile.ScreenSize(m_iBoundsWidth, m_iBoundsHeight)
        m_sprProjectiles.Add(sprProjectile)
    End Sub
    Public Sub AddEnemy(ByVal sprEnemy As Enemy)
        sprEnemy.DrawSetTransparentColor(m_btTransRed, m_btTransGreen, m_btTransBlue)
        sprEnemy.ScreenSize(m_iBoundsWidth, m_iBoundsHeight)
        m_sprEnemys.Add(sprEnemy)
    End Sub
    Public Sub AddDragon(ByVal sprDragon As Player)
        sprDragon.DrawSetTransparentColor(m_btTransRed, m_btTransGreen, m_btTransBlue)
        sprDragon.ScreenSize(m_iBoundsWidth, m_iBoundsHeight)
        ' Only one player is kept. A second call replaces the first without erasing it.
        Dragon = sprDragon
    End Sub
    '----------------------------------------------------------------------------
    ' Name: DeleteMarkedSprites
    '
    ' "Delete" any sprites that are marked for deletion
    '
    Public Sub DeleteMarkedSprites()
        '== check for sprite delete conditions 
        '== loop backwards so we maintain list order during deletions
        For i As Integer = m_sprSprites.Count - 1 To 0 Step -1
            ' Walking backwards means a removal never moves an item that has not been visited yet.
            Dim sprSprite As Sprite = CType(m_sprSprites(i), Sprite)
            '== Is this sprite marked for deletion
            If sprSprite.MarkedForDelete Then
                '== Delete this sprite
                m_sprSprites.Remove(sprSprite)
                sprSprite = Nothing
            End If
        Next 'i
    End Sub
    Public Sub DeleteMarkedEnemys()
        '== check for sprite delete conditions 
        '== loop backwards so we maintain list order during deletions
        For i As Integer = m_sprEnemys.Count - 1 To 0 Step -1
            Dim sprSprite As Enemy = CType(m_sprEnemys(i), Enemy)
            '== Is this sprite marked for deletion
            If sprSprite.MarkedForDelete Then
                '== Delete this sprite
                m_sprEnemys.Remove(sprSprite)
                sprSprite = Nothing
            End If
        Next 'i
    End Sub
    Public Sub DeleteMarkedProjectiles()
        '== check for sprite delete conditions 
        '== loop backwards so we maintain list order during deletions
        For i As Integer = m_sprProjectiles.Count - 1 To 0 Step -1
            Dim sprSprite As Projectile = CType(m_sprProjectiles(i), Projectile)
            '== Is this sprite marked for deletion
            If sprSprite.MarkedForDelete = True Then
                '== Delete this sprite
                m_sprProjectiles.Remove(sprSprite)
                sprSprite = Nothing
            End If
        Next 'i
    End Sub
    '----------------------------------------------------------------------------
    ' Name: CheckEnemyHit
    '
    ' Checks if sprProjectile has hit an enemy and raises the
    ' EnemyHit event for the first enemy it hits.
    '
    Private Sub CheckEnemyHit(ByVal sprProjectile As Projectile)
        Dim rectIntersection As Rectangle
        Dim enumEnemies As IEnumerator = m_sprEnemys.GetEnumerator()

        Dim rectProjectile As Rectangle = sprProjectile.Collision_Rectangle
        While enumEnemies.MoveNext()
            Dim sprEnemy As Enemy = CType(enumEnemies.Current, Enemy)

            ' Check for hit on active Enemyies only
            If sprEnemy.IsActive Then


                ' Intersect gives an empty rectangle when the two only touch or do not overlap.
                rectIntersection = Rectangle.Intersect(sprEnemy.Collision_Rectangle, rectProjectile)


                If rectIntersection.IsEmpty = False Then


                    RaiseEvent EnemyHit(sprProjectile, sprEnemy) ' The enemy was hit by the projectile
                    Exit While
                End If
            End If
        End While
    End Sub

    '----------------------------------------------------------------------------
    ' Name: CheckPlayerProjectileHit
    '
    ' Checks if sprEnemy projectile has hit the player.
    '
    Private Sub CheckPlayerProjectileHit(ByVal sprProjectile As Projectile)
        '== Calculate intersection between the enemy bullets and the player
        Dim rectProjectile As Rectangle = sprProjectile.Collision_Rectangle
        ' Only the collision rectangles are compared. The owner of the projectile is not checked
        ' here.
        Dim rectIntersection As Rectangle = Rectangle.Intersect(Dragon.Collision_Rectangle, rectProjectile)
        If rectIntersection.IsEmpty = False Then

            RaiseEvent PlayerHit(sprProjectile) ' The player was hit by sprEnemy projectile
        End If
    End Sub

    '----------------------------------------------------------------------------
    ' Name: CheckPlayerEnemyHit
    '
    ' Checks if the player has hit the sprEnemy.
    '
    Private Sub CheckPlayerEnemyHit(ByVal sprEnemy As Enemy)
        '== Calculate intersection between the enemy and the player
        Dim rectEnemy As Rectangle = sprEnemy.Collision_Rectangle
        Dim rectIntersection As Rectangle = Rectangle.Intersect(Dragon.Collision_Rectangle, rectEnemy)
        If rectIntersection.IsEmpty = False Then

            RaiseEvent PlayerEnemyHit(sprEnemy) ' The player ran into sprEnemy
        End If
    End Sub

    '----------------------------------------------------------------------------
    ' Name: SpriteOnScreen
    '
    ' Checks if sprite specified is on the window
    '
    Public Function SpriteOnScreen(ByVal iSpriteNum As Integer) As Boolean

        '== Get reference to sprite
        Dim sprSprite As Sprite = CType(m_sprSprites(iSpriteNum), Sprite)
        '== Calculate rectangle defining screen space
        Dim rectScreen As New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight)

        '== Create rectangle that represents current sprite space
        Dim rectSprite As New Rectangle(sprSprite.X, sprSprite.Y, sprSprite.Width, sprSprite.Height)

        '== Use rectangles to detect if they intersect
        Dim rectIntersection As Rectangle = Rectangle.Intersect(rectScreen, rectSprite)

        SpriteOnScreen = (rectIntersection.Width > 0 And rectIntersection.Height > 0)

    End Function
    ''' <summary>
    ''' Values other than 1 to 5 leave TileMap unchanged, so the previous map is redrawn. On a first
    ''' call with such a value, TileMap is Nothing. The resource names are case-sensitive and must
    ''' match the embedded names exactly.
    ''' </summary>
    Public Sub Read_map(ByVal Map As Short) 'Sets the variables that will be displayed
        Dim OldMap As Image = TileMap
        Select Case (Map)
            Case 1
                TileMap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Dragon_Wrath_Demo.Level1.jpg"))
            Case 2
                TileMap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Dragon_Wrath_Demo.level2.jpg"))
            Case 3
                TileMap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Dragon_Wrath_Demo.Level3.jpg"))
            Case 4
                TileMap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Dragon_Wrath_Demo.level4.jpg"))
            Case 5
                TileMap = New Bitmap(System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Dragon_Wrath_Demo.level5.jpg"))

        End Select
        If OldMap IsNot Nothing AndAlso OldMap IsNot TileMap Then OldMap.Dispose()

        DrawFirstScreen()
    End Sub

    ''' <summary>
    ''' The map must be at least 280 pixels tall. For example, a 2000-pixel map starts at CurY 1720,
    ''' showing its bottom 280 rows.
    ''' </summary>
    Private Sub DrawFirstScreen()
        ' This sub draws the first screen
        CurY = TileMap.Height - m_iBoundsHeight ' Sets an initial start pos for the tiles
        ' Draws the first screen.
        m_gDoubleBuffer.DrawImage(TileMap, New Rectangle(0, 0, _
         m_iBoundsWidth, m_iBoundsHeight), New Rectangle(0, CurY, _
         m_iBoundsWidth, m_iBoundsHeight), GraphicsUnit.Pixel)
    End Sub
    ''' <summary>
    ''' This moves the whole double buffer down framespeed rows and fills the new top strip from map
    ''' row CurY. With framespeed 3, buffer rows 0 to 276 move to rows 3 to 279, and map rows CurY
    ''' to CurY + 2 fill rows 0 to 2. Text drawn with Write_Text scrolls down with the map.
    ''' </summary>
    Public Sub showtiles()

            ' This sub draws the image onto the screen incrementing, each time, by framespeed.

            CurY = CurY - framespeed 'moves up framespeed pixels
            If CurY < 0 Then
                CurY = TileMap.Height + CurY 'Gone negative, so reset to bottom, less the amount it went below zero, to continue from the bottom

                CurlevelLoop += 1
                ' CurlevelLoop is set back to 0 in the same block, so every wrap of CurY raises
                ' EndLevel.
                If CurlevelLoop = 1 Then 'after scrolling through the map the level is complete
                    Dim LevelComplete As New Font("Times New Roman", 20, FontStyle.Italic)
                    Dim brush As New SolidBrush(Color.Red)
                    CurlevelLoop = 0

                    ' This draws straight to the front buffer, so the next frame's blit covers it.
                    m_gFrontBuffer.DrawString("Level Complete!!!", LevelComplete, brush, 12, 76)
                    LevelComplete.Dispose()
                    brush.Dispose()
                    RaiseEvent EndLevel()
                End If
            End If
            ' Draws the image from framespeed down the picture.
            m_gDoubleBuffer.DrawImage(m_bmDoubleBuffer, New Rectangle _
                      (0, framespeed, m_iBoundsWidth, m_iBoundsHeight - framespeed), New Rectangle _
                      (0, 0, m_iBoundsWidth, m_iBoundsHeight - framespeed), GraphicsUnit.Pixel)
        'Then draws the rest of the image
        m_gDoubleBuffer.DrawImage(TileMap, New Rectangle _
                  (0, 0, m_iBoundsWidth, framespeed), New Rectangle _
                  (0, CurY, m_iBoundsWidth, framespeed), GraphicsUnit.Pixel)
    End Sub
    '----------------------------------------------------------------------------
    ' Name: Sprites
    '
    ' Returns a reference to the array of sprites.  The program can directly modify
    ' the sprites through this call
    '
    Public ReadOnly Property Sprites() As ArrayList
        Get
            ' This is the live list, not a copy. Changes made through it show up in the next
            ' frame.
            Sprites = m_sprSprites
        End Get
    End Property

    '----------------------------------------------------------------------------
    ' Name: Firing
    '
    ' Accesor for firing flag
    '
    Public Property Firing() As Boolean
        Get
            Firing = m_bolFiring
        End Get
        Set(ByVal Value As Boolean)
            m_bolFiring = Value
        End Set
    End Property

    Public Sub DragonFiring()
        '== Ensure minimum delay between firing


        Dim lTimeCurrent As Long = Environment.TickCount
        ' The fire clock is reset only when a shot is made. Holding Firing fires once per 600 ms,
        ' rounded up to the next tick.
        If (lTimeCurrent - m_iLastFireTime) < 600 Then Exit Sub

        '== Fire the fireball
        Dim sprProjectile As New Projectile
        m_iLastFireTime = lTimeCurrent                 ' reset last fire time
        Dim x, y As Short
        ' The shot starts 32 pixels right of and 16 pixels above the dragon's X and Y.
        x = Dragon.X + FireBallXOffset
        y = Dragon.Y - FireBallYOffset
        RaiseEvent DragonFire(sprProjectile, x, y) 'Raises the Event of Player fire

    End Sub

    Public Sub RemoveAllSprites() 'This routine removes all the sprites

        ' Only general sprites are cleared. Enemies, projectiles and the dragon stay.
        If m_sprSprites.Count > 0 Then m_sprSprites.Clear()

    End Sub
    ''' <summary>
    ''' Angles are in degrees: 0 is right, 90 is up, and they increase anticlockwise. The strings
    ''' are matched exactly.
    ''' </summary>
    Private Sub ChangeDirection(ByVal Direction As String)

        '== Set the dragon's heading and speed for the new direction

        Select Case Direction

            '== Dragon stops
            Case "None"
                ' Stopping keeps the last Direction, so only the speed drops to 0.
                Dragon.Velocity = 0

            Case "Up"
                Dragon.Direction = 90
                Dragon.Velocity = 6

            Case "Down"
                Dragon.Direction = 270
                Dragon.Velocity = 6

            Case "Left"
                Dragon.Direction = 180
                Dragon.Velocity = 6

            Case "UpLeft"
                Dragon.Direction = 135
                Dragon.Velocity = 6

            Case "DownLeft"
                Dragon.Direction = 225
                Dragon.Velocity = 6

            Case "Right"
                Dragon.Direction = 0
                Dragon.Velocity = 6

            Case "UpRight"
                Dragon.Direction = 45
                Dragon.Velocity = 6

            Case "DownRight"
                Dragon.Direction = 315
                Dragon.Velocity = 6

                '== Do nothing for all other directions
            Case Else

        End Select
    End Sub
    Public Sub Write_Text(ByVal Text As String, ByVal font As Drawing.Font, ByVal brush As Drawing.Brush, ByVal X As Integer, ByVal Y As Integer)
        ' The text goes into the double buffer and appears at the next blit. Sprite erasing does
        ' not remove it, because erasing only repaints sprite areas.
        m_gDoubleBuffer.DrawString(Text, font, brush, X, Y)
    End Sub
End Class 'GameWindow
