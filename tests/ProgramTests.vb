' One test a program: its Form1 shown, Button1 clicked, Timer1 ticked and its controls worked as a
' user does, then what the program's code built and set.

Public Class FogWoodsTest
    <Fact>
    Public Sub FogFollowsCheckBoxBeforeAndAfterButton1AndTheWoodsRender()
        Using form As FogWoods.Form1 = Show(Of FogWoods.Form1)()
            ' CheckBox1 is cleared before Button1, so the first assertion shows the state the new
            ' device starts with. Checking the box afterwards shows the box also acts on a running
            ' device, with no tick in between.
            form.CheckBox1.Checked = False
            Click(form.Button1)
            ' Show sets the program's shared D3DDevice field to Nothing, so a device read here was
            ' made by the click.
            Dim device As Device = FogWoods.VbD3d9.D3DDevice
            Assert.False(device.RenderState.FogEnable)
            form.CheckBox1.Checked = True
            Assert.True(device.RenderState.FogEnable)
            Assert.Equal(FogMode.Linear, device.RenderState.FogVertexMode)

            ' 14 x 14 ground tiles and 10 x 10 trees of a trunk and three crowns
            Dim frames As List(Of Frame) = Children(CType(Field(form, "fmRoot"), Frame))
            ' 196 tiles plus 100 trees gives 296. Children walks FrameFirstChild and FrameSibling,
            ' so only the root's direct children are counted.
            Assert.Equal(14 * 14 + 10 * 10, frames.Count)
            Assert.Equal(4, CType(frames.Last(), FogWoods.VbD3d9.SimpleFrame).Meshes.Length)
            Tick(form.Timer1)
            ' The primitives of the last finished scene must equal NumberFaces summed over every
            ' mesh of every child frame, so each mesh is drawn once in the tick.
            Assert.Equal(frames.Sum(Function(f) CType(f, FogWoods.VbD3d9.SimpleFrame).Meshes.Sum(Function(m) m.NumberFaces)), Drawn(device))
        End Using
    End Sub
End Class

Public Class VTween1Test
    <Fact>
    Public Sub TweensBetweenTwoProfilesAndCheckBoxSwitchesWireframe()
        Using form As VTween1.Form1 = Show(Of VTween1.Form1)()
            Click(form.Button1)
            Dim device As Device = VTween1.VbD3d9.D3DDevice
            ' imMesh is private, so Field reads it by reflection with NonPublic binding.
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' usage 0 holds the first profile (up to y = 4), usage 1 at byte 24 the second (y = 3)
            Assert.Equal(48, mesh.NumberBytesPerVertex)
            Near(4, Box(mesh)(1).Y)
            Near(3, Box(mesh, 24)(1).Y)
            ' This is held to 0.01 rather than Near's default tolerance of 0.0001.
            Near(2.5, Box(mesh, 24)(1).X, 0.01)

            Tick(form.Timer1)
            ' Only the range of TweenFactor is checked, not its exact value.
            Assert.Equal(VertexBlend.Tweening, device.RenderState.VertexBlend)
            Assert.InRange(device.RenderState.TweenFactor, 0, 1)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
            ' Wireframe is expected without touching CheckBox1, so the box starts checked.
            ' Clearing it must switch to solid at once, with no further tick.
            Assert.Equal(FillMode.WireFrame, device.RenderState.FillMode)
            form.CheckBox1.Checked = False
            Assert.Equal(FillMode.Solid, device.RenderState.FillMode)
        End Using
    End Sub
End Class

