' Stand-in for Managed DirectX (Microsoft.DirectX): only the math types and the exception that
' ModeLib uses. Vector3 and Quaternion compute their real values; Matrix builders return a
' plain matrix, since nothing is rendered.

Public Class DirectXException
    Inherits Exception
End Class

Public Structure Vector3
    Public X As Single, Y As Single, Z As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub

    Public Shared Function Cross(ByVal left As Vector3, ByVal right As Vector3) As Vector3
        Return New Vector3(left.Y * right.Z - left.Z * right.Y, left.Z * right.X - left.X * right.Z, left.X * right.Y - left.Y * right.X)
    End Function

    Public Shared Function Subtract(ByVal left As Vector3, ByVal right As Vector3) As Vector3
        Return New Vector3(left.X - right.X, left.Y - right.Y, left.Z - right.Z)
    End Function

    Public Shared Function Length(ByVal source As Vector3) As Single
        Return CSng(Math.Sqrt(source.X * source.X + source.Y * source.Y + source.Z * source.Z))
    End Function
End Structure

Public Structure Quaternion
    Public X As Single, Y As Single, Z As Single, W As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal w As Single)
        Me.X = x : Me.Y = y : Me.Z = z : Me.W = w
    End Sub

    ''' <summary>The rotation by angle (radians) about axis, which need not be of unit length.</summary>
    Public Shared Function RotationAxis(ByVal axis As Vector3, ByVal angle As Single) As Quaternion
        Dim len As Single = Vector3.Length(axis)
        Dim s As Single = CSng(Math.Sin(angle / 2)) / len
        Return New Quaternion(axis.X * s, axis.Y * s, axis.Z * s, CSng(Math.Cos(angle / 2)))
    End Function
End Structure

Public Structure Matrix
    Public Shared Function RotationYawPitchRoll(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single) As Matrix
        Return New Matrix
    End Function

    Public Shared Function LookAtLH(ByVal eye As Vector3, ByVal target As Vector3, ByVal up As Vector3) As Matrix
        Return New Matrix
    End Function

    Public Shared Function PerspectiveFovLH(ByVal fov As Single, ByVal aspect As Single, ByVal near As Single, ByVal far As Single) As Matrix
        Return New Matrix
    End Function
End Structure
