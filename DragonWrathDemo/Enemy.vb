' Models an enemy sprite that appears at a random X above the screen, heads for a fight position,
' steers in a pattern while firing, and leaves once its lifetime runs out. MoveEnemy moves it
' through three stages using m_BolPositionEnemy and m_BolEnemyExit: positioning, active and
' exiting. At the switch to active, ApplyMoveMentValues loads the angle limits, step and interval
' for the chosen pattern. Each later call then swings m_iDirAngle between those limits and
' rebuilds the X and Y speed from it. Pattern, StartingX, StartingY, SecsToLive and the velocity
' are read at that switch, so they must be set before the enemy reaches its fight Y.
Imports System.Math
Public Class Enemy : Inherits Sprite
    Public Enum enumMovement
        RightToLeft
        LeftToRight
        Figure8Vertical
        Figure8Horizontal
        ZigZagDownWide
        ZigZagDownNarrow
        Circles
    End Enum
    Public Enum enumProjectile
        FireBall1
        FireBall2
        FireBall3
    End Enum
    Private m_intMinVector As Int16 '' enemy vector left limit
    Private m_intMaxVector As Int16 '' enemy vector right limit
    Private m_intVectorStep As Int16 '' pixel movement
    Private m_intVectorInterval As Int16 '' time between movement
    Private m_intcurVectorInterval As Int16 '' time between movement (current count)
    Private m_intAccuracy As Int16 '' shoot straight or randomly in general direction
    Private m_boolCanFire As Boolean = True
    Public m_intFiringInterval As Int16 '' time between firing weapon
    Public m_intcurFiringInterval As Int16 '' time between firing weapon (current count)
    ''' <summary>
    ''' Holds two kinds of value. First it is the lifetime in milliseconds set through SecsToLive.
    ''' MoveEnemy then turns it into a TickCount deadline when the enemy reaches its fight position.
    ''' Zero means the enemy never times out.
    ''' </summary>
    Public m_intOnScreenCounter As Long '' time on screen before exiting
    Private m_intSelectedProjectile As Int16
    Private m_intFightPosX As Int16 '' X location in fight position
    Private m_intFightPosY As Int16 '' Y location in fight position
    ''' <summary>
    ''' True while the enemy is still travelling to its fight position; GetInitialAngle sets it back
    ''' to True.
    ''' </summary>
    Private m_BolPositionEnemy As Boolean = True
    Private m_BolEnemyExit As Boolean = False
    ''' <summary>
    ''' Holds an enumMovement value, read only once, when positioning ends.
    ''' </summary>
    Private m_intMovement As Integer
    Private m_intScoreValue As Int16
    Private m_intHealth As Int16

    Public Sub New()

        ' Int(220 * Rnd() + 1) gives a whole number from 1 to 220; the Y of -50 is above the
        ' screen edge.
        m_XLoc = CInt(Int(220 * Rnd() + 1))
        m_YLoc = -50

    End Sub
    ''' <summary>
    ''' Called once per frame. The speeds set here are the only steering output; nothing in this
    ''' class adds them to the location.
    ''' </summary>
    Public Sub MoveEnemy()

        Dim lngTickCount As Long
        Dim dblRadians As Double

        If m_YLoc > m_intScreenHeight Then '--- check if off screen & delete
            m_bMarkedForDelete = True
            Return

        End If

        ' Speeds were already fixed when exiting began, so the sprite keeps its course until the
        ' off-screen check above deletes it.
        If m_BolEnemyExit Then '
            Return

        End If

        If m_BolPositionEnemy Then '--- move enemy to position on the screen (just once)

            ' Stays in the positioning stage until Y reaches the fight Y; until then the speeds
            ' set elsewhere stay unchanged.
            If m_YLoc < m_intFightPosY Then
                Exit Sub

            End If

            m_intcurFiringInterval += 1 '--- give the enemy 1 shot at the player
            m_BolPositionEnemy = False '--- all set, let other enemies come...

            ' The pattern must run before the speed maths, because it sets m_iDirAngle, which the
            ' next lines turn into speeds.
            ApplyMoveMentValues(m_intMovement) '--- apply moveobject
            dblRadians = m_iDirAngle * (Math.PI / 180)
            m_XSpd = m_iVelocity * Math.Cos(dblRadians)
            m_YSpd = m_iVelocity * Math.Sin(dblRadians)
            ' SecsToLive stored milliseconds here, so this turns the lifetime into an absolute
            ' TickCount deadline. For example, 5 seconds at tick 120000 gives 125000. A lifetime of
            ' 0 means no time limit and stays 0.
            If m_intOnScreenCounter <> 0 Then m_intOnScreenCounter += Environment.TickCount

        Else '--- active enemy

            Dim intDirAngle As Int16

            lngTickCount = Environment.TickCount

            m_intcurFiringInterval += 1
            m_intcurVectorInterval += 1

            ' The zero test keeps an unlimited enemy from exiting, because every tick count is
            ' greater than 0.
            If lngTickCount > m_intOnScreenCounter AndAlso m_intOnScreenCounter <> 0 Then '--- exit screen
                m_BolEnemyExit = True
                m_iDirAngle = 270
                ' A fixed exit speed of 15 at angle 270, with firing switched off, so a departing
                ' enemy no longer shoots.
                m_iVelocity = 15
                m_boolCanFire = False
                dblRadians = m_iDirAngle * (Math.PI / 180)
                m_XSpd = m_iVelocity * Math.Cos(dblRadians)
                m_YSpd = m_iVelocity * Math.Sin(dblRadians)
                Return

            End If

            ' The new angle is built in a copy, so when a limit is crossed the step can be
            ' reapplied from the old angle.
            intDirAngle = m_iDirAngle

            ' The counter must pass the interval, so an interval of 1 turns the angle every 2
            ' frames, and 20 every 21 frames.
            If m_intcurVectorInterval > m_intVectorInterval Then

                m_intcurVectorInterval = 0
                intDirAngle += m_intVectorStep

                ' Crossing a limit flips the step's sign and applies it from the old angle.
                ' ZigZagDownWide (200 to 340, step 140) from 200 gives 340, then 480 is too high
                ' so 200, then 60 is too low so 340, and so on.
                If intDirAngle > m_intMaxVector Then

                    intDirAngle = m_iDirAngle
                    m_intVectorStep = -m_intVectorStep
                    intDirAngle += m_intVectorStep

                End If

                If intDirAngle < m_intMinVector Then

                    intDirAngle = m_iDirAngle
                    m_intVectorStep = System.Math.Abs(m_intVectorStep)
                    intDirAngle += m_intVectorStep

                End If

                m_iDirAngle = intDirAngle
                dblRadians = m_iDirAngle * (Math.PI / 180)
                m_XSpd = m_iVelocity * Math.Cos(dblRadians)
                m_YSpd = m_iVelocity * Math.Sin(dblRadians)

            End If

        End If

    End Sub

    Property StartingX() As Int16
        Get
            Return m_intFightPosX
        End Get
        Set(ByVal Value As Int16)
            m_intFightPosX = Value
        End Set
    End Property

    Property StartingY() As Int16
        Get
            Return m_intFightPosY
        End Get
        Set(ByVal Value As Int16)
            m_intFightPosY = Value
        End Set
    End Property

    Property Accuracy() As Int16
        Get
            Return m_intAccuracy
        End Get
        Set(ByVal Value As Int16)
            m_intAccuracy = Value
        End Set
    End Property
    Property ScoreValue() As Int16
        Get
            Return m_intScoreValue
        End Get
        Set(ByVal Value As Int16)
            m_intScoreValue = Value
        End Set
    End Property
    Property Pattern() As enumMovement
        Get
            Return m_intMovement
        End Get
        Set(ByVal Value As enumMovement)
            m_intMovement = Value
        End Set
    End Property
    Property VectorStep() As Int16
        Get
            Return m_intVectorStep
        End Get
        Set(ByVal Value As Int16)
            m_intVectorStep = Value
        End Set
    End Property
    Property VectorInterval() As Int16
        Get
            Return m_intVectorInterval
        End Get
        Set(ByVal Value As Int16)
            m_intVectorInterval = Value
        End Set
    End Property

    Property VectorMin() As Int16
        Get
            Return m_intMinVector
        End Get
        Set(ByVal Value As Int16)
            m_intMinVector = Value
        End Set
    End Property
    Property VectorMax() As Int16
        Get
            Return m_intMaxVector
        End Get
        Set(ByVal Value As Int16)
            m_intMaxVector = Value
        End Set
    End Property

    Property FiringInterval() As Int16
        Get
            Return m_intFiringInterval
        End Get
        Set(ByVal Value As Int16)
            m_intFiringInterval = Value
        End Set
    End Property


    Property CanFire() As Boolean
        Get
            Return m_boolCanFire
        End Get
        Set(ByVal Value As Boolean)
            m_boolCanFire = Value
        End Set
    End Property

    Property Projectile() As enumProjectile
        Get
            Return m_intSelectedProjectile
        End Get
        Set(ByVal Value As enumProjectile)
            m_intSelectedProjectile = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes are in whole seconds and stored as milliseconds. Reads give the stored lifetime
    ''' before positioning ends, and the time left once it has become a deadline.
    ''' </summary>
    Property SecsToLive() As Int16
        Get
            ' Integer division drops partial seconds. Once the lifetime is a deadline, this gives
            ' the seconds left before it.
            If m_BolPositionEnemy OrElse m_intOnScreenCounter = 0 Then Return m_intOnScreenCounter \ 1000
            Return (m_intOnScreenCounter - Environment.TickCount) \ 1000
        End Get
        Set(ByVal Value As Int16)
            m_intOnScreenCounter = Value * 1000
        End Set
    End Property


    ''' <summary>
    ''' Puts the enemy back into the positioning stage and returns an angle from its location toward
    ''' the fight position. It does not set m_iDirAngle itself.
    ''' </summary>
    Public Function GetInitialAngle() As Decimal

        Dim intAngle As Integer
        ' Atan2 takes the X difference first, and 22/7 stands in for pi. The result is rounded
        ' into an Integer. Example: location (100,-50) and fight position (100,100) give
        ' Atan2(0,-150)=pi, which is about 179.94 and rounds to 180.
        Dim intRotation As Integer = 180 / (22 / 7) * Math.Atan2(m_XLoc - m_intFightPosX, m_YLoc - m_intFightPosY)

        '--- determine which quadrant and location and current angle
        m_BolPositionEnemy = True
        m_BolEnemyExit = False
        '--- 1st quadrant >0 - 90
        '--- 2nd quadrant >0 - 90 270
        '--- 3rd quadrant >0 - 90 270 >-180 - <-90
        '--- 4th quadrant >0 - 90 270
        If intRotation >= 0 And intRotation <= 90 Then '--- first quadrant bottom left
            ' Continuing the example, 180 falls to the Else branch: 180-180+270=270. Being above
            ' 180, it maps to 360-(270-180)=270, the same angle the exit stage uses.
            intAngle = 90 - intRotation
        ElseIf intRotation > -180 And intRotation < 0 Then '--- 4th quadrant
            intAngle = Abs(intRotation) + 90
        Else
            intAngle = 180 - intRotation + 270
        End If
        If intAngle <= 180 Then
            intAngle = 360 - intAngle
        Else
            intAngle = 360 - (intAngle - 180)
        End If

        Return intAngle

    End Function

    ''' <summary>
    ''' Each case sets the sweep limits, the step, how many frames pass between steps, a starting
    ''' counter and a starting angle.
    ''' </summary>
    Private Sub ApplyMoveMentValues(ByVal Movement As Integer)

        Const intPktSize As Int16 = 2
        ' The number of frames needed to cross the screen width at the current velocity.
        Dim intScreenTime As Int32 = m_intScreenWidth \ m_iVelocity

        Select Case Movement
            Case enumMovement.RightToLeft
                m_intMinVector = 0  '--- set pattern movement
                m_intMaxVector = 180
                m_intVectorStep = 180
                m_intVectorInterval = intScreenTime  '--- time on screen + a little extra
                ' The counter starts partway so the first turn comes sooner. Example: width 240 at
                ' velocity 4 gives 60. Fight X 100 and frame width 32 give 25+4=29, so the counter
                ' starts at 31 and the first turn comes after 30 frames.
                m_intcurVectorInterval = intScreenTime - (m_intFightPosX \ m_iVelocity + m_iFrameWidth \ intPktSize \ m_iVelocity)
                m_iDirAngle = 180
            Case enumMovement.LeftToRight
                m_intMinVector = 180
                m_intMaxVector = 360
                m_intVectorStep = 180
                m_intVectorInterval = intScreenTime  '--- time on screen + a little extra
                ' The same figures start this counter at 29, so the first turn comes after 32
                ' frames, after which 180 and 360 alternate.
                m_intcurVectorInterval = m_intFightPosX \ m_iVelocity + m_iFrameWidth \ intPktSize \ m_iVelocity
                m_iDirAngle = 360
            Case enumMovement.Figure8Vertical

                m_intMinVector = 0  '--- set pattern movement
                m_intMaxVector = 360
                m_intVectorStep = 30
                ' From 90 the angle climbs 30 degrees every 2 frames up to 360. It then steps back
                ' down to 0 and turns again, sweeping the whole circle both ways.
                m_intVectorInterval = 1
                m_intcurVectorInterval = 0
                m_iDirAngle = 90

            Case enumMovement.Figure8Horizontal
                '--- sin 0=0 
                '--- sin 30 = .5
                '--- sin 60 = 1
                '--- sin 90 = .5
                '--- sin 180 = 0
                '--- sin 1800 = 0
                '--- desired 30,0; 50,300; 90,1; 130,300; 150,0
                '--- desired 30,0; 50,210;

                m_intMinVector = 90  '--- set pattern movement
                ' The limits are 90 and 450, so the sweep covers one full turn that starts and
                ' ends at 90.
                m_intMaxVector = 450
                m_intVectorStep = 30
                m_intVectorInterval = 1
                m_intcurVectorInterval = 0
                m_iDirAngle = 90

            Case enumMovement.ZigZagDownWide
                m_intMinVector = 200  '--- set pattern movement
                m_intMaxVector = 340
                m_intVectorStep = 140
                m_intVectorInterval = 20
                m_intcurVectorInterval = 0
                ' Close to the left edge the counter starts higher, so the first turn comes
                ' sooner. Example: velocity 4 and fight X 40 is under 80, so the counter starts at
                ' 10 and the first turn comes after 11 frames.
                If m_intFightPosX < m_intVectorInterval * m_iVelocity Then
                    m_intcurVectorInterval = m_intVectorInterval - (m_intFightPosX \ m_iVelocity)
                End If
                m_iDirAngle = 200

            Case enumMovement.ZigZagDownNarrow
                m_intMinVector = 225  '--- set pattern movement
                m_intMaxVector = 315
                m_intVectorStep = 90
                m_intVectorInterval = 10
                m_intcurVectorInterval = 0
                m_iDirAngle = 225

            Case enumMovement.Circles
                m_intMinVector = 0  '--- set pattern movement
                ' An upper limit of 1800 lets the angle keep rising through five full turns before
                ' the step reverses.
                m_intMaxVector = 1800
                m_intVectorStep = 30
                m_intVectorInterval = 1
                m_intcurVectorInterval = 0
                m_iDirAngle = 90

        End Select

    End Sub


End Class