Public Class JewelTest
    <Fact>
    Public Sub SpecularSharpnessSwingsBetweenOneAndTen()
        Using form As Jewel.Form1 = Show(Of Jewel.Form1)()
            Click(form.Button1)
            Tick(form.Timer1)
            Dim device As Device = Jewel.VbD3d9.D3DDevice
            Dim root As Jewel.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), Jewel.VbD3d9.SimpleFrame)
            ' vSharpness is read after one tick. It must lie in 1 to 10 and equal the
            ' SpecularSharpness of the root's material named jewel.
            Dim sharpness As Single = CSng(Field(form, "vSharpness"))
            Assert.InRange(sharpness, 1, 10)
            Assert.Equal(sharpness, root.Materials(root.GetIndex("jewel")).SpecularSharpness)
            Assert.True(device.RenderState.SpecularEnable)
            ' 4 profile points, the two inner ones doubled: 5 bars of 12 slices, 2 triangles each
            Assert.Equal(5 * 12 * 2, root.Meshes(0).NumberFaces)
            ' 5 x 12 x 2 = 120 triangles, and the scene draws all of them once.
            Assert.Equal(root.Meshes(0).NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class VBlendTest
    <Fact>
    Public Sub BlendWeightsRunAlongTheCylinderAndCheckBoxesBendIt()
        Using form As VBlend.Form1 = Show(Of VBlend.Form1)()
            Click(form.Button1)
            Dim device As Device = VBlend.VbD3d9.D3DDevice
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' In the stub's VertexLayout.FromFormat this puts the position at 0, the blend weight
            ' at 12 and the normal at 16, for 28 bytes a vertex.
            Assert.Equal(VertexFormats.PositionBlend1 Or VertexFormats.Normal, mesh.VertexFormat)
            ' the weight after each position runs from 0 at z = -4 to 1 at z = 4
            Dim gs As GraphicsStream = mesh.LockVertexBuffer(LockFlags.None)
            For n As Integer = 0 To mesh.NumberVertices - 1
                ' Each read starts at the vertex's own beginning, n times the stride. It takes the
                ' 12-byte position, then the Single right after it.
                gs.Seek(n * mesh.NumberBytesPerVertex, IO.SeekOrigin.Begin)
                Dim p As Vector3 = CType(gs.Read(GetType(Vector3)), Vector3)
                ' The expected weight (z + 4) / 8 maps z = -4 to 0, z = 0 to 0.5 and z = 4 to 1.
                Near((p.Z + 4) / 8, CSng(gs.Read(GetType(Single))))
            Next n
            mesh.UnlockVertexBuffer()

            Tick(form.Timer1)
            ' With both boxes checked after the click, a tick leaves neither World nor World1 as
            ' identity. These are the two matrices the single weight blends between.
            Assert.False(device.Transform.World = Matrix.Identity)
            Assert.False(device.Transform.World1 = Matrix.Identity)
            form.CheckBox1.Checked = False
            form.CheckBox2.Checked = False
            Tick(form.Timer1)
            Assert.True(device.Transform.World = Matrix.Identity)
            Assert.True(device.Transform.World1 = Matrix.Identity)
            ' OneWeights means one stored weight per vertex; the second matrix takes one minus it.
            Assert.Equal(VertexBlend.OneWeights, device.RenderState.VertexBlend)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class Hello2Test
    <Fact>
    Public Sub TexturedSphereIsSavedAsHelloX()
        Using form As Hello2.Form1 = Show(Of Hello2.Form1)()
            Dim file As String = IO.Path.Combine(Application.StartupPath, "hello.x")
            ' Deleting the old file first means the file read below was written by this click.
            ' File.Delete does not throw when the file is absent.
            IO.File.Delete(file)
            Click(form.Button1)
            Dim device As Device = Hello2.VbD3d9.D3DDevice
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' Picture is the stub Texture's bitmap, here 16 pixels wide.
            Assert.Equal(16, CType(device.GetTexture(0), Texture).Picture.Width)

            ' 18 rings of 37 vertices, 17 * 36 quads
            Dim materials() As ExtendedMaterial = Nothing
            ' materials is filled through the ByRef argument; 0 is passed as the mesh flags.
            Dim saved As Mesh = Mesh.FromFile(file, 0, device, materials)
            ' 37 vertices give 36 quads round each ring, and 18 rings give 17 bands between them.
            ' That makes 17 x 36 x 2 = 1224 triangles.
            Assert.Equal(18 * 37, saved.NumberVertices)
            Assert.Equal(17 * 36 * 2, saved.NumberFaces)
            Assert.Equal(CustomVertex.PositionNormalTextured.Format, saved.VertexFormat)
            ' Box compares only the smallest and largest positions. So this checks that the saved
            ' file keeps the mesh's extent exactly, not each vertex.
            Assert.Equal(Box(mesh), Box(saved))

            Tick(form.Timer1)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class RedTopTest
    <Fact>
    Public Sub TheTopCastsItsShadowOnTheTexturedFloor()
        Using form As RedTop.Form1 = Show(Of RedTop.Form1)()
            Click(form.Button1)
            Tick(form.Timer1)
            Dim device As Device = RedTop.VbD3d9.D3DDevice
            Dim root As RedTop.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), RedTop.VbD3d9.SimpleFrame)
            ' root(0) goes through SimpleFrame's default property to the first child, the top.
            Dim cone As RedTop.VbD3d9.SimpleFrame = root(0)
            ' In the count below, with floor F faces and the top's meshes C1 and C2, the expected
            ' count is F + 2(C1 + C2). Without the shadow pass it would be F + C1 + C2.
            Assert.True(cone.ShadowEnable)
            Assert.IsType(Of Texture)(device.GetTexture(0))
            ' the floor once, the two lathes of the top twice: shadow, then the top itself
            Assert.Equal(root.Meshes(0).NumberFaces + 2 * cone.Meshes.Sum(Function(m) m.NumberFaces), Drawn(device))
            Assert.True(device.Lights(0).Enabled)
        End Using
    End Sub
