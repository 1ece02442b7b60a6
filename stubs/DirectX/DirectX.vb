' A plain stand-in for Managed DirectX (namespace Microsoft.DirectX), written for this project.
Namespace Microsoft.DirectX

    Public Class DirectXException
        Inherits Exception
        Public Sub New()
        End Sub
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator *(v As Vector3, s As Single) As Vector3
            Return New Vector3(v.X * s, v.Y * s, v.Z * s)
        End Operator
        Public Shared Operator *(s As Single, v As Vector3) As Vector3
            Return v * s
        End Operator

        Public Shared Function Normalize(v As Vector3) As Vector3
            Return v * (1 / v.Length())
        End Function
        Public Shared Function Cross(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function
        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function
        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function
    End Structure

    ' Row-vector convention: a point p is transformed as p × M, so a × b applies a first.
    Public Structure Matrix
        Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return New Matrix With {.M11 = 1, .M22 = 1, .M33 = 1, .M44 = 1}
            End Get
        End Property

        Public Shared Function Multiply(a As Matrix, b As Matrix) As Matrix
            Dim r As New Matrix
            r.M11 = a.M11 * b.M11 + a.M12 * b.M21 + a.M13 * b.M31 + a.M14 * b.M41
            r.M12 = a.M11 * b.M12 + a.M12 * b.M22 + a.M13 * b.M32 + a.M14 * b.M42
            r.M13 = a.M11 * b.M13 + a.M12 * b.M23 + a.M13 * b.M33 + a.M14 * b.M43
            r.M14 = a.M11 * b.M14 + a.M12 * b.M24 + a.M13 * b.M34 + a.M14 * b.M44
            r.M21 = a.M21 * b.M11 + a.M22 * b.M21 + a.M23 * b.M31 + a.M24 * b.M41
            r.M22 = a.M21 * b.M12 + a.M22 * b.M22 + a.M23 * b.M32 + a.M24 * b.M42
            r.M23 = a.M21 * b.M13 + a.M22 * b.M23 + a.M23 * b.M33 + a.M24 * b.M43
            r.M24 = a.M21 * b.M14 + a.M22 * b.M24 + a.M23 * b.M34 + a.M24 * b.M44
            r.M31 = a.M31 * b.M11 + a.M32 * b.M21 + a.M33 * b.M31 + a.M34 * b.M41
            r.M32 = a.M31 * b.M12 + a.M32 * b.M22 + a.M33 * b.M32 + a.M34 * b.M42
            r.M33 = a.M31 * b.M13 + a.M32 * b.M23 + a.M33 * b.M33 + a.M34 * b.M43
            r.M34 = a.M31 * b.M14 + a.M32 * b.M24 + a.M33 * b.M34 + a.M34 * b.M44
            r.M41 = a.M41 * b.M11 + a.M42 * b.M21 + a.M43 * b.M31 + a.M44 * b.M41
            r.M42 = a.M41 * b.M12 + a.M42 * b.M22 + a.M43 * b.M32 + a.M44 * b.M42
            r.M43 = a.M41 * b.M13 + a.M42 * b.M23 + a.M43 * b.M33 + a.M44 * b.M43
            r.M44 = a.M41 * b.M14 + a.M42 * b.M24 + a.M43 * b.M34 + a.M44 * b.M44
            Return r
        End Function

        Public Shared Operator *(a As Matrix, b As Matrix) As Matrix
            Return Multiply(a, b)
        End Operator

        ' Roll about Z, then pitch about X, then yaw about Y.
        Public Shared Function RotationYawPitchRoll(yaw As Single, pitch As Single, roll As Single) As Matrix
            Dim cy = CSng(Math.Cos(yaw)), sy = CSng(Math.Sin(yaw))
            Dim cp = CSng(Math.Cos(pitch)), sp = CSng(Math.Sin(pitch))
            Dim cr = CSng(Math.Cos(roll)), sr = CSng(Math.Sin(roll))
            Dim r = Identity
            r.M11 = cr * cy + sr * sp * sy : r.M12 = sr * cp : r.M13 = sr * sp * cy - cr * sy
            r.M21 = cr * sp * sy - sr * cy : r.M22 = cr * cp : r.M23 = sr * sy + cr * sp * cy
            r.M31 = cp * sy : r.M32 = -sp : r.M33 = cp * cy
            Return r
        End Function

        Public Shared Function RotationZ(angle As Single) As Matrix
            Dim c = CSng(Math.Cos(angle)), s = CSng(Math.Sin(angle))
            Dim r = Identity
            r.M11 = c : r.M12 = s : r.M21 = -s : r.M22 = c
            Return r
        End Function

        Public Shared Function Translation(x As Single, y As Single, z As Single) As Matrix
            Dim r = Identity
            r.M41 = x : r.M42 = y : r.M43 = z
            Return r
        End Function

        Public Shared Function LookAtLH(eye As Vector3, at As Vector3, up As Vector3) As Matrix
            Dim zA = Vector3.Normalize(at - eye)
            Dim xA = Vector3.Normalize(Vector3.Cross(up, zA))
            Dim yA = Vector3.Cross(zA, xA)
            Dim r = Identity
            r.M11 = xA.X : r.M12 = yA.X : r.M13 = zA.X
            r.M21 = xA.Y : r.M22 = yA.Y : r.M23 = zA.Y
            r.M31 = xA.Z : r.M32 = yA.Z : r.M33 = zA.Z
            r.M41 = -Vector3.Dot(xA, eye) : r.M42 = -Vector3.Dot(yA, eye) : r.M43 = -Vector3.Dot(zA, eye)
            Return r
        End Function

        Public Shared Function PerspectiveFovLH(fieldOfViewY As Single, aspectRatio As Single, znearPlane As Single, zfarPlane As Single) As Matrix
            Dim yScale = CSng(1 / Math.Tan(fieldOfViewY / 2))
            Dim r As New Matrix
            r.M11 = yScale / aspectRatio : r.M22 = yScale
            r.M33 = zfarPlane / (zfarPlane - znearPlane) : r.M34 = 1
            r.M43 = -znearPlane * zfarPlane / (zfarPlane - znearPlane)
            Return r
        End Function
    End Structure

    ''' <summary>
    ''' A plain growable memory stream here, whereas the Managed DirectX GraphicsStream reads and
    ''' writes native memory that a Direct3D lock or call hands out.
    ''' </summary>
    Public Class GraphicsStream
        Inherits IO.MemoryStream
    End Class

End Namespace
