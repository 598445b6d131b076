' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library: meshes keep
' their vertex, index (16-bit) and attribute buffers in memory, and the calls that edit, clone,
' sort, save and load them do that work for real. Drawing only hands the device the number of
' faces drawn. Faces are clockwise seen from the front: the face normal is
' Cross(v1 - v0, v2 - v0).

Imports System.Globalization
Imports System.IO

Namespace Microsoft.DirectX.Direct3D

    Public Class BaseMesh
        Friend Device As Device
        Friend Layout As VertexLayout
        Friend Format As VertexFormats
        Friend Vertices() As Byte
        Friend Indices() As Byte
        Friend Attributes() As Integer
        ' (attribute, first face, face count) runs, made by OptimizeInPlace
        Friend AttributeTable As List(Of Integer())
        Private LockedVertices As Array

        Friend Sub New(ByVal numberFaces As Integer, ByVal numberVertices As Integer, ByVal vertexLayout As VertexLayout, ByVal vertexFormat As VertexFormats, ByVal meshDevice As Device)
            Device = meshDevice
            Layout = vertexLayout
            Format = vertexFormat
            ReDim Vertices(numberVertices * Layout.Stride - 1)
            ReDim Indices(numberFaces * 6 - 1)
            ReDim Attributes(numberFaces - 1)
        End Sub

        Public ReadOnly Property NumberFaces() As Integer
            Get
                Return Attributes.Length
            End Get
        End Property

        Public ReadOnly Property NumberVertices() As Integer
            Get
                Return Vertices.Length \ Layout.Stride
            End Get
        End Property

        Public ReadOnly Property NumberBytesPerVertex() As Integer
            Get
                Return Layout.Stride
            End Get
        End Property

        ' 0 for a mesh made from a declaration
        Public ReadOnly Property VertexFormat() As VertexFormats
            Get
                Return Format
            End Get
        End Property

        Public Function LockVertexBuffer(ByVal flags As LockFlags) As GraphicsStream
            Return New GraphicsStream(Vertices)
        End Function

        ' The first ranks(0) vertices as an array of typeVertex; UnlockVertexBuffer writes the
        ' array back.
        Public Function LockVertexBuffer(ByVal typeVertex As Type, ByVal flags As LockFlags, ByVal ParamArray ranks() As Integer) As Array
            LockedVertices = New GraphicsStream(Vertices).Read(typeVertex, ranks)
            Return LockedVertices
        End Function

        Public Sub UnlockVertexBuffer()
            If LockedVertices IsNot Nothing Then
                Dim data() As Byte = GraphicsStream.ArrayBytes(LockedVertices)
                Array.Copy(data, Vertices, data.Length)
                LockedVertices = Nothing
            End If
        End Sub

        Public Function LockIndexBuffer(ByVal flags As LockFlags) As GraphicsStream
            Return New GraphicsStream(Indices)
        End Function

        ''' <summary>
        ''' The body is empty, so unlocking does nothing in this stub, while Managed DirectX
        ''' releases the lock on the index buffer taken by LockIndexBuffer.
        ''' </summary>
        Public Sub UnlockIndexBuffer()
        End Sub

        ' an array of vertex structures, or the bytes of the vertices
        Public Sub SetVertexBufferData(ByVal data As Object, ByVal flags As LockFlags)
            Dim bytes() As Byte = GraphicsStream.ArrayBytes(CType(data, Array))
            Array.Copy(bytes, Vertices, Math.Min(bytes.Length, Vertices.Length))
        End Sub

        Public Sub SetIndexBufferData(ByVal data As Object, ByVal flags As LockFlags)
            Dim bytes() As Byte = GraphicsStream.ArrayBytes(CType(data, Array))
            Array.Copy(bytes, Indices, Math.Min(bytes.Length, Indices.Length))
        End Sub

        Friend Function Index(ByVal n As Integer) As Integer
            Return BitConverter.ToUInt16(Indices, 2 * n)
        End Function

        Friend Function VertexPosition(ByVal n As Integer) As Vector3
            Return CType(New GraphicsStream(Vertices) With {.Position = n * Layout.Stride}.Read(GetType(Vector3)), Vector3)
        End Function

        ' Each vertex gets the normalised sum of the unit normals of the faces that use it.
        Public Sub ComputeNormals()
            Dim normal As VertexLayout.Part? = Layout.Find(DeclarationUsage.Normal, 0)
            If Not normal.HasValue Then Exit Sub
            Dim sums(NumberVertices - 1) As Vector3
            Dim corner(2) As Integer
            For face As Integer = 0 To NumberFaces - 1
                For k As Integer = 0 To 2
                    corner(k) = Index(3 * face + k)
                Next k
                Dim p0 As Vector3 = VertexPosition(corner(0))
                Dim faceNormal As Vector3 = Vector3.Normalize(Vector3.Cross( _
                    VertexPosition(corner(1)) + -p0, VertexPosition(corner(2)) + -p0))
                For k As Integer = 0 To 2
                    sums(corner(k)) = sums(corner(k)) + faceNormal
                Next k
            Next face
            Dim gs As New GraphicsStream(Vertices)
            For n As Integer = 0 To NumberVertices - 1
                gs.Seek(n * Layout.Stride + normal.Value.Offset, SeekOrigin.Begin)
                gs.Write(Vector3.Normalize(sums(n)))
            Next n
        End Sub

        ' For each edge of each face, the face across it, or -1. Vertices closer than epsilon in
        ' every coordinate count as one.
        Public Sub GenerateAdjacency(ByVal epsilon As Single, ByVal adjacency() As Integer)
            Dim same(NumberVertices - 1) As Integer
            Dim exact As New Dictionary(Of Tuple(Of Single, Single, Single), Integer)
            For n As Integer = 0 To NumberVertices - 1
                Dim p As Vector3 = VertexPosition(n)
                same(n) = n
                If epsilon = 0 Then
                    Dim key As Tuple(Of Single, Single, Single) = Tuple.Create(p.X, p.Y, p.Z)
                    If Not exact.TryGetValue(key, same(n)) Then
                        same(n) = n
                        exact.Add(key, n)
                    End If
                Else
                    For m As Integer = 0 To n - 1
                        Dim q As Vector3 = VertexPosition(m)
                        If same(m) = m AndAlso Math.Abs(p.X - q.X) <= epsilon AndAlso Math.Abs(p.Y - q.Y) <= epsilon AndAlso Math.Abs(p.Z - q.Z) <= epsilon Then
                            same(n) = m
                            Exit For
                        End If
                    Next m
                End If
            Next n

            Dim openEdges As New Dictionary(Of Long, Integer)
            For edge As Integer = 0 To 3 * NumberFaces - 1
                adjacency(edge) = -1
                Dim a As Long = same(Index(edge)), b As Long = same(Index(edge - edge Mod 3 + (edge + 1) Mod 3))
                If a = b Then Continue For
                Dim key As Long = Math.Min(a, b) * NumberVertices + Math.Max(a, b)
                Dim other As Integer
                If openEdges.TryGetValue(key, other) AndAlso other \ 3 <> edge \ 3 Then
                    adjacency(edge) = other \ 3
                    adjacency(other) = edge \ 3
                    openEdges.Remove(key)
                Else
                    openEdges(key) = edge
                End If
            Next edge
        End Sub

        ' Hands the device the faces whose attribute is attributeID, from the attribute table
        ' when there is one.
        Public Overridable Sub DrawSubset(ByVal attributeID As Integer)
            Device.DrawFaces(CountSubset(attributeID, NumberFaces))
        End Sub

        Friend Function CountSubset(ByVal attributeID As Integer, ByVal faceLimit As Integer) As Integer
            Dim count As Integer
            If AttributeTable IsNot Nothing Then
                For Each run As Integer() In AttributeTable
                    If run(0) = attributeID Then count += Math.Max(0, Math.Min(run(1) + run(2), faceLimit) - run(1))
                Next run
            Else
                For face As Integer = 0 To faceLimit - 1
                    If Attributes(face) = attributeID Then count += 1
                Next face
            End If
            Return count
        End Function
    End Class

    Public Class Mesh
        Inherits BaseMesh

        ' flags 0: 16-bit indices, the only kind this stand-in has
        Public Sub New(ByVal numberFaces As Integer, ByVal numberVertices As Integer, ByVal options As MeshFlags, ByVal vertexFormat As VertexFormats, ByVal device As Device)
            MyBase.New(numberFaces, numberVertices, VertexLayout.FromFormat(vertexFormat), vertexFormat, device)
        End Sub

        Private Sub New(ByVal numberFaces As Integer, ByVal numberVertices As Integer, ByVal declaration() As VertexElement, ByVal device As Device)
            MyBase.New(numberFaces, numberVertices, VertexLayout.FromDeclaration(declaration), 0, device)
        End Sub

        Public Function Clone(ByVal options As MeshFlags, ByVal vertexFormat As VertexFormats, ByVal device As Device) As Mesh
            Return CopyInto(New Mesh(NumberFaces, NumberVertices, options, vertexFormat, device))
        End Function

        Public Function Clone(ByVal options As MeshFlags, ByVal declaration() As VertexElement, ByVal device As Device) As Mesh
            Return CopyInto(New Mesh(NumberFaces, NumberVertices, declaration, device))
        End Function

        ' Faces and attributes are copied; each part of the new vertex takes the part with the same
        ' usage and index from the old one, and parts the old vertex lacks stay zero.
        Private Function CopyInto(ByVal target As Mesh) As Mesh
            Indices.CopyTo(target.Indices, 0)
            Attributes.CopyTo(target.Attributes, 0)
            target.AttributeTable = AttributeTable
            For Each part As VertexLayout.Part In target.Layout.Parts
                Dim source As VertexLayout.Part? = Layout.Find(part.Usage, part.Index)
                If Not source.HasValue Then Continue For
                For n As Integer = 0 To NumberVertices - 1
                    Array.Copy(Vertices, n * Layout.Stride + source.Value.Offset, target.Vertices, _
                        n * target.Layout.Stride + part.Offset, Math.Min(part.Size, source.Value.Size))
                Next n
            Next part
            Return target
        End Function

        Public Function LockAttributeBufferArray(ByVal flags As LockFlags) As Integer()
            Return Attributes
        End Function

        Public Sub UnlockAttributeBuffer(ByVal dataAttribute() As Integer)
            If dataAttribute IsNot Attributes Then Array.Copy(dataAttribute, Attributes, Attributes.Length)
        End Sub

        ' With OptimizeAttributeSort the faces are sorted by attribute (keeping their order
        ' within an attribute) and the attribute table lists each attribute's run.
        Public Sub OptimizeInPlace(ByVal flags As MeshFlags, ByVal adjacencyIn() As Integer)
            If (flags And MeshFlags.OptimizeAttributeSort) = 0 Then Exit Sub
            Dim order() As Integer = Enumerable.Range(0, NumberFaces).OrderBy(Function(face) Attributes(face)).ToArray()
            Dim oldIndices() As Byte = CType(Indices.Clone(), Byte())
            Dim oldAttributes() As Integer = CType(Attributes.Clone(), Integer())
            AttributeTable = New List(Of Integer())
            For face As Integer = 0 To NumberFaces - 1
                Array.Copy(oldIndices, 6 * order(face), Indices, 6 * face, 6)
                Attributes(face) = oldAttributes(order(face))
                If face = 0 OrElse Attributes(face) <> Attributes(face - 1) Then
                    AttributeTable.Add(New Integer() {Attributes(face), face, 0})
                End If
                AttributeTable(AttributeTable.Count - 1)(2) += 1
            Next face
        End Sub

        ' does no tessellation: the result is a copy of the mesh
        Public Shared Function TessellateNPatches(ByVal meshToTessellate As Mesh, ByVal adjacencyIn() As Integer, ByVal numSegs As Single, ByVal quadraticInterpolation As Boolean) As Mesh
            Return meshToTessellate.Clone(0, meshToTessellate.VertexFormat, meshToTessellate.Device)
        End Function

        ' A Position | Normal mesh from positions and triangles, with normals from ComputeNormals.
        Private Shared Function Build(ByVal device As Device, ByVal positions As List(Of Vector3), ByVal triangles As List(Of Short)) As Mesh
            Dim result As New Mesh(triangles.Count \ 3, positions.Count, 0, VertexFormats.Position Or VertexFormats.Normal, device)
            Dim gs As GraphicsStream = result.LockVertexBuffer(LockFlags.None)
            For n As Integer = 0 To positions.Count - 1
                gs.Seek(n * result.NumberBytesPerVertex, SeekOrigin.Begin)
                gs.Write(positions(n))
            Next n
            result.SetIndexBufferData(triangles.ToArray(), LockFlags.None)
            result.ComputeNormals()
            Return result
        End Function

        Private Shared Sub AddTriangle(ByVal triangles As List(Of Short), ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
            triangles.Add(CShort(a))
            triangles.Add(CShort(b))
            triangles.Add(CShort(c))
        End Sub

        ' Rings j = 0 .. count - 1 of slices vertices each, starting at first; joins ring j to ring
        ' j + 1, where ring j + 1 lies further along +Z.
        Private Shared Sub AddBands(ByVal triangles As List(Of Short), ByVal first As Integer, ByVal count As Integer, ByVal slices As Integer)
            For j As Integer = 0 To count - 2
                For k As Integer = 0 To slices - 1
                    Dim lower As Integer = first + j * slices, upper As Integer = lower + slices
                    Dim k1 As Integer = (k + 1) Mod slices
                    AddTriangle(triangles, upper + k, lower + k, lower + k1)
                    AddTriangle(triangles, upper + k, lower + k1, upper + k1)
                Next k
            Next j
        End Sub

        Private Shared Function RingPoint(ByVal radius As Single, ByVal k As Integer, ByVal slices As Integer, ByVal z As Single) As Vector3
            Return New Vector3(CSng(radius * Math.Cos(2 * Math.PI * k / slices)), CSng(radius * Math.Sin(2 * Math.PI * k / slices)), z)
        End Function

        ' A sphere about the origin with its poles on the Z axis: the poles and stacks - 1 rings.
        Public Shared Function Sphere(ByVal device As Device, ByVal radius As Single, ByVal slices As Integer, ByVal stacks As Integer) As Mesh
            Dim positions As New List(Of Vector3), triangles As New List(Of Short)
            positions.Add(New Vector3(0, 0, -radius))
            For j As Integer = stacks - 1 To 1 Step -1
                Dim angle As Double = Math.PI * j / stacks
                For k As Integer = 0 To slices - 1
                    positions.Add(RingPoint(CSng(radius * Math.Sin(angle)), k, slices, CSng(radius * Math.Cos(angle))))
                Next k
            Next j
            positions.Add(New Vector3(0, 0, radius))
            Dim top As Integer = positions.Count - 1
            For k As Integer = 0 To slices - 1
                AddTriangle(triangles, 1 + k, 0, 1 + (k + 1) Mod slices)
                AddTriangle(triangles, top, top - slices + k, top - slices + (k + 1) Mod slices)
            Next k
            AddBands(triangles, 1, stacks - 1, slices)
            Return Build(device, positions, triangles)
        End Function

        ' A cylinder along Z from -length / 2 (radius1) to length / 2 (radius2), its side in
        ' stacks bands, closed by two flat caps.
        Public Shared Function Cylinder(ByVal device As Device, ByVal radius1 As Single, ByVal radius2 As Single, ByVal length As Single, ByVal slices As Integer, ByVal stacks As Integer) As Mesh
            Dim positions As New List(Of Vector3), triangles As New List(Of Short)
            For j As Integer = 0 To stacks
                For k As Integer = 0 To slices - 1
                    positions.Add(RingPoint(radius1 + (radius2 - radius1) * j / stacks, k, slices, -length / 2 + length * j / stacks))
                Next k
            Next j
            AddBands(triangles, 0, stacks + 1, slices)
            For Each cap As Single In New Single() {-1, 1}
                Dim center As Integer = positions.Count
                positions.Add(New Vector3(0, 0, cap * length / 2))
                For k As Integer = 0 To slices - 1
                    positions.Add(RingPoint(CSng(IIf(cap < 0, radius1, radius2)), k, slices, cap * length / 2))
                Next k
                For k As Integer = 0 To slices - 1
                    If cap < 0 Then
                        AddTriangle(triangles, center, center + 1 + (k + 1) Mod slices, center + 1 + k)
                    Else
                        AddTriangle(triangles, center, center + 1 + k, center + 1 + (k + 1) Mod slices)
                    End If
                Next k
            Next cap
            Return Build(device, positions, triangles)
        End Function

        ' Writes a text .x file: positions and triangles, normals, and texture coordinates when the
        ' vertices have them. Materials are not written.
        Public Sub Save(ByVal filename As String, ByVal adjacency() As Integer, ByVal materials() As ExtendedMaterial, ByVal format As XFileFormat)
            ' The format argument is ignored and adjacency goes unused, so the file is always
            ' written as text in this stub, whereas Managed DirectX writes binary or compressed
            ' files when XFileFormat asks for them.
            Dim text As New System.Text.StringBuilder("xof 0303txt 0032" & vbCrLf)
            Dim faces As New System.Text.StringBuilder
            For face As Integer = 0 To NumberFaces - 1
                faces.AppendFormat("  3;{0},{1},{2};{3}", Index(3 * face), Index(3 * face + 1), Index(3 * face + 2), IIf(face = NumberFaces - 1, ";" & vbCrLf, "," & vbCrLf))
            Next face
            text.Append("Mesh {" & vbCrLf)
            AppendPart(text, DeclarationUsage.Position, 3)
            text.Append(NumberFaces & ";" & vbCrLf).Append(faces)
            If Layout.Find(DeclarationUsage.Normal, 0).HasValue Then
                text.Append(" MeshNormals {" & vbCrLf)
                AppendPart(text, DeclarationUsage.Normal, 3)
                text.Append(NumberFaces & ";" & vbCrLf).Append(faces).Append(" }" & vbCrLf)
            End If
            If Layout.Find(DeclarationUsage.TextureCoordinate, 0).HasValue Then
                text.Append(" MeshTextureCoords {" & vbCrLf)
                AppendPart(text, DeclarationUsage.TextureCoordinate, 2)
                text.Append(" }" & vbCrLf)
            End If
            text.Append("}" & vbCrLf)
            File.WriteAllText(filename, text.ToString())
        End Sub

        ' the vertex count, then the first count numbers of that part of every vertex
        Private Sub AppendPart(ByVal text As System.Text.StringBuilder, ByVal usage As DeclarationUsage, ByVal count As Integer)
            Dim offset As Integer = Layout.Find(usage, 0).Value.Offset
            text.Append(NumberVertices & ";" & vbCrLf)
            For n As Integer = 0 To NumberVertices - 1
                text.Append(" ")
                For k As Integer = 0 To count - 1
                    text.Append(BitConverter.ToSingle(Vertices, n * Layout.Stride + offset + 4 * k).ToString("R", CultureInfo.InvariantCulture) & ";")
                Next k
                text.Append(IIf(n = NumberVertices - 1, ";", ",") & vbCrLf)
            Next n
        End Sub

        ' Reads the first Mesh of a text .x file, with its normals and texture coordinates when it
        ' has them; a face of more than three corners becomes a fan. No materials are read.
        Public Shared Function FromFile(ByVal filename As String, ByVal options As MeshFlags, ByVal device As Device, ByRef materials() As ExtendedMaterial) As Mesh
            ' The tokens come from splitting the text, so this stub reads only text .x files,
            ' whereas Managed DirectX also loads binary and compressed ones. The options argument
            ' is ignored here.
            Dim tokens() As String = File.ReadAllText(filename).Split(New Char() {" "c, ";"c, ","c, "{"c, "}"c, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            Dim at As Integer = Array.IndexOf(tokens, "Mesh") + 1
            Dim positions As New List(Of Vector3), triangles As New List(Of Short)
            Dim normals As New List(Of Vector3), coordinates As New List(Of Single)
            Dim number As Func(Of Single) = Function()
                                                at += 1
                                                Return Single.Parse(tokens(at - 1), CultureInfo.InvariantCulture)
                                            End Function
            For n As Integer = 1 To CInt(number())
                positions.Add(New Vector3(number(), number(), number()))
            Next n
            For face As Integer = 1 To CInt(number())
                Dim corners As Integer = CInt(number())
                Dim first As Integer = CInt(number()), previous As Integer = CInt(number())
                For k As Integer = 3 To corners
                    Dim current As Integer = CInt(number())
                    AddTriangle(triangles, first, previous, current)
                    previous = current
                Next k
            Next face
            Do While at < tokens.Length
                at += 1
                If tokens(at - 1) = "MeshNormals" Then
                    For n As Integer = 1 To CInt(number())
                        normals.Add(New Vector3(number(), number(), number()))
                    Next n
                ElseIf tokens(at - 1) = "MeshTextureCoords" Then
                    For n As Integer = 1 To 2 * CInt(number())
                        coordinates.Add(number())
                    Next n
                End If
            Loop

            ' Build always gives a Position | Normal mesh, with normals computed from the faces
            ' when the file has none, whereas Managed DirectX gives the mesh a vertex format that
            ' follows the data the file holds.
            Dim result As Mesh = Build(device, positions, triangles)
            If coordinates.Count > 0 Then result = result.Clone(0, result.VertexFormat Or VertexFormats.Texture1, device)
            Dim gs As GraphicsStream = result.LockVertexBuffer(LockFlags.None)
            For n As Integer = 0 To positions.Count - 1
                ' Normal n is written to vertex n, so the MeshNormals face list is skipped and
                ' per-face normal indices are not followed. Managed DirectX splits vertices whose
                ' faces refer to different normals.
                If normals.Count > 0 Then
                    gs.Seek(n * result.NumberBytesPerVertex + 12, SeekOrigin.Begin)
                    gs.Write(normals(n))
                End If
                If coordinates.Count > 0 Then
                    gs.Seek(n * result.NumberBytesPerVertex + 24, SeekOrigin.Begin)
                    gs.Write(New Vector2(coordinates(2 * n), coordinates(2 * n + 1)))
                End If
            Next n
            result.UnlockVertexBuffer()
            ' Materials are always returned empty in this stub, whereas Managed DirectX fills this
            ' array from the Material entries in the file.
            materials = New ExtendedMaterial() {}
            Return result
        End Function
    End Class

    ' The stand-in writes and reads no materials, so this is only the element type of the
    ' material arrays that Save and FromFile take.
    Public Structure ExtendedMaterial
        Friend TextureFilename As String
    End Structure

    ' ProgressiveMesh keeps its source mesh whole and simplifies nothing: MaxFaces is the source's
    ' face count and MinFaces the minimum asked for; NumberFaces (clamped between the two) only
    ' limits how many of the faces, in their order, DrawSubset hands the device.
    Public Class ProgressiveMesh
        Inherits BaseMesh

        Private ReadOnly Minimum As Integer
        Private FacesShown As Integer

        Public Sub New(ByVal mesh As Mesh, ByVal adjacency() As Integer, ByVal minValue As Integer, ByVal options As MeshFlags)
            MyBase.New(mesh.NumberFaces, mesh.NumberVertices, mesh.Layout, mesh.Format, mesh.Device)
            mesh.Vertices.CopyTo(Vertices, 0)
            mesh.Indices.CopyTo(Indices, 0)
            mesh.Attributes.CopyTo(Attributes, 0)
            AttributeTable = mesh.AttributeTable
            Minimum = Math.Max(0, Math.Min(minValue, mesh.NumberFaces))
            FacesShown = mesh.NumberFaces
        End Sub

        Public ReadOnly Property MinFaces() As Integer
            Get
                Return Minimum
            End Get
        End Property

        Public ReadOnly Property MaxFaces() As Integer
            Get
                Return MyBase.NumberFaces
            End Get
        End Property

        Public Shadows Property NumberFaces() As Integer
            Get
                Return FacesShown
            End Get
            Set(ByVal value As Integer)
                FacesShown = Math.Max(MinFaces, Math.Min(value, MaxFaces))
            End Set
        End Property

        Public Overrides Sub DrawSubset(ByVal attributeID As Integer)
            Device.DrawFaces(CountSubset(attributeID, FacesShown))
        End Sub
    End Class

    Public Class Geometry
        ' the smallest and largest coordinates of the positions at the start of each vertex
        Public Shared Sub ComputeBoundingBox(ByVal pointsFvf As GraphicsStream, ByVal numVertices As Integer, ByVal stride As Integer, ByRef min As Vector3, ByRef max As Vector3)
            For n As Integer = 0 To numVertices - 1
                pointsFvf.Seek(n * stride, SeekOrigin.Begin)
                Dim p As Vector3 = CType(pointsFvf.Read(GetType(Vector3)), Vector3)
                If n = 0 Then
                    min = p
                    max = p
                End If
                min = New Vector3(Math.Min(min.X, p.X), Math.Min(min.Y, p.Y), Math.Min(min.Z, p.Z))
                max = New Vector3(Math.Max(max.X, p.X), Math.Max(max.Y, p.Y), Math.Max(max.Z, p.Z))
            Next n
        End Sub
    End Class

End Namespace
