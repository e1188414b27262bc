' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry), written for this plug-in.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point2d
        Public ReadOnly X, Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        ''' <summary>Two points are equal when they are at most 1e-10 apart, the CAD's point tolerance.</summary>
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.GetVectorTo(b).Length <= 0.0000000001
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return New Vector3d(point.X - X, point.Y - Y, point.Z - Z)
        End Function

        ''' <summary>The point on the plane; the only plane here is the XY plane through the origin.</summary>
        Public Function Convert2d(plane As Plane) As Point2d
            Return New Point2d(X, Y)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y As Double
        Private ReadOnly z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + z * z)
            End Get
        End Property
    End Structure

    ''' <summary>The XY plane through the origin.</summary>
    Public Class Plane
    End Class

End Namespace
