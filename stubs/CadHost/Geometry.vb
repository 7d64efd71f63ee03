' Stand-in for the CAD program's geometry API (Teigha.Geometry): the points, vectors, matrices
' and extents that the plug-in calls, computed for real.
Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(X As Double, Y As Double)
            Me.X = X
            Me.Y = Y
        End Sub

        Public Shared ReadOnly Property Origin As Point2d
            Get
                Return New Point2d(0, 0)
            End Get
        End Property
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub

        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub

        Public Function TransformBy(Transform As Matrix3d) As Point3d
            Dim m(,) As Double = Transform.Elements
            Return New Point3d(m(0, 0) * X + m(0, 1) * Y + m(0, 2) * Z + m(0, 3),
                               m(1, 0) * X + m(1, 1) * Y + m(1, 2) * Z + m(1, 3),
                               m(2, 0) * X + m(2, 1) * Y + m(2, 2) * Z + m(2, 3))
        End Function
    End Structure

    ''' <summary>An affine transform: a 3 x 3 linear part and a translation in column 3.</summary>
    Public Structure Matrix3d
        ''' <summary>
        ''' A Matrix3d made with New rather than by Rotation has Nothing here, so
        ''' Point3d.TransformBy with it throws. The CAD API's Matrix3d defaults to an all-zero
        ''' matrix and offers Identity, which this stub lacks.
        ''' </summary>
        Friend Elements(,) As Double

        ''' <summary>Turns by Angle (radians, counter-clockwise) about Axis through Center.</summary>
        Public Shared Function Rotation(Angle As Double, Axis As Vector3d, Center As Point3d) As Matrix3d
            Dim len As Double = Math.Sqrt(Axis.X * Axis.X + Axis.Y * Axis.Y + Axis.Z * Axis.Z)
            Dim k() As Double = {Axis.X / len, Axis.Y / len, Axis.Z / len}
            Dim c As Double = Math.Cos(Angle), s As Double = Math.Sin(Angle)
            ' Rodrigues: R = c I + s [k]x + (1 - c) k kT
            Dim cross(,) As Double = {{0, -k(2), k(1)}, {k(2), 0, -k(0)}, {-k(1), k(0), 0}}
            Dim p() As Double = {Center.X, Center.Y, Center.Z}
            Dim m(2, 3) As Double
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    m(i, j) = If(i = j, c, 0) + s * cross(i, j) + (1 - c) * k(i) * k(j)
                Next
            Next
            ' The centre stays where it is: t = p - R p
            For i As Integer = 0 To 2
                m(i, 3) = p(i) - (m(i, 0) * p(0) + m(i, 1) * p(1) + m(i, 2) * p(2))
            Next
            Return New Matrix3d With {.Elements = m}
        End Function
    End Structure

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d

        Public Sub New(MinPoint As Point3d, MaxPoint As Point3d)
            Me.MinPoint = MinPoint
            Me.MaxPoint = MaxPoint
        End Sub

        Friend Shared Function Around(Points As IEnumerable(Of Point3d)) As Extents3d
            Return New Extents3d(New Point3d(Points.Min(Function(p) p.X), Points.Min(Function(p) p.Y), Points.Min(Function(p) p.Z)),
                                 New Point3d(Points.Max(Function(p) p.X), Points.Max(Function(p) p.Y), Points.Max(Function(p) p.Z)))
        End Function
    End Structure

End Namespace
