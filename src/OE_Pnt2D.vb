''' <summary>
''' Holds a 2D point as X and Y, with DistanceTo giving the Euclidean distance to another point.
''' </summary>
Public Class OE_Pnt2D
    Property X
    Property Y

    Public Function DistanceTo(other As OE_Pnt2D) As Double
        Return Math.Sqrt((other.X - Me.X) ^ 2 + (other.Y - Me.Y) ^ 2)
    End Function

End Class
