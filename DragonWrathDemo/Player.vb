''' <summary>
''' Player sprite with firing settings. Both are only stored here, and nothing in this class counts
''' the interval down or changes CanFire.
''' </summary>
Public Class Player
    Inherits Sprite
    ' Inherits all that is Sprite 
    Private m_intFiringInterval As Short 'How long until player can fire again
    Private m_intcurFiringInterval As Short
    Private m_boolCanFire As Boolean = True   ' Can player fire again

    Public Property FiringInterval() As Short

        Get
            Return Me.m_intFiringInterval
        End Get
        Set(ByVal Value As Short)
            Me.m_intFiringInterval = Value
        End Set
    End Property
    Public Property CanFire() As Boolean

        Get
            Return m_boolCanFire
        End Get
        Set(ByVal Value As Boolean)
            m_boolCanFire = Value
        End Set
    End Property
End Class
