' Shared geometry and random-number helpers on Double coordinates and PointF. PointF and SCircle
' overloads unpack their coordinates and forward to the Double overloads. Distances come from
' TriangleHypotenuse, and PointInCircle compares such a distance with the radius. PointToRadian
' turns two points into an angle, and RadianToPosition turns an angle and radius into a point. The
' private constructor leaves only shared use.
Imports System.Drawing
Imports System.Math

Public NotInheritable Class MathEx
    Private Sub New()

    End Sub

#Region "Rad <-> Deg"
    Public Shared Function Rad(ByVal Deg As Double) As Double
        Return Deg * Math.PI / 180.0
    End Function

    Public Shared Function Deg(ByVal Rad As Double)
        Return Rad * 180.0 / Math.PI
    End Function
#End Region

    Public Structure SCircle
        Public Radius As Double
        Public Position As PointF

        Public Sub New(ByVal Position As PointF, ByVal Radius As Double)
            Me.Radius = Radius
            Me.Position = Position
        End Sub
    End Structure

    ''' <summary>
    ''' Border is returned only when the distance equals the radius exactly, as compared in Double.
    ''' </summary>
    Public Enum EPointInCircleResult
        No
        Yes
        Border
    End Enum


#Region "PointInEllipse"
    Public Structure SEllipse
        Public a As Double
        Public b As Double
        Public ptCenter As PointF
        Public Sub New(ByVal ptCenter As PointF, ByVal intA As Double, ByVal intB As Double)
            Me.a = intA
            Me.b = intB
            Me.ptCenter = ptCenter
        End Sub
    End Structure

    ''' <summary>
    ''' Axis-aligned test with semi-axis a along X and b along Y, and the outline counts as inside.
    ''' Example: center (0,0), a = 2, b = 1 and point (1, 0.5) give 0.25 + 0.25 = 0.5, so the result
    ''' is True.
    ''' </summary>
    Public Shared Function PointInEllipse(ByVal pt As PointF, ByVal el As SEllipse) As Boolean
        Return (((pt.X - el.ptCenter.X) ^ 2) / (el.a ^ 2)) + (((pt.Y - el.ptCenter.Y) ^ 2) / (el.b ^ 2)) <= 1
    End Function
#End Region

