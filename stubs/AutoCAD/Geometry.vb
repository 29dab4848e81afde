' A plain stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry): AutoCAD cannot run here.
' Only the members that TORTERIO calls, for turning points about an axis.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Return leftSide.Apply(X, Y, Z, 1)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###},{1:0.###},{2:0.###})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property

        Public Function TransformBy(leftSide As Matrix3d) As Vector3d
            Dim p As Point3d = leftSide.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
    End Structure

    ''' <summary>An affine transformation: three rows of a rotation part and a translation column.</summary>
    Public Structure Matrix3d
        Private m As Double(,)

        ''' <summary>A turn by angle (radians, counter-clockwise seen against the axis) about the axis through center.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim length As Double = Math.Sqrt(axis.X * axis.X + axis.Y * axis.Y + axis.Z * axis.Z)
            Dim x As Double = axis.X / length, y As Double = axis.Y / length, z As Double = axis.Z / length
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim result As New Matrix3d
            result.m = New Double(,) {{t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0},
                                      {t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0},
                                      {t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0}}
            ' The center stays where it is.
            Dim fixedPoint As Double() = {center.X, center.Y, center.Z}
            For row As Integer = 0 To 2
                result.m(row, 3) = fixedPoint(row) - (result.m(row, 0) * center.X + result.m(row, 1) * center.Y + result.m(row, 2) * center.Z)
            Next
            Return result
        End Function

        ''' <summary>w = 1 for a point (moved by the translation), 0 for a direction.</summary>
        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Dim r(2) As Double
            For row As Integer = 0 To 2
                r(row) = m(row, 0) * x + m(row, 1) * y + m(row, 2) * z + m(row, 3) * w
            Next
            Return New Point3d(r(0), r(1), r(2))
        End Function
    End Structure

End Namespace