End Class

Public Class Volume1Test
    <Fact>
    Public Sub SphereTakesItsCoordinatesInTheVolumeTexture()
        Using form As Volume1.Form1 = Show(Of Volume1.Form1)()
            Click(form.Button1)
            Dim device As Device = Volume1.VbD3d9.D3DDevice
            ' texel (i1, i2, i3) is red i1 / 3, green (3 - i3) / 3, blue i3 / 3
            Dim texels() As Byte = CType(device.GetTexture(0), VolumeTexture).Texels
            ' The volume is 4 x 4 x 4 = 64 texels. Texel 0 (0, 0, 0) has red 0, green 1 and blue
            ' 0, which is Lime. Texel 63 (3, 3, 3) has red 1, green 0 and blue 1, which is
            ' Magenta. ToInt32 reads the bytes in the same order that ToArgb packs them.
            Assert.Equal(Color.Lime.ToArgb(), BitConverter.ToInt32(texels, 0))
            Assert.Equal(Color.Magenta.ToArgb(), BitConverter.ToInt32(texels, 63 * 4))
            ' the third texture coordinate spans the sphere's bounding box as 0 to 1
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' 36 bytes: position and normal (24), then three floats of texture coordinate from
            ' byte 24.
            Assert.Equal(36, mesh.NumberBytesPerVertex)
            Assert.Equal(New Vector3(0, 0, 0), Box(mesh, 24)(0))
            Assert.Equal(New Vector3(1, 1, 1), Box(mesh, 24)(1))

            Tick(form.Timer1)
            ' The filter is Point before CheckBox1 is checked and Linear after. Each value is read
            ' after a tick.
            Assert.Equal(TextureFilter.Point, device.SamplerState(0).MagFilter)
            form.CheckBox1.Checked = True
            Tick(form.Timer1)
            Assert.Equal(TextureFilter.Linear, device.SamplerState(0).MagFilter)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class Dice2Test
    <Fact>
    Public Sub CubeModulatesTwoTextureStages()
        Using form As Dice2.Form1 = Show(Of Dice2.Form1)()
            Click(form.Button1)
            Dim device As Device = Dice2.VbD3d9.D3DDevice
            Assert.IsType(Of Texture)(device.GetTexture(0))
            Assert.IsType(Of Texture)(device.GetTexture(1))
            ' Stage 1 multiplies its texture by Current, the output of stage 0, so the two
            ' textures are laid over each other.
            Assert.Equal(TextureOperation.Modulate, device.TextureState(1).ColorOperation)
            Assert.Equal(TextureArgument.Current, device.TextureState(1).ColorArgument2)
            ' position, normal and two pairs of coordinates; the front face's normal points at -Z
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' 40 = 12 for the position + 12 for the normal + 2 x 8 for the coordinates.
            Assert.Equal(40, mesh.NumberBytesPerVertex)
            ' Vectors at offset 12 reads normals, and vertex 0 lies on the front face.
            Assert.Equal(New Vector3(0, 0, -1), Vectors(mesh, 12)(0))

            Tick(form.Timer1)
            Assert.Equal(TextureFilter.Linear, device.SamplerState(0).MagFilter)
            form.CheckBox1.Checked = False
            Tick(form.Timer1)
            Assert.Equal(TextureFilter.None, device.SamplerState(0).MagFilter)
            ' 12 triangles: six faces of two each.
            Assert.Equal(12, Drawn(device))
        End Using
    End Sub
