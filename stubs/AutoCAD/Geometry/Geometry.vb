' Stand-in for the CAD host's API (not the real program): points, vectors and the displacement matrix.
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Function GetDistanceTo(p As Point2d) As Double
            Return Math.Sqrt((p.X - X) ^ 2 + (p.Y - Y) ^ 2)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function

        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return New Vector2d(a.X - b.X, a.Y - b.Y)
        End Operator

        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p.X + v.X, p.Y + v.Y)
        End Operator
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Operator /(v As Vector2d, d As Double) As Vector2d
            Return New Vector2d(v.X / d, v.Y / d)
        End Operator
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

        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function

        Public Function TransformBy(m As Matrix3d) As Point3d
            ' Only the shift is added here, while AutoCAD's Point3d.TransformBy applies the whole
            ' matrix, rotation and scaling included.
            Return New Point3d(X + m.Shift.X, Y + m.Shift.Y, Z + m.Shift.Z)
        End Function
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
    End Structure

    ''' <summary>Only displacements are modelled.</summary>
    Public Structure Matrix3d
        Friend Shift As Vector3d

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d With {.Shift = v}
        End Function
    End Structure

End Namespace
