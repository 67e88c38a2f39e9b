' Simulates balls bouncing in a box whose bounds and radius are held in Model's shared fields, and
' moves a WPF control to match each ball. Ball keeps position and velocity, steps and reflects off
' walls in move, and exchanges velocity with another ball in doCollide. XBAPBall copies each new
' position onto a Canvas. Positions are top-left corners, so the right and bottom walls are offset
' by the diameter.
Imports System.Windows.Controls

Public Class Model

    ''' <summary>
    ''' left and top stay 0, so the area runs from 0 to right and 0 to bottom.
    ''' </summary>
    Public Shared left, top, right, bottom As Single
    Public Shared ballRadius As Single


    Shared Sub New()
        right = 500.0F
        bottom = 300.0F
        ballRadius = 26.0F
    End Sub
End Class

Class Ball
    Private _maxSpeed As Single = 3.0F
    Protected _x, _y As Double
    Private _vx, _vy As Double
    Private _r, _d, _d2 As Double
    Public DidCollide As Boolean
    ''' <summary>
    ''' Shared so every ball draws from one sequence instead of each seeding its own.
    ''' </summary>
    Private Shared _rnd As New Random(DateTime.Now.Ticks Mod 32767)

    Public Property maxSpeed As Single
        Get
            Return _maxSpeed
        End Get
        Set(ByVal value As Single)
            _maxSpeed = value
            ' Picks each component uniformly in [-maxSpeed, maxSpeed) and retries until neither is
            ' zero; maxSpeed must be non-zero or the loop cannot exit.
            Do
                _vx = 2.0F * maxSpeed * _rnd.NextDouble() - maxSpeed
                _vy = 2.0F * maxSpeed * _rnd.NextDouble() - maxSpeed
            Loop Until _vx <> 0.0F And _vy <> 0.0F
        End Set
    End Property

    ''' <summary>
    ''' Keeps the given velocity; maxSpeed stays 3 and no random velocity is drawn.
    ''' </summary>
    Public Sub New(x As Integer, y As Integer, vx As Integer, vy As Integer)
        _x = x
        _y = y
        _vx = vx
        _vy = vy
        init()
    End Sub

    Public Sub New()
        ' Random corner where the whole ball fits, e.g. right 500 and radius 26 give _x in [0,
        ' 448).
        _x = (Model.right - Model.left - 2.0F * Model.ballRadius) * _rnd.NextDouble()
        _y = (Model.bottom - Model.top - 2.0F * Model.ballRadius) * _rnd.NextDouble()
        ' Self-assignment runs the setter, drawing a random velocity for the default speed 3.
        maxSpeed = maxSpeed
        init()
    End Sub

    Public Sub move()
        _x += _vx
        _y += _vy
        ' Each wall test also requires motion toward that wall, so a clamped, reflected ball is
        ' not flipped back next step.
        If _x < Model.left AndAlso _vx < 0.0F Then
            _x = Model.left
            _vx = -_vx
        End If
        If _y < Model.top AndAlso _vy < 0.0F Then
            _y = Model.top
            _vy = -_vy
        End If
        If _x > Model.right - _d AndAlso _vx > 0.0F Then
            _x = Model.right - _d
            _vx = -_vx
        End If
        If _y > Model.bottom - _d AndAlso _vy > 0.0F Then
            _y = Model.bottom - _d
            _vy = -_vy
        End If
        ' With maxSpeed 0.1 or less, a ball strictly inside the box and not flagged as colliding
        ' undoes its step, so it only moves at a wall or after a collision.
        If maxSpeed <= 0.1F AndAlso DidCollide = False AndAlso _x > Model.left And _x < Model.right - _d And _y > Model.top And _y < Model.bottom - _d Then
            _x -= _vx
            _y -= _vy
        End If
    End Sub

    Public Function doCollide(b As Ball) As Boolean
        Dim dx As Double = _x - b._x
        Dim dy As Double = _y - b._y
        Dim dvx As Double = _vx - b._vx
        Dim dvy As Double = _vy - b._vy
        Dim dist2 As Double = dx * dx + dy * dy
        Dim collide As Boolean = True
        If Math.Abs(dx) > _d OrElse Math.Abs(dy) > _d Then
            collide = False
        End If
        If dist2 > _d2 Then
            collide = False
        End If
        If collide Then
            Dim dot As Double = dvx * dx + dvy * dy
            ' Balls already moving apart are skipped, and DidCollide keeps its previous value.
            If dot > 0.0F Then
                Return False
            End If
            ' Swaps the relative-velocity component along the line of centres. Example: this ball
            ' at (0,0) moving (1,0), the other at (40,0) at rest: dx=-40, dot=-40, /1600 gives
            ' -0.025, change_dvx=1, so this ball stops and the other moves at (1,0).
            dot /= dist2
            Dim change_dvx As Double = dx * dot
            Dim change_dvy As Double = dy * dot
            _vx -= change_dvx
            _vy -= change_dvy
            b._vx += change_dvx
            b._vy += change_dvy
        End If
        DidCollide = collide
        Return collide
    End Function

    Private Sub init()
        ' Radius is read once here, so later changes to Model.ballRadius leave existing balls
        ' unchanged.
        _r = Model.ballRadius
        _d = 2.0 * _r
        _d2 = _d * _d
    End Sub

    Protected Overrides Sub Finalize()
        MyBase.Finalize()
    End Sub
End Class

Class XBAPBall
    Inherits Ball

    Private _item As ucBallControl

    Public Sub New(item As ucBallControl, x As Integer, y As Integer, vx As Integer, vy As Integer)
        MyBase.New(x, y, vx, vy)
        _item = item
        ' One step at once gives the control its Canvas position on creation.
        move()
    End Sub

    Public Sub New(item As ucBallControl)
        MyBase.New()
        _item = item
        move()
    End Sub

    ''' <summary>
    ''' Hides rather than overrides Ball.move, so the Canvas updates only when called through an
    ''' XBAPBall reference.
    ''' </summary>
    Public Sub move()
        MyBase.move()
        _item.SetValue(Canvas.LeftProperty, _x)
        _item.SetValue(Canvas.TopProperty, _y)
    End Sub
End Class
