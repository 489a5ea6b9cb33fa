' ZWCAD stand-in: the geometry types that CallaLix uses. Written from the plug-in's own calls.
Namespace ZwSoft.ZwCAD.Geometry

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & Y.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared Operator *(v As Vector3d, f As Double) As Vector3d
            Return New Vector3d(v.X * f, v.Y * f, v.Z * f)
        End Operator
        Public Shared ReadOnly Property XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Overrides Function ToString() As String
            Dim c = Globalization.CultureInfo.InvariantCulture
            Return "(" & X.ToString(c) & "," & Y.ToString(c) & "," & Z.ToString(c) & ")"
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

    Public Structure CoordinateSystem3d
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Xaxis As Vector3d
        Public ReadOnly Property Yaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin
            Me.Xaxis = xAxis
            Me.Yaxis = yAxis
        End Sub
    End Structure

    ''' <summary>Insertion transform of a block reference: scale, then rotation about Z, then move.</summary>
    Public Structure Matrix3d
        ''' <summary>
        ''' This stub holds only an origin, a Z rotation and a per-axis scale, unlike the ZWCAD
        ''' Matrix3d, which is a general 4x4 transform matrix applied through calls such as
        ''' Point3d.TransformBy.
        ''' </summary>
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Rotation As Double
        Public ReadOnly Property Scale As Scale3d
        Public Sub New(origin As Point3d, rotation As Double, scale As Scale3d)
            Me.Origin = origin
            Me.Rotation = rotation
            Me.Scale = scale
        End Sub
        ''' <summary>
        ''' Scales X and Y, rotates that about the local origin, then adds Origin, while Z is only
        ''' scaled and moved; scale (2,2,1), rotation pi/2 and origin (10,0,0) take (1,0,0) to about
        ''' (10,2,0).
        ''' </summary>
        Public Function Apply(p As Point3d) As Point3d
            Dim x = p.X * Scale.X, y = p.Y * Scale.Y
            Dim c = Math.Cos(Rotation), s = Math.Sin(Rotation)
            Return New Point3d(Origin.X + x * c - y * s, Origin.Y + x * s + y * c, Origin.Z + p.Z * Scale.Z)
        End Function
    End Structure

End Namespace
