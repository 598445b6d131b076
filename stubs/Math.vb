' Stand-in for Managed DirectX (Microsoft.DirectX), not the real library: the vector, matrix and
' plane math that the programs and VbD3d9 call, computed for real. Matrices are row-major and
' multiply row vectors, with left-handed views as Direct3D has them.

Namespace Microsoft.DirectX

    Public Structure Vector2
        Public X As Single
        Public Y As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single)
            X = valueX
            Y = valueY
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single, ByVal valueZ As Single)
            X = valueX
            Y = valueY
            Z = valueZ
        End Sub

        ' (X, Y, Z, 1) times the matrix, divided by the resulting W
        Public Shared Function TransformCoordinate(ByVal source As Vector3, ByVal sourceMatrix As Matrix) As Vector3
            With sourceMatrix
                Dim w As Single = source.X * .M14 + source.Y * .M24 + source.Z * .M34 + .M44
                Return New Vector3((source.X * .M11 + source.Y * .M21 + source.Z * .M31 + .M41) / w, _
                    (source.X * .M12 + source.Y * .M22 + source.Z * .M32 + .M42) / w, _
                    (source.X * .M13 + source.Y * .M23 + source.Z * .M33 + .M43) / w)
            End With
        End Function

        Public Shared Function Lerp(ByVal left As Vector3, ByVal right As Vector3, ByVal interpolater As Single) As Vector3
            Return left + interpolater * (right + -left)
        End Function

        Public Shared Operator +(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator

        Public Shared Operator -(ByVal vec As Vector3) As Vector3
            Return New Vector3(-vec.X, -vec.Y, -vec.Z)
        End Operator

        Public Shared Operator *(ByVal scale As Single, ByVal vec As Vector3) As Vector3
            Return New Vector3(scale * vec.X, scale * vec.Y, scale * vec.Z)
        End Operator

        Public Shared Operator =(ByVal left As Vector3, ByVal right As Vector3) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
        End Operator

        Public Shared Operator <>(ByVal left As Vector3, ByVal right As Vector3) As Boolean
            Return Not left = right
        End Operator

        ''' <summary>
        ''' Dot, Cross and Normalize are Friend in this stub, so code outside this assembly cannot
        ''' call them, whereas the real Vector3 exposes them as public shared methods.
        ''' </summary>
        Friend Shared Function Dot(ByVal left As Vector3, ByVal right As Vector3) As Single
            Return left.X * right.X + left.Y * right.Y + left.Z * right.Z
        End Function

        Friend Shared Function Cross(ByVal left As Vector3, ByVal right As Vector3) As Vector3
            Return New Vector3(left.Y * right.Z - left.Z * right.Y, _
                left.Z * right.X - left.X * right.Z, left.X * right.Y - left.Y * right.X)
        End Function

        ' a zero vector stays zero
        Friend Shared Function Normalize(ByVal vec As Vector3) As Vector3
            Dim length As Single = CSng(Math.Sqrt(Dot(vec, vec)))
            If length = 0 Then Return vec
            Return (1 / length) * vec
        End Function
    End Structure

    Public Structure Vector4
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(ByVal valueX As Single, ByVal valueY As Single, ByVal valueZ As Single, ByVal valueW As Single)
            X = valueX
            Y = valueY
            Z = valueZ
            W = valueW
        End Sub
    End Structure

    ' the points P with A * P.X + B * P.Y + C * P.Z + D = 0
    Public Structure Plane
        Public A As Single
        Public B As Single
        Public C As Single
        Public D As Single

        Public Shared Function FromPointNormal(ByVal point As Vector3, ByVal normal As Vector3) As Plane
            Dim result As Plane
            result.A = normal.X
            result.B = normal.Y
            result.C = normal.Z
            result.D = -Vector3.Dot(point, normal)
            Return result
        End Function
    End Structure

    ' A structure, so a matrix left at its default is all zeros and equals Zero.
    Public Structure Matrix
        Public M11, M12, M13, M14 As Single
        Public M21, M22, M23, M24 As Single
        Public M31, M32, M33, M34 As Single
        Public M41, M42, M43, M44 As Single

        Public Shared ReadOnly Property Zero() As Matrix
            Get
                Return New Matrix()
            End Get
        End Property

        Public Shared ReadOnly Property Identity() As Matrix
            Get
                Return Scaling(New Vector3(1, 1, 1))
            End Get
        End Property

        Public Shared Function Scaling(ByVal v As Vector3) As Matrix
            Dim result As Matrix
            result.M11 = v.X
            result.M22 = v.Y
            result.M33 = v.Z
            result.M44 = 1
            Return result
        End Function

        Public Shared Function Translation(ByVal v As Vector3) As Matrix
            Dim result As Matrix = Identity
            result.M41 = v.X
            result.M42 = v.Y
            result.M43 = v.Z
            Return result
        End Function

        Public Shared Function RotationX(ByVal angle As Single) As Matrix
            Return RotationAxis(New Vector3(1, 0, 0), angle)
        End Function

        Public Shared Function RotationY(ByVal angle As Single) As Matrix
            Return RotationAxis(New Vector3(0, 1, 0), angle)
        End Function

        ' Turns angle radians about the axis, clockwise when seen from the axis tip toward the
        ' origin (left-handed). A zero axis leaves only Cos(angle) on the diagonal.
        Public Shared Function RotationAxis(ByVal axisRotation As Vector3, ByVal angle As Single) As Matrix
            Dim n As Vector3 = Vector3.Normalize(axisRotation)
            Dim c As Single = CSng(Math.Cos(angle)), s As Single = CSng(Math.Sin(angle)), t As Single = 1 - c
            Dim result As Matrix
            result.M11 = t * n.X * n.X + c
            result.M12 = t * n.X * n.Y + s * n.Z
            result.M13 = t * n.X * n.Z - s * n.Y
            result.M21 = t * n.X * n.Y - s * n.Z
            result.M22 = t * n.Y * n.Y + c
            result.M23 = t * n.Y * n.Z + s * n.X
            result.M31 = t * n.X * n.Z + s * n.Y
            result.M32 = t * n.Y * n.Z - s * n.X
            result.M33 = t * n.Z * n.Z + c
            result.M44 = 1
            Return result
        End Function

        ' The view from cameraPosition toward cameraTarget: the target lands on +Z and up on +Y.
        Public Shared Function LookAtLH(ByVal cameraPosition As Vector3, ByVal cameraTarget As Vector3, ByVal cameraUpVector As Vector3) As Matrix
            Dim zAxis As Vector3 = Vector3.Normalize(cameraTarget + -cameraPosition)
            Dim xAxis As Vector3 = Vector3.Normalize(Vector3.Cross(cameraUpVector, zAxis))
            Dim yAxis As Vector3 = Vector3.Cross(zAxis, xAxis)
            Dim result As Matrix
            result.M11 = xAxis.X : result.M12 = yAxis.X : result.M13 = zAxis.X
            result.M21 = xAxis.Y : result.M22 = yAxis.Y : result.M23 = zAxis.Y
            result.M31 = xAxis.Z : result.M32 = yAxis.Z : result.M33 = zAxis.Z
            result.M41 = -Vector3.Dot(xAxis, cameraPosition)
            result.M42 = -Vector3.Dot(yAxis, cameraPosition)
            result.M43 = -Vector3.Dot(zAxis, cameraPosition)
            result.M44 = 1
            Return result
        End Function

        ' Depth runs from 0 at znearPlane to 1 at zfarPlane; W takes the view-space Z.
        Public Shared Function PerspectiveFovLH(ByVal fieldOfViewY As Single, ByVal aspectRatio As Single, ByVal znearPlane As Single, ByVal zfarPlane As Single) As Matrix
            Dim yScale As Single = CSng(1 / Math.Tan(fieldOfViewY / 2))
            Dim result As Matrix
            result.M11 = yScale / aspectRatio
            result.M22 = yScale
            result.M33 = zfarPlane / (zfarPlane - znearPlane)
            result.M34 = 1
            result.M43 = -znearPlane * zfarPlane / (zfarPlane - znearPlane)
            Return result
        End Function

        Public Shared Function TransposeMatrix(ByVal source As Matrix) As Matrix
            Dim result As Matrix
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    result.Item(i, j) = source.Item(j, i)
                Next j
            Next i
            Return result
        End Function

        Public Shared Function Multiply(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Dim result As Matrix
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    result.Item(i, j) = left.Item(i, 0) * right.Item(0, j) + left.Item(i, 1) * right.Item(1, j) + _
                        left.Item(i, 2) * right.Item(2, j) + left.Item(i, 3) * right.Item(3, j)
                Next j
            Next i
            Return result
        End Function

        ' Becomes the matrix that flattens points onto the plane along the light: a direction
        ' toward the light when W is 0, a position when W is 1.
        Public Sub Shadow(ByVal light As Vector4, ByVal plane As Plane)
            Dim length As Single = CSng(Math.Sqrt(plane.A * plane.A + plane.B * plane.B + plane.C * plane.C))
            Dim p() As Single = {plane.A / length, plane.B / length, plane.C / length, plane.D / length}
            Dim l() As Single = {light.X, light.Y, light.Z, light.W}
            Dim d As Single = p(0) * l(0) + p(1) * l(1) + p(2) * l(2) + p(3) * l(3)
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Item(i, j) = CSng(IIf(i = j, d, 0)) - p(i) * l(j)
                Next j
            Next i
        End Sub

        Public Shared Operator *(ByVal left As Matrix, ByVal right As Matrix) As Matrix
            Return Multiply(left, right)
        End Operator

        Public Shared Operator =(ByVal left As Matrix, ByVal right As Matrix) As Boolean
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    If left.Item(i, j) <> right.Item(i, j) Then Return False
                Next j
            Next i
            Return True
        End Operator

        Public Shared Operator <>(ByVal left As Matrix, ByVal right As Matrix) As Boolean
            Return Not left = right
        End Operator

        ' element (row, column), both 0-based
        Friend Property Item(ByVal row As Integer, ByVal column As Integer) As Single
            Get
                Select Case row * 4 + column
                    Case 0 : Return M11
                    Case 1 : Return M12
                    Case 2 : Return M13
                    Case 3 : Return M14
                    Case 4 : Return M21
                    Case 5 : Return M22
                    Case 6 : Return M23
                    Case 7 : Return M24
                    Case 8 : Return M31
                    Case 9 : Return M32
                    Case 10 : Return M33
                    Case 11 : Return M34
                    Case 12 : Return M41
                    Case 13 : Return M42
                    Case 14 : Return M43
                    Case Else : Return M44
                End Select
            End Get
            Set(ByVal value As Single)
                Select Case row * 4 + column
                    Case 0 : M11 = value
                    Case 1 : M12 = value
                    Case 2 : M13 = value
                    Case 3 : M14 = value
                    Case 4 : M21 = value
                    Case 5 : M22 = value
                    Case 6 : M23 = value
                    Case 7 : M24 = value
                    Case 8 : M31 = value
                    Case 9 : M32 = value
                    Case 10 : M33 = value
                    Case 11 : M34 = value
                    Case 12 : M41 = value
                    Case 13 : M42 = value
                    Case 14 : M43 = value
                    Case Else : M44 = value
                End Select
            End Set
        End Property
    End Structure

End Namespace
