' Builds two spring-shaped tube meshes that differ only in coil pitch, packs both into one mesh
' whose vertices carry two position/normal pairs, and lets Direct3D tweening blend the pairs. The
' button handler must run first: it sets up the device, camera, lights and material state, builds
' the mesh, then starts the timer. Each timer tick rotates the world, sets the blend weight and
' redraws. Form2 shows progress only while the two Spring calls run.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports VbD3d9

Public Class Form1

    ' メッシュオブジェクト
    Private imMesh As Mesh

    ' 「描画開始」ボタンが押された
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Direct3Dを初期化
        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            ' InitD3d returning 0 means there is no device, so nothing else is set up and the
            ' timer stays off.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' カメラとプロジェクション行列、ライトを設定
        SetCamera(New Vector3(0!, 3!, -30!), New Vector3(0!, 0!, 0!), New Vector3(0!, 1!, 0!))
        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20!, 1.0!, 1000!)
        SetDirectionalLight(1.0, 1.0, 1.0, -1.0, -1.0, 1.0, 0)
        SetAmbientLight(0.2!, 0.2!, 0.2!)

        ' マテリアル初期化
        SetMaterials()

        ' 物体作成
        Create3DObject()

        ' タイマーを起動
        Timer1.Enabled = True
    End Sub

    ' マテリアルを設定
    Private Sub SetMaterials()
        Dim mtrl As New Material()

        ' 材質の色を設定する
        mtrl.Diffuse = Color.Gray
        ' Ambient matches diffuse so the 0.2 ambient light shades the unlit side in the same gray.
        mtrl.Ambient = mtrl.Diffuse

        ' 光沢の強さの設定
        mtrl.Specular = Color.White
        mtrl.SpecularSharpness = 5

        ' 材質を反映する
        D3DDevice.Material = mtrl

        ' 鏡面反射とトゥイーニングを有効にする
        D3DDevice.RenderState.SpecularEnable = True
        ' With tweening on, the device blends the position/normal pair of usage index 0 with the
        ' pair of index 1 by the tween factor set in Timer1_Tick.
        D3DDevice.RenderState.VertexBlend = VertexBlend.Tweening
    End Sub

    ' 3D物体を作成
    Private Sub Create3DObject()
        Dim i As Integer
        Dim f_mesh As Mesh, s_mesh As Mesh
        Dim f_vertex As GraphicsStream, s_vertex As GraphicsStream
        Dim s_position As Vector3, s_normal As Vector3
        Dim num_vertex As Integer, f_stride As Integer, s_stride As Integer

        ' 進捗状況表示用フォームを表示する
        With Form2
            .StartPosition = FormStartPosition.Manual
            .Location = New Point(Left + (Width - .Width) / 2, Top + (Height - .Height) / 2)
            .Show()
        End With

        ' ばね状のメッシュを作成する
        f_mesh = Spring(1.0!)
        ' Both springs come from identical loops, so their vertices match one-to-one in count and
        ' order, which the copy loop below relies on.
        s_mesh = Spring(0.4!)

        ' 進捗状況表示用フォームを閉じる
        Form2.Close()

        ' Each vertex is 48 bytes: position 0 at offset 0, normal 0 at 12, position 1 at 24 and
        ' normal 1 at 36, each made of three floats.
        Dim dec(4) As VertexElement
        dec(0) = New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0)
        dec(1) = New VertexElement(0, 3 * 4, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0)
        dec(2) = New VertexElement(0, 3 * 4 + 3 * 4, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 1)
        dec(3) = New VertexElement(0, 3 * 4 + 3 * 4 + 3 * 4, DeclarationType.Float3, _
            DeclarationMethod.Default, DeclarationUsage.Normal, 1)
        dec(4) = VertexElement.VertexDeclarationEnd
        ' The clone carries the first spring's data into the index 0 slots, and the loop below
        ' fills the index 1 slots.
        imMesh = f_mesh.Clone(0, dec, D3DDevice)

        ' 第2のメッシュの頂点と法線を第2の頂点データとして設定する
        f_vertex = imMesh.LockVertexBuffer(LockFlags.None)
        s_vertex = s_mesh.LockVertexBuffer(LockFlags.None)
        num_vertex = imMesh.NumberVertices
        f_stride = imMesh.NumberBytesPerVertex
        s_stride = s_mesh.NumberBytesPerVertex
        For i = 0 To num_vertex - 1
            ' The first two Vector3 values of each source vertex are read as its position and
            ' normal.
            s_vertex.Seek(s_stride * i, System.IO.SeekOrigin.Begin)
            s_position = CType(s_vertex.Read(GetType(Vector3)), Vector3)
            s_normal = CType(s_vertex.Read(GetType(Vector3)), Vector3)
            ' 4 * 6 = 24 bytes lands on the second position slot of vertex i.
            f_vertex.Seek(f_stride * i + 4 * 6, System.IO.SeekOrigin.Begin)
            f_vertex.Write(s_position)
            f_vertex.Write(s_normal)
        Next i
        s_mesh.UnlockVertexBuffer()
        imMesh.UnlockVertexBuffer()
    End Sub

    ' タイマーを更新する
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' 世界行列を求めてX軸とY軸に関して行列を回転する
        Dim matX, matY As Matrix
        matX = Matrix.RotationX(CSng(Timer() / 3))
        matY = Matrix.RotationY(CSng(Timer() / 7))
        D3DDevice.Transform.World = matX * matY
        ' Timer() counts seconds, so the factor swings between 0 and 1 every 2 seconds. For
        ' example, t = 0.5 gives sin = 1 and a factor of 1.
        D3DDevice.RenderState.TweenFactor = CSng((1 + Math.Sin(Math.PI * Timer())) / 2)
        RenderObject()
    End Sub

    ' 物体を描画
    Private Sub RenderObject()
        ClearScene(Color.Green)
        D3DDevice.BeginScene()
        imMesh.DrawSubset(0)
        ShowMessage("2つの頂点データを含む頂点型を作成し|" & _
                    "2つの形状の間を行き来する物体を描いています。")
        D3DDevice.EndScene()
        PresentScene()
    End Sub

    ' メッセージを表示する
    Private Sub ShowMessage(ByVal msg As String)
        Dim k As Integer, y As Integer
        Dim font As New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)
        Do
            ' InStr is 1-based. For "ab|cd" k is 3, so "ab" is drawn, msg becomes "cd" and the
            ' next line is drawn 12 pixels lower.
            k = InStr(msg, "|")
            If k = 0 Then
                font.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            End If
            font.DrawText(Nothing, msg.Substring(0, k - 1), 0, y, Color.White)
            msg = msg.Substring(k)
            y = y + 12
        Loop Until k = 0
        font.Dispose()
    End Sub