End Class

Public Class Dice1Test
    <Fact>
    Public Sub DieIsTexturedAndCheckBoxSetsTheFilter()
        Using form As Dice1.Form1 = Show(Of Dice1.Form1)()
            Click(form.Button1)
            Dim device As Device = Dice1.VbD3d9.D3DDevice
            Assert.IsType(Of Texture)(device.GetTexture(0))
            ' six faces of four vertices; the normals point out of the faces at -Z and +X
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            Assert.Equal(CustomVertex.PositionNormalTextured.Format, mesh.VertexFormat)
            Assert.Equal(New Vector3(0, 0, -1), Vectors(mesh, 12)(0))
            ' With four vertices a face, vertex 4 opens the second face, whose normal points at
            ' +X.
            Assert.Equal(New Vector3(1, 0, 0), Vectors(mesh, 12)(4))

            ' Here CheckBox1 is cleared before the first tick, so the filter must follow the box
            ' from the very first frame.
            form.CheckBox1.Checked = False
            Tick(form.Timer1)
            Assert.Equal(TextureFilter.None, device.SamplerState(0).MagFilter)
            Assert.Equal(12, Drawn(device))
        End Using
    End Sub
End Class

Public Class SphereTest
    <Fact>
    Public Sub SphereAndTwoHemispheresSpinInThreeFrames()
        Using form As Sphere.Form1 = Show(Of Sphere.Form1)()
            Click(form.Button1)
            Dim frames As List(Of Frame) = Children(CType(Field(form, "fmRoot"), Frame))
            ' This takes each child frame's first mesh in child order: the whole sphere, the upper
            ' half, then the lower half.
            Dim meshes As List(Of Mesh) = frames.Select(Function(f) CType(f, Sphere.VbD3d9.SimpleFrame).Meshes(0)).ToList()
            ' radius 2: the whole sphere, the half above y = 0 and the half below
            Near(-2, Box(meshes(0))(0).Y) : Near(2, Box(meshes(0))(1).Y)
            ' The upper half spans y = 0 to 2. Its X reach of 2 below is checked to 0.01 only.
            Near(0, Box(meshes(1))(0).Y) : Near(2, Box(meshes(1))(1).Y)
            Near(-2, Box(meshes(2))(0).Y) : Near(0, Box(meshes(2))(1).Y)
            Near(2, Box(meshes(1))(1).X, 0.01)

            Tick(form.Timer1)
            Assert.Equal(meshes.Sum(Function(m) m.NumberFaces), Drawn(Sphere.VbD3d9.D3DDevice))
        End Using
    End Sub
End Class

Public Class Cylinder2Test
    <Fact>
    Public Sub FansAndAStripDrawTheCylinderFromTheVertexBuffer()
        Using form As Cylinder2.Form1 = Show(Of Cylinder2.Form1)()
            Click(form.Button1)
            ' _Timer1 is the backing field that Visual Basic generates for a WithEvents Timer1,
            ' read here by reflection.
            Tick(CType(Field(form, "_Timer1"), Timer))
            Dim device As Device = Cylinder2.VbD3d9.D3DDevice
            ' The format is read from the device, not from a mesh. For the count below: a fan or
            ' strip of v vertices gives v - 2 triangles, so 30 + 30 + 64 = 124 primitives.
            Assert.Equal(VertexFormats.Position Or VertexFormats.Normal, device.VertexFormat)
            ' two fans of 32 - 2 triangles and a strip of 2 * 32
            Assert.Equal(30 + 30 + 64, Drawn(device))
        End Using
    End Sub
