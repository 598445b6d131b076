' Builds a Direct3D scene on a button click and then animates one mesh that morphs between a
' sphere and a spiky version of it. The click handler initialises the device, camera, projection
' and lights, and turns on tweening vertex blend. Create3DObject then builds a mesh whose vertices
' each carry two positions and two normals. Each timer tick rotates the world, sets the tween
' factor and material colour from the same sine value, and redraws. Everything after InitD3d
' relies on D3DDevice, so the timer is enabled only after the mesh exists.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports VbD3d9

Public Class Form1

    'シーン内の 3D オブジェクト
    Dim imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Button1.Click

        ' A result of 0 means no device was created, so setup stops before any D3DDevice use.
        If InitD3d(Me.PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        '視点を設定します。
        SetCamera(New Vector3(0, 3, -30), _
            New Vector3(0, 0, 0), _
            New Vector3(0, 1, 0))

        '投影変換を設定します。
        SetProjection(CSng(Me.PictureBox1.ClientSize.Width / _
            Me.PictureBox1.ClientSize.Height), _
            20, 1, 1000)

        'デフォルトでライティングは有効です
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        'マテリアルを設定します。
        SetMaterials()

        'オブジェクトを作成します。
        Create3DObject()

        'タイマーを起動します。
        Timer1.Enabled = True
    End Sub

    Private Sub SetMaterials()
        '頂点の重み計算を有効にする
        D3DDevice.RenderState.VertexBlend = _
            Microsoft.DirectX.Direct3D.VertexBlend.Tweening
    End Sub

    ''' <summary>
    ''' The first shape is a sphere; the second pushes every other vertex (in a checkerboard of rings
    ''' and slices) out to twice the radius, so spikes grow out of the sphere as it tweens.
    ''' </summary>
    Private Sub Create3DObject()
        Const nSlices As Integer = 16
        Dim f_mesh, s_mesh As Mesh
        Dim f_vertex, s_vertex As GraphicsStream
        Dim v As Vector3
        Dim i As Integer

        '最初の形状は球です。
        f_mesh = CreateSphere(D3DDevice, nSlices, 2.5)

        '2番目の形状は、頂点を市松模様に選んで外へ押し出したとげとげの形です。
        s_mesh = f_mesh.Clone(0, f_mesh.VertexFormat, D3DDevice)
        s_vertex = s_mesh.LockVertexBuffer(LockFlags.None)
        For i = 0 To s_mesh.NumberVertices - 1
            ' Indices are taken in rows of nSlices, and the parity shifts by one each row. For
            ' example, i=0 and i=17 are pushed out, while i=1 and i=16 are not.
            If ((i \ nSlices) + i) Mod 2 = 0 Then
                ' Position is read from the start of each vertex, and Read advances the stream, so
                ' the code seeks back before writing the doubled vector.
                s_vertex.Seek(s_mesh.NumberBytesPerVertex * i, IO.SeekOrigin.Begin)
                v = CType(s_vertex.Read(GetType(Vector3)), Vector3)
                s_vertex.Seek(s_mesh.NumberBytesPerVertex * i, IO.SeekOrigin.Begin)
                s_vertex.Write(2 * v)
            End If
        Next i
        s_mesh.UnlockVertexBuffer()
        ' Normals are recomputed so the spikes are lit by their own faces.
        s_mesh.ComputeNormals()

        '位置と法線を2組ずつ持つ頂点型を作ります。
        Dim dec(4) As VertexElement
        ' Each Float3 is 12 bytes, giving offsets 0, 12, 24 and 36 and a 48-byte vertex. Usage
        ' index 0 holds the sphere and index 1 holds the spiky shape.
        dec(0) = New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0)
        dec(1) = New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0)
        dec(2) = New VertexElement(0, 24, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 1)
        dec(3) = New VertexElement(0, 36, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 1)
        dec(4) = VertexElement.VertexDeclarationEnd
        ' The clone copies the sphere's position and normal into set 0. Set 1 is filled below.
        imMesh = f_mesh.Clone(0, dec, D3DDevice)

        '2番目の形状の位置と法線を2組目の頂点データに書き込みます。
        f_vertex = imMesh.LockVertexBuffer(LockFlags.None)
        s_vertex = s_mesh.LockVertexBuffer(LockFlags.None)
        For i = 0 To imMesh.NumberVertices - 1
            s_vertex.Seek(s_mesh.NumberBytesPerVertex * i, IO.SeekOrigin.Begin)
            ' The +24 offset skips set 0 to reach the second position.
            f_vertex.Seek(imMesh.NumberBytesPerVertex * i + 24, IO.SeekOrigin.Begin)
            ' Both meshes come from one sphere, so vertex i matches. The two reads take position
            ' and then normal in sequence.
            f_vertex.Write(CType(s_vertex.Read(GetType(Vector3)), Vector3))
            f_vertex.Write(CType(s_vertex.Read(GetType(Vector3)), Vector3))
        Next i
        s_mesh.UnlockVertexBuffer()
        imMesh.UnlockVertexBuffer()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Timer1.Tick

        'ワールド変換を設定します。
        D3DDevice.Transform.World = _
            Matrix.Multiply( _
                Matrix.RotationX(CSng(Timer / 3)), _
                Matrix.RotationY(CSng(Timer / 7)))

        '0から1までの値を求めます
        Dim 正弦 As Single = CSng((1 + Math.Sin(2 * Timer)) / 2.0)
        '2つの頂点の重みを設定します
        D3DDevice.RenderState.TweenFactor = 正弦

        'ブレンドされたカラーを設定します。
        Dim mtrlBlend As Material
        ' The factor is shared with the tween, so the mesh is blue as a sphere and red when fully
        ' spiky.
        mtrlBlend.Diffuse = ColorOperator.Lerp( _
            Color.Blue, Color.Red, 正弦)
        mtrlBlend.Ambient = mtrlBlend.Diffuse
        D3DDevice.Material = mtrlBlend

        '表示を更新します。
        RenderObject()
    End Sub

    Private Sub RenderObject()
        'ビューポートをクリアします。
        ClearScene(Color.Green)

        'シーンの描画を開始します。
        D3DDevice.BeginScene()

        '物体を描画します。
        imMesh.DrawSubset(0)

        ShowMessage("2つの頂点データを含む頂点型を作成し" & _
            "|2つの形状の間を行き来する物体を描いています。")

        'シーンの描画を終了します。
        D3DDevice.EndScene()

        'シーンを表示します。
        PresentScene()
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        ' A font is created on every call and disposed at the end.
        Dim font As New Direct3D.Font(D3DDevice, Me.Font)

        'msg 内の "|" で改行します。
        Dim i As Integer, y As Integer
        Do
            ' InStr is 1-based. For "ab|cd", i=3, so "ab" is drawn and msg becomes "cd".
            i = InStr(msg, "|")
            If i = 0 Then
                'これが最後の行です。
                font.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            End If

            'i-1 文字目までを描画します。
            font.DrawText(Nothing, msg.Substring(0, i - 1), 0, y, Color.White)
            msg = msg.Substring(i)

            '１行下へ移動します。
            y += 12
        Loop

        font.Dispose()
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs)

        ' Render state is set only once a device exists.
        If Not D3DDevice Is Nothing Then
            SetMaterials()
        End If
    End Sub
End Class