#Region "メッシュ作成"

    ' 伸び縮みするばね状のメッシュを作成
    Private Function Spring(ByVal factor As Single) As Mesh
        Dim i, j, u, v As Integer, w As Single, p As Single
        Dim maxr As Single, minr As Single, x As Single, y As Single
        Dim builder As SimpleMeshBuilder
        Static steps As Integer
        Const NUM_U As Integer = 36
        Const NUM_V As Integer = 8
        Const PI As Double = Math.PI
        maxr = 2.0!
        minr = 0.2!

        ' メッシュ作成
        builder = New SimpleMeshBuilder

        ' 管の表面を作成
        With builder
            ' 8 turns of 36 steps give 288 rings of 8 vertices, 2304 in all. Vertex v of ring u
            ' has index 8 * u + v.
            For u = 0 To 8 * NUM_U - 1
                ' steps persists between calls, so the first call reports about 0–50 percent (u =
                ' 287 gives 25) and the second call reports 50–100.
                Form2.Percent(CInt((steps + u) / (32 * NUM_U) * 100))
                x = CSng(Math.Cos(2 * PI * u / NUM_U))
                y = CSng(Math.Sin(2 * PI * u / NUM_U))
                For v = 0 To NUM_V - 1
                    w = CSng(maxr + minr * Math.Cos(2 * PI * v / NUM_V))
                    ' The ring centre rises by factor per turn, starting at -4 * factor, so factor
                    ' sets the coil pitch.
                    p = CSng(minr * Math.Sin(2 * PI * v / NUM_V) + (u / NUM_U - 4) * factor)
                    .AddVertex(w * x, p, w * y)
                Next
            Next

            ' 側面を作成
            .VertexDifferentiation = SimpleMeshBuilder.VertexAddConstants.None
            For u = 0 To 8 * NUM_U - 2
                Form2.Percent(CInt((steps + 8 * NUM_U + u) / (32 * NUM_U) * 100))
                i = u + 1
                For v = 0 To NUM_V - 1
                    ' j wraps 7 back to 0 so the last quad closes the ring. Each four-index fan
                    ' joins ring u to ring u + 1.
                    j = (v + 1) Mod NUM_V
                    .AddTriangleFan(CShort(NUM_V * u + v), _
                                    CShort(NUM_V * u + j), _
                                    CShort(NUM_V * i + j), _
                                    CShort(NUM_V * i + v))
                Next
            Next
        End With

        steps = steps + 16 * NUM_U
        ' The reset after two calls makes the next pair of Spring calls start again from 0
        ' percent.
        If steps >= 32 * NUM_U Then
            steps = 0
        End If

        ' メッシュ生成
        Return builder.GenerateMesh(D3DDevice)
    End Function

#End Region

End Class