End Class

Public Class VTween2Test
    <Fact>
    Public Sub SpikesGrowOutOfTheSphereAsItTweens()
        Using form As VTween2.Form1 = Show(Of VTween2.Form1)()
            Click(form.Button1)
            Dim device As Device = VTween2.VbD3d9.D3DDevice
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' a sphere of radius 2.5, and in usage 1 the spikes out to twice that
            Assert.Equal(48, mesh.NumberBytesPerVertex)
            Near(2.5, Box(mesh)(1).Y)
            ' Box at offset 24 reads the second set of positions, whose top Y is 5, twice 2.5.
            Near(5, Box(mesh, 24)(1).Y)
            ' Vertex 1 keeps Y = 2.5 in the second set, so not every vertex moves out to 5.
            Near(2.5, Vectors(mesh, 24)(1).Y)

            Tick(form.Timer1)
            Dim factor As Single = device.RenderState.TweenFactor
            Assert.InRange(factor, 0, 1)
            ' Diffuse is blue moved toward red by the same factor: 0 gives blue and 1 gives red.
            Assert.Equal(ColorOperator.Lerp(Color.Blue, Color.Red, factor), device.Material.Diffuse)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class Tree1Test
    <Fact>
    Public Sub ScrollBarSetsTheFacesOfTheProgressiveTree()
        Using form As Tree1.Form1 = Show(Of Tree1.Form1)()
            Click(form.Button1)
            Dim device As Device = Tree1.VbD3d9.D3DDevice
            ' 1093 branches of 24 faces and 26 vertices, centred on Z
            Dim tree As ProgressiveMesh = CType(Field(form, "imPMesh"), ProgressiveMesh)
            ' 1093 x 24 = 26232 faces at most and 1093 x 26 = 28418 vertices.
            Assert.Equal(1093 * 24, tree.MaxFaces)
            Assert.Equal(1093 * 26, tree.NumberVertices)
            ' The lowest Z is the negative of the highest, to within 0.001, so the tree is centred
            ' on Z.
            Near(-Box(tree)(0).Z, Box(tree)(1).Z, 0.001)
            Assert.Equal(1093, CInt(Field(form, "nCylinders")))

            ' a second click builds the tree again; while it is built no tick runs and Button1
            ' takes no click
            Dim ticking As Boolean = True
            ' BeginInvoke queues this action to run the next time messages are processed. The test
            ' needs that to happen while the second build is under way, when Timer1 must be off
            ' and the nested PerformClick must do nothing.
            form.BeginInvoke(New Action(Sub()
                                            ticking = form.Timer1.Enabled
                                            form.Button1.PerformClick()
                                        End Sub))
            Click(form.Button1)
            Assert.False(ticking)
            ' nCylinders is 1093 again, not grown by the nested click.
            Assert.Equal(1093, CInt(Field(form, "nCylinders")))
            Assert.True(form.Button1.Enabled)
            ' imPMesh is read again, since the second build may have stored a new object there.
            tree = CType(Field(form, "imPMesh"), ProgressiveMesh)

            ' At scroll value 5 the tree shows 12 of each branch's 24 faces, half of MaxFaces.
            form.HScrollBar1.Value = 5
            Tick(form.Timer1)
            Assert.Equal(1093 * 12, tree.NumberFaces)
            Assert.Equal(1093 * 12, Drawn(device))
        End Using
    End Sub
End Class

