' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry), not AutoCAD itself: only the members
' that the plug-in calls, with the real arithmetic. The Z axis is the only rotation axis.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0.0, 0.0, 0.0)
            End Get
        End Property
        Public Function TransformBy(ByVal leftSide As Matrix3d) As Point3d
            Return leftSide.Apply(Me)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.####},{1:0.####},{2:0.####})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Overrides Function ToString() As String
            Return New Point3d(X, Y, Z).ToString
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Operator *(ByVal s As Scale3d, ByVal factor As Double) As Scale3d
            Return New Scale3d(s.X * factor, s.Y * factor, s.Z * factor)
        End Operator
        Public Function IsEqualTo(ByVal other As Scale3d) As Boolean
            ' Each component is compared against a fixed 1e-12 in this stub, whereas the real
            ' Scale3d.IsEqualTo compares within the global tolerance.
            Return Math.Abs(X - other.X) < 0.000000000001 AndAlso Math.Abs(Y - other.Y) < 0.000000000001 AndAlso Math.Abs(Z - other.Z) < 0.000000000001
        End Function
        Public Overrides Function ToString() As String
            Return New Point3d(X, Y, Z).ToString
        End Function
    End Structure

    ''' <summary>
    ''' An affine 3D transform: the first three rows of a 4x4 matrix, row-major.
    ''' </summary>
    Public Structure Matrix3d
        ''' <summary>
        ''' Holds only the 12 entries of the first three rows, with the bottom row taken as 0,0,0,1.
        ''' The real Matrix3d keeps all 16 entries of the 4x4 matrix, so this stub cannot hold a
        ''' projective matrix.
        ''' </summary>
        Friend ReadOnly M() As Double

        Friend Sub New(ByVal values() As Double)
            M = values
        End Sub

        ''' <summary>Displacement to position, then rotation about Z, then the scale factors.</summary>
        Friend Shared Function FromPlacement(ByVal position As Point3d, ByVal rotation As Double, ByVal scale As Scale3d) As Matrix3d
            Dim c As Double = Math.Cos(rotation), s As Double = Math.Sin(rotation)
            Return New Matrix3d(New Double() {c * scale.X, -s * scale.Y, 0.0, position.X,
                                              s * scale.X, c * scale.Y, 0.0, position.Y,
                                              0.0, 0.0, scale.Z, position.Z})
        End Function

        Friend Function Apply(ByVal p As Point3d) As Point3d
            Return New Point3d(M(0) * p.X + M(1) * p.Y + M(2) * p.Z + M(3),
                               M(4) * p.X + M(5) * p.Y + M(6) * p.Z + M(7),
                               M(8) * p.X + M(9) * p.Y + M(10) * p.Z + M(11))
        End Function

        ''' <summary>The images of the X and Y unit directions, without the displacement.</summary>
        Friend ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(M(0), M(4), M(8))
            End Get
        End Property
        Friend ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(M(1), M(5), M(9))
            End Get
        End Property

        Public Shared Operator *(ByVal a As Matrix3d, ByVal b As Matrix3d) As Matrix3d
            Dim r(11) As Double
            For row As Integer = 0 To 2
                For col As Integer = 0 To 3
                    r(row * 4 + col) = a.M(row * 4) * b.M(col) + a.M(row * 4 + 1) * b.M(4 + col) + a.M(row * 4 + 2) * b.M(8 + col)
                Next
                r(row * 4 + 3) += a.M(row * 4 + 3)
            Next
            Return New Matrix3d(r)
        End Operator

        Public Function Inverse() As Matrix3d
            Dim a = M(0), b = M(1), c = M(2), d = M(4), e = M(5), f = M(6), g = M(8), h = M(9), i = M(10)
            Dim det As Double = a * (e * i - f * h) - b * (d * i - f * g) + c * (d * h - e * g)
            Dim inv() As Double = {(e * i - f * h) / det, (c * h - b * i) / det, (b * f - c * e) / det, 0.0,
                                   (f * g - d * i) / det, (a * i - c * g) / det, (c * d - a * f) / det, 0.0,
                                   (d * h - e * g) / det, (b * g - a * h) / det, (a * e - b * d) / det, 0.0}
            For row As Integer = 0 To 2
                inv(row * 4 + 3) = -(inv(row * 4) * M(3) + inv(row * 4 + 1) * M(7) + inv(row * 4 + 2) * M(11))
            Next
            Return New Matrix3d(inv)
        End Function
    End Structure

End Namespace
