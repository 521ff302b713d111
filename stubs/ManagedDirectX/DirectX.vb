' Stand-in for Managed DirectX 9 (Microsoft.DirectX): real vector and matrix math, row-vector
' convention as in Direct3D, built on System.Numerics.Matrix4x4.

Namespace Microsoft.DirectX

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
    End Structure

    ''' <summary>
    ''' Matrix keeps its values in a private Matrix4x4, so code can only build matrices through
    ''' these factory functions and combine them with the multiplication operator; in Managed
    ''' DirectX, Matrix instead exposes its sixteen elements as public fields M11 to M44.
    ''' </summary>
    Public Structure Matrix
        Private m As Matrix4x4

        Private Sub New(ByVal m As Matrix4x4)
            Me.m = m
        End Sub

        Public Shared Operator *(ByVal a As Matrix, ByVal b As Matrix) As Matrix
            Return New Matrix(a.m * b.m)
        End Operator

        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateScale(x, y, z))
        End Function

        Public Shared Function Translation(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateTranslation(x, y, z))
        End Function

        Public Shared Function RotationX(ByVal angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationX(angle))
        End Function

        Public Shared Function RotationY(ByVal angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationY(angle))
        End Function

        Public Shared Function RotationZ(ByVal angle As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateRotationZ(angle))
        End Function

        Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
            Return New Matrix(Matrix4x4.CreateFromYawPitchRoll(yaw, pitch, roll))
        End Function

        ''' <summary>Left-handed perspective projection, depth mapped to 0..1.</summary>
        Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znear As Single, ByVal zfar As Single) As Matrix
            Dim yScale As Single = 1 / Math.Tan(fieldOfViewY / 2)
            Dim p As New Matrix4x4()
            p.M11 = yScale / aspectRatio
            p.M22 = yScale
            p.M33 = zfar / (zfar - znear)
            p.M34 = 1
            p.M43 = -znear * zfar / (zfar - znear)
            Return New Matrix(p)
        End Function

        ''' <summary>Left-handed view matrix looking from eye at target.</summary>
        Public Shared Function LookAtLH(ByVal eye As Vector3, ByVal target As Vector3, ByVal up As Vector3) As Matrix
            Dim e As New Numerics.Vector3(eye.X, eye.Y, eye.Z)
            Dim zAxis As Numerics.Vector3 = Numerics.Vector3.Normalize(New Numerics.Vector3(target.X, target.Y, target.Z) - e)
            Dim xAxis As Numerics.Vector3 = Numerics.Vector3.Normalize(Numerics.Vector3.Cross(New Numerics.Vector3(up.X, up.Y, up.Z), zAxis))
            Dim yAxis As Numerics.Vector3 = Numerics.Vector3.Cross(zAxis, xAxis)
            Return New Matrix(New Matrix4x4(xAxis.X, yAxis.X, zAxis.X, 0, xAxis.Y, yAxis.Y, zAxis.Y, 0, xAxis.Z, yAxis.Z, zAxis.Z, 0,
                                            -Numerics.Vector3.Dot(xAxis, e), -Numerics.Vector3.Dot(yAxis, e), -Numerics.Vector3.Dot(zAxis, e), 1))
        End Function
    End Structure

    ''' <summary>Only declared by the game; it carries no data here.</summary>
    Public Class GraphicsStream
    End Class

End Namespace