Public Class Cylinder4Test
    <Fact>
    Public Sub VertexColoursLightTheCylinder()
        Using form As Cylinder4.Form1 = Show(Of Cylinder4.Form1)()
            Click(form.Button1)
            Tick(form.Timer1)
            Dim device As Device = Cylinder4.VbD3d9.D3DDevice
            ' Diffuse and ambient colour are both taken from the vertex colour Color1, not from
            ' the material.
            Assert.Equal(ColorSource.Color1, device.RenderState.DiffuseMaterialSource)
            Assert.Equal(ColorSource.Color1, device.RenderState.AmbientMaterialSource)
            ' a red cap at z = 2, a blue one at z = -2 and a yellow side, each vertex with its colour
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            ' The typed overload returns NumberVertices structs in PositionNormalColored layout,
            ' with Color after the normal at byte 24.
            Dim vertices() As CustomVertex.PositionNormalColored = CType(mesh.LockVertexBuffer(GetType(CustomVertex.PositionNormalColored), LockFlags.None, mesh.NumberVertices), CustomVertex.PositionNormalColored())
            mesh.UnlockVertexBuffer()
            Assert.Equal(Color.Red.ToArgb(), vertices(0).Color)
            ' Vertices 0, 33 and 66 are checked as lying in the red cap, the blue cap and the
            ' side.
            Assert.Equal(Color.Blue.ToArgb(), vertices(33).Color)
            Assert.Equal(Color.Yellow.ToArgb(), vertices(66).Color)
            Assert.Equal(New Vector3(0, 0, 1), Vectors(mesh, 12)(0))
            Assert.Equal(32 * 4, Drawn(device))
        End Using
    End Sub
End Class

Public Class Planet1Test
    <Fact>
    Public Sub PlanetsCircleTheSunAndScrollBarTiltsTheSystem()
        Using form As Planet1.Form1 = Show(Of Planet1.Form1)()
            Click(form.Button1)
            Dim root As Planet1.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), Planet1.VbD3d9.SimpleFrame)
            ' Mercury, Venus and the Earth, whose frame carries the moon's two frames
            Assert.Equal(3, Children(root).Count)
            ' root(2)(0)(0) is the Earth's frame, then its first child, then that frame's first
            ' child, which holds the moon's one mesh.
            Dim moon As Planet1.VbD3d9.SimpleFrame = root(2)(0)(0)
            Assert.Equal(1, moon.Meshes.Length)

            form.HScrollBar1.Value = 5
            Tick(form.Timer1)
            ' At scroll value 5, Orientation Y and Z are both about 0.7071, the sine and cosine of
            ' 45 degrees.
            Near(Math.Sin(Math.PI / 4), root.Orientation.Y)
            Near(Math.Cos(Math.PI / 4), root.Orientation.Z)
            Dim frames() As Planet1.VbD3d9.SimpleFrame = {root, root(0), root(1), root(2), moon}
            ' The count leaves out root(2)(0), the moon's outer frame, whose meshes are not
            ' counted.
            Assert.Equal(frames.Sum(Function(f) f.Meshes(0).NumberFaces), Drawn(Planet1.VbD3d9.D3DDevice))
        End Using
    End Sub
End Class

