' Stand-in for SlimDX (see README.md): its vectors, matrices and results. The matrix math is
' handed on to SharpDX.Mathematics.
Namespace SlimDX

    ''' <summary>
    ''' Only the fields and constructor of SlimDX's Vector2 are here; the arithmetic operators,
    ''' Length and Normalize that SlimDX gives it are absent, as they are for Vector3 below.
    ''' </summary>
    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' Unlike SlimDX's Matrix, which exposes its elements as public fields M11 to M44, this stub
    ''' keeps them in one Friend SharpDX value, so code outside this assembly cannot read or set
    ''' single elements.
    ''' </summary>
    Public Structure Matrix
        Friend Value As SharpDX.Matrix

        Private Shared Function Wrap(ByVal m As SharpDX.Matrix) As Matrix
            Return New Matrix With {.Value = m}
        End Function

        Private Shared Function V2(ByVal v As Vector2) As SharpDX.Vector2
            Return New SharpDX.Vector2(v.X, v.Y)
        End Function

        Private Shared Function V3(ByVal v As Vector3) As SharpDX.Vector3
            Return New SharpDX.Vector3(v.X, v.Y, v.Z)
        End Function

        Public Shared Function Scaling(ByVal x As Single, ByVal y As Single, ByVal z As Single) As Matrix
            Return Wrap(SharpDX.Matrix.Scaling(x, y, z))
        End Function

        Public Shared Function Translation(ByVal v As Vector3) As Matrix
            Return Wrap(SharpDX.Matrix.Translation(V3(v)))
        End Function

        Public Shared Function RotationX(ByVal angle As Single) As Matrix
            Return Wrap(SharpDX.Matrix.RotationX(angle))
        End Function

        Public Shared Function RotationY(ByVal angle As Single) As Matrix
            Return Wrap(SharpDX.Matrix.RotationY(angle))
        End Function

        Public Shared Function RotationZ(ByVal angle As Single) As Matrix
            Return Wrap(SharpDX.Matrix.RotationZ(angle))
        End Function

        ''' <summary>
        ''' Like Direct3D's, the axis need not be of unit length.
        ''' </summary>
        Public Shared Function RotationAxis(ByVal axis As Vector3, ByVal angle As Single) As Matrix
            Dim a As SharpDX.Vector3 = V3(axis)
            a.Normalize()
            Return Wrap(SharpDX.Matrix.RotationAxis(a, angle))
        End Function

        Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
            Return Wrap(SharpDX.Matrix.RotationYawPitchRoll(yaw, pitch, roll))
        End Function

        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return Wrap(SharpDX.Matrix.Multiply(left.Value, right.Value))
        End Function

        Public Shared Operator *(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return Multiply(left, right)
        End Operator

        Public Shared Function PerspectiveFovLH(ByVal fov As Single, ByVal aspect As Single, ByVal znear As Single, ByVal zfar As Single) As Matrix
            Return Wrap(SharpDX.Matrix.PerspectiveFovLH(fov, aspect, znear, zfar))
        End Function

        Public Shared Function LookAtLH(ByVal eye As Vector3, ByVal target As Vector3, ByVal up As Vector3) As Matrix
            Return Wrap(SharpDX.Matrix.LookAtLH(V3(eye), V3(target), V3(up)))
        End Function

        Public Shared Function Transformation2D(ByVal scalingCenter As Vector2, ByVal scalingRotation As Single, ByVal scaling As Vector2,
                                                ByVal rotationCenter As Vector2, ByVal rotation As Single, ByVal translation As Vector2) As Matrix
            Return Wrap(SharpDX.Matrix.Transformation2D(V2(scalingCenter), scalingRotation, V2(scaling), V2(rotationCenter), rotation, V2(translation)))
        End Function
    End Structure

    ''' <summary>
    ''' The outcome of a device call, compared by its code.
    ''' </summary>
    Public Structure Result
        Friend Code As Integer

        Public Shared Operator =(ByVal left As Result, ByVal right As Result) As Boolean
            Return left.Code = right.Code
        End Operator

        Public Shared Operator <>(ByVal left As Result, ByVal right As Result) As Boolean
            Return left.Code <> right.Code
        End Operator
    End Structure

    Public Enum ResultWatchFlags
        AlwaysIgnore = 1
    End Enum

    ''' <summary>
    ''' No call here raises for a result, so a watch changes nothing.
    ''' </summary>
    Public NotInheritable Class Configuration
        Public Shared Sub AddResultWatch(ByVal result As Result, ByVal flags As ResultWatchFlags)
        End Sub
    End Class

End Namespace
