Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Module VbD3d9

    ''' <summary>
    ''' The module-wide device. The mesh builders use it when they are given no device.
    ''' </summary>
    Public D3DDevice As Device

    ''' <summary>
    ''' Constants may refer to one declared later. C_DEG converts degrees to radians: 90 * C_DEG is
    ''' about 1.5708.
    ''' </summary>
    Public Const C_PI2 As Double = 2 * C_PI
    Public Const C_PI As Double = 3.1415926535897931
    Public Const C_DEG As Double = C_PI / 180

#Region " Init/Exit Functions "

    'Function to init Direct3D with an usercontrol as display
    Public Function InitD3d(ByVal OwnerControl As System.Windows.Forms.Control, Optional ByVal DeviceType As Direct3D.DeviceType = Microsoft.DirectX.Direct3D.DeviceType.Hardware) As Direct3D.DeviceType
        ' Errors are swallowed for the whole function. A failed Device constructor skips the
        ' assignment, and the Nothing checks below decide what follows.
        On Error Resume Next
        'try to get the form of the control
        Dim OwnerForm As System.Windows.Forms.Form
        If TypeOf (OwnerControl) Is System.Windows.Forms.Form Then
            OwnerForm = CType(OwnerControl, System.Windows.Forms.Form)
        Else
            OwnerForm = OwnerControl.FindForm()
        End If

        'get the current display mode
        Dim cp As New DeviceCreationParameters()
        Dim adapter As AdapterInformation = _
        Manager.Adapters(cp.AdapterOrdinal)
        Dim currentFormat As DisplayMode = adapter.CurrentDisplayMode

        'prepare the D3dDevice'
        'use the current mode to operate in window
        'NB, the current format in full screen mode must be CLEARLY
        'specified. For example: Format.X8R8G8B8(), to test video cards compatibility
        Dim presentParameters As New PresentParameters()
        ' A 16-bit depth buffer is created and kept with the device.
        presentParameters.AutoDepthStencilFormat = DepthFormat.D16
        presentParameters.EnableAutoDepthStencil = True
        presentParameters.BackBufferFormat = currentFormat.Format
        ' SwapEffect.Copy allows only a single back buffer.
        presentParameters.BackBufferCount = 1
        ' Width and height stay 0, so the back buffer takes the client size of DeviceWindow.
        presentParameters.Windowed = True
        ' The picture goes into the control, while the form's handle is passed below as the focus
        ' window.
        presentParameters.DeviceWindow = OwnerControl
        presentParameters.SwapEffect = SwapEffect.Copy

        'initialize the device'
        D3DDevice = New Direct3D.Device( _
            0, DeviceType, OwnerForm.Handle, CreateFlags.SoftwareVertexProcessing, _
            New Direct3D.PresentParameters() {presentParameters})

        'try Direct3D.DeviceType.Reference if the graphics card didn't accept
        'the requested device type
        If D3DDevice Is Nothing And DeviceType <> Direct3D.DeviceType.Reference Then
            ' Reference renders in software and is tried only after the requested type fails.
            DeviceType = Direct3D.DeviceType.Reference
            D3DDevice = New Direct3D.Device( _
                0, DeviceType, OwnerForm.Handle, CreateFlags.SoftwareVertexProcessing, _
                New Direct3D.PresentParameters() {presentParameters})
        End If

        'check out if the device is created now
        If D3DDevice Is Nothing Then
            ' 0 is not a DeviceType value, so callers can test the result for 0 to detect failure.
            Return 0

        Else
            Return DeviceType
        End If

    End Function

    'Variable to remember the windows locations, to reset after the application
    'is destroyed
    Private WindowLocation As Point

    'Function to init Direct3D full-screen
    Public Function InitD3dFull(ByVal OwnerForm As System.Windows.Forms.Form, Optional ByVal DeviceType As Direct3D.DeviceType = Microsoft.DirectX.Direct3D.DeviceType.Hardware, Optional ByVal nWidth As Integer = 640, Optional ByVal nHeight As Integer = 480) As Direct3D.DeviceType
        On Error Resume Next

        'remember the location
        WindowLocation = OwnerForm.Location

        'get the current display mode
        Dim cp As New DeviceCreationParameters()
        Dim adapter As AdapterInformation = _
            Manager.Adapters(cp.AdapterOrdinal)
        Dim currentFormat As DisplayMode = adapter.CurrentDisplayMode

        'prepare the D3dDevice'
        'NB, the current format in full screen mode must be CLEARLY
        'specified. For example: Format.X8R8G8B8(), to test video cards compatibility
        Dim presentParameters As New PresentParameters()
        presentParameters.AutoDepthStencilFormat = DepthFormat.D16
        presentParameters.EnableAutoDepthStencil = True
        presentParameters.BackBufferFormat = currentFormat.Format
        presentParameters.BackBufferCount = 1
        ' Full screen needs an explicit size that the adapter supports in the current format.
        presentParameters.BackBufferWidth = nWidth
        presentParameters.BackBufferHeight = nHeight
        presentParameters.Windowed = False
        presentParameters.DeviceWindow = OwnerForm
        presentParameters.SwapEffect = Direct3D.SwapEffect.Copy

        'initialize the device'
        D3DDevice = New Direct3D.Device( _
            0, DeviceType, OwnerForm.Handle, CreateFlags.SoftwareVertexProcessing, _
            New Direct3D.PresentParameters() {presentParameters})

        'try Direct3D.DeviceType.Reference if the graphics card didn't accept
        'the requested device type
        If D3DDevice Is Nothing And DeviceType <> Direct3D.DeviceType.Reference Then
            DeviceType = Direct3D.DeviceType.Reference
            D3DDevice = New Direct3D.Device( _
                0, DeviceType, OwnerForm.Handle, CreateFlags.SoftwareVertexProcessing, _
                New Direct3D.PresentParameters() {presentParameters})
        End If

        'check out if the device is created now
        If D3DDevice Is Nothing Then
            Return 0

        Else
            Return DeviceType
        End If

    End Function

    'Procedure to destroy the D3dDevice
    Public Sub ExitD3d()

        'restore the window settings, after the app is destroyed    '
        If D3DDevice Is Nothing Then
        ElseIf D3DDevice.PresentationParameters.Windowed() Then
            D3DDevice.EvictManagedResources()
            D3DDevice.Dispose()
        Else
            ' The form is read from the presentation parameters before Dispose; afterwards its
            ' control box and the location saved by InitD3dFull are restored.
            Dim OwnerForm As System.Windows.Forms.Form = _
                CType(D3DDevice.PresentationParameters.DeviceWindow, System.Windows.Forms.Form)
            D3DDevice.EvictManagedResources()
            D3DDevice.Dispose()
            If OwnerForm Is Nothing Then
            Else
                OwnerForm.ControlBox = True
                OwnerForm.Location = WindowLocation
            End If
        End If

    End Sub

#End Region

#Region " Transformation (Camera/Projection) "

    Public Sub SetCamera(ByVal vEye As Vector3, ByVal vLookAt As Vector3, ByVal vUp As Vector3)
        ' This is a left-handed view; vUp must not be parallel to the view direction.
        D3DDevice.Transform.View = Matrix.LookAtLH(vEye, vLookAt, vUp)
    End Sub

    Public Sub SetProjection(ByVal AspectRatio As Single, Optional ByVal FovInDegrees As Single = 45, _
        Optional ByVal zNear As Single = 1, Optional ByVal zFar As Single = 1000)
        ' Degrees to radians: the default 45 gives about 0.785. AspectRatio is width / height.
        D3DDevice.Transform.Projection = Matrix.PerspectiveFovLH(FovInDegrees * C_DEG, AspectRatio, zNear, zFar)
    End Sub

#End Region

#Region " Light "

    Public Sub SetDirectionalLight(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal xDir As Single, ByVal yDir As Single, ByVal zDir As Single, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Directional
            ' Components run from 0 to 1, and CInt rounds half to even, so 0.5 gives 127.5 and
            ' then 128. Values above 1 or below 0 make FromArgb throw.
            .Diffuse = Color.FromArgb(CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue))
            .Direction = New Vector3(xDir, yDir, zDir)
            .Specular = Color.White
            .Enabled = True
        End With

        ' Enabling any light also turns lighting on for the device.
        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetDirectionalLight(ByVal LightColor As Color, ByVal Dir As Vector3, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Directional
            .Diffuse = LightColor
            .Direction = Dir
            .Specular = Color.White
            .Enabled = True
        End With

        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetPointLight(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal xPos As Single, ByVal yPos As Single, ByVal zPos As Single, Optional ByVal lRange As Single = 1000, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Point
            ' Constant attenuation 1 keeps the intensity from falling with distance inside Range.
            .Attenuation0 = 1.0F
            .Diffuse = Color.FromArgb(CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue))
            .Position = New Vector3(xPos, yPos, zPos)
            .Specular = Color.White
            .Range = lRange
            .Enabled = True
        End With

        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetPointLight(ByVal LightColor As Color, ByVal Pos As Vector3, Optional ByVal lRange As Single = 1000, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Point
            .Diffuse = LightColor
            .Position = Pos
            .Specular = Color.White
            .Range = lRange
            .Enabled = True
        End With

        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetSpotLight(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal xPos As Single, ByVal yPos As Single, ByVal zPos As Single, ByVal xDir As Single, ByVal yDir As Single, ByVal zDir As Single, ByVal InnerAngle As Single, ByVal OuterAngle As Single, Optional ByVal lRange As Single = 1000, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Spot
            .Attenuation0 = 1.0F
            ' Falloff 1 gives an even fade between the inner and outer cone. Both angles are in
            ' radians, and the inner one must not be larger than the outer.
            .Falloff = 1.0F
            .Diffuse = Color.FromArgb(CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue))
            .Position = New Vector3(xPos, yPos, zPos)
            .Direction = New Vector3(xDir, yDir, zDir)
            .InnerConeAngle = InnerAngle
            .OuterConeAngle = OuterAngle
            .Specular = Color.White
            .Range = lRange
            .Enabled = True
        End With

        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetSpotLight(ByVal LightColor As Color, ByVal Pos As Vector3, ByVal Dir As Vector3, ByVal InnerAngle As Single, ByVal OuterAngle As Single, Optional ByVal lRange As Single = 1000, Optional ByVal Index As Integer = 0)
        With D3DDevice.Lights(Index)
            .Type = LightType.Spot
            .Attenuation0 = 1.0F
            .Falloff = 1.0F
            .Diffuse = LightColor
            .Position = Pos
            .Direction = Dir
            .InnerConeAngle = InnerAngle
            .OuterConeAngle = OuterAngle
            .Specular = Color.White
            .Range = lRange
            .Enabled = True
        End With

        D3DDevice.RenderState.Lighting = True

    End Sub

    Public Sub SetAmbientLight(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
        D3DDevice.RenderState.Ambient = Color.FromArgb(CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue))
    End Sub
    Public Sub SetAmbientLight(ByVal AmbientColor As Color)
        D3DDevice.RenderState.Ambient = AmbientColor
    End Sub

#End Region

#Region " Scene "

    Public Sub ClearScene(ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single)
        ' Depth is cleared to 1.0, the far end, and stencil to 0.
        D3DDevice.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.FromArgb(CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue)), 1.0F, 0)
    End Sub

    Public Sub ClearScene()
        D3DDevice.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Black, 1.0F, 0)
    End Sub

    Public Sub ClearScene(ByVal BackColor As Color)
        D3DDevice.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, BackColor, 1.0F, 0)
    End Sub

    Public Sub PresentScene()
        D3DDevice.Present()
    End Sub

    Public Sub PresentScene(ByVal hWndOverride As Integer)
        ' Presents into the given window instead of the device window.
        D3DDevice.Present(hWndOverride)
    End Sub

#End Region

#Region " Initializing Vertices "

    Public Sub SetPositionNormal(ByRef v As CustomVertex.PositionNormal, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Nx As Single, ByVal Ny As Single, ByVal Nz As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Nx = Nx
        v.Ny = Ny
        v.Nz = Nz
    End Sub

    ''set a vertex position only (X,Y,Z)
    Public Sub SetPosition(ByRef v As CustomVertex.PositionNormal, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
    End Sub

    Public Sub SetPositionNormalColor(ByRef v As CustomVertex.PositionNormalColored, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Nx As Single, ByVal Ny As Single, ByVal Nz As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal Alpha As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Nx = Nx
        v.Ny = Ny
        v.Nz = Nz
        v.Color = Color.FromArgb(CInt(255 * Alpha), CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue)).ToArgb
    End Sub

    Public Sub SetPositionNormalColor(ByRef v As CustomVertex.PositionNormalColored, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Nx As Single, ByVal Ny As Single, ByVal Nz As Single, ByVal VertexColor As Color)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Nx = Nx
        v.Ny = Ny
        v.Nz = Nz
        v.Color = VertexColor.ToArgb
    End Sub

    ''set a vertex position and color
    Public Sub SetPositionColor(ByRef v As CustomVertex.PositionNormalColored, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Red As Single, ByVal Green As Single, ByVal Blue As Single, ByVal Alpha As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Color = Color.FromArgb(CInt(255 * Alpha), CInt(255 * Red), CInt(255 * Green), CInt(255 * Blue)).ToArgb
    End Sub
    Public Sub SetPositionColor(ByRef v As CustomVertex.PositionNormalColored, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal VertexColor As Color)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Color = VertexColor.ToArgb
    End Sub

    ''set a vertex position, normal and texture coordinates (Tu,Tv)
    Public Sub SetPositionNormalTexture(ByRef v As CustomVertex.PositionNormalTextured, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Nx As Single, ByVal Ny As Single, ByVal Nz As Single, ByVal Tu As Single, ByVal Tv As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Nx = Nx
        v.Ny = Ny
        v.Nz = Nz
        v.Tu = Tu
        v.Tv = Tv
    End Sub

    ''set a vertex position and texture coordinates (Tu,Tv)
    Public Sub SetPositionTexture(ByRef v As CustomVertex.PositionNormalTextured, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Tu As Single, ByVal Tv As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
        v.Tu = Tu
        v.Tv = Tv
    End Sub

    'set the face index data into a 0-based short array, call it multiple time to set the data'
    'if you are setting non-adjacent face data
    Public Sub SetIndexData(ByVal TargetArray() As Short, ByVal FirstIndex As Integer, ByVal ParamArray Indices() As Short)
        ' TargetArray must hold FirstIndex + count elements; it is written in place.
        Dim nCount As Integer = UBound(Indices) + 1
        Array.Copy(Indices, 0, TargetArray, FirstIndex, nCount)
    End Sub

#End Region

#Region " Geometry Functions "

    ''' <summary>
    ''' Every face gets the same ID, so DrawSubset(AttributeID) draws the whole mesh.
    ''' </summary>
    Public Sub SetAttributeID(ByVal TargetMesh As Mesh, ByVal AttributeID As Integer)
        'set the attribute of every face'
        Dim pAttributeTable() As Integer = TargetMesh.LockAttributeBufferArray(LockFlags.None)

        Dim i As Integer
        For i = 0 To UBound(pAttributeTable)
            pAttributeTable(i) = AttributeID
        Next

        TargetMesh.UnlockAttributeBuffer(pAttributeTable)
    End Sub

    Public Sub GenerateAttributeTable(ByVal TargetMesh As Mesh)

        ' Adjacency needs three entries per face. Epsilon 0 treats vertices as the same only when
        ' they coincide exactly.
        Dim pAdjacency(3 * TargetMesh.NumberFaces - 1) As Integer
        TargetMesh.GenerateAdjacency(0.0F, pAdjacency)

        ' Sorting by attribute builds the attribute table that DrawSubset relies on.
        TargetMesh.OptimizeInPlace(MeshFlags.OptimizeAttributeSort, pAdjacency)
    End Sub

    Public Function CombineMesh(ByVal SrcMesh1 As Mesh, ByVal SrcMesh2 As Mesh) As Mesh
        ' Vertex bytes are concatenated as they are, so both meshes must have the same vertex
        ' format; otherwise Nothing is returned.
        If SrcMesh1.VertexFormat <> SrcMesh2.VertexFormat Then
            Return Nothing
        End If

        Dim nFaceCount1 As Integer, nVertexCount1 As Integer
        Dim nFaceCount2 As Integer, nVertexCount2 As Integer
        Dim nNewIndex As Integer
        Dim dwThisIndex As Short
        Dim gsVertices, gsVertices1, gsVertices2 As GraphicsStream
        Dim data1(), data2() As Byte
        Dim adwAttributeTable(), adwAttributeTable1(), adwAttributeTable2() As Integer

        'count the faces and vertices'
        nFaceCount1 = SrcMesh1.NumberFaces
        nVertexCount1 = SrcMesh1.NumberVertices
        nFaceCount2 = SrcMesh2.NumberFaces
        nVertexCount2 = SrcMesh2.NumberVertices

        'create the new mesh'
        Dim pNewMesh As Mesh = New Mesh(nFaceCount1 + nFaceCount2, _
        nVertexCount1 + nVertexCount2, _
        CType(0, MeshFlags), SrcMesh1.VertexFormat, _
        D3DDevice)

        'combine the vertex buffer'
        gsVertices = pNewMesh.LockVertexBuffer(LockFlags.None)


        gsVertices1 = SrcMesh1.LockVertexBuffer(LockFlags.None)

        gsVertices2 = SrcMesh2.LockVertexBuffer(LockFlags.None)

        'copy and concatenate the vertex data'
        data1 = gsVertices1.Read(GetType(Byte), CType(gsVertices1.Length, Int32))
        data2 = gsVertices2.Read(GetType(Byte), CType(gsVertices2.Length, Int32))
        gsVertices.Write(data1)
        gsVertices.Write(data2)

        'unlock'
        pNewMesh.UnlockVertexBuffer()
        SrcMesh1.UnlockVertexBuffer()
        SrcMesh2.UnlockVertexBuffer()

        'combine the index buffer'
        gsVertices = pNewMesh.LockIndexBuffer(LockFlags.None)
        gsVertices1 = SrcMesh1.LockIndexBuffer(LockFlags.None)
        gsVertices2 = SrcMesh2.LockIndexBuffer(LockFlags.None)

        'copy the first mesh data'
        For nNewIndex = 1 To gsVertices1.Length / 2   'divided by 2 because short occupies 2 bytes'
            dwThisIndex = CType(gsVertices1.Read(GetType(Short)), Short)

            'copy the data'
            gsVertices.Write(dwThisIndex)
        Next nNewIndex

        'copy and concatenate the second mesh data'
        For nNewIndex = 1 To gsVertices2.Length / 2
            dwThisIndex = CType(gsVertices2.Read(GetType(Short)), Short)
            ' Second-mesh indices are shifted past the first mesh's vertices: with 100 vertices in
            ' SrcMesh1, index 5 becomes 105. The sum must fit in a Short.
            dwThisIndex = CType((dwThisIndex + nVertexCount1), Short)

            'copy the data'
            gsVertices.Write(dwThisIndex)
        Next nNewIndex

        'unlock'
        pNewMesh.UnlockIndexBuffer()
        SrcMesh1.UnlockIndexBuffer()
        SrcMesh2.UnlockIndexBuffer()

        'Update the attribute table'
        'lock'
        adwAttributeTable = pNewMesh.LockAttributeBufferArray(LockFlags.None)
        adwAttributeTable1 = SrcMesh1.LockAttributeBufferArray(LockFlags.None)
        adwAttributeTable2 = SrcMesh2.LockAttributeBufferArray(LockFlags.None)

        'copy data'
        'mesh 1'
        Array.Copy(adwAttributeTable1, adwAttributeTable, adwAttributeTable1.Length)
        'mesh 2'
        Array.Copy(adwAttributeTable2, 0, adwAttributeTable, adwAttributeTable1.Length, adwAttributeTable2.Length)

        'unlock'
        pNewMesh.UnlockAttributeBuffer(adwAttributeTable)
        SrcMesh1.UnlockAttributeBuffer(adwAttributeTable1)
        SrcMesh2.UnlockAttributeBuffer(adwAttributeTable2)

        Return pNewMesh
    End Function

    Public Sub TranslateMesh(ByVal TargetMesh As BaseMesh, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Dim nLoop, nVertexCount, nStride As Integer
        Dim gsVertices As GraphicsStream
        Dim vCurrentPosition, vOffset As Vector3

        ''base
        nVertexCount = TargetMesh.NumberVertices
        ' The position is taken as the first 12 bytes of every vertex, with vertices stride bytes
        ' apart.
        nStride = TargetMesh.NumberBytesPerVertex

        ''lock for reading and writing
        gsVertices = TargetMesh.LockVertexBuffer(LockFlags.None)

        ''position offset
        vOffset = New Vector3(X, Y, Z)

        ''translate each vertex one by one
        For nLoop = 0 To (nVertexCount - 1)
            ''position the graphics stream to read the position vector
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''read in the position vector
            vCurrentPosition = gsVertices.Read(GetType(Vector3))

            ''modify the position
            vCurrentPosition = vCurrentPosition + vOffset

            ''position the graphics stream again, because reading operation moves the stream
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''write back in the modified position information
            gsVertices.Write(vCurrentPosition)
        Next nLoop

        ''unlock the mesh
        TargetMesh.UnlockVertexBuffer()

    End Sub

    Public Sub ScaleMesh(ByVal TargetMesh As BaseMesh, ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
        Dim nLoop, nVertexCount, nStride As Integer
        Dim gsVertices As GraphicsStream
        Dim vCurrentPosition As Vector3

        ''base
        nVertexCount = TargetMesh.NumberVertices
        nStride = TargetMesh.NumberBytesPerVertex
        ' A vertex shorter than 12 bytes cannot hold a position, so the mesh is left unchanged.
        If nStride < 12 Then
            Exit Sub
        End If

        ''lock for reading and writing
        gsVertices = TargetMesh.LockVertexBuffer(LockFlags.None)

        ''scale each vertex one by one
        For nLoop = 0 To (nVertexCount - 1)
            ''position the graphics stream to read the position vector
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''read in the position vector
            vCurrentPosition = gsVertices.Read(GetType(Vector3))

            ''modify the position
            vCurrentPosition.X *= X
            vCurrentPosition.Y *= Y
            vCurrentPosition.Z *= Z

            ''position the graphics stream again, because reading operation moves the stream
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''write back in the modified position information
            gsVertices.Write(vCurrentPosition)
        Next nLoop

        ''unlock the mesh
        TargetMesh.UnlockVertexBuffer()

    End Sub

    Public Sub ScaleMesh(ByVal TargetMesh As BaseMesh, ByVal Factor As Single)
        Dim nLoop, nVertexCount, nStride As Integer
        Dim gsVertices As GraphicsStream
        Dim vCurrentPosition As Vector3

        ''base
        nVertexCount = TargetMesh.NumberVertices
        nStride = TargetMesh.NumberBytesPerVertex
        If nStride < 12 Then
            Exit Sub
        End If

        ''lock for reading and writing
        gsVertices = TargetMesh.LockVertexBuffer(LockFlags.None)

        ''scale each vertex one by one
        For nLoop = 0 To (nVertexCount - 1)
            ''position the graphics stream to read the position vector
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''read in the position vector
            vCurrentPosition = gsVertices.Read(GetType(Vector3))

            ''modify the position
            vCurrentPosition.X *= Factor
            vCurrentPosition.Y *= Factor
            vCurrentPosition.Z *= Factor

            ''position the graphics stream again, because reading operation moves the stream
            gsVertices.Seek(nStride * nLoop, IO.SeekOrigin.Begin)

            ''write back in the modified position information
            gsVertices.Write(vCurrentPosition)
        Next nLoop

        ''unlock the mesh
        TargetMesh.UnlockVertexBuffer()

    End Sub

    ''' <summary>
    ''' Rotate is in radians. OffsetToNormal is the byte offset of the normal inside a vertex, 12
    ''' when the normal follows the position.
    ''' </summary>
    Public Sub RotateMesh(ByVal TargetMesh As BaseMesh, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal Rotate As Single, Optional ByVal OffsetToNormal As Integer = 12)
        Dim nLoop, nVertexCount, nStride As Integer
        Dim xRotation As Matrix
        Dim gsVertices As GraphicsStream
        Dim vCurrentPosition, vRotatedPosition As Vector3

        Dim vAxis As Vector3
        vAxis.X = X
        vAxis.Y = Y
        vAxis.Z = Z
        'build the rotationAxis matrix'
        xRotation = Matrix.RotationAxis(vAxis, Rotate)

        ''number vertices
        nVertexCount = TargetMesh.NumberVertices
        ''the stride of the position information within the vertex is stored in bytes
        nStride = TargetMesh.NumberBytesPerVertex

        ''lock for reading and writing
        gsVertices = TargetMesh.LockVertexBuffer(LockFlags.None)

        ''rotate each vertex position one by one
        For nLoop = 0 To (nVertexCount - 1)
            ''position the graphics stream to read the position vector
            gsVertices.Seek(nLoop * nStride, IO.SeekOrigin.Begin)

            ''read in the position vector
            vCurrentPosition = gsVertices.Read(GetType(Vector3))

            ''rotate the position
            vRotatedPosition = Vector3.TransformCoordinate(vCurrentPosition, xRotation)

            ''position the graphics stream again, as the read action moved the stream
            gsVertices.Seek(nLoop * nStride, IO.SeekOrigin.Begin)

            ''write back the new position
            gsVertices.Write(vRotatedPosition)
        Next nLoop

        'rotate each vertex normal if the vertex format has normals
        If (TargetMesh.VertexFormat And VertexFormats.Normal) <> VertexFormats.Normal Then
            GoTo EXIT_FUNC
        End If

        For nLoop = 0 To ((nVertexCount - 1))
            gsVertices.Seek(nLoop * nStride + OffsetToNormal, System.IO.SeekOrigin.Begin)
            vCurrentPosition = gsVertices.Read(GetType(Vector3))
            ' The matrix is a pure rotation with no translation, so a normal transformed this way
            ' keeps its length.
            vRotatedPosition = Vector3.TransformCoordinate(vCurrentPosition, xRotation)
            gsVertices.Seek(nLoop * nStride + OffsetToNormal, System.IO.SeekOrigin.Begin)
            gsVertices.Write(vRotatedPosition)
        Next nLoop


EXIT_FUNC:
        ''unlock the mesh
        TargetMesh.UnlockVertexBuffer()
    End Sub

    Public Sub TessellateMesh(ByRef TargetMesh As BaseMesh, ByVal nSegments As Integer)
        Dim pAdjacency(TargetMesh.NumberFaces * 3 - 1) As Integer
        TargetMesh.GenerateAdjacency(0.0F, pAdjacency)
        ' The mesh passed in is replaced by the tessellated one; this method does not dispose the
        ' old one. nSegments is the segment count per edge.
        TargetMesh = Direct3D.Mesh.TessellateNPatches(CType(TargetMesh, Mesh), pAdjacency, nSegments, True)
    End Sub

    Public Function CColor( _
        ByVal Red As Single, _
        ByVal Green As Single, _
        ByVal Blue As Single, _
        Optional ByVal [Alpha] As Single = 1.0F) As System.Drawing.Color

        ' Components run from 0 to 1, and Alpha defaults to opaque.
        CColor = System.Drawing.Color.FromArgb( _
            CInt(255 * [Alpha]), _
            CInt(255 * Red), _
            CInt(255 * Green), _
            CInt(255 * Blue))
    End Function

    Public Function CColor( _
        ByVal BaseColor As Color, _
        ByVal [Alpha] As Single) As System.Drawing.Color

        ' Keeps the RGB of BaseColor and replaces only alpha.
        CColor = Color.FromArgb( _
            CInt(255 * [Alpha]), _
            BaseColor)
    End Function

    Public Function CVector( _
        ByVal X As Single, _
        ByVal Y As Single, _
        ByVal Z As Single) As Vector3

        CVector = New Vector3(X, Y, Z)
    End Function

    Public Sub SetVector( _
        ByRef v As Vector3, _
        ByVal X As Single, _
        ByVal Y As Single, _
        ByVal Z As Single)
        v.X = X
        v.Y = Y
        v.Z = Z
    End Sub


#End Region

#Region " Create Direct3D Meshes "

    Public Function CreateDoughnut(ByVal dev As Device, ByVal nSlices As Integer, ByVal nStacks As Integer, ByVal RingRadius As Single, ByVal SmallRadius As Single) As Direct3D.Mesh
        Dim i As Integer, j As Integer
        Dim nNextSlice As Integer, nNextStack As Integer
        Dim cMeshBuilder As New SimpleMeshBuilder
        'Create all the vertices
        Dim cosPhi As Single, sinPhi As Single
        Dim y As Single, z As Single

        ' Vertex (i, j) is stored at nStacks * i + j. i runs around the Y axis and j around the
        ' tube, whose centre circle lies at RingRadius from the axis.
        For i = 0 To nSlices - 1
            cosPhi = CType(Math.Cos((C_PI2 * i) / nSlices), Single)
            sinPhi = CType(Math.Sin((C_PI2 * i) / nSlices), Single)
            For j = 0 To nStacks - 1
                z = CType((RingRadius + SmallRadius * Math.Cos((C_PI2 * j) / nStacks)), Single)
                y = CType((SmallRadius * Math.Sin((C_PI2 * j) / nStacks)), Single)
                cMeshBuilder.AddVertex(z * cosPhi, y, z * sinPhi)
            Next j
        Next i

        ' None lets each vertex be shared by its four quads, giving a smooth surface. It must be
        ' set before the faces are added, because AddTriangleList reads it on every call.
        cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.None

        'Build the four vertex quads'
        For i = 0 To nSlices - 1
            ' The Mod closes both seams onto the first slice and the first stack, so no duplicate
            ' vertices are made. Example: nSlices = 4 and nStacks = 3 give 12 vertices and 12
            ' quads (24 triangles). nSlices * nStacks must stay below 32768.
            nNextSlice = (i + 1) Mod nSlices
            For j = 0 To nStacks - 1
                nNextStack = (j + 1) Mod nStacks
                cMeshBuilder.AddTriangleFan( _
                    CType((nStacks * i + j), Short), _
                    CType((nStacks * i + nNextStack), Short), _
                    CType((nStacks * nNextSlice + nNextStack), Short), _
                    CType((nStacks * nNextSlice + j), Short))
            Next j
        Next i

        Return cMeshBuilder.GenerateMesh(dev)

    End Function

    Public Function CreateCube(ByVal dev As Device, ByVal d As Single) As Direct3D.Mesh
        Return CreateCube(dev, d, d, d)
    End Function

    Public Function CreateCube(ByVal dev As Device, ByVal d1 As Single, ByVal d2 As Single, ByVal d3 As Single) As Direct3D.Mesh
        Dim cMeshBuilder As New SimpleMeshBuilder

        ' Halving makes d1, d2 and d3 full edge lengths, with the box centred at the origin.
        d1 /= 2
        d2 /= 2
        d3 /= 2
        'Create the 8 vertices.'
        cMeshBuilder.AddVertex(d1, d2, -d3)     '0'
        cMeshBuilder.AddVertex(d1, -d2, -d3)    '1'
        cMeshBuilder.AddVertex(-d1, -d2, -d3)   '2'
        cMeshBuilder.AddVertex(-d1, d2, -d3)    '3'
        cMeshBuilder.AddVertex(d1, d2, d3)      '4'
        cMeshBuilder.AddVertex(d1, -d2, d3)     '5'
        cMeshBuilder.AddVertex(-d1, -d2, d3)    '6'
        cMeshBuilder.AddVertex(-d1, d2, d3)     '7'

        'Create the six faces'
        cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.Callwise

        ' Each fan lists its corners clockwise as seen from outside, the winding the default cull
        ' mode keeps. Example: seen from -Z, the z = -d3 face runs top right, bottom right, bottom
        ' left, top left.
        cMeshBuilder.AddTriangleFan(0, 1, 2, 3)
        cMeshBuilder.AddTriangleFan(3, 2, 6, 7)
        cMeshBuilder.AddTriangleFan(7, 6, 5, 4)
        cMeshBuilder.AddTriangleFan(4, 5, 1, 0)
        cMeshBuilder.AddTriangleFan(0, 3, 7, 4)
        cMeshBuilder.AddTriangleFan(1, 5, 6, 2)

        'Generate Mesh'
        Return cMeshBuilder.GenerateMesh(dev)
    End Function

    Public Function CreateSphere(ByVal dev As Device, ByVal nSlices As Integer, ByVal r As Single) As Direct3D.Mesh
        Return CreateSphere(dev, nSlices, r, r, r, 0.0F)
    End Function

    Public Function CreateSphere(ByVal dev As Device, ByVal nSlices As Integer, ByVal r As Single, ByVal SpanAngle As Single) As Direct3D.Mesh
        Return CreateSphere(dev, nSlices, r, r, r, SpanAngle)
    End Function

    Public Function CreateSphere(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single) As Object
        Return CreateSphere(dev, nSlices, r1, r2, r3, 0.0F)
    End Function

    ''' <summary>
    ''' An ellipsoid with radii r1 along X, r2 along Y and r3 along Z, nSlices around the Y axis. SpanAngle
    ''' 0 gives the whole body; a positive SpanAngle the part from the +Y pole down through SpanAngle
    ''' radians, a negative one the same from the -Y pole. The profile is turned by CreateRotator
    ''' (smooth points, Z = 1), then stretched, so the normals are computed again.
    ''' </summary>
    Public Function CreateSphere(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal SpanAngle As Single) As Direct3D.Mesh
        Dim dStart As Double = 0, dSpan As Double = Math.Min(C_PI, Math.Abs(SpanAngle))
        If SpanAngle = 0 Then
            dSpan = C_PI
        ElseIf SpanAngle < 0 Then
            dStart = C_PI - dSpan
        End If

        'the profile runs from the top down, in steps of about one slice'
        Dim i As Integer, nStacks As Integer = Math.Max(1, CInt(nSlices * dSpan / C_PI2))
        Dim vProfile(nStacks) As Vector3
        For i = 0 To nStacks
            ' Abs keeps a pole's rounding from giving X < 0, which CreateRotator takes for a closed profile'
            vProfile(i) = New Vector3(CType(Math.Abs(Math.Sin(dStart + dSpan * i / nStacks)), Single), CType(Math.Cos(dStart + dSpan * i / nStacks), Single), 1)
        Next i

        Dim SphereMesh As Mesh = CreateRotator(dev, nSlices, vProfile)
        ScaleMesh(SphereMesh, r1, r2, r3)
        SphereMesh.ComputeNormals()
        Return SphereMesh
    End Function

#End Region

#Region " Create Meshes from Array "

    ''' <summary>
    ''' Builds one polygon as a fan from v(0), so the outline must be convex with at least 3 points.
    ''' The default Callwise mode gives each fan its own vertices, so a two-sided plane gets
    ''' separate front and back normals instead of averaged ones.
    ''' </summary>
    Public Function CreatePlane(ByVal dev As Device, ByVal v() As Vector3, Optional ByVal bTwoSided As Boolean = False) As Direct3D.Mesh
        Dim nLoop As Integer, MaxIndex As Integer = UBound(v)
        Dim Indices() As Short

        Dim nMeshBuilder As New SimpleMeshBuilder

        For nLoop = 0 To MaxIndex
            nMeshBuilder.AddVertex(v(nLoop))
        Next

        ReDim Indices(MaxIndex)

        For nLoop = 0 To MaxIndex
            Indices(nLoop) = CType(nLoop, Short)
        Next
        nMeshBuilder.AddTriangleFan(Indices)

        If bTwoSided Then
            For nLoop = 0 To MaxIndex
                ' The reversed order flips the winding, so this copy faces the other way.
                Indices(nLoop) = CType(MaxIndex - nLoop, Short)
            Next
            nMeshBuilder.AddTriangleFan(Indices)
        End If

        If dev Is Nothing Then
            Return nMeshBuilder.GenerateMesh(D3DDevice)
        Else
            Return nMeshBuilder.GenerateMesh(dev)
        End If
    End Function

    'Shape array to create a 3D object'
    'each group of 3 values (X, Y, Z) makes one point of the shape
    Public Function CreateFlatRotator(ByVal dev As Device, ByVal nSlices As Integer, ByVal ParamArray xyData() As Single) As Direct3D.Mesh
        'Create an array of Vector3
        Dim nSize As Integer = CType((xyData.Length / 3), Integer) '3 values make one point'
        Dim sData(nSize - 1) As Vector3

        'Assign xyData to sData, one point at a time'
        Dim i, x As Integer
        For i = 0 To nSize - 1
            sData(i).X = xyData(x)
            sData(i).Y = xyData(x + 1)
            sData(i).Z = xyData(x + 2)
            x += 3
        Next i

        'Create the Direct3D Mesh
        Return CreateFlatRotator(dev, nSlices, sData)

    End Function

    ''' <summary>
    ''' Turns a profile around the Y axis: X of each point is the radius and Y the height. An inner
    ''' point with Z = 0 is copied twice. Each ring vertex is stored twice so that neighbouring
    ''' quads around the axis share no vertex, giving flat facets around the axis.
    ''' </summary>
    Public Function CreateFlatRotator(ByVal dev As Device, ByVal nSlices As Integer, ByVal xyData() As Vector3) As Direct3D.Mesh

        Dim i As Integer, nI As Integer, k As Integer

        Dim nVertexCount As Integer = UBound(xyData) + 1
        'every intermediate point may be doubled'
        Dim pVertices(2 * nVertexCount - 1) As Vector3

        'copy the shape points, an intermediate point with Z = 0 is doubled'
        Dim nIndex As Integer = 0
        pVertices(nIndex) = xyData(0)
        nIndex += 1
        For i = 1 To (nVertexCount - 2)    'from the second element to the second to the last (including)'
            pVertices(nIndex) = xyData(i)
            nIndex += 1

            ' The copy makes a zero-height bar between two equal rings. The bars above and below
            ' then share no vertex, so ComputeNormals keeps an edge at this point.
            If xyData(i).Z = 0 Then
                pVertices(nIndex) = xyData(i)
                nIndex += 1
            End If

        Next i
        pVertices(nIndex) = xyData(nVertexCount - 1)
        nIndex += 1

        'Check if the shape is closed
        nVertexCount = nIndex
        Dim bNoBottomPole As Integer
        ' When the last point has X < 0, or repeats the first point's X and Y with a non-zero Z,
        ' it is dropped and bNoBottomPole becomes 1. One more bar then joins the last ring to the
        ' first through the Mod in the bar loop, closing the profile.
        If ((pVertices(nVertexCount - 1).X < 0.0F) Or ((pVertices(0).X = pVertices(nVertexCount - 1).X) And (pVertices(0).Y = pVertices(nVertexCount - 1).Y) And (pVertices(nVertexCount - 1).Z <> 0.0F))) Then
            nVertexCount -= 1
            bNoBottomPole = 1
        End If


        'Create the needed arrays'
        Dim pFlatRotatorVertices(nVertexCount * nSlices * 2 - 1) As CustomVertex.PositionNormal
        ' There are (nVertexCount - 1) + bNoBottomPole bars, each slice of a bar being two
        ' triangles. Example: 3 open profile points and nSlices = 8 give 2 * 8 * 6 = 96 indices
        ' and 48 vertices. Indices are Short, so nVertexCount * nSlices * 2 must stay below 32768.
        Dim pIndices(((nVertexCount - 1) + bNoBottomPole) * nSlices * 6 - 1) As Short

        'compute and write in the vertices position, each vertex twice'
        Dim nVertexPos, nNextSlice, nIndexPos As Integer
        Dim r, y As Single
        For k = 0 To (nVertexCount - 1)

            r = pVertices(k).X
            y = pVertices(k).Y
            For nIndex = 0 To (nSlices - 1)
                SetPosition(pFlatRotatorVertices(nVertexPos), CType((r * Math.Cos((nIndex * C_PI2) / nSlices)), Single), _
                    y, CType((r * Math.Sin((nIndex * C_PI2) / nSlices)), Single))
                ' The copy at nVertexPos is the even one and nVertexPos + 1 the odd one. Normals stay
                ' zero until ComputeNormals.
                pFlatRotatorVertices(nVertexPos + 1) = pFlatRotatorVertices(nVertexPos)

                nVertexPos += 2
            Next nIndex

        Next k

        'set up the bars'
        For k = 0 To (((nVertexCount - 1) + bNoBottomPole) - 1) 'each bar'
            ' With bNoBottomPole = 1 the last bar has k = nVertexCount - 1 and nI wraps to 0.
            nI = (((k + 1) Mod nVertexCount))
            For nIndex = 0 To (nSlices - 1) 'each slice'
                ' Each quad takes the odd copy at slice nIndex and the even copy at slice nNextSlice,
                ' while the neighbouring quad takes the other copy, so nothing is shared around
                ' the axis. Along the profile, ring nI is shared by adjacent bars.
                nNextSlice = (((nIndex + 1) Mod nSlices))

                'register it'
                SetIndexData(pIndices, nIndexPos, _
                    CType(((2 * nSlices * k) + ((2 * nIndex) + 1)), Short), _
                    CType(((2 * nSlices * k) + (2 * nNextSlice)), Short), _
                    CType(((2 * nSlices * nI) + (2 * nNextSlice)), Short), _
                    CType(((2 * nSlices * nI) + (2 * nNextSlice)), Short), _
                        CType(((2 * nSlices * nI) + ((2 * nIndex) + 1)), Short), _
                        CType(((2 * nSlices * k) + ((2 * nIndex) + 1)), Short))

                'increment the index
                nIndexPos += 6
            Next
        Next

        Dim FlatRotatorMesh As Mesh
        If dev Is Nothing Then
            ' nIndexPos is a multiple of 6, so nIndexPos / 3 is the exact face count. The vertex
            ' format matches the CustomVertex.PositionNormal layout.
            FlatRotatorMesh = New Mesh(CType((nIndexPos / 3), Integer), nVertexPos, _
                CType(0, MeshFlags), VertexFormats.Normal Or _
                VertexFormats.Position, D3DDevice)
        Else
            FlatRotatorMesh = New Mesh(CType((nIndexPos / 3), Integer), nVertexPos, _
                CType(0, MeshFlags), VertexFormats.Normal Or _
                VertexFormats.Position, dev)
        End If

        'set the vertex and index data'
        FlatRotatorMesh.SetVertexBufferData(pFlatRotatorVertices, LockFlags.None)
        FlatRotatorMesh.SetIndexBufferData(pIndices, LockFlags.None)

        ''compute the normal for the mesh'
        FlatRotatorMesh.ComputeNormals()

        Return FlatRotatorMesh

    End Function

    ''here is the function to create a rotator'
    Public Function CreateRotator(ByVal dev As Device, ByVal nSlices As Integer, ByVal ParamArray xyData() As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xyData.Length / 3), Integer)
        Dim sData(nSize - 1) As Vector3

        Dim i, x As Integer
        For i = 0 To nSize - 1
            sData(i).X = xyData(x)
            sData(i).Y = xyData(x + 1)
            sData(i).Z = xyData(x + 2)
            x += 3
        Next i

        'Create the Direct3D Mesh
        Return CreateRotator(dev, nSlices, sData)

    End Function

    ''' <summary>
    ''' Same profile rules as CreateFlatRotator, but each ring vertex is stored once, so quads share
    ''' vertices around the axis and the surface is smooth there. Example: 3 open points and nSlices
    ''' = 8 give 24 vertices and 32 triangles.
    ''' </summary>
    Public Function CreateRotator(ByVal dev As Device, ByVal nSlices As Integer, ByVal xyData() As Vector3) As Direct3D.Mesh
        Dim k, nI As Integer

        Dim nVertexCount As Integer = UBound(xyData) + 1
        'every intermediate point may be doubled'
        Dim pVertices(2 * nVertexCount - 1) As Vector3


        'copy the shape points, an intermediate point with Z = 0 is doubled'
        Dim j, nIndex As Integer

        pVertices(nIndex) = xyData(0)
        nIndex += 1

        For j = 1 To (nVertexCount - 2)
            pVertices(nIndex) = xyData(j)
            nIndex += 1
            If xyData(j).Z = 0 Then
                pVertices(nIndex) = xyData(j)
                nIndex += 1
            End If
        Next j
        pVertices(nIndex) = xyData(nVertexCount - 1)
        nIndex += 1


        'Check if the shape is closed
        nVertexCount = nIndex
        Dim bNoBottomPole As Integer
        If ((pVertices(nVertexCount - 1).X < 0.0F) Or ((pVertices(0).X = pVertices(nVertexCount - 1).X) And (pVertices(0).Y = pVertices(nVertexCount - 1).Y) And (pVertices(nVertexCount - 1).Z <> 0.0F))) Then
            nVertexCount -= 1
            bNoBottomPole = 1
        End If


        'Create the needed arrays'
        Dim pRotatorVertices(nVertexCount * nSlices - 1) As CustomVertex.PositionNormal
        ' Indices are Short, so nVertexCount * nSlices must stay below 32768.
        Dim pIndices(((nVertexCount - 1) + bNoBottomPole) * nSlices * 6 - 1) As Short

        'compute and write in the vertices position'
        Dim X, Y As Single, nIndexPos, nNextSlice As Integer
        nIndex = 0
        For j = 0 To (nVertexCount - 1) 'each point of the shape'

            X = pVertices(j).X
            Y = pVertices(j).Y
            For k = 0 To (nSlices - 1) 'each slice'
                SetPosition(pRotatorVertices(nIndex), CType((X * Math.Cos((k * C_PI2) / nSlices)), Single), _
                    Y, CType((X * Math.Sin((k * C_PI2) / nSlices)), Single))
                nIndex += 1
            Next k

        Next j

        'set up the bars'
        For j = 0 To (((nVertexCount - 1) + bNoBottomPole) - 1) 'each bar'
            nI = (((j + 1) Mod nVertexCount))

            For k = 0 To (nSlices - 1) 'each slice'
                ' The Mod joins the last slice to slice 0, so the seam shares its vertices.
                nNextSlice = (((k + 1) Mod nSlices))

                'register it'
                SetIndexData(pIndices, nIndexPos, _
                    CType(((nSlices * j) + k), Short), _
                    CType(((nSlices * j) + nNextSlice), Short), _
                    CType(((nSlices * nI) + nNextSlice), Short), _
                    CType(((nSlices * nI) + nNextSlice), Short), _
                    CType(((nSlices * nI) + k), Short), _
                    CType(((nSlices * j) + k), Short))

                'increment the index'
                nIndexPos += 6
            Next k
        Next j

        'create the mesh'
        Dim RotatorMesh As Mesh
        If dev Is Nothing Then
            RotatorMesh = New Mesh(CType((nIndexPos / 3), Integer), nIndex, _
                CType(0, MeshFlags), VertexFormats.Normal Or _
                VertexFormats.Position, D3DDevice)
        Else
            RotatorMesh = New Mesh(CType((nIndexPos / 3), Integer), nIndex, _
                CType(0, MeshFlags), VertexFormats.Normal Or _
                VertexFormats.Position, dev)
        End If

        'set the vertex and index data'
        RotatorMesh.SetVertexBufferData(pRotatorVertices, LockFlags.None)
        RotatorMesh.SetIndexBufferData(pIndices, LockFlags.None)

        ''compute the normal for the mesh'
        RotatorMesh.ComputeNormals()

        Return RotatorMesh
    End Function

    'a prism or a cylinder between two circles of the given radii'
    Public Function CreatePrism(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal h As Single) As Direct3D.Mesh
        Return CreatePrism(dev, nSlices, r1, r2, h, 1)
    End Function
    Public Function CreateCylinder(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal h As Single) As Direct3D.Mesh
        Return CreateCylinder(dev, nSlices, r1, r2, h, 1)
    End Function
    Public Function CreatePrism(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal h As Single, ByVal n As Integer) As Direct3D.Mesh
        Return CreateRoundColumn(dev, nSlices, r1, r2, h, n, SimpleMeshBuilder.VertexAddConstants.Callwise)
    End Function
    Public Function CreateCylinder(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal h As Single, ByVal n As Integer) As Direct3D.Mesh
        Return CreateRoundColumn(dev, nSlices, r1, r2, h, n, SimpleMeshBuilder.VertexAddConstants.None)
    End Function

    ''' <summary>
    ''' A column along Y with a circle of radius r1 at the top (y = h / 2) and r2 at the bottom, its side in
    ''' n bands. A radius of 0 gives an apex, and a cap closes each end whose radius is not 0. Callwise
    ''' gives every side quad its own vertices (flat faces), None shares them (smooth sides); the caps
    ''' always get their own vertices.
    ''' </summary>
    Private Function CreateRoundColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal r1 As Single, ByVal r2 As Single, ByVal h As Single, ByVal n As Integer, ByVal Mode As SimpleMeshBuilder.VertexAddConstants) As Direct3D.Mesh
        Dim i, j, nK, nIndex As Integer
        Dim r, y As Single
        Dim cMeshBuilder As New SimpleMeshBuilder
        cMeshBuilder.VertexDifferentiation = Mode

        'rings from the top (j = 0) to the bottom (j = n)'
        For j = 0 To n
            r = r1 + (r2 - r1) * j / n
            y = h / 2 - h * j / n
            For i = 0 To nSlices - 1
                cMeshBuilder.AddVertex(CType(r * Math.Cos(C_PI2 * i / nSlices), Single), y, CType(r * Math.Sin(C_PI2 * i / nSlices), Single))
            Next i
        Next j

        'the side quads, wound so that they face outward'
        For j = 0 To n - 1
            For i = 0 To nSlices - 1
                nK = (i + 1) Mod nSlices
                cMeshBuilder.AddTriangleFan(CType(nSlices * j + i, Short), CType(nSlices * j + nK, Short), _
                    CType(nSlices * (j + 1) + nK, Short), CType(nSlices * (j + 1) + i, Short))
            Next i
        Next j

        'the caps get their own vertices; the top one is reversed so that it faces up'
        Dim pCap(nSlices - 1) As Short
        If r1 <> 0 Then
            nIndex = cMeshBuilder.VertexCount
            For i = 0 To nSlices - 1
                cMeshBuilder.AddVertex(CType(r1 * Math.Cos(C_PI2 * i / nSlices), Single), h / 2, CType(r1 * Math.Sin(C_PI2 * i / nSlices), Single))
                pCap(nSlices - 1 - i) = CType(nIndex + i, Short)
            Next i
            cMeshBuilder.AddTriangleFan(pCap)
        End If
        If r2 <> 0 Then
            nIndex = cMeshBuilder.VertexCount
            For i = 0 To nSlices - 1
                cMeshBuilder.AddVertex(CType(r2 * Math.Cos(C_PI2 * i / nSlices), Single), -h / 2, CType(r2 * Math.Sin(C_PI2 * i / nSlices), Single))
                pCap(i) = CType(nIndex + i, Short)
            Next i
            cMeshBuilder.AddTriangleFan(pCap)
        End If

        If dev Is Nothing Then
            Return cMeshBuilder.GenerateMesh(D3DDevice)
        Else
            Return cMeshBuilder.GenerateMesh(dev)
        End If
    End Function

    'builds a column with smoothed (spline) top and bottom faces'
    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal vTopArray() As Vector3, ByVal vBottomArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        'filling vertexarray data with splined result'
        Dim vTop() As Vector3 = SplineClosed(vTopArray, nSlices)
        Dim vBottom() As Vector3 = SplineClosed(vBottomArray, nSlices)

        Return CreateCurvedColumn(dev, vTop, vBottom, h)

    End Function

    ''' <summary>
    ''' Top and bottom use the same outline, giving a straight column.
    ''' </summary>
    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal vTopArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        Dim vTop() As Vector3 = SplineClosed(vTopArray, nSlices)
        'create the columns'
        Return CreateCurvedColumn(dev, vTop, vTop, h)
    End Function

    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal xzDataTop() As Single, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xzDataTop.Length / 2), Integer)
        Dim sData(nSize - 1) As Vector3

        Dim i As Integer
        For i = 0 To nSize - 1
            sData(i).X = xzDataTop(2 * i)
            sData(i).Z = xzDataTop(2 * i + 1)
        Next i

        Dim vPoints() As Vector3 = SplineClosed(sData, nSlices)
        Return CreateCurvedColumn(dev, vPoints, vPoints, h)

    End Function

    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal vTopArray() As Vector3, ByVal vBottom As Vector3, ByVal h As Single) As Direct3D.Mesh
        Dim vTop() As Vector3 = SplineClosed(vTopArray, nSlices)
        'making a one point bottom array'
        Dim vBottomArray() As Vector3 = New Vector3() {vBottom}
        Return CreateCurvedColumn(dev, vTop, vBottomArray, h)
    End Function

    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal xzDataTop() As Single, ByVal vBottom As Vector3, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType(((UBound(xzDataTop) + 1) / 2), Integer)
        Dim sPoints(nSize - 1) As Vector3

        Dim i As Integer
        For i = 0 To nSize - 1
            sPoints(i).X = xzDataTop(2 * i)
            sPoints(i).Z = xzDataTop(2 * i + 1)
        Next i
        'smoothing'
        Dim vTop() As Vector3 = SplineClosed(sPoints, nSlices)
        Dim vBottomArray() As Vector3 = New Vector3() {vBottom}
        Return CreateCurvedColumn(dev, vTop, vBottomArray, h)

    End Function

    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal vTop As Vector3, ByVal vBottomArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        Dim vTopArray() As Vector3 = New Vector3() {vTop}
        Dim vBottom() As Vector3 = SplineClosed(vBottomArray, nSlices)
        Return CreateCurvedColumn(dev, vTopArray, vBottom, h)

    End Function

    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal nSlices As Integer, ByVal vTop As Vector3, ByVal xzDataBottom() As Single, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType(((UBound(xzDataBottom) + 1) / 2), Integer)
        Dim sPoints(nSize - 1) As Vector3
        Dim i As Integer

        For i = 0 To nSize - 1
            sPoints(i).X = xzDataBottom(2 * i)
            sPoints(i).Z = xzDataBottom(2 * i + 1)
        Next i

        Dim vTopArray() As Vector3 = New Vector3() {vTop}    'making a one point array '
        Dim vBottom() As Vector3 = SplineClosed(sPoints, nSlices)

        Return CreateCurvedColumn(dev, vTopArray, vBottom, h)

    End Function

    ''' <summary>
    ''' Only X and Z of the points are used: the top ring is placed at Y = h / 2 and the bottom at
    ''' -h / 2. A one-point top or bottom makes a cone to that apex. Mode None shares vertices
    ''' between neighbouring side quads, so the sides are shaded smooth.
    ''' </summary>
    Public Function CreateCurvedColumn(ByVal dev As Device, ByVal vTopArray() As Vector3, ByVal vBottomArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        Dim i, nK As Integer
        Dim nTopStartIndex As Integer = LBound(vTopArray)
        Dim nTopCount As Integer = UBound(vTopArray) + 1 - nTopStartIndex
        Dim nBottomStartIndex As Integer = LBound(vBottomArray)
        Dim nBottomCount As Integer = UBound(vBottomArray) + 1 - nBottomStartIndex

        'check if both have the same count'
        If ((nTopCount > 1) And (nBottomCount > 1) And (nTopCount <> nBottomCount)) Then
            MsgBox("上底面と下底面の頂点数は同じでなければなりません。", , "CreateCurvedColumn")
            Return Nothing
        End If

        'creating Vertices'
        Dim cMeshBuilder As New SimpleMeshBuilder
        cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.None

        Dim nIndexTop, nIndexBottom As Integer

        'creating the side faces'
        If nTopCount = 1 Then   'apex for top face'
            For i = 0 To nBottomCount - 1
                'store the apex and the bottom point'
                cMeshBuilder.AddVertex(vTopArray(nTopStartIndex).X, h / 2, vTopArray(nTopStartIndex).Z)
                cMeshBuilder.AddVertex(vBottomArray(nBottomStartIndex + i).X, -h / 2, vBottomArray(nBottomStartIndex + i).Z)
            Next i

            For i = 0 To nBottomCount - 1
                nK = ((i + 1) Mod nBottomCount)
                ' Example: for i = 0 the triangle is apex copy 0, bottom point 1 and bottom point
                ' 3, the next pair's bottom point.
                cMeshBuilder.AddTriangleList(2 * i, 2 * i + 1, 2 * nK + 1)
            Next i
        ElseIf nBottomCount = 1 Then    'apex for bottom face'
            For i = 0 To (nTopCount - 1)
                'store the top point and the apex'
                cMeshBuilder.AddVertex(vTopArray(nTopStartIndex + i).X, h / 2, vTopArray(nTopStartIndex + i).Z)
                cMeshBuilder.AddVertex(vBottomArray(nBottomStartIndex).X, -h / 2, vBottomArray(nBottomStartIndex).Z)
            Next i

            For i = 0 To nTopCount - 1
                nK = ((i + 1) Mod nTopCount)
                cMeshBuilder.AddTriangleList(2 * i, 2 * i + 1, 2 * nK)
            Next i
        Else
            ''creates vertices in the sequence top, bottom'
            For i = 0 To (nTopCount - 1)
                cMeshBuilder.AddVertex(vTopArray(nTopStartIndex + i).X, h / 2, vTopArray(nTopStartIndex + i).Z)
                cMeshBuilder.AddVertex(vBottomArray(nBottomStartIndex + i).X, -h / 2, vBottomArray(nBottomStartIndex + i).Z)
            Next i

            For i = 0 To nTopCount - 1
                nK = ((i + 1) Mod nTopCount)
                'register the four vertex quad'
                cMeshBuilder.AddTriangleFan(CType(((2 * i)), Short), CType(((2 * i) + 1), Short), CType(((2 * nK) + 1), Short), CType((2 * nK), Short))
            Next i
        End If


        'registering the top face and the bottom face, unless it is a single point'
        If nTopCount > 1 Then
            ' Cap vertices are added again instead of reusing the side vertices, so normals are
            ' not averaged across the rim and the edge stays sharp. The fan needs a convex
            ' outline.
            nIndexTop = cMeshBuilder.VertexCount
            Dim pTopFace(nTopCount - 1) As Short

            For i = 0 To nTopCount - 1
                cMeshBuilder.AddVertex(vTopArray(nTopStartIndex + i).X, _
                    h / 2, vTopArray(nTopStartIndex + i).Z)
                pTopFace(i) = CType((nIndexTop + i), Short)
            Next i
            cMeshBuilder.AddTriangleFan(pTopFace)
        End If

        If nBottomCount > 1 Then
            nIndexBottom = cMeshBuilder.VertexCount
            Dim pBottomFace(nBottomCount - 1) As Short

            For i = 0 To nBottomCount - 1
                cMeshBuilder.AddVertex(vBottomArray(nBottomStartIndex + i).X, _
                    -h / 2, vBottomArray(nBottomStartIndex + i).Z)
                ' Stored in reverse so the bottom fan winds opposite to the top and faces down.
                ' Example: four points starting at b give b+3, b+2, b+1, b.
                pBottomFace(nBottomCount - 1 - i) = CType((nIndexBottom + i), Short)
            Next i
            cMeshBuilder.AddTriangleFan(pBottomFace)
        End If


        If dev Is Nothing Then
            Return cMeshBuilder.GenerateMesh(D3DDevice)
        Else
            Return cMeshBuilder.GenerateMesh(dev)
        End If
    End Function

    ''Non gouraud shading, a column with flat side faces'
    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal xzDataTop() As Single, ByVal vBottom As Vector3, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xzDataTop.Length / 2), Integer)
        Dim vPoints(nSize - 1) As Vector3
        Dim i As Integer
        For i = 0 To (nSize - 1)
            vPoints(i).X = xzDataTop(2 * i)
            vPoints(i).Z = xzDataTop(2 * i + 1)
        Next i

        Return CreatePolygonColumn(dev, vPoints, vBottom, h)
    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal vTopArray() As Vector3, ByVal vBottom As Vector3, ByVal h As Single) As Direct3D.Mesh
        ''making a one point bottom array
        Dim vBottomArray() As Vector3 = New Vector3() {vBottom}

        Return CreatePolygonColumn(dev, vTopArray, vBottomArray, h)

    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal vTop As Vector3, ByVal xzDataBottom() As Single, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xzDataBottom.Length / 2), Integer)
        Dim vPoints(nSize - 1) As Vector3
        Dim i As Integer
        For i = 0 To nSize - 1
            vPoints(i).X = xzDataBottom(2 * i)
            vPoints(i).Z = xzDataBottom(2 * i + 1)
        Next i

        Return CreatePolygonColumn(dev, vTop, vPoints, h)

    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal vTop As Vector3, ByVal vBottomArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        Dim vTopArray() As Vector3 = New Vector3() {vTop}
        Return CreatePolygonColumn(dev, vTopArray, vBottomArray, h)
    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal xzDataTop() As Single, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xzDataTop.Length / 2), Integer)
        Dim vPoints(nSize - 1) As Vector3
        Dim i As Integer
        For i = 0 To nSize - 1
            vPoints(i).X = xzDataTop(2 * i)
            vPoints(i).Z = xzDataTop(2 * i + 1)
        Next i

        Return CreatePolygonColumn(dev, vPoints, vPoints, h)

    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal vTopArray() As Vector3, ByVal h As Single) As Direct3D.Mesh
        Return CreatePolygonColumn(dev, vTopArray, vTopArray, h)
    End Function

    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal xzDataTop() As Single, ByVal xzDataBottom() As Single, ByVal h As Single) As Direct3D.Mesh
        'creating a vector3 array and fill it'
        Dim nSize As Integer = CType((xzDataTop.Length / 2), Integer)
        Dim i As Integer

        'the top face'
        Dim vTopArray(nSize - 1) As Vector3
        For i = 0 To nSize - 1
            vTopArray(i).X = xzDataTop(2 * i)
            vTopArray(i).Z = xzDataTop(2 * i + 1)
        Next i

        'the bottom face'
        nSize = CType((xzDataBottom.Length / 2), Integer)
        Dim vBottomArray(nSize - 1) As Vector3
        For i = 0 To nSize - 1
            vBottomArray(i).X = xzDataBottom(2 * i)
            vBottomArray(i).Z = xzDataBottom(2 * i + 1)
        Next i

        Return CreatePolygonColumn(dev, vTopArray, vBottomArray, h)

    End Function

    ''' <summary>
    ''' Same layout as CreateCurvedColumn, but Callwise gives each side quad and each cap its own
    ''' vertices, so every face is flat.
    ''' </summary>
    Public Function CreatePolygonColumn(ByVal dev As Device, ByVal vTop() As Vector3, ByVal vBottom() As Vector3, ByVal h As Single) As Direct3D.Mesh
        'check if both have the same count
        Dim i As Integer, nK As Integer
        Dim nTopStartIndex As Integer = LBound(vTop), nTopMax As Integer = UBound(vTop)
        Dim nTopCount As Integer = nTopMax + 1 - nTopStartIndex
        Dim nBottomStartIndex As Integer = LBound(vBottom), nBottomMax As Integer = UBound(vBottom)
        Dim nBottomCount As Integer = nBottomMax + 1 - nBottomStartIndex

        If ((nTopCount > 1) And (nBottomCount > 1) And (nTopCount <> nBottomCount)) Then
            MsgBox("上底面と下底面の頂点数は同じでなければなりません。", , "CreatePolygonColumn")
            Return Nothing
        End If

        ''Check for a closed outline (first point = last point) and remove the last point'
        Dim nTopClosed As Boolean = ((vTop(nTopStartIndex) = vTop(nTopMax)) And (nTopCount > 1))
        Dim nBottomClosed As Boolean = ((vBottom(nBottomStartIndex) = vBottom(nBottomMax)) And (nBottomCount > 1))

        If (nTopClosed And nBottomClosed) Then
            nTopMax -= 1
            nBottomMax -= 1
            nTopCount -= 1
            nBottomCount -= 1
        ElseIf (nTopClosed And (nBottomCount = 1)) Then
            nTopMax -= 1
            nTopCount -= 1
        ElseIf (nBottomClosed And (nTopCount = 1)) Then
            nBottomMax -= 1
            nBottomCount -= 1
        End If

        'creating Vertices'
        Dim cMeshBuilder As New SimpleMeshBuilder
        cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.Callwise

        Dim nIndexTop As Integer
        Dim nIndexBottom As Integer
        ''creating the side faces'
        If nTopCount = 1 Then   'apex for top face'
            For i = 0 To nBottomCount - 1
                'store the apex and the bottom point'
                cMeshBuilder.AddVertex(vTop(nTopStartIndex).X, _
                    h / 2, vTop(nTopStartIndex).Z)
                cMeshBuilder.AddVertex(vBottom(nBottomStartIndex + i).X, _
                -h / 2, vBottom(nBottomStartIndex + i).Z)
            Next i

            For i = 0 To nBottomCount - 1
                nK = ((i + 1) Mod nBottomCount)

                'register the triangle'
                cMeshBuilder.AddTriangleList(2 * i, 2 * i + 1, 2 * nK + 1)
            Next i
        ElseIf nBottomCount = 1 Then    'apex for bottom face'
            For i = 0 To nTopCount - 1
                'store the top point and the apex'
                cMeshBuilder.AddVertex(vTop(nTopStartIndex + i).X, h / 2, vTop(nTopStartIndex + i).Z)
                cMeshBuilder.AddVertex(vBottom(nBottomStartIndex).X, -h / 2, vBottom(nBottomStartIndex).Z)
            Next i

            For i = 0 To nTopCount - 1
                nK = ((i + 1) Mod nTopCount)

                'register the triangle'
                cMeshBuilder.AddTriangleList(2 * i, 2 * i + 1, 2 * nK)
            Next i

        Else    'arbitrary top face and bottom face'
            ''creates vertices in the sequence top, bottom'
            For i = 0 To nTopCount - 1
                cMeshBuilder.AddVertex(vTop(nTopStartIndex + i).X, _
                    h / 2, vTop(nTopStartIndex + i).Z)
                cMeshBuilder.AddVertex(vBottom(nBottomStartIndex + i).X, _
                    -h / 2, vBottom(nBottomStartIndex + i).Z)
            Next i

            For i = 0 To nTopCount - 1
                nK = ((i + 1) Mod nTopCount)

                'register the four vertex quad'
                cMeshBuilder.AddTriangleFan(CType(((2 * i)), Short), CType(((2 * i) + 1), Short), CType(((2 * nK) + 1), Short), CType((2 * nK), Short))
            Next i
        End If

        If nTopCount > 1 Then
            nIndexTop = cMeshBuilder.VertexCount
            Dim pTopFace(nTopCount - 1) As Short

            For i = 0 To (nTopCount - 1)
                cMeshBuilder.AddVertex(vTop(nTopStartIndex + i).X, _
                    h / 2, vTop(nTopStartIndex + i).Z)
                pTopFace(i) = CType((nIndexTop + i), Short)
            Next i
            cMeshBuilder.AddTriangleFan(pTopFace)
        End If

        If nBottomCount > 1 Then
            nIndexBottom = cMeshBuilder.VertexCount
            Dim pBottomFace(nBottomCount - 1) As Short

            For i = 0 To (nBottomCount - 1)
                cMeshBuilder.AddVertex(vBottom(nBottomStartIndex + i).X, _
                    -h / 2, vBottom(nBottomStartIndex + i).Z)
                pBottomFace(nBottomCount - 1 - i) = CType((nIndexBottom + i), Short)
            Next i
            cMeshBuilder.AddTriangleFan(pBottomFace)
        End If


        If dev Is Nothing Then
            Return cMeshBuilder.GenerateMesh(D3DDevice)
        Else
            Return cMeshBuilder.GenerateMesh(dev)
        End If
    End Function

    ''To create a level-plot object'
    Public Function CreatePlot(ByVal dev As Device, ByVal d(,) As Single, Optional ByVal iXOrg As Integer = 0, Optional ByVal iYOrg As Integer = 0, Optional ByVal bCurved As Boolean = False, Optional ByVal bOneSided As Boolean = False) As Direct3D.Mesh
        Dim cMeshBuilder As New SimpleMeshBuilder
        Dim i As Integer, j As Integer, nXMin As Integer, nXMax As Integer
        Dim nYMin As Integer, nYMax As Integer, nGridXCount As Integer
        Dim nGridIndex As Integer

        Dim nVertexCount As Integer   'index of the first vertex of the back side
        'Analyse the parameters'
        nXMin = LBound(d, 1)
        nXMax = UBound(d, 1)
        nYMin = LBound(d, 2)
        nYMax = UBound(d, 2)
        nGridXCount = nXMax - nXMin + 1

        'set up to gouraud or non gouraud shading'
        If bCurved Then
            ' With None, neighbouring cells share grid points and the surface is smooth. Callwise
            ' gives every cell its own four vertices and flat shading.
            cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.None
        Else
            cMeshBuilder.VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.Callwise
        End If

        'Create the points of the d()-Array for the front'
        For j = nYMin To nYMax
            For i = nXMin To nXMax
                cMeshBuilder.AddVertex(CType((i - iXOrg), Single), d(i, j), CType((j - iYOrg), Single))
            Next i
        Next j

        'Create the points of the d()-Array for the back'
        If Not bOneSided Then
            ' The back side gets its own copy of the points. With shared vertices, front and back
            ' normals would be averaged against each other.
            nVertexCount = cMeshBuilder.VertexCount
            For j = nYMin To nYMax
                For i = nXMin To nXMax
                    cMeshBuilder.AddVertex(CType((i - iXOrg), Single), d(i, j), CType((j - iYOrg), Single))
                Next i
            Next j
        End If

        ''register the faces'
        'Create the grid between the points of the front'
        For j = 0 To (nYMax - nYMin - 1)
            ' Indices are Short. In None mode the points of both sides together must stay below
            ' 32768; two sides of 127 x 127 give 32258.
            For i = 0 To nXMax - nXMin - 1
                nGridIndex = (nGridXCount * j) + i
                cMeshBuilder.AddTriangleFan( _
                    CType(nGridIndex, Short), _
                    CType(nGridIndex + nGridXCount, Short), _
                    CType(nGridIndex + nGridXCount + 1, Short), _
                    CType(nGridIndex + 1, Short))
            Next i
        Next j

        'Create the grid between the points of the back'
        If Not bOneSided Then
            For j = 0 To nYMax - nYMin - 1
                For i = 0 To (nXMax - nXMin - 1)
                    nGridIndex = (nGridXCount * j) + i
                    ' Same cell with its corners in the opposite order, so it faces the other way.
                    cMeshBuilder.AddTriangleFan( _
                        CType((nVertexCount + nGridIndex), Short), _
                        CType((nVertexCount + nGridIndex + 1), Short), _
                        CType((nVertexCount + nGridIndex + nGridXCount + 1), Short), _
                        CType((nVertexCount + nGridIndex + nGridXCount), Short))
                Next i
            Next j
        End If

        'Generate the mesh
        If dev Is Nothing Then
            Return cMeshBuilder.GenerateMesh(D3DDevice)
        Else
            Return cMeshBuilder.GenerateMesh(dev)
        End If
    End Function

#End Region

#Region " Bounding Box "

    ''' <summary>
    ''' The stride is derived from the buffer size: 100 vertices in 2400 bytes give 24. The mesh
    ''' needs at least one vertex.
    ''' </summary>
    Public Sub ComputeBoundingBox(ByVal TargetMesh As BaseMesh, ByRef VMin As Vector3, ByRef VMax As Vector3)
        ' computes the bounding box of all vertex positions of the mesh

        ''base
        Dim nVertexCount As Integer = TargetMesh.NumberVertices
        ''lock while reading
        Dim gsVertices As GraphicsStream = TargetMesh.LockVertexBuffer(LockFlags.None)

        ''the stride of each vertex in bytes
        Dim nLoopStride As Integer = CType((gsVertices.Length / nVertexCount), Integer)

        ''compute the boundingbox'
        Geometry.ComputeBoundingBox(gsVertices, nVertexCount, nLoopStride, VMin, VMax)

        TargetMesh.UnlockVertexBuffer()

    End Sub

#End Region

#Region " Meshes to smooth Arrays "

    ' natural cubic spline through the points (X, Y)
    ' n = count of points
    ' Z Array needs always to be dimensioned, starts at 0

    Private Sub SplSet(ByVal X() As Single, ByVal Y() As Single, ByVal n As Integer, ByVal Z() As Single)
        Dim h() As Single, alpha() As Single
        Dim i As Integer, l As Single

        ReDim h(n - 1), alpha(n - 1)

        '''' calculating the base difference'
        For i = 0 To (n - 2)
            ' h(i) is the width of interval i and alpha(i + 1) its slope; alpha is overwritten
            ' with the diagonal further down.
            h(i) = X(i + 1) - X(i)
            alpha(i + 1) = (Y(i + 1) - Y(i)) / h(i)
        Next i

        ' Z(0) is read here and Z(n-1) in the back substitution as end conditions, so a freshly
        ' dimensioned Z of zeros gives the natural spline. n must be at least 3 because X(2) and
        ' alpha(2) are read.
        Z(1) = alpha(2) - alpha(1) - h(0) * Z(0)

        '''alpha is the diag(i) for the equation'
        alpha(1) = 2.0F * (X(2) - X(0))

        ''forward elimination of the tridiagonal system'
        For i = 1 To (n - 3)
            l = h(i) / alpha(i)
            Z(i + 1) = alpha(i + 2) - alpha(i + 1) - Z(i) * l
            alpha(i + 1) = 2.0F * (X(i + 2) - X(i)) - h(i) * l
        Next i

        ''back substitution'
        Z(n - 2) = Z(n - 2) - (h(n - 2) * Z(n - 1))
        For i = (n - 2) To 1 Step -1
            ' After the back substitution, Z(i) holds one sixth of the second derivative at node
            ' i. SplInt expects that form, since its b^2 term is 3 * Z(i).
            Z(i) = (Z(i) - h(i) * Z(i + 1)) / alpha(i)
        Next i

    End Sub


    'Returns the index of the interval within which FindValue lies. That is, 
    '    X(index) < FindValue < X(index + 1). 
    'assume X is an array of monotonically increasing values, but not assume for periodic 
    '    sampling.
    Public Function FindInterpolationIndex(ByVal X() As Single, ByVal FindValue As Single) As Integer
        Dim LowerIndex As Integer, UpperIndex As Integer, MidIndex As Integer, XArraySize As Single

        ' The last table value is taken as the period, so X(0) is expected to be 0 and X(UBound)
        ' must not be 0.
        XArraySize = X(UBound(X))   'for the top of the table'

        ' Map value into first period of table
        If FindValue > 0.0F Then
            ' Example with X = {0, 1, 2, 3}: 4.5 becomes 1.5 and the search returns 1. An exact
            ' positive multiple such as 3 becomes 0 and returns 0.
            FindValue -= XArraySize * Int(FindValue / XArraySize)
        Else
            ' Zero and negative values take this branch. -0.5 becomes 2.5 (index 2), and 0 itself
            ' becomes 3, landing in the last interval rather than the first.
            FindValue += XArraySize * (1.0F + Int(-FindValue / XArraySize))
        End If

        ' Establish binary search and starting condition
        UpperIndex = UBound(X)

        ' Begin binary search
        Do While (LowerIndex < UpperIndex)
            MidIndex = (LowerIndex + UpperIndex) \ 2
            If X(MidIndex) < FindValue Then
                LowerIndex = MidIndex + 1
            Else
                UpperIndex = MidIndex
            End If
        Loop

        ' The search stops at the first X >= FindValue; stepping back one gives the interval that
        ' starts below it, clamped at 0.
        If LowerIndex > 0 Then LowerIndex -= 1
        FindInterpolationIndex = LowerIndex

    End Function


    Private Function SplInt(ByVal X() As Single, ByVal Y() As Single, _
        ByVal Z() As Single, ByVal n As Integer, ByVal t As Single) As Single

        Dim i As Integer, nUpper As Integer, h As Single, b As Single

        ' binary search for the interval of t
        nUpper = n - 1
        ' Binary search for the first node with X >= t, then one step back. A t below X(0) uses
        ' interval 0 and a t above X(n-1) uses the last interval, so such values are extrapolated
        ' from that cubic.
        Do While (i < nUpper)
            Dim nMid As Integer = (i + nUpper) \ 2
            If X(nMid) < t Then
                i = nMid + 1
            Else
                nUpper = nMid
            End If
        Loop
        If i > 0 Then i -= 1

        ' The value t is between X(i) and X(i+1)
        h = X(i + 1) - X(i)
        b = t - X(i)

        ' This is the cubic of the interval in Horner form in b = t - X(i): Y(i) + (slope - (2Z(i)
        ' + Z(i+1))h) b + 3Z(i) b^2 + (Z(i+1) - Z(i))/h b^3. At b = h it gives exactly Y(i+1), so
        ' neighbouring pieces meet.
        SplInt = (((Z(i + 1) - Z(i)) * b / h + Z(i) * 3.0F) * _
            b + ((Y(i + 1) - Y(i)) / h - (Z(i) * 2.0F + _
            Z(i + 1)) * h)) * b + Y(i)

    End Function

    '' smooths the array Y into n values'
    Public Function Spline(ByVal Y() As Single, ByVal n As Integer) As Single()
        Dim nCount As Integer = UBound(Y) + 1
        Dim i As Integer
        Dim result() As Single
        Dim X(nCount - 1) As Single
        Dim Z(nCount - 1) As Single

        For i = 0 To nCount - 1
            ' Nodes are equally spaced at 0, 1, ..., nCount - 1, so Y needs at least 3 values for
            ' SplSet.
            X(i) = i
        Next i

        SplSet(X, Y, nCount, Z)

        ReDim result(n - 1)
        For i = 0 To n - 1
            ' "/" is floating division here. Example: 4 points and n = 7 sample t = 0, 0.5, ...,
            ' 3, so the first and the last sample lie on X(0) = 0 and X(3) = 3 (n = 1 gives t = 0).
            result(i) = SplInt(X, Y, Z, nCount, ((nCount - 1) * i) / Math.Max(n - 1, 1))
        Next i

        Return result

    End Function

    ' periodic cubic spline through the points (X, Y), the last point equals the first one
    ' n = index of the last point
    Private Sub PSplSet(ByVal X() As Single, ByVal Y() As Single, ByVal n As Integer, ByVal Z() As Single)
        Dim h() As Single, diag() As Single, z0() As Single, i As Integer, l As Single

        ' Index n stands for the wrap back to node 0, so these arrays need n + 1 slots. X(n) -
        ' X(0) is the period and Y(n) must equal Y(0).
        ReDim h(n), diag(n), z0(n)

        'create the delta arrays'
        For i = 0 To n - 1
            h(i) = X(i + 1) - X(i)
            z0(i) = (Y(i + 1) - Y(i)) / h(i)
        Next i

        ''The last node x(n) corresponds to the first node x(0)
        z0(n) = z0(0)

        'main diagonal of the linear system
        For i = 1 To n - 1
            diag(i) = 2.0F * (X(i + 1) - X(i - 1))
        Next i
        diag(n) = 2.0F * (h(n - 1) + h(0))

        'right-hand side
        For i = 1 To n
            ' Z(i) is the change of slope at node i; at i = n it is z0(0) - z0(n - 1), the change
            ' across the wrap point.
            Z(i) = z0(i) - z0(i - 1)
        Next i

        'the last column of the system
        z0(1) = h(0)
        z0(n - 1) = h(n - 1)
        z0(n) = diag(n)

        For i = 2 To n - 2
            z0(i) = 0.0F
        Next i

        'forward elimination
        For i = 1 To n - 1
            l = h(i) / diag(i)
            Z(i + 1) = Z(i + 1) - Z(i) * l
            ' The extra column is eliminated in step with the tridiagonal part, so the cyclic
            ' system is solved without a full matrix.
            diag(i + 1) = diag(i + 1) - h(i) * l
            z0(i + 1) = z0(i + 1) - z0(i) * l
        Next i

        z0(0) = z0(n)
        Z(0) = Z(n)

        'backward elimination
        For i = n - 2 To 0 Step -1
            l = h(i) / diag(i + 1)
            Z(i) = Z(i) - Z(i + 1) * l
            z0(i) = z0(i) - z0(i + 1) * l
        Next i

        'the first and the last coordinate
        l = Z(0) / z0(0)
        Z(0) = l
        Z(n) = l

        'the remaining coordinates
        For i = 1 To n - 1
            ' Same convention as SplSet: Z(i) is one sixth of the second derivative, which PSplInt
            ' reads.
            Z(i) = (Z(i) - z0(i) * l) / diag(i)
        Next i

    End Sub

    Private Function PSplInt(ByVal X() As Single, ByVal Y() As Single, ByVal Z() As Single, ByVal n As Integer, ByVal t As Single) As Single
        Dim i As Integer, nUpper As Integer, h1 As Single, b As Single, P As Single
        P = (X(n) - X(0))

        ' binary search for the interval of t
        nUpper = n
        ' The search covers nodes 0 to n, and t is expected between X(0) and X(n); SplineClosed
        ' keeps it there.
        Do While (i < nUpper)
            Dim nMid As Integer = (i + nUpper) \ 2
            If X(nMid) < t Then
                i = nMid + 1
            Else
                nUpper = nMid
            End If
        Loop
        If i > 0 Then i -= 1

        ' The value t is between X(i) and X(i+1)
        h1 = X(i + 1) - X(i)
        b = t - X(i)

        PSplInt = (((Z(i + 1) - Z(i)) * b / h1 + Z(i) * 3.0F) * b + _
            ((Y(i + 1) - Y(i)) / h1 - _
            (Z(i) * 2.0F + Z(i + 1)) * h1)) * b + Y(i)

    End Function

    'smooths a closed outline into n points'
    Public Function SplineClosed(ByVal v() As Vector3, ByVal n As Integer) As Vector3()
        Dim nCount As Integer
        Dim x() As Single, y() As Single, z() As Single
        Dim i As Integer
        Dim dIndex(), gx(), gy(), gz() As Single
        Dim dx, dy, dz, m As Single
        Dim nMax As Integer = UBound(v)
        Dim result() As Vector3

        'Remove the last point if the first and last point is the same'
        If (v(0) = v(nMax)) Then
            nMax -= 1
        End If
        nCount = nMax + 1
        ' Each array has one slot more than the point count, for the closing copy of the first
        ' point.
        ReDim x(nCount), y(nCount), z(nCount), dIndex(nCount), gx(nCount), gy(nCount), gz(nCount)

        'copy the points and close the outline with the first point'
        For i = 0 To nCount - 1
            x(i) = v(i).X
            y(i) = v(i).Y
            z(i) = v(i).Z
        Next i
        x(nCount) = v(0).X
        y(nCount) = v(0).Y
        z(nCount) = v(0).Z

        '1) calculate the chord length between existing nodes
        For i = 1 To nCount
            dx = (x(i) - x(i - 1))  'delta x'
            dy = (y(i) - y(i - 1))  'delta y'
            dz = (z(i) - z(i - 1))  'delta z'
            ' The parameter is cumulative chord length, so samples are spaced by distance, not by
            ' point number. Example: the square (0,0,0), (1,0,0), (1,0,1), (0,0,1) gives 0, 1, 2,
            ' 3, 4. Consecutive points must differ, because a zero chord divides by zero in
            ' PSplSet.
            dIndex(i) = dIndex(i - 1) + Math.Sqrt((dx * dx) + (dy * dy) + (dz * dz))    'length up to this point'
        Next i

        'interpolating the smooth curved line between existing nodes'
        PSplSet(dIndex, x, nCount, gx)
        PSplSet(dIndex, y, nCount, gy)
        PSplSet(dIndex, z, nCount, gz)

        ' At least two points are returned.
        If (n < 2) Then n = 2

        'increment used in the resampling'
        m = dIndex(nCount) / n

        'resampling'
        ReDim result(n - 1)     ''Array to hold the vertexes'
        ' Samples run from t = 0 to one step short of the full perimeter. With the square above
        ' and n = 8, the step is 0.5 and t = 0, 0.5, ..., 3.5, so the first point is not repeated
        ' at the end.
        For i = 0 To (n - 1)
            result(i).X = PSplInt(dIndex, x, gx, nCount, (i * m))
            result(i).Y = PSplInt(dIndex, y, gy, nCount, (i * m))
            result(i).Z = PSplInt(dIndex, z, gz, nCount, (i * m))
        Next i

        ''the result is not closed, the caller may repeat the first point at the end'
        Return result

    End Function

#End Region

#Region " Frame hierarchy "

    ''' <summary>
    ''' A Frame with meshes, materials and motion. Its world matrix is scale and orientation, then a
    ''' spin of Tick * RotationVelocity radians about RotationAxis, then a move to Position + Tick *
    ''' Velocity, then the parent's matrix. AddMesh keeps Meshes, Materials, Textures and the
    ''' address arrays the same length, indexed by the number it returns.
    ''' </summary>
    Public Class SimpleFrame
        Inherits Frame

        Public Parent As SimpleFrame
        Public Position As Vector3
        Public RotationAxis As Vector3
        Public RotationVelocity As Single
        Public Velocity As Vector3
        Public Disabled As Boolean
        Public ShadowColor As Color
        Public ShadowEnable As Boolean
        Public Meshes() As Mesh
        Public Materials() As Material
        Public Textures() As Texture
        Public TextureAddressesU() As TextureAddress
        Public TextureAddressesV() As TextureAddress
        Public TextureAddressesW() As TextureAddress
        Public AmbientMaterialSource As ColorSource
        Public DiffuseMaterialSource As ColorSource
        Private IndexCollection As Collection
        Private vScaling As Vector3
        Private vOrientation As Vector3
        Private vOrientationUp As Vector3
        Private mMatrixScaleOrientation As Matrix
        Private mMatrixDescend As Matrix

        'an empty frame with unit scaling, facing +Z with +Y up'
        Public Sub New()
            IndexCollection = New Collection
            ReDim Meshes(-1), Materials(-1), Textures(-1)
            ReDim TextureAddressesU(-1), TextureAddressesV(-1), TextureAddressesW(-1)
            vScaling = New Vector3(1, 1, 1)
            SetOrientation(0, 0, 1, 0, 1, 0)
        End Sub

        Public Function CreateChild(Optional ByVal FrameName As String = "") As SimpleFrame
            Dim NewFrame As New SimpleFrame()
            NewFrame.Name = FrameName
            NewFrame.Parent = Me
            ' Parent is kept besides the Frame links because the render matrices read it.
            Frame.AppendChild(Me, NewFrame)
            Return NewFrame
        End Function

        Default Public ReadOnly Property Item(ByVal FrameName As String) As SimpleFrame
            Get
                Return CType(Frame.Find(Me, FrameName), SimpleFrame)
            End Get
        End Property

        ''' <summary>
        ''' Index is 0-based along the sibling chain. Index equal to the child count returns
        ''' Nothing, and larger values throw once the walk reaches Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As SimpleFrame
            Get
                Dim ChildFrame As SimpleFrame = CType(FrameFirstChild, SimpleFrame)
                If Index > 0 Then
                    Dim i As Integer
                    For i = 1 To Index
                        ChildFrame = CType(ChildFrame.FrameSibling, SimpleFrame)
                    Next i
                End If
                Return ChildFrame
            End Get
        End Property

        ''' <summary>
        ''' Orientation, OrientationUp and Scaling each rebuild the combined matrix from all three
        ''' current values, so all three must be set; the order does not matter.
        ''' </summary>
        Public Property Orientation() As Vector3
            Get
                Return vOrientation
            End Get
            Set(ByVal Value As Vector3)
                vOrientation = Value
                Dim mOrientation As Matrix
                Dim mScaling As Matrix = Matrix.Scaling(vScaling)
                ' LookAtLH from the origin maps the direction onto +Z and up onto +Y, and the
                ' transpose inverts that rotation. The local +Z therefore points along
                ' vOrientation and +Y toward vOrientationUp. The two vectors must not be zero or
                ' parallel.
                mOrientation = Matrix.TransposeMatrix(Matrix.LookAtLH(New Vector3(0, 0, 0), vOrientation, vOrientationUp))
                mMatrixScaleOrientation = mScaling * mOrientation
            End Set
        End Property

        Public Property OrientationUp() As Vector3
            Get
                Return vOrientationUp
            End Get
            Set(ByVal Value As Vector3)
                vOrientationUp = Value
                Dim mOrientation As Matrix
                Dim mScaling As Matrix = Matrix.Scaling(vScaling)
                mOrientation = Matrix.TransposeMatrix(Matrix.LookAtLH(New Vector3(0, 0, 0), vOrientation, vOrientationUp))
                mMatrixScaleOrientation = mScaling * mOrientation
            End Set
        End Property

        Public Property Scaling() As Vector3
            Get
                Return vScaling
            End Get
            Set(ByVal Value As Vector3)
                vScaling = Value
                Dim mOrientation As Matrix
                Dim mScaling As Matrix = Matrix.Scaling(vScaling)
                mOrientation = Matrix.TransposeMatrix(Matrix.LookAtLH(New Vector3(0, 0, 0), vOrientation, vOrientationUp))
                mMatrixScaleOrientation = mScaling * mOrientation
            End Set
        End Property

        'world matrix of the frame, combined with the matrix of the parent computed just before
        Private ReadOnly Property TransformMatrixForRender(ByVal Tick As Single) As Matrix
            Get
                ' A TransformationMatrix left at all zeros means the matrix is built from the
                ' motion fields. Any other value is used as the local matrix, and the motion
                ' fields are ignored.
                If TransformationMatrix = Matrix.Zero Then
                    Dim mTranslation As Matrix
                    Dim mRotation As Matrix = Matrix.RotationAxis(RotationAxis, Tick * RotationVelocity)
                    ' Example: Position (0, 0, 5), Velocity (1, 0, 0) and Tick 2 give a
                    ' translation of (2, 0, 5).
                    mTranslation = Matrix.Translation(Position + Tick * Velocity)
                    If Parent Is Nothing Then
                        mMatrixDescend = mMatrixScaleOrientation * mRotation * mTranslation
                    Else
                        ' Reads the parent's mMatrixDescend from the current pass. Render handles
                        ' a frame before walking to its first child, so rendering must start at
                        ' the root for this value to be current.
                        mMatrixDescend = mMatrixScaleOrientation * mRotation * mTranslation * Parent.mMatrixDescend
                    End If
                ElseIf Parent Is Nothing Then
                    mMatrixDescend = TransformationMatrix
                Else
                    mMatrixDescend = TransformationMatrix * Parent.mMatrixDescend
                End If
                Return mMatrixDescend
            End Get
        End Property

        ''' <summary>
        ''' Local matrix only. It ignores the parent and TransformationMatrix.
        ''' </summary>
        Public ReadOnly Property TransformMatrix(Optional ByVal Tick As Single = 0.0F) As Matrix
            Get
                Dim mTranslation As Matrix
                Dim mRotation As Matrix = Matrix.RotationAxis(RotationAxis, Tick * RotationVelocity)
                mTranslation = Matrix.Translation(Position + Tick * Velocity)
                Return mMatrixScaleOrientation * mRotation * mTranslation
            End Get
        End Property

        Public ReadOnly Property TransformMatrixFromRoot(Optional ByVal Tick As Single = 0.0F) As Matrix
            Get
                Dim mTranslation As Matrix
                Dim mRotation As Matrix = Matrix.RotationAxis(RotationAxis, Tick * RotationVelocity)
                mTranslation = Matrix.Translation(Position + Tick * Velocity)
                If Parent Is Nothing Then
                    Return mMatrixScaleOrientation * mRotation * mTranslation
                End If
                ' Recomputes the whole chain from the current fields at the given Tick, instead of
                ' using the matrices cached by Render.
                Return mMatrixScaleOrientation * mRotation * mTranslation * Parent.TransformMatrixFromRoot(Tick)
            End Get
        End Property

        Public Function GetIndex(ByVal Key As String) As Integer
            ' An unknown key makes the Collection throw.
            Return CInt(IndexCollection(Key))
        End Function

        Public Function AddMesh(ByVal Mesh As Mesh, Optional ByVal Key As String = "") As Integer
            ' The new index is the count before the add, so meshes are numbered 0, 1, 2, ... in
            ' order. A duplicate key makes the Collection throw before any array grows.
            Dim nIndex As Integer = IndexCollection.Count
            If Key <> "" Then
                IndexCollection.Add(nIndex, Key)
            Else
                IndexCollection.Add(nIndex)
            End If
            ' All six arrays grow together so Render can index them with the same i.
            If UBound(Meshes) < nIndex Then
                ReDim Preserve Meshes(nIndex)
                ReDim Preserve Materials(nIndex)
                ReDim Preserve Textures(nIndex)
                ReDim Preserve TextureAddressesU(nIndex)
                ReDim Preserve TextureAddressesV(nIndex)
                ReDim Preserve TextureAddressesW(nIndex)
            End If
            ' In this overload the material stays at its zeroed default; the other overload sets
            ' diffuse and ambient.
            Meshes(nIndex) = Mesh
            Return nIndex
        End Function

        Public Function AddMesh(ByVal Mesh As Mesh, ByVal MeshColor As Color, Optional ByVal Key As String = "") As Integer
            Dim nIndex As Integer = IndexCollection.Count
            If Key <> "" Then
                IndexCollection.Add(nIndex, Key)
            Else
                IndexCollection.Add(nIndex)
            End If
            If UBound(Meshes) < nIndex Then
                ReDim Preserve Meshes(nIndex)
                ReDim Preserve Materials(nIndex)
                ReDim Preserve Textures(nIndex)
                ReDim Preserve TextureAddressesU(nIndex)
                ReDim Preserve TextureAddressesV(nIndex)
                ReDim Preserve TextureAddressesW(nIndex)
            End If
            Meshes(nIndex) = Mesh
            Materials(nIndex).Diffuse = MeshColor
            Materials(nIndex).Ambient = MeshColor
            Return nIndex
        End Function

        Public Sub SetPosition(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
            Position.X = X
            Position.Y = Y
            Position.Z = Z
        End Sub

        Public Sub SetOrientation(ByVal xDir As Single, ByVal yDir As Single, ByVal zDir As Single, ByVal xUp As Single, ByVal yUp As Single, ByVal zUp As Single)
            vOrientation.X = xDir
            vOrientation.Y = yDir
            vOrientation.Z = zDir
            vOrientationUp.X = xUp
            vOrientationUp.Y = yUp
            vOrientationUp.Z = zUp
            Dim mOrientation As Matrix
            Dim mScaling As Matrix = Matrix.Scaling(vScaling)
            mOrientation = Matrix.TransposeMatrix(Matrix.LookAtLH(New Vector3(0, 0, 0), vOrientation, vOrientationUp))
            mMatrixScaleOrientation = mScaling * mOrientation
        End Sub

        Public Sub SetOrientationByRotation(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal RotationAngle As Single)
            Dim mRotation, mOrientation, mScaling As Matrix
            mRotation = Matrix.RotationAxis(New Vector3(X, Y, Z), RotationAngle)
            Me.vOrientation = Vector3.TransformCoordinate(New Vector3(0, 0, 1), mRotation)
            Me.vOrientationUp = Vector3.TransformCoordinate(New Vector3(0, 1, 0), mRotation)
            mScaling = Matrix.Scaling(vScaling)
            mOrientation = Matrix.TransposeMatrix(Matrix.LookAtLH(New Vector3(0, 0, 0), vOrientation, vOrientationUp))
            mMatrixScaleOrientation = mScaling * mOrientation
        End Sub

        Public Sub SetRotation(ByVal X As Single, ByVal Y As Single, ByVal Z As Single, ByVal VelocityInRadians As Single)
            RotationAxis.X = X
            RotationAxis.Y = Y
            RotationAxis.Z = Z
            RotationVelocity = VelocityInRadians
        End Sub

        Public Sub SetVelocity(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)
            Velocity.X = X
            Velocity.Y = Y
            Velocity.Z = Z
        End Sub

        'renders the meshes of this frame, then its siblings and children
        Public Sub Render(ByVal dev As Device, Optional ByVal Tick As Single = 0.0F)
            ' A disabled frame and all of its children are skipped, but its siblings are drawn.
            If Disabled Then
                If Not FrameSibling Is Nothing Then CType(FrameSibling, SimpleFrame).Render(dev, Tick)
                Exit Sub
            End If

            dev.Transform.World = TransformMatrixForRender(Tick)

            Dim NextFrame As SimpleFrame
            Dim OldAmbientSource, OldDiffuseSource As ColorSource
            Dim i As Integer
            Dim OldMaterial As Material
            Dim OldAddressU, OldAddressV, OldAddressW As TextureAddress

            ' Colour sources, sampler address modes and material are saved and put back so this
            ' frame's settings do not carry into the next frame drawn.
            If IndexCollection.Count <> 0 Then
                OldAmbientSource = dev.RenderState.AmbientMaterialSource
                OldDiffuseSource = dev.RenderState.DiffuseMaterialSource
                dev.RenderState.AmbientMaterialSource = AmbientMaterialSource
                dev.RenderState.DiffuseMaterialSource = DiffuseMaterialSource

                For i = 0 To UBound(Meshes)
                    If Not Textures(i) Is Nothing Then
                        dev.SetTexture(0, Textures(i))
                        ' Address modes are saved only when a texture is set, and restored under
                        ' the same condition.
                        OldAddressU = dev.SamplerState(0).AddressU
                        OldAddressV = dev.SamplerState(0).AddressV
                        OldAddressW = dev.SamplerState(0).AddressW
                        dev.SamplerState(0).AddressU = TextureAddressesU(i)
                        dev.SamplerState(0).AddressV = TextureAddressesV(i)
                        dev.SamplerState(0).AddressW = TextureAddressesW(i)
                    End If

                    OldMaterial = dev.Material
                    dev.Material = Materials(i)
                    ' Only subset 0 is drawn; SetAttributeID(mesh, 0) puts every face there.
                    Meshes(i).DrawSubset(0)
                    dev.Material = OldMaterial

                    If Not Textures(i) Is Nothing Then
                        dev.SetTexture(0, Nothing)
                        dev.SamplerState(0).AddressU = OldAddressU
                        dev.SamplerState(0).AddressV = OldAddressV
                        dev.SamplerState(0).AddressW = OldAddressW
                    End If
                Next i

                dev.RenderState.AmbientMaterialSource = OldAmbientSource
                dev.RenderState.DiffuseMaterialSource = OldDiffuseSource
            End If

            ' The sibling goes first, then the children. The parent's mMatrixDescend is set before
            ' any child computes its own.
            If Not FrameSibling Is Nothing Then
                NextFrame = CType(FrameSibling, SimpleFrame)
                NextFrame.Render(dev, Tick)
            End If

            If Not FrameFirstChild Is Nothing Then
                NextFrame = CType(FrameFirstChild, SimpleFrame)
                NextFrame.Render(dev, Tick)
            End If
        End Sub

        'renders the meshes with a shadow on the given plane, cast by the given light
        Public Sub Render(ByVal dev As Device, ByVal ShadowPlane As Plane, ByVal LightIndex As Integer, Optional ByVal Tick As Single = 0.0F)
            If Disabled Then
                If Not FrameSibling Is Nothing Then CType(FrameSibling, SimpleFrame).Render(dev, ShadowPlane, LightIndex, Tick)
                Exit Sub
            End If

            Dim NextFrame As SimpleFrame
            Dim mWorld As Matrix = TransformMatrixForRender(Tick)
            Dim i As Integer
            Dim mShadow As Matrix
            Dim OldMaterial As Material
            Dim OldAddressU, OldAddressV, OldAddressW As TextureAddress
            Dim LightVector As Vector3
            Dim nLightW As Integer
            Dim OldAmbient As Color
            Dim nLight As Integer
            Dim LightStates() As Boolean
            Dim ShadowMaterial As Material

            If IndexCollection.Count <> 0 Then
                ' Matrix.Shadow takes the light as a Vector4: w = 0 for a direction toward the
                ' light (hence the minus sign), w = 1 for a position.
                If dev.Lights(LightIndex).Type = LightType.Directional Then
                    nLightW = 0
                    LightVector = -dev.Lights(LightIndex).Direction
                Else
                    nLightW = 1
                    LightVector = dev.Lights(LightIndex).Position
                End If

                If ShadowEnable Then
                    ' mShadow is computed only when shadows are on, and it is read only under the
                    ' same condition.
                    mShadow.Shadow(New Vector4(LightVector.X, LightVector.Y, LightVector.Z, nLightW), ShadowPlane)
                End If

                For i = 0 To UBound(Meshes)
                    OldMaterial = dev.Material

                    ' The shadow is drawn before the mesh itself.
                    If ShadowEnable Then
                        'switch off all lights and draw the shadow in the ambient color
                        ReDim LightStates(dev.Lights.Count - 1)
                        For nLight = 0 To dev.Lights.Count - 1
                            LightStates(nLight) = dev.Lights(nLight).Enabled
                            dev.Lights(nLight).Enabled = False
                        Next nLight
                        OldAmbient = dev.RenderState.Ambient
                        ' With all lights off, white ambient times the material's ambient gives
                        ' exactly ShadowColor.
                        dev.RenderState.Ambient = Color.White
                        ShadowMaterial.Ambient = ShadowColor
                        dev.Material = ShadowMaterial
                        ' The shadow matrix comes after the world matrix, flattening the mesh onto
                        ' ShadowPlane in world space.
                        dev.Transform.World = mWorld * mShadow
                        Meshes(i).DrawSubset(0)

                        For nLight = 0 To dev.Lights.Count - 1
                            ' Lights and ambient are restored for each mesh, before the normal
                            ' draw below.
                            dev.Lights(nLight).Enabled = LightStates(nLight)
                        Next nLight
                        dev.RenderState.Ambient = OldAmbient
                    End If

                    If Not Textures(i) Is Nothing Then
                        dev.SetTexture(0, Textures(i))
                        OldAddressU = dev.SamplerState(0).AddressU
                        OldAddressV = dev.SamplerState(0).AddressV
                        OldAddressW = dev.SamplerState(0).AddressW
                        dev.SamplerState(0).AddressU = TextureAddressesU(i)
                        dev.SamplerState(0).AddressV = TextureAddressesV(i)
                        dev.SamplerState(0).AddressW = TextureAddressesW(i)
                    End If

                    dev.Material = Materials(i)
                    dev.Transform.World = mWorld
                    Meshes(i).DrawSubset(0)
                    dev.Material = OldMaterial

                    If Not Textures(i) Is Nothing Then
                        dev.SetTexture(0, Nothing)
                        dev.SamplerState(0).AddressU = OldAddressU
                        dev.SamplerState(0).AddressV = OldAddressV
                        dev.SamplerState(0).AddressW = OldAddressW
                    End If
                Next i
            End If

            If Not FrameSibling Is Nothing Then
                NextFrame = CType(FrameSibling, SimpleFrame)
                NextFrame.Render(dev, ShadowPlane, LightIndex, Tick)
            End If

            If Not FrameFirstChild Is Nothing Then
                NextFrame = CType(FrameFirstChild, SimpleFrame)
                NextFrame.Render(dev, ShadowPlane, LightIndex, Tick)
            End If
        End Sub

    End Class

#End Region

#Region " Class to build meshes from code "

    ''' <summary>
    ''' Collects positions and faces and turns them into a Position|Normal mesh. VertexStock holds
    ''' positions as added, VertexList maps each mesh vertex to a 1-based VertexStock item, and
    ''' VertexIndices holds the triangle indices into that list. VertexDifferentiation is read on
    ''' every AddTriangleList call and again in GenerateMesh, so set it before the first face and
    ''' keep it until the mesh is generated.
    ''' </summary>
    Public Class SimpleMeshBuilder
        Private VertexStock As New Collection
        Private VertexList As New Collection
        Private VertexIndices As New Collection
        Private nFace As Integer

        'the differentiation options
        Enum VertexAddConstants
            ''' <summary>
            ''' Callwise gives each call its own vertex copies, Differentiate gives a copy per
            ''' index, and None uses the stock vertices directly so ComputeNormals smooths across
            ''' faces. Callwise is 0, which makes it the default.
            ''' </summary>
            Callwise = 0
            Differentiate = 1
            None = 2

        End Enum

        Public VertexDifferentiation As VertexAddConstants  'how vertices are shared between the faces'

        'Sub to clear a mesh'
        Public Sub Clear()
            nFace = 0
            VertexStock.Clear()
            VertexIndices.Clear()
            VertexList.Clear()

        End Sub

        'Write a new Vertex'
        Public Overloads Sub AddVertex(ByVal X As Single, ByVal Y As Single, ByVal Z As Single)

            'create the vertex'
            Dim v As New Vector3(X, Y, Z)

            ''register the new vertex'
            VertexStock.Add(v)
        End Sub
        Public Overloads Sub AddVertex(ByVal NewVertex As Vector3)

            ''register the new vertex'
            VertexStock.Add(NewVertex)
        End Sub

        Default Public Property Vertex(ByVal Index As Short) As Vector3
            Get
                'the collection is 1 based'
                Return CType(VertexStock.Item(Index + 1), Vector3)
            End Get
            Set(ByVal Value As Vector3)
                'insert the new vertex before the old one'
                VertexStock.Add(Value, , Index + 1)

                'remove the old vertex at the specified index'
                VertexStock.Remove((Index + 2))
            End Set
        End Property

        Public ReadOnly Property VertexCount() As Integer
            Get
                Return VertexStock.Count
            End Get
        End Property

        Public Sub AddTriangleList(ByVal ParamArray Indices() As Short)
            Dim nI, nJ, nIVertex As Short

            Select Case VertexDifferentiation

                Case VertexAddConstants.Callwise     'a vertex is shared within one call only'
                    ' pIndices maps positions within this call to mesh vertex indices. The same
                    ' stock vertex in a later call gets a new copy.
                    Dim pIndices(Indices.Length - 1) As Short 'new index of each vertex of this call'
                    Dim nMaxIndices As Short = CType(Indices.Length, Short)

                    For nI = 0 To CType((nMaxIndices - 1), Short)
                        'look for an earlier occurrence of the same vertex'
                        If nI > 0 Then
                            For nJ = 0 To CType((nI - 1), Short)
                                If Indices(nI) = Indices(nJ) Then Exit For
                            Next
                        End If

                        ' When nothing matches, the For loop leaves nJ equal to nI, and for nI = 0
                        ' it is still 0. So nI = nJ means a first occurrence; otherwise nJ points
                        ' at the earlier occurrence, whose new index is reused.
                        If nI = nJ Then
                            'first occurrence: register the vertex'
                            VertexList.Add(1 + Indices(nI))
                            pIndices(nI) = CType((VertexList.Count - 1), Short) 'VertexList is 1 based, the index is 0 based'
                        End If

                        VertexIndices.Add(pIndices(nJ))

                    Next nI
                    nFace += (nMaxIndices \ 3)

                Case VertexAddConstants.Differentiate   'every index gets its own vertex'
                    Dim nMaxIndices As Short = CType(Indices.Length, Short)
                    For nIVertex = 0 To CType((nMaxIndices - 1), Short)
                        ' Example: the fan 0, 1, 2, 3 arrives as 0, 1, 2, 0, 2, 3 and makes six
                        ' vertices here, where Callwise makes four.
                        VertexList.Add((1 + Indices(nIVertex)))
                        'VertexList is 1 based, the index is 0 based.'
                        VertexIndices.Add((VertexList.Count - 1))
                    Next nIVertex
                    nFace += (nMaxIndices \ 3)

                Case VertexAddConstants.None    'all vertices are shared'
                    Dim nMaxIndices As Short = CType(Indices.Length, Short)
                    For nIVertex = 0 To (nMaxIndices - 1)
                        ' Indices point straight into VertexStock order, which GenerateMesh copies
                        ' one to one.
                        VertexIndices.Add(Indices(nIVertex))
                    Next nIVertex
                    nFace += (nMaxIndices \ 3)

            End Select

        End Sub

        Public Sub AddTriangleFan(ByVal ParamArray Indices() As Short)
            Dim nI, nMaxVertexCount As Short
            'convert the triangle fan to triangle list data'

            nMaxVertexCount = CType(Indices.Length, Short)

            ' n indices become n - 2 triangles sharing Indices(0), so 0, 1, 2, 3 gives (0, 1, 2)
            ' and (0, 2, 3). At least three indices are needed, and the split is correct only for
            ' a convex outline.
            Dim pIndices(3 * (nMaxVertexCount - 2) - 1) As Short
            Dim j As Short

            For nI = 1 To (nMaxVertexCount - 2)
                pIndices(j) = Indices(0)
                pIndices(j + 1) = Indices(nI)
                pIndices(j + 2) = Indices(nI + 1)
                j = CType((j + 3), Short)
            Next nI

            AddTriangleList(pIndices)

        End Sub

        Public Sub AddTriangleStrip(ByVal ParamArray Indices() As Short)
            Dim nI, j As Short

            Dim nMaxVertexCount As Short = CType(Indices.Length, Short)

            'convert the triangle strip to triangle list data'
            Dim pIndices(3 * (nMaxVertexCount - 2) - 1) As Short

            For nI = 0 To (nMaxVertexCount - 3)
                ' Every second triangle is reversed to keep one winding: 0, 1, 2, 3 gives (0, 1,
                ' 2) and (3, 2, 1).
                If ((nI Mod 2) <> 0) Then
                    pIndices(j) = Indices(nI + 2)
                    pIndices(j + 1) = Indices(nI + 1)
                    pIndices(j + 2) = Indices(nI)
                    j = CType((j + 3), Short)
                Else
                    pIndices(j) = Indices(nI)
                    pIndices(j + 1) = Indices(nI + 1)
                    pIndices(j + 2) = Indices(nI + 2)
                    j = CType((j + 3), Short)
                End If
            Next nI

            AddTriangleList(pIndices)

        End Sub

        Public Function GenerateMesh(ByVal dev As Direct3D.Device) As Direct3D.Mesh

            Dim m As Mesh
            Dim i As Short, j As Short
            Dim gs As GraphicsStream
            Dim v As Vector3
            Dim nVertexSize As Integer, jn As Integer

            'without differentiation every vertex is used once in its order'
            If VertexDifferentiation = VertexAddConstants.None Then
                VertexList.Clear()
                For jn = 1 To VertexStock.Count
                    VertexList.Add(jn)
                Next jn
            End If

            ''create the new mesh'
            If dev Is Nothing Then
                ' Flags 0 give 16-bit indices, so every index must fit in a Short.
                m = New Mesh(nFace, VertexList.Count, CType(0, MeshFlags), VertexFormats.Normal Or VertexFormats.Position, D3DDevice)
            Else
                m = New Mesh(nFace, VertexList.Count, CType(0, MeshFlags), VertexFormats.Normal Or VertexFormats.Position, dev)
            End If
            '24 bytes per vertex: position (3 * 4 bytes) and normal (3 * 4 bytes)'
            nVertexSize = CustomVertex.PositionNormal.StrideSize

            'Create the vertex array'
            gs = m.LockVertexBuffer(LockFlags.None)
            'put the vertex positions in the mesh'
            For j = 0 To CType((VertexList.Count - 1), Short)
                ' Only the 12-byte position is written, and the normal part is filled by
                ' ComputeNormals at the end. j is a Short, so at most 32767 vertices fit.
                gs.Seek((j * nVertexSize), IO.SeekOrigin.Begin)
                v = CType(VertexStock.Item(VertexList.Item(1 + j)), Vector3)
                gs.Write(v)
            Next j
            m.UnlockVertexBuffer()


            'Create the index array'
            gs = m.LockIndexBuffer(LockFlags.None)
            'put the index data a.k.a the face data in the mesh'
            For j = 0 To CType((VertexIndices.Count - 1), Short)
                ' The same Short limit applies to the index count: 32767 entries, about 10922
                ' triangles.
                i = CType(VertexIndices.Item((1 + j)), Short)
                gs.Write(i)
            Next j
            m.UnlockIndexBuffer()

            ' Normals follow the sharing chosen by VertexDifferentiation. Shared vertices average
            ' the adjacent face normals, while separate copies keep each face flat.
            m.ComputeNormals()

            'return the direct3d mesh'
            Return m

        End Function

    End Class

#End Region

End Module