Public Class HanoiAnimTest
    ' ddata(column, slot): slot 0 is the top disk, 0 an empty slot
    Private Shared Function Pegs(ByVal form As HanoiAnim.Form1) As Integer(,)
        ' This is read afresh on each call, so a check sees the array the form holds at that
        ' moment.
        Return CType(Field(form, "ddata"), Integer(,))
    End Function

    <Fact>
    Public Sub Button1StacksTheDisksAndATickMovesOneUntilEscEndsDirect3D()
        Using form As HanoiAnim.Form1 = Show(Of HanoiAnim.Form1)()
            Click(form.Button1)
            Dim device As Device = HanoiAnim.VbD3d9.D3DDevice
            ' Button1 sets up a device that is not windowed.
            Assert.False(device.PresentationParameters.Windowed)
            For slot As Integer = 0 To 7
                ' Peg 0 holds disks 1 to 8 from the top slot down.
                Assert.Equal(slot + 1, Pegs(form)(0, slot))
            Next slot

            Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
            ' Tick runs the handler on this thread and returns when it ends. So the stopwatch
            ' times the whole animated move, which must take at least 0.75 s and under 10.
            Tick(form.Timer1)
            ' the move is animated for its whole period, then the smallest disk lies on peg 1
            Assert.InRange(watch.Elapsed.TotalSeconds, 0.75, 10)
            Assert.Equal(1, Pegs(form)(1, 0))
            Assert.Equal(2, Pegs(form)(0, 0))
            ' Disk1 is found by name through the root frame's default property. Its
            ' TransformationMatrix is expected to be all zeros while Position is (0, -3.5, 0).
            Dim disk As HanoiAnim.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), HanoiAnim.VbD3d9.SimpleFrame)("Disk1")
            Assert.True(disk.TransformationMatrix = Matrix.Zero)
            Assert.Equal(New Vector3(0, -3.5F, 0), disk.Position)
            Assert.True(Drawn(device) > 0)

            ' OnKeyDown is protected, so it is called by reflection with a KeyEventArgs for
            ' Escape, as a key press would raise it.
            form.GetType().GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, New Object() {New KeyEventArgs(Keys.Escape)})
            Assert.False(form.Timer1.Enabled)
            Assert.True(device.Disposed)
        End Using
    End Sub

    <Fact>
    Public Sub DisksOnlyEverLieOnLargerDisks()
        Using form As HanoiAnim.Form1 = Show(Of HanoiAnim.Form1)()
            Click(form.Button1)
            For move As Integer = 1 To 7
                Tick(form.Timer1)
                Dim columns(,) As Integer = Pegs(form)
                Dim disks As New List(Of Integer)
                For column As Integer = 0 To 2
                    For slot As Integer = 0 To 7
                        ' Empty slots are skipped. A disk below slot 0 must sit under a non-empty,
                        ' smaller disk, so stacks have no gaps and grow in size downward.
                        If columns(column, slot) = 0 Then Continue For
                        disks.Add(columns(column, slot))
                        If slot > 0 Then Assert.True(columns(column, slot - 1) <> 0 AndAlso columns(column, slot - 1) < columns(column, slot))
                    Next slot
                Next column
                ' Across all pegs the disks are exactly 1 to 8, with none lost or duplicated.
                Assert.Equal(Enumerable.Range(1, 8), disks.OrderBy(Function(d) d))
            Next move
            ' seven moves carry the three smallest disks onto one peg
            Dim tops As IEnumerable(Of Integer) = Enumerable.Range(0, 3).Where(Function(c) Pegs(form)(c, 0) = 1)
            ' Single fails unless exactly one peg has disk 1 on top.
            Dim top As Integer = tops.Single()
            ' 7 = 2^3 - 1 moves, so slots 0 to 2 of that peg hold disks 1, 2 and 3.
            Assert.Equal({1, 2, 3}, {Pegs(form)(top, 0), Pegs(form)(top, 1), Pegs(form)(top, 2)})
        End Using
    End Sub
End Class

Public Class VTween3Test
    <Fact>
    Public Sub SpringTweensBetweenLongAndShort()
        Using form As VTween3.Form1 = Show(Of VTween3.Form1)()
            Click(form.Button1)
            Dim device As Device = VTween3.VbD3d9.D3DDevice
            ' the long spring reaches y = 4, the short one in usage 1 under 2
            Dim mesh As Mesh = CType(Field(form, "imMesh"), Mesh)
            Assert.Equal(48, mesh.NumberBytesPerVertex)
            ' Ranges are checked, not exact values: the long spring's top Y must lie in 3.9 to
            ' 4.2, and the short one's in 1.5 to 2.
            Assert.InRange(Box(mesh)(1).Y, 3.9F, 4.2F)
            Assert.InRange(Box(mesh, 24)(1).Y, 1.5F, 2)

            Tick(form.Timer1)
            Assert.InRange(device.RenderState.TweenFactor, 0, 1)
            Assert.Equal(VertexBlend.Tweening, device.RenderState.VertexBlend)
            Assert.Equal(mesh.NumberFaces, Drawn(device))
        End Using
    End Sub
End Class

