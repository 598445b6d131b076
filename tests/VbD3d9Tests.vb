Imports VTween2.VbD3d9
Imports Mode = VTween2.VbD3d9.SimpleMeshBuilder.VertexAddConstants

''' <summary>
''' The shared module VbD3d9, in the copy that VTween2 compiles, called as the programs call it.
''' Each test gets a shown form with a Reference device from InitD3d, which is also D3DDevice.
''' </summary>
Public Class VbD3d9Test
    Implements IDisposable

    ''' <summary>
    ''' The form every test's device presents to. It stays shown for the test's whole life, and
    ''' Dispose releases it.
    ''' </summary>
    Private ReadOnly Owner As New Form
    ''' <summary>
    ''' Captured right after InitD3d, so it keeps this test's device even when a test later points
    ''' D3DDevice at another device, as the first device test does.
    ''' </summary>
    Private ReadOnly Dev As Device
    ' a unit square in the XZ plane, wound so that its front faces +Y
    Private Shared ReadOnly Square() As Vector3 = {V(0, 0, 0), V(0, 0, 1), V(1, 0, 1), V(1, 0, 0)}
    ' a diamond outline (X, Z pairs), in the order that makes columns face outward
    Private Shared ReadOnly Diamond() As Single = {1, 0, 0, -1, -1, 0, 0, 1}

    ' InitD3d tries Reference only when D3DDevice is still Nothing after the Hardware attempt, so
    ' every set-up here starts from Nothing, as a program's first one does.
    Public Sub New()
        ' Shown before the device is made, in the same order the device tests below use for their
        ' own forms.
        Owner.Show()
        D3DDevice = Nothing
        InitD3d(Owner)
        ' Reading D3DDevice here is the only way to get the new device, since InitD3d returns the
        ' device type rather than the device.
        Dev = D3DDevice
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes a new instance for each Fact and calls Dispose after it, so each test gets
        ' and drops its own form.
        Owner.Dispose()
    End Sub

    Private Shared Function V(x As Single, y As Single, z As Single) As Vector3
        Return New Vector3(x, y, z)
    End Function

    Private Shared Function DiamondPoints() As Vector3()
        ' Pairs k take Diamond(2k) as X and Diamond(2k+1) as Z at y = 0; for example k = 1 reads
        ' (0, -1) and gives V(0, 0, -1).
        Return Enumerable.Range(0, 4).Select(Function(k) V(Diamond(2 * k), 0, Diamond(2 * k + 1))).ToArray()
    End Function

    Private Shared Sub Same(expected As Vector3, actual As Vector3)
        ' Compares component by component through Near rather than with Assert.Equal, which the
        ' tests keep for exactly built values.
        Near(expected.X, actual.X) : Near(expected.Y, actual.Y) : Near(expected.Z, actual.Z)
    End Sub

    Private Shared Sub Same(expected As Matrix, actual As Matrix)
        For k As Integer = 0 To 15
            ' Walks the 16 entries in row order: k = 6 gives row 6 \ 4 = 1 and column 6 Mod 4 = 2.
            Near(expected.Item(k \ 4, k Mod 4), actual.Item(k \ 4, k Mod 4))
        Next k
    End Sub

    ' the index buffer, three indices a face
    Private Shared Function Indices(m As BaseMesh) As Integer()
        ' The buffer is read as 16-bit indices, two bytes a Read. A cube's 12 faces yield 36
        ' values, each widened to Integer so it compares with the Integer arrays below.
        Dim gs As GraphicsStream = m.LockIndexBuffer(LockFlags.None)
        Return Enumerable.Range(0, 3 * m.NumberFaces).Select(Function(k) CInt(CType(gs.Read(GetType(Short)), Short))).ToArray()
    End Function

    Private Shared Sub Counts(m As BaseMesh, vertices As Integer, triangles As Integer)
        ' Expected values go first, as xUnit's Assert.Equal takes them, so a failure message
        ' reports the two counts the right way round.
        Assert.Equal(vertices, m.NumberVertices)
        Assert.Equal(triangles, m.NumberFaces)
    End Sub

    Private Shared Sub BoxIs(m As BaseMesh, low As Vector3, high As Vector3)
        ' Box's result is taken as the low corner at index 0 and the high corner at index 1.
        Dim b() As Vector3 = Box(m)
        Same(low, b(0)) : Same(high, b(1))
    End Sub

    ' the faces that a scene drawing the root frame counts
    Private Function Rendered(root As SimpleFrame, Optional shadow As Boolean = False, Optional tick As Single = 0) As Integer
        ' The draw sits between BeginScene and EndScene. With shadow, the frame is also given the
        ' ground plane through the origin with normal +Y.
        Dev.BeginScene()
        If shadow Then root.Render(Dev, Plane.FromPointNormal(V(0, 0, 0), V(0, 1, 0)), 0, tick) Else root.Render(Dev, tick)
        Dev.EndScene()
        Return Drawn(Dev)
    End Function

    ' ---- A: a test for each job of the module's public calls ----

    <Fact>
    Public Sub DeviceSetUpCameraProjectionSceneAndFullScreen()
        ' The first form covers windowed set-up, camera, projection, clearing and release; the
        ' second covers full screen and what ExitD3d puts back.
        Using f As New Form
            f.Show()
            D3DDevice = Nothing
            ' InitD3d returns the type of device it made. With the Hardware attempt leaving
            ' D3DDevice Nothing here, that is Reference.
            Assert.Equal(DeviceType.Reference, InitD3d(f))
            Dim d As Device = D3DDevice
            Assert.Same(f, d.PresentationParameters.DeviceWindow)
            SetCamera(V(1, 2, -5), V(0, 1, 0), V(0, 1, 0))
            ' SetCamera's three vectors map to LookAtLH's eye, target and up, in that order.
            Same(Matrix.LookAtLH(V(1, 2, -5), V(0, 1, 0), V(0, 1, 0)), d.Transform.View)
            ' The field of view is given in degrees: 60 * PI / 180 = PI / 3, followed by near 2
            ' and far 500.
            SetProjection(1.5F, 60, 2, 500)
            Same(Matrix.PerspectiveFovLH(CSng(Math.PI / 3), 1.5F, 2, 500), d.Transform.Projection)
            ' With only the aspect given, the defaults are a 45-degree field (PI / 4), near 1 and
            ' far 1000.
            SetProjection(2)
            Same(Matrix.PerspectiveFovLH(CSng(Math.PI / 4), 2, 1, 1000), d.Transform.Projection)
            ' Each ClearScene is checked by reading the top-left pixel of the surface afterwards.
            Dim cleared = Function() d.Surface().GetPixel(0, 0).ToArgb
            ' Fractions scale by 255: 0.2 * 255 = 51, 0.4 * 255 = 102 and 0.6 * 255 = 153.
            ClearScene(0.2F, 0.4F, 0.6F)
            Assert.Equal(Color.FromArgb(51, 102, 153).ToArgb, cleared())
            ClearScene(Color.Red)
            Assert.Equal(Color.Red.ToArgb, cleared())
            ClearScene()
            Assert.Equal(Color.Black.ToArgb, cleared())
            PresentScene()
            ' ExitD3d disposes the device in D3DDevice, which is the one d holds here.
            ExitD3d()
            Assert.True(d.Disposed)
        End Using
        Using f As New Form
            f.Show()
            ' Moved before InitD3dFull, so the assertions below show ExitD3d restoring the place
            ' the form had before full screen.
            f.Location = New Point(37, 41)
            D3DDevice = Nothing
            ' The second argument is left to its default; the back buffer takes the given 800 by
            ' 600.
            Assert.Equal(DeviceType.Reference, InitD3dFull(f, , 800, 600))
            With D3DDevice.PresentationParameters
                Assert.False(.Windowed)
                Assert.Equal(New Size(800, 600), New Size(.BackBufferWidth, .BackBufferHeight))
            End With
            ' Both are changed after set-up, so the form's current values differ from the ones
            ' ExitD3d must restore: ControlBox True and location (37, 41).
            f.ControlBox = False
            f.Location = New Point(0, 0)
            ExitD3d()
            Assert.True(f.ControlBox)
            Assert.Equal(New Point(37, 41), f.Location)
        End Using
    End Sub

    <Fact>
    Public Sub LightsTakeTypeColourPlaceAndTurnLightingOn()
        ' Color.FromArgb with three values has alpha 255, matching what the lights' fraction
        ' overloads produce for 0.2, 0.4 and 0.6.
        Dim rgb As Integer = Color.FromArgb(51, 102, 153).ToArgb
        ' Each check also turns Lighting off afterwards, so every setter that follows must turn it
        ' on again itself for its own check to pass.
        Dim check = Sub(index As Integer, type As LightType, argb As Integer)
                        With Dev.Lights(index)
                            Assert.Equal(type, .Type) : Assert.Equal(argb, .Diffuse.ToArgb) : Assert.True(.Enabled)
                        End With
                        Assert.True(Dev.RenderState.Lighting)
                        Dev.RenderState.Lighting = False
                    End Sub
        ' Fraction overload: colour, then direction (1, -1, 0), then the light index 1 as the last
        ' argument.
        SetDirectionalLight(0.2F, 0.4F, 0.6F, 1, -1, 0, 1)
        check(1, LightType.Directional, rgb) : Same(V(1, -1, 0), Dev.Lights(1).Direction)
        ' With the index left out, the light goes to index 0.
        SetDirectionalLight(Color.Blue, V(0, 0, 1))
        check(0, LightType.Directional, Color.Blue.ToArgb)
        ' Colour, position (1, 2, 3), range 50, then index 2.
        SetPointLight(0.2F, 0.4F, 0.6F, 1, 2, 3, 50, 2)
        check(2, LightType.Point, rgb) : Same(V(1, 2, 3), Dev.Lights(2).Position) : Assert.Equal(50, Dev.Lights(2).Range)
        ' With the range left out, it defaults to 1000; the index is 3.
        SetPointLight(Color.Lime, V(4, 5, 6), , 3)
        check(3, LightType.Point, Color.Lime.ToArgb) : Assert.Equal(1000, Dev.Lights(3).Range)
        ' Colour, position, direction (0, -1, 0), inner cone 0.3, outer cone 0.6, range 20, then
        ' index 4.
        SetSpotLight(0.2F, 0.4F, 0.6F, 1, 2, 3, 0, -1, 0, 0.3F, 0.6F, 20, 4)
        check(4, LightType.Spot, rgb)
        With Dev.Lights(4)
            Same(V(1, 2, 3), .Position) : Same(V(0, -1, 0), .Direction)
            Assert.Equal({0.3F, 0.6F, 20}, {.InnerConeAngle, .OuterConeAngle, .Range})
        End With
        ' The range is left out here and the index is 5.
        SetSpotLight(Color.Red, V(7, 8, 9), V(0, 0, 1), 0.1F, 0.2F, , 5)
        check(5, LightType.Spot, Color.Red.ToArgb) : Same(V(7, 8, 9), Dev.Lights(5).Position)
        ' Ambient light is a render state, not an indexed light, so it is read back from
        ' RenderState.Ambient.
        SetAmbientLight(0.2F, 0.4F, 0.6F)
        Assert.Equal(rgb, Dev.RenderState.Ambient.ToArgb)
        SetAmbientLight(Color.Gray)
        Assert.Equal(Color.Gray.ToArgb, Dev.RenderState.Ambient.ToArgb)
    End Sub

    <Fact>
    Public Sub VertexSettersAndSetIndexData()
        ' The same vertex is reused across setters, so the asserts also show which fields each
        ' setter leaves alone.
        Dim c As CustomVertex.PositionNormalColored
        SetPositionNormalColor(c, 1, 2, 3, 0, 1, 0, 0.2F, 0.4F, 0.6F, 1)
        ' An alpha of 1 becomes 255, and the normal is stored as given.
        Assert.Equal({1.0F, 2, 3, 0, 1, 0, Color.FromArgb(255, 51, 102, 153).ToArgb}, {c.X, c.Y, c.Z, c.Nx, c.Ny, c.Nz, c.Color})
        ' Here 1, 0, 0 is the colour (red) and 0.5 is alpha: 0.5 * 255 = 127.5, which becomes 128.
        ' No normal is passed.
        SetPositionColor(c, 4, 5, 6, 1, 0, 0, 0.5F)
        Assert.Equal(Color.FromArgb(128, 255, 0, 0).ToArgb, c.Color)
        SetPositionColor(c, 7, 8, 9, Color.Teal)
        ' The normal is still (0, 1, 0) from the first call, so the Color overload leaves the
        ' normal untouched as well.
        Assert.Equal({7.0F, 8, 9, 0, 1, 0, Color.Teal.ToArgb}, {c.X, c.Y, c.Z, c.Nx, c.Ny, c.Nz, c.Color})
        Dim t As CustomVertex.PositionNormalTextured
        SetPositionNormalTexture(t, 1, 2, 3, 0, 0, -1, 0.25F, 0.75F)
        Assert.Equal({1.0F, 2, 3, 0, 0, -1, 0.25F, 0.75F}, {t.X, t.Y, t.Z, t.Nx, t.Ny, t.Nz, t.Tu, t.Tv})
        Dim p As Vector3
        SetVector(p, 1, 2, 3)
        Assert.Equal(V(1, 2, 3), p)
        Dim target(5) As Short
        ' The three indices are written starting at offset 2; the other entries keep their zeros.
        SetIndexData(target, 2, 7, 8, 9)
        Assert.Equal(New Short() {0, 0, 7, 8, 9, 0}, target)
    End Sub

    <Fact>
    Public Sub MeshEditingAttributesCombineTransformsBoxTessellateAndColours()
        ' The cube has 24 vertices and 12 faces, and the plane from Square has 4 and 2, so the
        ' combined mesh must have 28 and 14.
        Dim cube As Mesh = CreateCube(Dev, 2, 4, 6), plane As Mesh = CreatePlane(Dev, Square)
        ' Cube faces go to subset 1 and plane faces to subset 2, leaving subset 0 empty.
        SetAttributeID(cube, 1) : SetAttributeID(plane, 2)
        Dim both As Mesh = CombineMesh(cube, plane)
        Counts(both, 28, 14)
        ' The attribute table is built before DrawSubset, so the draw count of each subset can be
        ' compared with the face count of the mesh it came from.
        GenerateAttributeTable(both)
        Dim subset = Function(n As Integer)
                         Dev.BeginScene() : both.DrawSubset(n) : Dev.EndScene()
                         Return Drawn(Dev)
                     End Function
        Assert.Equal({0, cube.NumberFaces, plane.NumberFaces}, {subset(0), subset(1), subset(2)})
        ' A second mesh cloned to a Position, Normal and Texture1 format makes CombineMesh return
        ' Nothing instead of a mesh.
        Assert.Null(CombineMesh(cube, cube.Clone(0, VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1, Dev)))

        ' The 2 by 4 by 6 cube is centred, spanning (-1, -2, -3) to (1, 2, 3). Moving it by (1, 2,
        ' 3) puts its low corner at the origin.
        TranslateMesh(cube, 1, 2, 3)
        BoxIs(cube, V(0, 0, 0), V(2, 4, 6))
        ' Per-axis scaling is about the origin, so the box becomes (2 * 2, 4 * 1, 6 * 0.5) = (4,
        ' 4, 3) and the low corner stays put.
        ScaleMesh(cube, 2, 1, 0.5F)
        BoxIs(cube, V(0, 0, 0), V(4, 4, 3))
        ' The single-factor overload scales every axis by 0.5, which gives the (2, 2, 1.5) corner
        ' checked next.
        ScaleMesh(cube, 0.5F)
        Dim low, high As Vector3
        ComputeBoundingBox(cube, low, high)
        Same(V(0, 0, 0), low) : Same(V(2, 2, 1.5F), high)
        ' a quarter turn about +Z takes (x, y, z) to (-y, x, z), positions and normals alike
        Dim before() As Vector3 = Vectors(cube).Concat(Vectors(cube, 12)).ToArray()
        ' The rotation is about the axis (0, 0, 1) by PI / 2 radians.
        RotateMesh(cube, 0, 0, 1, CSng(Math.PI / 2))
        Dim after() As Vector3 = Vectors(cube).Concat(Vectors(cube, 12)).ToArray()
        For k As Integer = 0 To before.Length - 1
            ' For example, a position or normal of (1, 0, 0) must come out as (0, 1, 0).
            Same(V(-before(k).Y, before(k).X, before(k).Z), after(k))
        Next k

        ' TessellateMesh replaces the reference it is handed, so it is given a BaseMesh variable
        ' and the cube keeps its own mesh.
        Dim tessellated As BaseMesh = cube
        TessellateMesh(tessellated, 2)
        Assert.NotSame(cube, tessellated)
        ' For this cube the new mesh has the same indices and the same vertices as the original.
        Assert.Equal(Indices(cube), Indices(tessellated))
        Assert.Equal(Vectors(cube), Vectors(tessellated))

        ' Without alpha CColor gives 255; 0.5 gives 128; and the Color overload with 0.25 gives
        ' 0.25 * 255 = 63.75, which becomes 64.
        Assert.Equal(Color.FromArgb(255, 51, 102, 153), CColor(0.2F, 0.4F, 0.6F))
        Assert.Equal(Color.FromArgb(128, 51, 102, 153), CColor(0.2F, 0.4F, 0.6F, 0.5F))
        Assert.Equal(Color.FromArgb(64, Color.Orange), CColor(Color.Orange, 0.25F))
    End Sub

    <Fact>
    Public Sub DoughnutCubePlaneAndPlotCountsAndBoxes()
        ' 16 vertices form a 4 by 4 grid, with two triangles per grid cell: 32. The box reaches 2
        ' + 0.5 on X and Z and 0.5 on Y.
        Dim ring As Mesh = CreateDoughnut(Dev, 4, 4, 2, 0.5F)
        Counts(ring, 16, 32)
        BoxIs(ring, V(-2.5F, -0.5F, -2.5F), V(2.5F, 0.5F, 2.5F))
        ' 24 vertices means four for each of the cube's six sides, with two triangles a side.
        Counts(CreateCube(Dev, 2, 4, 6), 24, 12)
        ' The single-size overload makes a centred cube with edge 3.
        BoxIs(CreateCube(Dev, 3), V(-1.5F, -1.5F, -1.5F), V(1.5F, 1.5F, 1.5F))

        ' The second plane is given no device and True; it comes out with a copy of each corner
        ' and triangle for the other side.
        Dim one As Mesh = CreatePlane(Dev, Square), two As Mesh = CreatePlane(Nothing, Square, True)
        Counts(one, 4, 2) : Counts(two, 8, 4)
        ' Square's winding makes every normal of the one-sided plane +Y.
        Assert.All(Vectors(one, 12), Sub(n) Same(V(0, 1, 0), n))
        ' Only the four added vertices face -Y.
        Assert.All(Vectors(two, 12).Skip(4), Sub(n) Same(V(0, -1, 0), n))
        Assert.Same(D3DDevice, two.Device)

        ' a 3 x 2 grid of heights: two cells of two triangles on each side
        Dim heights(2, 1) As Single
        ' The only raised point is heights(1, 1), the middle of the second row.
        heights(1, 1) = 3
        ' Flat shading gives each of the 4 grid cells its own 4 vertices: 16 vertices. The box
        ' shows the grid shifted by one unit on X and Z compared with the 0, 0 call below.
        Dim flat As Mesh = CreatePlot(Dev, heights, 1, 1)
        Counts(flat, 16, 8)
        BoxIs(flat, V(-1, 0, -1), V(1, 3, 0))
        Dim smooth As Mesh = CreatePlot(Dev, heights, 0, 0, True, True)
        ' Shared vertices leave one per grid point: 3 * 2 = 6.
        Counts(smooth, 6, 4)
        ' With 0, 0 the vertex for heights(1, 1) sits at (1, 3, 1) and is fifth in the buffer: the
        ' first index runs fastest, 1 * 3 + 1 = 4.
        Same(V(1, 3, 1), Vectors(smooth)(4))
    End Sub

    <Fact>
    Public Sub SphereOverloadsAndHemispheres()
        ' With 8 and radius 2, the mesh has 40 vertices and 64 faces, and the box is the radius on
        ' every axis.
        Dim ball As Mesh = CreateSphere(Dev, 8, 2)
        Counts(ball, 40, 64)
        BoxIs(ball, V(-2, -2, -2), V(2, 2, 2))
        ' Three radii, 1, 2 and 3, stretch the sphere per axis. The result is cast to Mesh for the
        ' helpers used below.
        Dim egg As Mesh = CType(CreateSphere(Dev, 8, 1, 2, 3), Mesh)
        BoxIs(egg, V(-1, -2, -3), V(1, 2, 3))
        ' normals are computed after the stretch: at 45 degrees from the pole they lean to X
        Dim n As Vector3 = Vectors(egg, 12)(8)
        Assert.True(n.X > 1.5 * n.Y, "normal " & n.X & ", " & n.Y)
        ' A span of PI / 2 keeps the upper half: y runs 0 to 2, with 24 vertices and half of the
        ' 64 faces.
        Dim top As Mesh = CreateSphere(Dev, 8, 2, CSng(Math.PI / 2))
        Counts(top, 24, 32)
        BoxIs(top, V(-2, 0, -2), V(2, 2, 2))
        ' A negative span keeps the lower half instead, so the box tops out at y = 0.
        BoxIs(CreateSphere(Dev, 8, 1, 2, 3, CSng(-Math.PI / 2)), V(-1, -2, -3), V(1, 0, 3))
        ' a span of the whole PI (rounded up as a Single) is the whole sphere
        Counts(CreateSphere(Dev, 8, 2, CSng(Math.PI)), 40, 64)
    End Sub

    <Fact>
    Public Sub FlatRotatorDoublesRingVerticesThatRotatorShares()
        ' The profile is three points as triples (1, 0 and -1 on Y), turned in 6 slices: 6 * 3 =
        ' 18 vertices, and two bands of 6 * 2 triangles each, 24.
        Dim smooth As Mesh = CreateRotator(Dev, 6, 0, 1, 1, 1.5F, 0, 1, 0, -1, 1)
        Counts(smooth, 18, 24)
        ' With 6 slices the corners sit every 60 degrees, so the middle ring reaches 1.5 on X but
        ' only 1.5 * sin 60° ≈ 1.299 on Z.
        Dim z As Single = 1.5F * CSng(Math.Sin(Math.PI / 3))
        BoxIs(smooth, V(-1.5F, -1, -z), V(1.5F, 1, z))
        Dim flat As Mesh = CreateFlatRotator(Dev, 6, {V(0, 1, 1), V(1.5F, 0, 1), V(0, -1, 1)})
        Counts(flat, 36, 24)
        ' The flat version holds each smooth vertex twice in a row, in the same order.
        Assert.Equal(Vectors(smooth).SelectMany(Function(p) {p, p}), Vectors(flat))
    End Sub

    <Fact>
    Public Sub PrismIsFlatCylinderSmoothRadiusZeroIsAnApexWithoutCapAndBands()
        ' 8 side quads and two caps of 8 corners
        Dim prism As Mesh = CreatePrism(Dev, 8, 1, 2, 2)
        ' Arguments, as the boxes and bands below show: top radius, bottom radius, height, centred
        ' on y = 0. Each of the 8 sides has its own 4 vertices and each cap 8. There are 16 side
        ' triangles and 6 triangles per cap.
        Counts(prism, 8 * 4 + 16, 16 + 12)
        BoxIs(prism, V(-2, -1, -2), V(2, 1, 2))
        ' The cylinder's sides share two rings of 8 vertices, but the caps still have their own
        ' 16.
        Counts(CreateCylinder(Dev, 8, 1, 2, 2), 16 + 16, 16 + 12)
        ' A top radius of 0 drops that cap (8 vertices, 6 triangles) but keeps every side quad.
        Counts(CreatePrism(Dev, 8, 0, 1, 2), 8 * 4 + 8, 16 + 6)
        Dim cone As Mesh = CreateCylinder(Dev, 8, 1, 0, 2)
        Counts(cone, 16 + 8, 16 + 6)
        ' The second ring has collapsed to the apex at the bottom, y = -1.
        Assert.All(Vectors(cone).Skip(8).Take(8), Sub(p) Same(V(0, -1, 0), p))
        ' two bands: rings of radius 1, 1.5 and 2 at y = 1, 0 and -1
        Dim bands As Mesh = CreateCylinder(Dev, 8, 1, 2, 2, 2)
        ' Two bands need three rings, 3 * 8 = 24 vertices, and 2 * 16 side triangles.
        Counts(bands, 24 + 16, 32 + 12)
        Dim rings() As Vector3 = Vectors(bands).Take(24).ToArray()
        Assert.Equal({1.0F, 0, -1}, rings.Select(Function(p) p.Y).Distinct())
        ' The radius runs linearly from 1 at the top to 2 at the bottom: at y = 0 it is 1.5 - 0 =
        ' 1.5.
        Assert.All(rings, Sub(p) Near(1.5 - 0.5 * p.Y, Math.Sqrt(p.X * p.X + p.Z * p.Z)))
    End Sub

    <Fact>
    Public Sub CurvedAndPolygonColumnsCountsAndBoxes()
        Dim column As Mesh = CreatePolygonColumn(Dev, Diamond, 2)
        ' The four diamond sides have 4 vertices each, and the two caps 4 each. There are 8 side
        ' triangles and 2 per cap.
        Counts(column, 4 * 4 + 8, 8 + 4)
        ' The diamond reaches 1 on X and Z, and height 2 is centred on y = 0.
        BoxIs(column, V(-1, -1, -1), V(1, 1, 1))
        ' a closing point that repeats the first is dropped
        Counts(CreatePolygonColumn(Dev, Diamond.Concat({1.0F, 0}).ToArray(), 2), 24, 12)
        ' With an apex point, each side is a triangle of its own 3 vertices, and one cap of 4
        ' remains.
        Dim pyramid As Mesh = CreatePolygonColumn(Dev, Diamond, V(0, 0, 0), 2)
        Counts(pyramid, 4 * 3 + 4, 4 + 2)
        BoxIs(pyramid, V(-1, -1, -1), V(1, 1, 1))
        ' 8 spline points: side quads on shared vertices, caps of their own
        Dim curved As Mesh = CreateCurvedColumn(Dev, 8, Diamond, 2)
        ' Eight spline points make two shared rings (16 vertices), and the caps have 16 more.
        ' There are 16 side triangles and 6 per cap.
        Counts(curved, 16 + 16, 16 + 12)
        ' Vertices alternate top and bottom for each spline point, starting at the diamond's first
        ' point (1, 0).
        Same(V(1, 1, 0), Vectors(curved)(0)) : Same(V(1, -1, 0), Vectors(curved)(1))
        Dim cone As Mesh = CreateCurvedColumn(Dev, 8, DiamondPoints(), V(0, 0, 0), 2)
        Counts(cone, 16 + 8, 8 + 6)
        ' Each ring point is paired with the apex given as (0, 0, 0), which lands at the bottom, y
        ' = -1.
        Same(V(0, -1, 0), Vectors(cone)(1))
    End Sub

    <Fact>
    Public Sub SplinesAndFindInterpolationIndex()
        Dim y() As Single = {1, 3, 2, 5, 4}
        ' With 5 nodes and 9 samples the nodes fall on every second sample: (9 - 1) / (5 - 1) = 2.
        Dim s() As Single = Spline(y, 9)
        Assert.Equal(9, s.Length)
        For k As Integer = 0 To 4
            Near(y(k), s(2 * k))
        Next k
        Dim closed() As Vector3 = SplineClosed(Square, 8)
        Assert.Equal(8, closed.Length)
        ' The closed spline starts exactly on the first point.
        Assert.Equal(Square(0), closed(0))
        ' A closing point that repeats the first changes nothing.
        Assert.Equal(closed, SplineClosed(Square.Concat({Square(0)}).ToArray(), 8))
        Dim x() As Single = {0, 1, 2, 3}
        ' The last node acts as the period: 4.5 wraps to 1.5, between nodes 1 and 2, and -0.5
        ' wraps to 2.5, giving index 2.
        Assert.Equal({1, 0, 2, 2}, {4.5F, 3, -0.5F, 0}.Select(Function(t) FindInterpolationIndex(x, t)))
    End Sub

    <Fact>
    Public Sub SimpleFrameHierarchyAndMotion()
        Dim root As New SimpleFrame, a As SimpleFrame = root.CreateChild("a"), b As SimpleFrame = root.CreateChild("b")
        Dim c As SimpleFrame = a.CreateChild("c")
        ' A name lookup from the root reaches the grandchild c, and c's Parent is the frame that
        ' created it.
        Assert.Same(c, root("c")) : Assert.Same(a, c.Parent)
        ' A numeric index selects children in creation order; one past the end gives Nothing.
        Assert.Same(a, root(0)) : Assert.Same(b, root(1)) : Assert.Null(root(2))
        ' AddMesh returns the new mesh's index.
        Assert.Equal(0, b.AddMesh(CreateCube(Dev, 1), "first"))
        Assert.Equal(1, b.AddMesh(CreatePlane(Dev, Square), Color.Red, "second"))
        ' The same mesh can be added again and gets its own index.
        Assert.Equal(2, b.AddMesh(b.Meshes(0)))
        ' GetIndex finds a mesh by its name, and the Color overload sets that mesh's material
        ' diffuse.
        Assert.Equal(1, b.GetIndex("second")) : Assert.Equal(Color.Red, b.Materials(1).Diffuse)

        ' c: scaled 2 along X, facing +X, a quarter turn a tick about Y, moving +X from (0, 0, 5),
        ' under a at (10, 0, 0)
        a.SetPosition(10, 0, 0)
        ' The orientation arguments give the facing (1, 0, 0) and the up (0, 1, 0).
        c.Scaling = V(2, 1, 1) : c.SetOrientation(1, 0, 0, 0, 1, 0) : c.SetRotation(0, 1, 0, CSng(Math.PI / 2))
        c.SetPosition(0, 0, 5) : c.SetVelocity(1, 0, 0)
        ' At tick 1, c's position (0, 0, 5) plus velocity (1, 0, 0) gives (1, 0, 5); a's (10, 0,
        ' 0) then gives (11, 0, 5).
        Dim m As Matrix = c.TransformMatrixFromRoot(1)
        Same(V(11, 0, 5), Vector3.TransformCoordinate(V(0, 0, 0), m))
        ' One unit along c's local Z ends up one unit toward -Z once the facing and the quarter
        ' turn apply.
        Same(V(11, 0, 4), Vector3.TransformCoordinate(V(0, 0, 1), m))
        ' Local X is scaled by 2 before turning, so one unit becomes two units toward -X: 11 - 2 =
        ' 9.
        Same(V(9, 0, 5), Vector3.TransformCoordinate(V(1, 0, 0), m))
        ' c is the last frame drawn, after a's sibling b
        Assert.Equal(2 * b.Meshes(0).NumberFaces + b.Meshes(1).NumberFaces, Rendered(root, , 1))
        ' Without shadow, World is set for c too, though c has no meshes.
        Same(m, Dev.Transform.World)
    End Sub

    <Fact>
    Public Sub SimpleFrameRendersWithAndWithoutShadowAndSkipsDisabledFrames()
        ' a frame made with New, at its own position and facing as it was made
        Dim root As New SimpleFrame, cube As Mesh = CreateCube(Dev, 1)
        root.SetPosition(1, 2, 3)
        root.AddMesh(cube) : root.AddMesh(cube)
        Dim faces As Integer = 2 * cube.NumberFaces
        Assert.Equal(faces, Rendered(root))
        ' A new frame adds no rotation or scale, so its World is just the translation.
        Same(Matrix.Translation(V(1, 2, 3)), Dev.Transform.World)

        ' The light goes to index 0 and light 1 is turned off, so the check below can show both
        ' states kept.
        SetDirectionalLight(1, 1, 1, 0, -1, 0, 0)
        Dev.Lights(1).Enabled = False
        SetAmbientLight(Color.Navy)
        ' Passing the shadow plane alone adds no draws while ShadowEnable is off.
        Assert.Equal(faces, Rendered(root, True))
        root.ShadowEnable = True
        root.ShadowColor = Color.DimGray
        ' With ShadowEnable each mesh is drawn once more for its shadow, doubling the count.
        Assert.Equal(2 * faces, Rendered(root, True))
        ' The shadow pass leaves the lights, the ambient colour and World as they were before it.
        Assert.True(Dev.Lights(0).Enabled) : Assert.False(Dev.Lights(1).Enabled)
        Assert.Equal(Color.Navy, Dev.RenderState.Ambient)
        Same(Matrix.Translation(V(1, 2, 3)), Dev.Transform.World)

        ' a disabled frame skips itself and its children, but not its later siblings
        Dim before As SimpleFrame = root.CreateChild(), off As SimpleFrame = root.CreateChild()
        ' There are four frames: two named ones, a third child made inline, and a child of off,
        ' each with one cube.
        For Each f As SimpleFrame In {before, off, root.CreateChild(), off.CreateChild()}
            f.AddMesh(cube)
        Next f
        root.ShadowEnable = False
        off.Disabled = True
        ' The root's two cubes, plus before and the unnamed child; off and its child add nothing.
        Assert.Equal(faces + 2 * cube.NumberFaces, Rendered(root))
        ' The shadow request changes nothing here, since ShadowEnable was turned off again.
        Assert.Equal(faces + 2 * cube.NumberFaces, Rendered(root, True))
    End Sub

    <Fact>
    Public Sub MeshBuilderVertexPropertyAndClear()
        Dim builder As New SimpleMeshBuilder
        builder.AddVertex(1, 2, 3) : builder.AddVertex(4, 5, 6) : builder.AddVertex(7, 8, 9)
        ' The default property reads a vertex's position, and setting it replaces that vertex in
        ' place.
        Assert.Equal(V(4, 5, 6), builder(1))
        builder(1) = V(0, -1, 0)
        Assert.Equal({V(1, 2, 3), V(0, -1, 0), V(7, 8, 9)}, {builder(0), builder(1), builder(2)})
        builder.AddTriangleList(0, 1, 2)
        ' Clear drops the triangle as well as the vertices: the mesh below has only the 3 vertices
        ' and 1 face added afterwards.
        builder.Clear()
        Assert.Equal(0, builder.VertexCount)
        builder.AddVertex(6, 6, 6) : builder.AddVertex(6, 7, 6) : builder.AddVertex(7, 6, 6)
        Assert.Equal(V(6, 6, 6), builder(0))
        builder.AddTriangleList(0, 1, 2)
        Counts(builder.GenerateMesh(Dev), 3, 1)
    End Sub

    ' ---- B: the rules these rest on ----

    <Fact>
    Public Sub MeshBuilderSharesWithinACallInCallwiseNeverInDifferentiateAlwaysInNone()
        ' The stock is Square's four corners plus a raised point (0.5, 1, 0.5) at index 4.
        Dim stock() As Vector3 = Square.Concat({V(0.5F, 1, 0.5F)}).ToArray()
        ' fan 0 1 2 3, strip 0 1 4 2 3, list 3 4 0, as triangles of stock indices
        Dim triangles() As Integer = {0, 1, 2, 0, 2, 3, 0, 1, 4, 2, 4, 1, 4, 2, 3, 3, 4, 0}
        ' for each mode: the stock vertex of each mesh vertex, and the mesh's indices
        Dim expected As New Dictionary(Of Mode, Integer()()) From {
            {Mode.Callwise, {New Integer() {0, 1, 2, 3, 0, 1, 4, 2, 3, 3, 4, 0},
                New Integer() {0, 1, 2, 0, 2, 3, 4, 5, 6, 7, 6, 5, 6, 7, 8, 9, 10, 11}}},
            {Mode.Differentiate, {triangles, Enumerable.Range(0, 18).ToArray()}},
            {Mode.None, {Enumerable.Range(0, 5).ToArray(), triangles}}}
        For Each how As Mode In expected.Keys
            Dim b As New SimpleMeshBuilder With {.VertexDifferentiation = how}
            For Each p As Vector3 In stock
                b.AddVertex(p)
            Next p
            ' The strip's second triangle appears as 2 4 1, its order flipped so it keeps the same
            ' facing as the first.
            b.AddTriangleFan(0, 1, 2, 3) : b.AddTriangleStrip(0, 1, 4, 2, 3) : b.AddTriangleList(3, 4, 0)
            Dim m As Mesh = b.GenerateMesh(Dev)
            ' Callwise gives each call fresh copies (4 + 5 + 3 = 12 vertices). Differentiate gives
            ' each of the 18 corners its own vertex. None keeps the 5 stock vertices.
            Assert.Equal(expected(how)(0).Select(Function(k) stock(k)), Vectors(m))
            Assert.Equal(expected(how)(1), Indices(m))
        Next how
    End Sub

    <Fact>
    Public Sub CombineMeshShiftsTheSecondMeshsIndicesKeepsAttributesAndSortsBySubset()
        Dim first As Mesh = CreatePlane(Dev, {V(0, 0, 0), V(0, 0, 1), V(1, 0, 0)}), second As Mesh = CreateCube(Dev, 1)
        SetAttributeID(first, 1) : SetAttributeID(second, 0)
        Dim both As Mesh = CombineMesh(first, second)
        ' The second mesh's indices move up by the first mesh's 3 vertices.
        Dim shifted() As Integer = Indices(second).Select(Function(k) k + 3).ToArray()
        Assert.Equal(Indices(first).Concat(shifted), Indices(both))
        Assert.Equal(Vectors(first).Concat(Vectors(second)), Vectors(both))
        ' Offset 12 reads the normals, which are appended in the same order as the positions.
        Assert.Equal(Vectors(first, 12).Concat(Vectors(second, 12)), Vectors(both, 12))
        Dim n1 As Integer = first.NumberFaces, n2 As Integer = second.NumberFaces
        ' Before sorting, the attribute buffer lists the first mesh's faces, all 1, then the
        ' cube's, all 0.
        Assert.Equal(Enumerable.Repeat(1, n1).Concat(Enumerable.Repeat(0, n2)), both.LockAttributeBufferArray(LockFlags.None))
        ' the attribute table puts subset 0 (the cube's faces) first
        GenerateAttributeTable(both)
        ' After the table is built, the faces are regrouped by subset, so the cube's shifted
        ' indices come first.
        Assert.Equal(shifted.Concat(Indices(first)), Indices(both))
        Assert.Equal(Enumerable.Repeat(0, n2).Concat(Enumerable.Repeat(1, n1)), both.LockAttributeBufferArray(LockFlags.None))
    End Sub

    <Fact>
    Public Sub SplineRules()
        ' the natural spline through (0, 0), (1, 1), (2, 0) is -t^3 / 2 + 3t / 2 on [0, 1], mirrored
        ' on [1, 2]; the samples run from the first node to the last; straight data stays straight
        Dim s() As Single = Spline({0, 1, 0}, 5), line() As Single = Spline({0, 2, 4, 6}, 7)
        ' At t = 0.5: -0.125 / 2 + 0.75 = 0.6875; at t = 1: -0.5 + 1.5 = 1.
        Dim natural() As Double = {0, 0.6875, 1, 0.6875, 0}
        ' Four evenly spaced nodes in 7 samples put a sample at every half step, so sample k holds
        ' the value k.
        For k As Integer = 0 To 6
            If k < 5 Then Near(natural(k), s(k))
            Near(k, line(k))
        Next k
        ' the closed spline runs by chord length: the square's corners fall on every second
        ' sample, and the samples between bulge outward alike on every side
        Dim closed() As Vector3 = SplineClosed(Square, 8)
        ' Sample 0 was already checked to be Square(0); corners 1 to 3 land on samples 2, 4 and 6.
        For k As Integer = 1 To 3
            Same(Square(k), closed(2 * k))
        Next k
        ' Sample 1 lies between (0, 0, 0) and (0, 0, 1), so a negative X there means it sits
        ' outside the square.
        Dim bulge As Single = -closed(1).X
        Assert.True(bulge > 0.01)
        Same(V(-bulge, 0, 0.5F), closed(1)) : Same(V(0.5F, 0, 1 + bulge), closed(3))
        Same(V(1 + bulge, 0, 0.5F), closed(5)) : Same(V(0.5F, 0, -bulge), closed(7))
        ' unevenly spaced nodes, the last one being the period
        Dim x() As Single = {0, 0.5, 2, 4}
        ' Period 4: 5 wraps to 1, which falls between 0.5 and 2 (index 1), and -1 wraps to 3,
        ' which falls between 2 and 4 (index 2).
        Assert.Equal({0, 1, 2, 1, 2}, {0.25F, 1, 3.9F, 5, -1}.Select(Function(t) FindInterpolationIndex(x, t)))
    End Sub

    <Fact>
    Public Sub SimpleFrameRenderChainsEachFrameOnItsParentsMatrixOfTheSamePass()
        Dim root As New SimpleFrame, a As SimpleFrame = root.CreateChild(), b As SimpleFrame = root.CreateChild()
        Dim c As SimpleFrame = a.CreateChild()
        ' Every frame gets rotation, orientation, velocity, scaling or an up vector, so any factor
        ' dropped from the chain would show.
        root.SetRotation(0, 1, 0, 0.5F) : root.SetPosition(1, 0, 0)
        a.SetOrientationByRotation(1, 1, 0, 0.3F) : a.SetVelocity(0, 0, 2) : a.Scaling = V(2, 2, 2)
        b.SetPosition(50, 50, 50)
        c.SetRotation(1, 0, 0, 1) : c.SetPosition(0, 3, 0) : c.OrientationUp = V(1, 1, 0)
        ' the shadow pass sets World only for frames with meshes
        c.AddMesh(CreateCube(Dev, 1))
        ' Each frame's own matrix multiplies first and its parent's after, as Direct3D applies
        ' row-vector matrices.
        Dim chain As Matrix = c.TransformMatrix(0.7F) * a.TransformMatrix(0.7F) * root.TransformMatrix(0.7F)
        Same(chain, c.TransformMatrixFromRoot(0.7F))
        ' Rendering at the same tick 0.7 must leave World as c's chained matrix.
        Rendered(root, , 0.7F)
        Same(chain, Dev.Transform.World)
        ' a matrix set on a frame replaces its motion, for it and its children
        a.TransformationMatrix = Matrix.Translation(V(0, 0, 9))
        ' This time it is the shadow pass that sets World, and it still does so for c, the frame
        ' with a mesh.
        Rendered(root, True, 0.7F)
        ' a's part becomes the fixed translation, ignoring its velocity, scaling and tick, while
        ' c's own and the root's parts stay.
        Same(c.TransformMatrix(0.7F) * Matrix.Translation(V(0, 0, 9)) * root.TransformMatrix(0.7F), Dev.Transform.World)
    End Sub

    <Fact>
    Public Sub RotatorProfileRulesAndFlatVersusSmoothNormals()
        ' an inner point with Z = 0 is doubled: the rings above and below keep their own normals
        Dim sharp As Mesh = CreateRotator(Dev, 4, 0, 1, 1, 1, 0, 0, 0, -1, 1)
        ' Only the middle point's third value differs between the two. The round mesh has 3 rings
        ' * 4 = 12 vertices and 16 triangles. The doubled ring in the sharp one adds 4 vertices
        ' and a third band of 8 triangles.
        Dim round As Mesh = CreateRotator(Dev, 4, 0, 1, 1, 1, 0, 1, 0, -1, 1)
        Counts(sharp, 16, 24) : Counts(round, 12, 16)
        ' Vertex 4 is the first copy of the middle ring, tilted up like the upper cone, and vertex
        ' 8 is the second copy, tilted down.
        Assert.InRange(Vectors(sharp, 12)(4).Y, 0.5F, 1) : Assert.InRange(Vectors(sharp, 12)(8).Y, -1, -0.5F)
        ' A shared middle ring averages the two cones into a roughly level normal.
        Assert.InRange(Vectors(round, 12)(4).Y, -0.4F, 0.4F)
        ' a last point with X < 0, or repeating the first with Z <> 0, is dropped and a bar closes
        ' the profile from the last ring back to the first
        Dim ring As Mesh = CreateRotator(Dev, 6, 1, 1, 1, 2, 0, 1, 1, -1, 1, 1, 1, 1)
        ' Three points remain after the repeated fourth one is dropped: 3 * 6 = 18 vertices. Three
        ' segments, including the closing bar, give 3 * 12 = 36 triangles.
        Counts(ring, 18, 36)
        ' Faces 0 to 23 are the two ordinary bands, so index 72 = 3 * 24 starts the bar, which
        ' joins the last ring (12, 13) to the first (0, 1).
        Assert.Equal({12, 13, 1, 1, 0, 12}, Indices(ring).Skip(72).Take(6))
        ' A last point with negative X, (-1, 0, 1), is dropped the same way and gives identical
        ' indices.
        Assert.Equal(Indices(ring), Indices(CreateRotator(Dev, 6, 1, 1, 1, 2, 0, 1, 1, -1, 1, -1, 0, 1)))
        ' around the axis (4 slices: quads face 45 degrees off the corner at X) the flat kinds keep
        ' each quad's own normal, the smooth kinds average the quads at a corner
        Dim quarter As Vector3 = V(0.7071F, 0, 0.7071F)
        ' The straight side (1, 1) to (1, -1) turned in 4 slices gives quads between corners at 0
        ' and 90 degrees, so each faces 45 degrees.
        Same(quarter, Vectors(CreateFlatRotator(Dev, 4, 1, 1, 1, 1, -1, 1), 12)(1))
        Same(quarter, Vectors(CreatePrism(Dev, 4, 1, 1, 2), 12)(0))
        ' The corner on +X touches quads facing +45 and -45 degrees, whose average has almost no
        ' Z.
        Assert.InRange(Vectors(CreateRotator(Dev, 4, 1, 1, 1, 1, -1, 1), 12)(0).Z, -0.4F, 0.4F)
        Assert.InRange(Vectors(CreateCylinder(Dev, 4, 1, 1, 2), 12)(0).Z, -0.4F, 0.4F)
    End Sub

    <Fact>
    Public Sub ClosedSolidsAreWoundOutward()
        ' the doughnut first: its faces point away from the tube's centre circle of radius 2; the
        ' others away from the origin
        Dim solids() As Mesh = {CreateDoughnut(Dev, 32, 16, 2, 0.5F), CreateCube(Dev, 2, 3, 4), CreateSphere(Dev, 12, 1, 2, 3, 0),
            CreateRotator(Dev, 8, 0, 1, 1, 1, 0, 0, 0, -1, 1), CreateFlatRotator(Dev, 8, 0, 1, 1, 1, 0.5F, 1, 1, -0.5F, 1, 0, -1, 1),
            CreatePrism(Dev, 6, 1, 2, 2, 2), CreateCylinder(Dev, 8, 0, 1, 2), CreatePrism(Dev, 8, 1, 0, 2, 3),
            CreatePolygonColumn(Dev, Diamond, 2), CreatePolygonColumn(Dev, V(0, 0, 0), Diamond, 2), CreateCurvedColumn(Dev, 12, DiamondPoints(), 2)}
        For s As Integer = 0 To solids.Length - 1
            Dim p() As Vector3 = Vectors(solids(s)), ix() As Integer = Indices(solids(s))
            For f As Integer = 0 To ix.Length \ 3 - 1
                Dim a As Vector3 = p(ix(3 * f)), b As Vector3 = p(ix(3 * f + 1)), c As Vector3 = p(ix(3 * f + 2))
                ' For example, Square's first three corners give (0, 0, 1) × (1, 0, 1) = (0, 1,
                ' 0), its +Y front.
                Dim normal As Vector3 = Vector3.Cross(b + -a, c + -a), g As Vector3 = (1 / 3.0F) * (a + b + c)
                ' Zero-area faces, such as side quads collapsed at an apex, have no direction to
                ' check.
                If Vector3.Dot(normal, normal) < 0.000001 Then Continue For
                ' For the doughnut, the reference point is the spot on the radius-2 centre circle
                ' beneath the face: (g.X, 0, g.Z) scaled to length 2.
                Dim centre As Vector3 = If(s = 0, (2 / CSng(Math.Sqrt(g.X * g.X + g.Z * g.Z))) * V(g.X, 0, g.Z), V(0, 0, 0))
                ' The face normal must not point back toward its reference point; a dot product of
                ' exactly 0 still passes.
                Assert.True(Vector3.Dot(normal, g + -centre) >= 0, "solid " & s & ", face " & f & " faces inward")
            Next f
        Next s
    End Sub

End Class
