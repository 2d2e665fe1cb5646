Option Strict

Imports System.Drawing.Imaging

''' <summary>
''' Control that owns the sprite list, the back buffer and the background copy used to erase
''' sprites.
''' </summary>
Public Class Menu
    ' The Menu control handles most of the operations that are 
    ' needed (double buffering, painting, timer, etc.).

    Public Delegate Sub TimerFiredHandler()

    Public Event TimerFired As TimerFiredHandler
    Public Event SpriteCollisionMouse(ByVal sprSprite As Sprite)

    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        Me.New()

        ' Required for Windows.Forms Class Composition Designer support
        Container.Add(Me)

    End Sub
    Public Sub New()

        ' The timer is created stopped and only runs after TimerStartTimer.
        Me.InitializeComponent()

        '   Create the timer
        m_tmTimer = New Timer()
        AddHandler m_tmTimer.Tick, AddressOf OnTimer
    End Sub

    ' Sprites that are live and well
    Private m_sprSprites As New System.Collections.ArrayList()

    ' Transparency
    Private imaTransparency As New ImageAttributes()
    Private m_btTransRed, m_btTransGreen, m_btTransBlue As Byte



    ' The Double Buffer
    Private m_iBoundsWidth, m_iBoundsHeight As Integer
    Private m_bmDoubleBuffer, m_bmBackground As Bitmap
    Private m_gFrontBuffer, m_gDoubleBuffer, m_gBackGround As Graphics

    ' The Time Based Stuff
    Private m_tmTimer As Timer
    Private m_iLastFrameTime As Integer
    Private m_lTimeLastFlipBackBuffer As Long

    Public Sub TimerStartTimer(ByVal lMilliseconds As Integer)

        '   Simply set the timer.
        m_tmTimer.Interval = lMilliseconds
        m_tmTimer.Enabled = True

    End Sub
    Public Sub TimerStopTimer()
        '   Stop the timer..
        m_tmTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' Drawing runs before the event, so TimerFired handlers see sprites already moved by Animate.
    ''' </summary>
    Protected Sub OnTimer(ByVal source As Object, ByVal e As EventArgs)
        DrawFlipBackBuffer()
        '   Pass this event up.
        RaiseEvent TimerFired()
    End Sub

    ''' <summary>
    ''' Must run after the control has its final size and before AddSprite or the timer starts. Both
    ''' buffers take ClientSize, and AddSprite passes this size on.
    ''' </summary>
    Public Sub DrawInit(ByVal frmHost As Form)
        ' Initialize timer stuff.
        m_lTimeLastFlipBackBuffer = System.Environment.TickCount

        ' Create the double buffer.
        m_iBoundsWidth = ClientSize.Width
        m_iBoundsHeight = ClientSize.Height
        m_bmDoubleBuffer = New Bitmap(m_iBoundsWidth, m_iBoundsHeight)

        'Create graphics objects from double buffer and form
        m_gDoubleBuffer = Graphics.FromImage(m_bmDoubleBuffer)
        m_gFrontBuffer = Me.CreateGraphics()

        ' Create the backgroundimage.
        m_bmBackground = New Bitmap(m_iBoundsWidth, m_iBoundsHeight)

        'Create graphic objects from background bitmap
        m_gBackGround = Graphics.FromImage(m_bmBackground)

    End Sub
    Public Sub DrawFlipBackBuffer()
        Dim spr As Sprite
        ' Set the time.
        Dim lTime As Long = System.Environment.TickCount
        ' Elapsed milliseconds since the last frame, not frames per second. At a 50 ms interval
        ' this is about 50.
        m_iLastFrameTime = CInt((lTime - m_lTimeLastFlipBackBuffer))
        m_lTimeLastFlipBackBuffer = lTime

        ' Draw each sprite in the sprite class
        Dim I As System.Collections.IEnumerator = m_sprSprites.GetEnumerator
        While I.MoveNext
            spr = CType(I.Current, Sprite)
            If spr.IsActive Then
                ' Display comes before Animate so the drawn position becomes m_XLocLast, which the
                ' erase pass restores.
                spr.Display(m_gDoubleBuffer)
                spr.Animate()
            End If
        End While

        ' Flip the back buffer.
        m_gFrontBuffer.DrawImage(m_bmDoubleBuffer, 0, 0)

        ' Clean up the back buffer.
        I.Reset()
        While I.MoveNext
            spr = CType(I.Current, Sprite)
            If spr.IsActive Then
                spr.EraseSprite(m_gDoubleBuffer, m_bmBackground)
            End If
        End While
    End Sub
    Public Sub DrawBackgroundImage(ByVal bmp As Bitmap, ByVal lX As Integer, ByVal lY As Integer)


        ' Draw the backgroundimage into the memory bitmap
        Dim gBackGround As Graphics = Graphics.FromImage(m_bmBackground)
        ' The background is drawn into both bitmaps: m_bmBackground feeds later erases, and the
        ' double buffer shows it now.
        gBackGround.DrawImage(bmp, New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imaTransparency)

        '  Dispose of the image graphics.
        gBackGround.Dispose()

        ' Draw the backgroundimage into the double buffer.
        m_gDoubleBuffer.DrawImage(bmp, New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight), 0, 0, bmp.Width, bmp.Height, GraphicsUnit.Pixel, imaTransparency)


        '  Dispose of the image bitmap, since it won't be needed again.
        bmp.Dispose()

    End Sub
    Public Sub DrawSetTransparentColor(ByVal red As [Byte], ByVal green As [Byte], ByVal blue As [Byte])

        Dim cTrans As Color = Color.FromArgb(red, green, blue)

        '  Set the color transparency key of the background accordingly.
        imaTransparency.SetColorKey(cTrans, cTrans)

        '  Adjust sprite data.
        m_btTransRed = red
        m_btTransGreen = green
        m_btTransBlue = blue

    End Sub
    Public Function TimerGetFrameRate() As Integer

        Return m_iLastFrameTime

    End Function

    ' You can use an array or an arraylist; its your choice.
    ' Otherwise, you will have to redim it yourself.


    Public Sub AddSprite(ByVal sprSprite As Sprite)

        sprSprite.DrawSetTransparentColor(m_btTransRed, m_btTransGreen, m_btTransBlue)
        ' Index is the list position at add time. After DeleteMarkedSprites it may no longer match
        ' the position.
        sprSprite.Index = m_sprSprites.Count
        sprSprite.ScreenSize(CShort(m_iBoundsWidth), CShort(m_iBoundsHeight))
        m_sprSprites.Add(sprSprite)

    End Sub
    Public Sub DeleteMarkedSprites()

        Dim sprSprite As Sprite
        ' Walking backwards keeps removals from shifting entries still to be visited.
        For I As Integer = m_sprSprites.Count - 1 To 0 Step -1
            sprSprite = CType(m_sprSprites(I), Sprite)

            If sprSprite.MarkedForDelete Then
                '  Remove it from the sprite array.
                m_sprSprites.Remove(sprSprite)
                sprSprite = Nothing

            End If
        Next

    End Sub

    ''' <summary>
    ''' iSpriteNum is a list position, and an invalid one throws. A partly visible sprite counts as
    ''' on screen.
    ''' </summary>
    Public Function SpriteOnScreen(ByVal iSpriteNum As Integer) As Boolean
        Dim sprSprite As Sprite = CType(m_sprSprites(iSpriteNum), Sprite)
        'get the bounds of the screen
        Dim rClient As New Rectangle(0, 0, m_iBoundsWidth, m_iBoundsHeight)
        'get the bounds of the sprite
        Dim rSprite As New Rectangle(sprSprite.X, sprSprite.Y, sprSprite.Width, sprSprite.Height)
        Dim rIntersection As Rectangle = Rectangle.Intersect(rClient, rSprite)
        If rIntersection.Width = 0 Or rIntersection.Height = 0 Then Return False
        Return True
    End Function


    Private Sub Menu_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim I As System.Collections.IEnumerator = m_sprSprites.GetEnumerator
        While I.MoveNext
            Dim spr As Sprite = CType(I.Current, Sprite)

            If spr.IsActive Then
                If spr.IntersectsPoint(e.X, e.Y) Then
                    ' Only the first active sprite in list order under the point is reported.
                    RaiseEvent SpriteCollisionMouse(spr)
                    Exit While
                End If
            End If
        End While
    End Sub

    Public ReadOnly Property Sprites() As System.Collections.ArrayList
        Get
            Sprites = m_sprSprites
        End Get
    End Property

    Public Sub RemoveAllSprites()

        If m_sprSprites.Count > 0 Then
            m_sprSprites.Clear()
        End If

    End Sub

    Public Sub Write_Text(ByVal Text As String, ByVal font As Font, ByVal brush As Brush, ByVal X As Integer, ByVal Y As Integer)
        ' Text goes to the back buffer. Erasing only restores sprite rectangles, so the text stays
        ' until the background is redrawn.
        m_gDoubleBuffer.DrawString(Text, font, brush, X, Y)
    End Sub

End Class