Public Class BallCone1Test
    <Fact>
    Public Sub CheckBoxesDrawTheSphereAndTheConeSubsets()
        Using form As BallCone1.Form1 = Show(Of BallCone1.Form1)()
            Click(form.Button1)
            Dim device As Device = BallCone1.VbD3d9.D3DDevice
            ' a sphere of 32 slices and 16 stacks; a cone of 32 slices, 4 stacks and two caps
            Const sphereFaces As Integer = 32 * 15 * 2, coneFaces As Integer = 32 * 4 * 2 + 2 * 32
            ' sphereFaces = 32 x 15 x 2 = 960. coneFaces = 32 x 4 x 2 + 2 x 32 = 320, which is 64
            ' for the two caps.
            Tick(form.Timer1)
            Assert.Equal(sphereFaces + coneFaces, Drawn(device))
            ' Clearing CheckBox2 drops the cone and clearing CheckBox1 drops the sphere. Each
            ' change is checked on the next tick.
            form.CheckBox2.Checked = False
            Tick(form.Timer1)
            Assert.Equal(sphereFaces, Drawn(device))
            form.CheckBox1.Checked = False
            form.CheckBox2.Checked = True
            Tick(form.Timer1)
            Assert.Equal(coneFaces, Drawn(device))
            ' With only the cone drawn, the device's material is yellow.
            Assert.Equal(Color.Yellow, device.Material.Diffuse)
        End Using
    End Sub
End Class

Public Class FighterTest
    <Fact>
    Public Sub FighterTurnsFromOnePoseToTheNext()
        Using form As Fighter.Form1 = Show(Of Fighter.Form1)()
            Click(form.Button1)
            Dim root As Fighter.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), Fighter.VbD3d9.SimpleFrame)
            Dim plane As Fighter.VbD3d9.SimpleFrame = root("fighter")
            ' The fighter has 12 meshes, and index 7 is the canopy.
            Assert.Equal(12, plane.Meshes.Length)
            ' the canopy: half an ellipsoid of radii 1, 1 and 2, turned and moved onto the body
            Dim canopy() As Vector3 = Box(plane.Meshes(7))
            ' Only X is checked, from -1 to 1, to 0.01.
            Near(-1, canopy(0).X, 0.01) : Near(1, canopy(1).X, 0.01)

            ' One tick moves 1/100 of the way from (0, 0, 1) to (0, -1, 0), giving (0, -0.01,
            ' 0.99). The vector is not rescaled to length 1.
            Tick(form.Timer1)
            ' pose 0 faces +Z, pose 1 -Y: one tick is 1 / 100 of the way
            Near(-0.01, plane.Orientation.Y)
            Near(0.99, plane.Orientation.Z)
            Assert.Equal(plane.Meshes.Sum(Function(m) m.NumberFaces), Drawn(Fighter.VbD3d9.D3DDevice))
        End Using
    End Sub
End Class

Public Class Plot2Test
    <Fact>
    Public Sub TicksSwapInTheTwentyFramesOfTheWave()
        Using form As Plot2.Form1 = Show(Of Plot2.Form1)()
            Click(form.Button1)
            ' pd is an array whose elements each keep their vertex bytes in a field vdata, and
            ' data(n) reads frame n's bytes.
            Dim frames As Array = CType(Field(form, "pd"), Array)
            Dim data As Func(Of Integer, Byte()) = Function(n) CType(Field(frames.GetValue(n), "vdata"), Byte())
            ' Frames 0 and 1 must differ, or the comparison after the tick would prove nothing.
            Assert.NotEqual(data(0), data(1))
            ' 21 x 21 = 441 vertices of 24 bytes (position and normal) make 10584 bytes a frame.
            Dim mesh As Mesh = CType(Field(form, "fmRoot"), Plot2.VbD3d9.SimpleFrame).Meshes(0)
            ' a one-sided 21 x 21 grid
            Assert.Equal(21 * 21 * 24, data(0).Length)

            Tick(form.Timer1)
            ' After one tick the vertex buffer must hold exactly frame 1's bytes, read back whole.
            Dim shown() As Byte = CType(mesh.LockVertexBuffer(LockFlags.None).Read(GetType(Byte), data(1).Length), Byte())
            mesh.UnlockVertexBuffer()
            Assert.Equal(data(1), shown)
            ' 20 x 20 quads between 21 x 21 points, at two triangles each, give 800.
            Assert.Equal(20 * 20 * 2, mesh.NumberFaces)
            Assert.Equal(20 * 20 * 2, Drawn(Plot2.VbD3d9.D3DDevice))
        End Using
    End Sub
End Class
