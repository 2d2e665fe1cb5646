' Sprite cuts animation frames out of a sprite-sheet bitmap and keeps a position, a speed derived
' from an angle and velocity, and an optional lifetime. Load slices the sheet into frame bitmaps,
' Display draws the current frame at the current location with a color key, and Animate advances
' frames, records the old location, moves and counts down the lifetime. EraseSprite paints
' background pixels over the location Animate recorded. So a caller that runs Display, then
' Animate, then EraseSprite on the same surface erases exactly where the frame was drawn. Setting
' Direction or Velocity recomputes the speed, so they can be set in either order.
Imports System.Drawing.Imaging

Public Class Sprite

    ''' <summary>
    ''' The frame array is declared with this as its upper bound, so it holds indices 0 to 256 and
    ''' Load can accept at most 257 frames.
    ''' </summary>
    Private Const NUM_FRAMES As Integer = 256
    Private Const MAX_SPRITES As Integer = 1024

    ' screen size
    Friend m_intScreenWidth As Short
    Friend m_intScreenHeight As Short

    ' dead or alive
    Friend m_bIsActive As [Boolean]

    Friend m_iDirAngle As Integer
    Friend m_iVelocity As Integer
    Friend m_XLoc As Double
    Friend m_YLoc As Double
    ''' <summary>
    ''' Animate copies the current location here just before moving; EraseSprite reads these to
    ''' restore the background.
    ''' </summary>
    Friend m_XLocLast As Double
    Friend m_YLocLast As Double
    Friend m_XSpd As Double
    Friend m_YSpd As Double
    Friend m_bMarkedForDelete As [Boolean]
    Friend M_rect As Rectangle

    ' Collision Rectangle
    Friend m_CollisionRectangle As Rectangle
    ''' <summary>
    ''' Offsets are relative to the sprite's top-left corner; Collision_Rectangle adds them to the
    ''' current location.
    ''' </summary>
    Friend m_CollisionRectangleXoffset As Short
    Friend m_CollisionRectangleYoffset As Short
    Friend m_CollisionRectangleWidth As Short
    Friend m_CollisionRectangleHeight As Short
    'Collision
    Friend M_Collision As [Boolean]

    ''' <summary>
    ''' Each axis is clamped on its own, e.g. MinX 0 and MaxX 200 turn X = -5 into 0 and X = 250
    ''' into 200. The checks read X and Y, so the location is rounded to a whole number before
    ''' comparing.
    ''' </summary>
    Public Sub StayInBounds()
        Dim bReturnValue As Boolean

        If X < m_intMinX Then
            X = m_intMinX
            bReturnValue = True
        End If

        If X > m_intMaxX Then
            X = m_intMaxX
            bReturnValue = True
        End If

        If Y < m_intMinY Then
            Y = m_intMinY
            bReturnValue = True
        End If

        If Y > m_intMaxY Then
            Y = m_intMaxY
            bReturnValue = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilt on every read from the live location and frame size, with the Double location
    ''' converted to Integer.
    ''' </summary>
    Public ReadOnly Property Rectangle() As Rectangle
        Get
            M_rect.X = m_XLoc
            M_rect.Y = m_YLoc
            M_rect.Width = m_iFrameWidth
            M_rect.Height = m_iFrameHeight
            Return M_rect
        End Get
    End Property
    ''' <summary>
    ''' Example: X 100, X offset 4 and width 20 give a box from 104 to 124, independent of the frame
    ''' size.
    ''' </summary>
    Public ReadOnly Property Collision_Rectangle() As Rectangle
        Get
            m_CollisionRectangle.X = m_XLoc + m_CollisionRectangleXoffset
            m_CollisionRectangle.Y = m_YLoc + m_CollisionRectangleYoffset
            m_CollisionRectangle.Width = m_CollisionRectangleWidth
            m_CollisionRectangle.Height = m_CollisionRectangleHeight
            Return m_CollisionRectangle
        End Get
    End Property
    Public Property Collision_Rectangle_Xoffset() As Short
        Get
            Return m_CollisionRectangleXoffset
        End Get
        Set(ByVal Value As Short)
            m_CollisionRectangleXoffset = Value
        End Set
    End Property
    Public Property Collision_Rectangle_Yoffset() As Short
        Get
            Return m_CollisionRectangleYoffset
        End Get
        Set(ByVal Value As Short)
            m_CollisionRectangleYoffset = Value
        End Set
    End Property
    Public Property Collision_Rectangle_Width() As Short
        Get
            Return m_CollisionRectangleWidth
        End Get
        Set(ByVal Value As Short)
            m_CollisionRectangleWidth = Value
        End Set
    End Property
    Public Property Collision_Rectangle_Height() As Short
        Get
            Return m_CollisionRectangleHeight
        End Get
        Set(ByVal Value As Short)
            m_CollisionRectangleHeight = Value
        End Set
    End Property
    ''' <summary>
    ''' The value is stored in a Short field, so anything outside the Short range throws an
    ''' OverflowException on assignment.
    ''' </summary>
    Public Property Index() As Integer
        Get
            Return M_intIndex
        End Get
        Set(ByVal Value As Integer)
            M_intIndex = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return M_strName
        End Get
        Set(ByVal Value As String)
            M_strName = Value
        End Set
    End Property
    Public Property IsActive() As [Boolean]
        Get
            Return m_bIsActive
        End Get
        Set(ByVal Value As [Boolean])
            m_bIsActive = Value
        End Set
    End Property


    Private M_strName As String
    Private M_intIndex As Short

    Private m_iTotalFrames As Integer
    Private m_iCurFrame As Integer
    Private m_iFrameSpeed As Integer
    Friend m_iFrameWidth As Integer
    Friend m_iFrameHeight As Integer
    Private m_bmFrames As Bitmap() = New Bitmap(NUM_FRAMES) {}
    Private m_iLifeTimeCounter As Integer = -1
    Friend m_intMinX As Short
    Friend m_intMinY As Short
    Friend m_intMaxX As Short
    Friend m_intMaxY As Short
    Private imaTransparency As New ImageAttributes()

    ''' <summary>
    ''' A positive value reactivates the sprite; zero or a negative value leaves IsActive as it was.
    ''' The default of -1 means no limit, since Animate counts down only while the value is above
    ''' zero.
    ''' </summary>
    Public Property LifeTimeCounter() As Integer
        Get
            Return m_iLifeTimeCounter
        End Get
        Set(ByVal Value As Integer)
            m_iLifeTimeCounter = Value

            If (m_iLifeTimeCounter > 0) Then
                IsActive = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Reading rounds the Double location to Integer, and setting drops any fractional movement
    ''' built up by Animate.
    ''' </summary>
    Public Property X() As Integer
        Get
            Return m_XLoc
        End Get
        Set(ByVal Value As Integer)
            m_XLoc = Value
        End Set
    End Property
    Public Property Y() As Integer
        Get
            Return m_YLoc
        End Get
        Set(ByVal Value As Integer)
            m_YLoc = Value
        End Set
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            Return m_iFrameWidth
        End Get
    End Property
    Public ReadOnly Property Height() As Integer
        Get
            Return m_iFrameHeight
        End Get
    End Property
    ''' <summary>
    ''' Degrees, with 0 pointing right. Example: velocity 5 at 90 gives XSpd near 0 and YSpd 5, and
    ''' because Animate subtracts YSpd from Y, 90 moves the sprite up the screen.
    ''' </summary>
    Public Property Direction() As Integer

        Get
            Return m_iDirAngle
        End Get
        Set(ByVal Value As Integer)
            Dim iRadians As Double
            m_iDirAngle = Value
            iRadians = m_iDirAngle * (Math.PI / 180)
            m_XSpd = m_iVelocity * Math.Cos(iRadians)
            m_YSpd = m_iVelocity * Math.Sin(iRadians)
        End Set
    End Property
    Public Property Check_Collision() As Boolean
        Get
            Return M_Collision
        End Get

        Set(ByVal Value As Boolean)
            M_Collision = Value

        End Set
    End Property
    Public Property Velocity() As Integer
        Get
            Return m_iVelocity
        End Get
        Set(ByVal Value As Integer)
            Dim iRadians As Double
            m_iVelocity = Value
            'redirect sprite movement
            iRadians = m_iDirAngle * (Math.PI / 180)
            m_XSpd = m_iVelocity * Math.Cos(iRadians)
            m_YSpd = m_iVelocity * Math.Sin(iRadians)
        End Set
    End Property

    ''' <summary>
    ''' Uses strict inequalities against the frame rectangle, not the collision rectangle: with X 10
    ''' and width 20, x = 10 and x = 30 are outside and 11 to 29 are inside.
    ''' </summary>
    Public ReadOnly Property IntersectsPoint(ByVal x As Integer, ByVal y As Integer) As Boolean
        'Determine if a point lies within sprite boundaries
        Get
            If x > Me.X And x < Me.X + Me.Width And y > Me.Y And y < Me.Height + Me.Y Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    ''' <summary>
    ''' The value is converted to Integer and used unchecked by Display, so it must lie between 0
    ''' and the loaded frame count minus one.
    ''' </summary>
    Public Property CurrentFrame() As Object
        Get
            Return Me.m_iCurFrame
        End Get
        Set(ByVal Value As Object)
            Me.m_iCurFrame = Value
        End Set
    End Property

    Public Property MarkedForDelete() As [Boolean]
        Get
            Return Me.m_bMarkedForDelete
        End Get
        Set(ByVal Value As [Boolean])
            Me.m_bMarkedForDelete = Value
        End Set
    End Property
    Public Property FrameSpeed() As Integer
        Get
            Return Me.m_iFrameSpeed
        End Get
        Set(ByVal Value As Integer)
            Me.m_iFrameSpeed = Value
        End Set
    End Property
    Public Property MinX() As Short
        Get
            Return Me.m_intMinX
        End Get
        Set(ByVal Value As Short)
            Me.m_intMinX = Value

        End Set
    End Property
    Public Property MinY() As Short
        Get
            Return Me.m_intMinY
        End Get
        Set(ByVal Value As Short)
            Me.m_intMinY = Value

        End Set
    End Property
    Public Property MaxX() As Short
        Get
            Return Me.m_intMaxX
        End Get
        Set(ByVal Value As Short)
            Me.m_intMaxX = Value
        End Set
    End Property
    Public Property MaxY() As Short
        Get
            Return Me.m_intMaxY
        End Get
        Set(ByVal Value As Short)
            Me.m_intMaxY = Value
        End Set
    End Property

    ''' <summary>
    ''' No frames are loaded here, so Load must run before Display, and before Animate whenever
    ''' FrameSpeed is above zero, because NextFrame takes the remainder by the frame count.
    ''' </summary>
    Public Sub New()

        '  Mark the sprite as active by default.
        IsActive = True

    End Sub
    Public Sub New(ByVal sFileName As String, ByVal iOffSetX As Integer, ByVal iOffSetY As Integer, ByVal iFrameCount As Integer, ByVal iFrameWidth As Integer, ByVal iFrameHeight As Integer, ByVal iFramesPerRow As Integer)

        '  Mark the sprite as active by default.
        IsActive = True

        '  Simply set this sprite.
        Load(sFileName, iOffSetX, iOffSetY, iFrameCount, iFrameWidth, iFrameHeight, iFramesPerRow)

    End Sub
    Public Sub New(ByVal b As Bitmap, ByVal iOffSetX As Integer, ByVal iOffSetY As Integer, ByVal iFrameCount As Integer, ByVal iFrameWidth As Integer, ByVal iFrameHeight As Integer, ByVal iFramesPerRow As Integer)

        '  Mark the sprite as active by default.
        IsActive = True

        '  Simply set this sprite.
        Load(b, iOffSetX, iOffSetY, iFrameCount, iFrameWidth, iFrameHeight, iFramesPerRow)

    End Sub
    Public Sub DrawSetTransparentColor(ByVal red As [Byte], ByVal green As [Byte], ByVal blue As [Byte])

        Dim cTrans As Color = Color.FromArgb(red, green, blue)

        '  Set the color transparency key of the background accordingly.
        imaTransparency.SetColorKey(cTrans, cTrans)

    End Sub
    ''' <summary>
    ''' Copies the same rectangle from the background to g, so the background bitmap must share the
    ''' drawing surface's coordinates. It uses the last location, not the current one.
    ''' </summary>
    Public Sub EraseSprite(ByVal g As Graphics, ByVal bmBack As Bitmap)
        Dim rectSrc As Rectangle
        Dim rectDest As Rectangle

        rectDest = New Rectangle(m_XLocLast, m_YLocLast, m_iFrameWidth, m_iFrameHeight)

        rectSrc = New Rectangle(m_XLocLast, m_YLocLast, m_iFrameWidth, m_iFrameHeight)

        g.DrawImage(bmBack, rectDest, rectSrc, GraphicsUnit.Pixel)

    End Sub
    ''' <summary>
    ''' Pixels matching the color key set by DrawSetTransparentColor are skipped, so the background
    ''' shows through them.
    ''' </summary>
    Public Sub Display(ByVal g As Graphics)

        '  Draw the current frame.
        g.DrawImage(m_bmFrames(m_iCurFrame), New Rectangle(m_XLoc, m_YLoc, m_bmFrames(m_iCurFrame).Width, m_bmFrames(m_iCurFrame).Height), 0, 0, m_bmFrames(m_iCurFrame).Width, m_bmFrames(m_iCurFrame).Height, GraphicsUnit.Pixel, imaTransparency)

    End Sub
    ''' <summary>
    ''' Wraps around: with 4 frames, frame 3 becomes 0.
    ''' </summary>
    Public Sub NextFrame()

        '  Advance to the next frame.
        m_iCurFrame = (m_iCurFrame + 1) Mod m_iTotalFrames

    End Sub
    Public Sub PrevFrame()

        '  Regress to the previous frame.
        m_iCurFrame = m_iCurFrame - 1
        If m_iCurFrame < 0 Then
            '  Roll back to the end if passed the beginning frame.
            m_iCurFrame = m_iTotalFrames - 1
        End If

    End Sub
    ''' <summary>
    ''' Advances FrameSpeed frames per call, so 0 or a negative speed freezes the animation.
    ''' Example: 4 frames, FrameSpeed 2, current frame 3 ends on frame 1.
    ''' </summary>
    Public Sub Animate()

        '  Animate according to this sprite's defined frame speed.
        For I As Integer = 1 To FrameSpeed
            NextFrame()
        Next I

        'update locations
        m_XLocLast = m_XLoc
        m_YLocLast = m_YLoc
        m_XLoc += m_XSpd
        m_YLoc -= m_YSpd

        ' Example: a counter of 3 reaches 0 on the third call and marks the sprite for deletion;
        ' -1 and 0 never trigger this.
        If LifeTimeCounter > 0 Then
            LifeTimeCounter -= 1
            If LifeTimeCounter = 0 Then m_bMarkedForDelete = True
        End If


    End Sub
    ''' <summary>
    ''' The frames are copied into new bitmaps, so the loaded file bitmap is no longer needed once
    ''' the other overload returns.
    ''' </summary>
    Public Sub Load(ByVal sFileName As String, ByVal iOffSetX As Integer, ByVal iOffSetY As Integer, ByVal iFrameCount As Integer, ByVal iFrameWidth As Integer, ByVal iFrameHeight As Integer, ByVal iFramesPerRow As Integer)

        Dim b As Bitmap = Nothing

        '  Load the sprite into a bitmap.
        b = New Bitmap(sFileName)

        '  Load the bitmap into the sprite.
        Load(b, iOffSetX, iOffSetY, iFrameCount, iFrameWidth, iFrameHeight, iFramesPerRow)
        b.Dispose()

    End Sub

    ''' <summary>
    ''' Frame bitmaps are created first, then filled from the sheet. Frames left over from an
    ''' earlier, larger load stay in the array but are never reached, because m_iTotalFrames limits
    ''' NextFrame.
    ''' </summary>
    Public Sub Load(ByVal b As Bitmap, ByVal iOffSetX As Integer, ByVal iOffSetY As Integer, ByVal iFrameCount As Integer, ByVal iFrameWidth As Integer, ByVal iFrameHeight As Integer, ByVal iFramesPerRow As Integer)

        Dim bLoop As [Boolean] = True

        '  Sanity Check
        If iFrameWidth < 1 Or iFrameHeight < 1 Then
            Throw (New Exception("Sprite.Load: Invalid frame size."))
        End If

        m_iTotalFrames = 0
        For I As Integer = 0 To iFrameCount - 1
            m_bmFrames(I) = New Bitmap(iFrameWidth, iFrameHeight)
            m_iTotalFrames = m_iTotalFrames + 1
        Next I

        If bLoop Then

            ' Example: offsets (0,0), 32x32 frames, 3 per row puts frames 0 to 2 at x 0, 32 and 64
            ' and frame 3 at (0,32). A new row resets X to 0 rather than to the starting offset.
            ' Both sides of the And are evaluated, so iFramesPerRow of 0 throws a
            ' DivideByZeroException even at I = 0.
            For I As Integer = 0 To iFrameCount - 1

                '  Check for sentinel.
                If (I > 0) And (I Mod iFramesPerRow = 0) Then
                    '  We've reached a new row in the sheet.
                    iOffSetY = iOffSetY + iFrameHeight
                    iOffSetX = 0
                End If

                '  Get a graphics object to draw on frames' bitmaps...
                Dim g2 As Graphics = Graphics.FromImage(m_bmFrames(I))

                '  Draw the subframe.
                g2.DrawImage(b, New Rectangle(0, 0, iFrameWidth, iFrameHeight), New Rectangle(iOffSetX, iOffSetY, iFrameWidth, iFrameHeight), GraphicsUnit.Pixel)

                '  Advance the offset.
                iOffSetX = iOffSetX + iFrameWidth

                '  Dispose of the sprite's creation graphics.
                g2.Dispose()

            Next I

        End If

        ' Set only after cutting succeeds; Width, Height, Rectangle, EraseSprite and
        ' IntersectsPoint all read these.
        m_iFrameWidth = iFrameWidth
        m_iFrameHeight = iFrameHeight

    End Sub
    ''' <summary>
    ''' Values above the Short range throw an OverflowException when the caller converts them.
    ''' </summary>
    Public Sub ScreenSize(ByVal Width As Short, ByVal Height As Short)
        'set the screen size

        m_intScreenWidth = Width
        m_intScreenHeight = Height

    End Sub

End Class
