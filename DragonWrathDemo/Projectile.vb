''' <summary>
''' A sprite fired by the player or an enemy. The owner decides which edges end its flight.
''' </summary>
Public Class Projectile
    Inherits Sprite
    Private m_intDamage As Short
    Private m_sndFire As HekkusNet.HekkusSoundFX
    Private m_sndCollision As String ' String to Snd object to be made
    Private m_intOwner As Short

    Public Enum enumOwner
        Player = 0
        Enemy
    End Enum
    Public Property Owner() As enumOwner

        Get
            Return CType(m_intOwner, enumOwner)
        End Get
        Set(ByVal Value As enumOwner)
            m_intOwner = Value
        End Set
    End Property
    Public Sub Projectile_inBounds()
        'mark a projectile for delete once it goes out of bounds


        Select Case m_intOwner
            ' Player shots are only removed after rising two frame heights above the top, and no
            ' side edge is checked.
            Case enumOwner.Player
                'player position from top
                If m_YLoc < -(m_iFrameHeight * 2) Then
                    m_bMarkedForDelete = True
                End If
            Case enumOwner.Enemy
                'enemy position from bottom
                If m_YLoc > 320 Then
                    m_bMarkedForDelete = True
                End If
                If m_YLoc < -14 Then
                    m_bMarkedForDelete = True
                End If
                If m_XLoc > 290 Then
                    m_bMarkedForDelete = True
                End If
                If m_XLoc < -14 Then
                    m_bMarkedForDelete = True
                End If

        End Select



    End Sub
End Class