#Region "PointToPoint"
#Region "Distance"
    ''' <summary>
    ''' The differences are squared, so the order of the points does not matter; (0,0) to (3,4)
    ''' gives 5.
    ''' </summary>
    Public Shared Function PointDistance(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Return TriangleHypotenuse(x1 - x2, y1 - y2)
    End Function

    Public Shared Function PointDistance(ByVal Pos1 As PointF, ByVal Pos2 As PointF) As Double
        Return PointDistance(Pos1.X, Pos1.Y, Pos2.X, Pos2.Y)
    End Function
#End Region
#End Region

#Region "PointInCircle"
    Public Shared Function PointInCircle(ByVal CheckPositionX As Double, ByVal CheckPositionY As Double, ByVal CirclePositionX As Double, ByVal CirclePositionY As Double, ByVal Radius As Double) As EPointInCircleResult
        Dim Distance = PointDistance(CheckPositionX, CheckPositionY, CirclePositionX, CirclePositionY)
        If Distance < Radius Then Return EPointInCircleResult.Yes
        If Distance > Radius Then Return EPointInCircleResult.No

        Return EPointInCircleResult.Border
    End Function

    Public Shared Function PointInCircle(ByVal CheckPosition As PointF, ByVal CirclePosition As PointF, ByVal Radius As Double) As EPointInCircleResult
        Return PointInCircle(CheckPosition.X, CheckPosition.Y, CirclePosition.X, CirclePosition.Y, Radius)
    End Function

    Public Shared Function PointInCircle(ByVal CheckPosition As PointF, ByVal Circle As SCircle) As EPointInCircleResult
        Return PointInCircle(CheckPosition.X, CheckPosition.Y, Circle.Position.X, Circle.Position.Y, Circle.Radius)
    End Function
#End Region

#Region "PointToRadian"
    ''' <summary>
    ''' Atan of dY/dX lies in (-π/2, π/2), and the branches move it into the right quadrant. Angles
    ''' then run counterclockwise on a screen whose Y grows downward: up is π/2, left is π, down is
    ''' 3π/2 and straight right is 2π, so results fall in (0, 2π]. Example: (0,0) to (1,-1) has dX =
    ''' -1, dY = 1 and Alpha = -π/4; x2 &gt; x1 with y2 &lt; y1 returns π/4.
    ''' </summary>
    Public Shared Function PointToRadian(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim Alpha
        Dim dX, dY As Double

        dX = x1 - x2
        dY = y1 - y2

        ' Only the pair of origins returns 0 here. Two equal points anywhere else fall into the dX
        ' = 0 branch and give π/2.
        If x1 = 0 AndAlso y1 = 0 AndAlso x2 = 0 AndAlso y2 = 0 Then Return 0

        If dX = 0 Then
            If y1 < y2 Then Return 270.0 / 180 * PI
            Return 90.0 / 180 * PI
        End If

        Alpha = Atan(dY / dX)

        If x2 > x1 Then
            If y2 < y1 Then Return -Alpha
            Return 360.0 / 180 * PI - Alpha

        Else
            If y2 < y1 Then Return 180.0 / 180 * PI - Alpha
            Return 180.0 / 180 * PI - Alpha

        End If
    End Function

    Public Shared Function PointToRadian(ByVal PosFrom As PointF, ByVal PosTo As PointF) As Double
        Return PointToRadian(PosFrom.X, PosFrom.Y, PosTo.X, PosTo.Y)
    End Function

#End Region

#Region "RadianToPosition"
    ''' <summary>
    ''' Angle 0 points along +X and π/2 along +Y. Example: angle 0, radius 10 and center (5,5) give
    ''' (15,5).
    ''' </summary>
    Public Shared Function RadianToPosition(ByVal Radian As Double, ByVal Radius As Double, ByVal x As Double, ByVal y As Double) As PointF
        Dim pt As New PointF(x + Radius * Cos(Radian), y + Radius * Sin(Radian))
        Return pt
    End Function

    Public Shared Function RadianToPosition(ByVal Radian As Double, ByVal Radius As Double, ByVal Pos As PointF) As PointF
        Return RadianToPosition(Radian, Radius, Pos.X, Pos.Y)
    End Function
#End Region

#Region "Dreiecksberechnungen"
    Public Shared Function TriangleHypotenuse(ByVal a As Double, ByVal b As Double) As Double
        Return System.Math.Sqrt(a ^ 2 + b ^ 2)
    End Function
#End Region

#Region "GaussNormalverteilung"
    ''' <summary>
    ''' One Random is shared by every call, so all draws come from a single sequence seeded once.
    ''' </summary>
    Private Shared _GaussNormalverteilungRandom As New Random
    Public Shared Function GaussNormalverteilung(ByVal Maximum As Single) As Double
        Return GaussNormalverteilung(0, Maximum)
    End Function

    ''' <summary>
    ''' Averages two uniform draws over [0, Deltaa), which gives a triangular distribution peaking
    ''' mid-range, then adds Minimum. The span is rounded to a whole number first. Example: Minimum
    ''' 2 and Maximum 6 give Deltaa 4, and draws 0.5 and 0.25 give (2 + 1) / 2 + 2 = 3.5.
    ''' </summary>
    Public Shared Function GaussNormalverteilung(ByVal Minimum As Double, ByVal Maximum As Double) As Double
        Dim Deltaa As Integer = CInt(System.Math.Round(Maximum - Minimum))
        Return ((_GaussNormalverteilungRandom.NextDouble * Deltaa + _GaussNormalverteilungRandom.NextDouble * Deltaa) / 2) + Minimum
    End Function
#End Region
End Class
