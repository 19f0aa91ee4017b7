' Stand-in for the vector and matrix types of Managed DirectX (Microsoft.DirectX).
' Direct3D's row-vector layout: row 4 holds the translation.
Namespace Microsoft.DirectX

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Empty() As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Shared Function Cross(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        Public Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
        Public Shared Function Length(ByVal v As Vector3) As Single
            Return CSng(Math.Sqrt(Dot(v, v)))
        End Function
        Public Function Length() As Single
            Return Length(Me)
        End Function
        ''' <summary>
        ''' Scaling goes only through Multiply and Scale in this stub, whereas Managed DirectX's
        ''' Vector3 also has a * operator for a vector and a scalar.
        ''' </summary>
        Public Shared Function Multiply(ByVal v As Vector3, ByVal s As Single) As Vector3
            Return New Vector3(v.X * s, v.Y * s, v.Z * s)
        End Function
        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            Dim l As Single = Length(v)
            If l = 0 Then Return v
            Return Multiply(v, 1 / l)
        End Function
        Public Sub Normalize()
            Dim l As Single = Length(Me)
            If l <> 0 Then Scale(1 / l)
        End Sub
        Public Sub Scale(ByVal s As Single)
            X *= s : Y *= s : Z *= s
        End Sub

        ''' <summary>Transforms the point (w = 1) and divides by the resulting w.</summary>
        Public Shared Function TransformCoordinate(ByVal v As Vector3, ByVal m As Matrix) As Vector3
            Dim w As Single = v.X * m.M14 + v.Y * m.M24 + v.Z * m.M34 + m.M44
            Return New Vector3((v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31 + m.M41) / w, _
                               (v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32 + m.M42) / w, _
                               (v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33 + m.M43) / w)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("X:{0} Y:{1} Z:{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector4
        Public X, Y, Z, W As Single
        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
            Me.X = x : Me.Y = y : Me.Z = z : Me.W = w
        End Sub
    End Structure

    ''' <summary>
    ''' This stub's Plane has only its four fields, whereas Managed DirectX's Plane also has a
    ''' constructor taking them.
    ''' </summary>
    Public Structure Plane
        Public A, B, C, D As Single
    End Structure

    ''' <summary>
    ''' This stub's ColorValue has only its four fields, whereas Managed DirectX's ColorValue also
    ''' has a constructor taking red, green, blue and alpha.
    ''' </summary>
    Public Structure ColorValue
        Public Red, Green, Blue, Alpha As Single
    End Structure

    Public Structure Matrix
        Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

        Private Function ToArray() As Single(,)
            Return New Single(,) {{M11, M12, M13, M14}, {M21, M22, M23, M24}, {M31, M32, M33, M34}, {M41, M42, M43, M44}}
        End Function
        Private Shared Function FromArray(ByVal a As Single(,)) As Matrix
            Dim m As Matrix
            m.M11 = a(0, 0) : m.M12 = a(0, 1) : m.M13 = a(0, 2) : m.M14 = a(0, 3)
            m.M21 = a(1, 0) : m.M22 = a(1, 1) : m.M23 = a(1, 2) : m.M24 = a(1, 3)
            m.M31 = a(2, 0) : m.M32 = a(2, 1) : m.M33 = a(2, 2) : m.M34 = a(2, 3)
            m.M41 = a(3, 0) : m.M42 = a(3, 1) : m.M43 = a(3, 2) : m.M44 = a(3, 3)
            Return m
        End Function

        Public Shared ReadOnly Property Identity() As Matrix
            Get
                Return Scaling(1, 1, 1)
            End Get
        End Property
        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Dim m As Matrix
            m.M11 = x : m.M22 = y : m.M33 = z : m.M44 = 1
            Return m
        End Function
        Public Shared Function Translation(ByVal v As Vector3) As Matrix
            Dim m As Matrix = Identity
            m.M41 = v.X : m.M42 = v.Y : m.M43 = v.Z
            Return m
        End Function

        ''' <summary>Roll about Z, then pitch about X, then yaw about Y (radians).</summary>
        Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
            Dim c As Single = CSng(Math.Cos(roll)), s As Single = CSng(Math.Sin(roll))
            Dim z As Matrix = Identity
            z.M11 = c : z.M12 = s : z.M21 = -s : z.M22 = c
            c = CSng(Math.Cos(pitch)) : s = CSng(Math.Sin(pitch))
            Dim x As Matrix = Identity
            x.M22 = c : x.M23 = s : x.M32 = -s : x.M33 = c
            c = CSng(Math.Cos(yaw)) : s = CSng(Math.Sin(yaw))
            Dim y As Matrix = Identity
            y.M11 = c : y.M13 = -s : y.M31 = s : y.M33 = c
            Return z * x * y
        End Function

        Public Shared Function Multiply(ByVal a As Matrix, ByVal b As Matrix) As Matrix
            Dim p(,) As Single = a.ToArray(), q(,) As Single = b.ToArray(), r(3, 3) As Single
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i, j) += p(i, k) * q(k, j)
                    Next
                Next
            Next
            Return FromArray(r)
        End Function
        Public Shared Operator *(ByVal a As Matrix, ByVal b As Matrix) As Matrix
            Return Multiply(a, b)
        End Operator

        ''' <summary>Gauss-Jordan elimination with partial pivoting; a singular matrix throws.</summary>
        Public Shared Function Invert(ByVal m As Matrix) As Matrix
            Dim a(,) As Single = m.ToArray(), r(,) As Single = Identity.ToArray()
            For col As Integer = 0 To 3
                Dim piv As Integer = col
                For row As Integer = col + 1 To 3
                    If Math.Abs(a(row, col)) > Math.Abs(a(piv, col)) Then piv = row
                Next
                If a(piv, col) = 0 Then Throw New ArithmeticException("Matrix is singular")
                For k As Integer = 0 To 3
                    Dim t As Single = a(col, k) : a(col, k) = a(piv, k) : a(piv, k) = t
                    t = r(col, k) : r(col, k) = r(piv, k) : r(piv, k) = t
                Next
                Dim d As Single = a(col, col)
                For k As Integer = 0 To 3
                    a(col, k) /= d : r(col, k) /= d
                Next
                For row As Integer = 0 To 3
                    If row <> col Then
                        Dim f As Single = a(row, col)
                        For k As Integer = 0 To 3
                            a(row, k) -= f * a(col, k) : r(row, k) -= f * r(col, k)
                        Next
                    End If
                Next
            Next
            Return FromArray(r)
        End Function

        ''' <summary>Sets this matrix to the transpose of m.</summary>
        Public Sub Transpose(ByVal m As Matrix)
            Dim a(,) As Single = m.ToArray(), t(3, 3) As Single
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    t(j, i) = a(i, j)
                Next
            Next
            Dim r As Matrix = FromArray(t)
            M11 = r.M11 : M12 = r.M12 : M13 = r.M13 : M14 = r.M14
            M21 = r.M21 : M22 = r.M22 : M23 = r.M23 : M24 = r.M24
            M31 = r.M31 : M32 = r.M32 : M33 = r.M33 : M34 = r.M34
            M41 = r.M41 : M42 = r.M42 : M43 = r.M43 : M44 = r.M44
        End Sub

        Public Shared Function LookAtLH(ByVal eye As Vector3, ByVal at As Vector3, ByVal up As Vector3) As Matrix
            Dim zA As Vector3 = Vector3.Normalize(at - eye)
            Dim xA As Vector3 = Vector3.Normalize(Vector3.Cross(up, zA))
            Dim yA As Vector3 = Vector3.Cross(zA, xA)
            Dim m As Matrix = Identity
            m.M11 = xA.X : m.M12 = yA.X : m.M13 = zA.X
            m.M21 = xA.Y : m.M22 = yA.Y : m.M23 = zA.Y
            m.M31 = xA.Z : m.M32 = yA.Z : m.M33 = zA.Z
            m.M41 = -Vector3.Dot(xA, eye) : m.M42 = -Vector3.Dot(yA, eye) : m.M43 = -Vector3.Dot(zA, eye)
            Return m
        End Function

        Public Shared Function PerspectiveFovLH(ByVal fov As Single, ByVal aspect As Single, ByVal zn As Single, ByVal zf As Single) As Matrix
            Dim m As Matrix
            m.M22 = CSng(1 / Math.Tan(fov / 2))
            m.M11 = m.M22 / aspect
            m.M33 = zf / (zf - zn)
            m.M34 = 1
            m.M43 = -zn * zf / (zf - zn)
            Return m
        End Function
    End Structure

    ''' <summary>A memory stream handed out for adjacency and locked vertex data.</summary>
    Public Class GraphicsStream
        Inherits IO.MemoryStream
    End Class
End Namespace
