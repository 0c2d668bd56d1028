' A stand-in of the game and its script hook: vectors, rotations and GTA.Helper.
' Rotations are in degrees: X pitch, Y roll, Z heading (0 faces +Y, 90 faces -X).
Imports System.Math

Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property WorldUp As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Shared ReadOnly Property WorldDown As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeBack As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property RelativeTop As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Function Length() As Single
            Return CSng(Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(ByVal v As Vector3) As Single
            Return (v - Me).Length()
        End Function

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            If v.Length() = 0 Then Return v
            Return v * (1 / v.Length())
        End Function

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.00}, {1:0.00}, {2:0.00})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>
    ''' A rotation as a 3x3 matrix: heading about Z, then pitch about X, then roll about Y.
    ''' </summary>
    Friend Class TMatrix
        Public m(2, 2) As Double

        Public Shared Function fromRotation(ByVal rot As Vector3) As TMatrix
            Dim cx As Double = Cos(Helper.DegreeToRadian(rot.X)), sx As Double = Sin(Helper.DegreeToRadian(rot.X))
            Dim cy As Double = Cos(Helper.DegreeToRadian(rot.Y)), sy As Double = Sin(Helper.DegreeToRadian(rot.Y))
            Dim cz As Double = Cos(Helper.DegreeToRadian(rot.Z)), sz As Double = Sin(Helper.DegreeToRadian(rot.Z))
            Dim r As New TMatrix
            r.m = {{cz * cy - sz * sx * sy, -sz * cx, cz * sy + sz * sx * cy},
                   {sz * cy + cz * sx * sy, cz * cx, sz * sy - cz * sx * cy},
                   {-cx * sy, sx, cx * cy}}
            Return r
        End Function

        Public Function times(ByVal b As TMatrix) As TMatrix
            Dim r As New TMatrix
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    r.m(i, j) = m(i, 0) * b.m(0, j) + m(i, 1) * b.m(1, j) + m(i, 2) * b.m(2, j)
                Next
            Next
            Return r
        End Function

        Public Function apply(ByVal v As Vector3) As Vector3
            Return New Vector3(m(0, 0) * v.X + m(0, 1) * v.Y + m(0, 2) * v.Z,
                               m(1, 0) * v.X + m(1, 1) * v.Y + m(1, 2) * v.Z,
                               m(2, 0) * v.X + m(2, 1) * v.Y + m(2, 2) * v.Z)
        End Function

        ''' <summary>
        ''' The inverse rotation: from world axes into this frame's.
        ''' </summary>
        Public Function applyInverse(ByVal v As Vector3) As Vector3
            Return New Vector3(m(0, 0) * v.X + m(1, 0) * v.Y + m(2, 0) * v.Z,
                               m(0, 1) * v.X + m(1, 1) * v.Y + m(2, 1) * v.Z,
                               m(0, 2) * v.X + m(1, 2) * v.Y + m(2, 2) * v.Z)
        End Function

        Public Function toRotation() As Vector3
            Return New Vector3(Helper.RadianToDegree(Asin(Max(-1, Min(1, m(2, 1))))),
                               Helper.RadianToDegree(Atan2(-m(2, 0), m(2, 2))),
                               Helper.RadianToDegree(Atan2(-m(0, 1), m(1, 1))))
        End Function
    End Class

    Public Class Helper
        Public Shared Function DegreeToRadian(ByVal deg As Double) As Single
            Return CSng(deg * PI / 180)
        End Function

        Public Shared Function RadianToDegree(ByVal rad As Double) As Single
            Return CSng(rad * 180 / PI)
        End Function

        ''' <summary>
        ''' The direction that an unrolled thing with this rotation faces (its local +Y).
        ''' </summary>
        Public Shared Function RotationToDirection(ByVal rot As Vector3) As Vector3
            Return TMatrix.fromRotation(rot).apply(New Vector3(0, 1, 0))
        End Function

        Public Shared Function DirectionToRotation(ByVal dir As Vector3, ByVal roll As Single) As Vector3
            dir = Vector3.Normalize(dir)
            Return New Vector3(RadianToDegree(Asin(dir.Z)), roll, DirectionToHeading(dir))
        End Function

        ''' <summary>
        ''' A heading from -180 to 180 degrees.
        ''' </summary>
        Public Shared Function DirectionToHeading(ByVal dir As Vector3) As Single
            Return RadianToDegree(-Atan2(dir.X, dir.Y))
        End Function
    End Class

End Namespace
