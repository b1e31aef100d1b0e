' Holds an integer grid coordinate that can be built from drawing points or parsed from text,
' compared with another point by the sum of its axis distances, written as "X|Y" and sorted by X
' first and then by Y. FromString reads the same "X|Y" form that ToString writes, and also reads
' slash-separated or space-separated pairs.
Option Strict On
Option Explicit On

Imports System.Drawing

Public Structure SPoint
    Implements IComparable

    Public X As Integer
    Public Y As Integer

    ''' <summary>
    ''' Adds the absolute differences on the two axes, so (1,2) against (4,0) gives 3 + 2 = 5.
    ''' </summary>
    Function RectangleDiff(ByVal Coord As SPoint) As Integer
        Dim ZeileA As Integer = Math.Max(X, Coord.X) - Math.Min(X, Coord.X)
        Dim ZeileB As Integer = Math.Max(Y, Coord.Y) - Math.Min(Y, Coord.Y)
        Return ZeileA + ZeileB
    End Function

    Overrides Function ToString() As String
        Return CStr(X) & "|" & CStr(Y)
    End Function

    Shared Function FromString(ByVal Expression As String) As SPoint

        If Expression.StartsWith(" ") = True OrElse Expression.EndsWith(" ") = True Then Expression = Expression.Trim

        If Expression.IndexOf("|") = -1 Then
            ' Syntax für Address wird mit Funktion bereinigt und erweitert
            ' Beispiel 1:       "1/3"           == "1|3"
            ' Beispiel 2:       "3 2"           == "3|2"            
            Expression = Expression.Replace("/", " ")
            ' Runs of three spaces and then runs of two shrink to one before spaces become the
            ' separator, so " 4  5 " is trimmed and ends up as "4|5".
            Expression = Expression.Replace("   ", " ")
            Expression = Expression.Replace("  ", " ")
            Expression = Expression.Replace(" ", "|")
        End If

        Dim rr = meltalinFunctions.SplitString(Expression, "|", True)
        Dim strX = Trim(rr(0))
        Dim strY = Trim(rr(1))

        Dim rString As New SPoint(CInt(strX), CInt(strY))
        Return rString

    End Function
    Sub New(ByVal X As Integer, ByVal Y As Integer)
        Me.X = X
        Me.Y = Y
    End Sub
    Sub New(ByVal p As Point)
        Me.X = p.X : Me.Y = p.Y
    End Sub
    Sub New(ByVal p As PointF)
        ' CInt rounds to the nearest integer and sends ties to the even one, so 2.5 becomes 2 and
        ' 3.5 becomes 4.
        Me.X = CInt(p.X) : Me.Y = CInt(p.Y)
    End Sub

    Overloads Function Equals(ByVal Coords As SPoint) As Boolean
        Return X = Coords.X AndAlso Y = Coords.Y
    End Function
    Overloads Function Equals(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return Me.X = x AndAlso Me.Y = y
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' An argument that is not an SPoint is never equal.
        If Not TypeOf obj Is SPoint Then Return False
        Return X = DirectCast(obj, SPoint).X AndAlso Y = DirectCast(obj, SPoint).Y
    End Function

    ''' <summary>
    ''' Orders by X and looks at Y only when the X values tie, so (1,9) sorts before (2,0); an
    ''' argument that is not an SPoint makes DirectCast throw.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        Dim p = DirectCast(obj, SPoint)
        If X = p.X Then
            Return Y.CompareTo(p.Y)
        Else
            Return X.CompareTo(p.X)
        End If
    End Function
End Structure
