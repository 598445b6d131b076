' Sets up Direct3D on the picture box when the button is clicked, then colours a rotating sphere
' with a 3D volume texture. The 4x4x4 texture is filled with a colour gradient, and each vertex
' gets texture coordinates from its position scaled by the mesh's bounding box. The button handler
' must run before the timer, because imMesh, which every tick draws, is created there. Each tick
' rotates the sphere by elapsed time, picks point or linear filtering from the checkbox, and
' redraws it with a multi-line caption.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1

    Dim imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' A return of 0 means failure, so setup stops and the timer is never enabled.
        If InitD3D(PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' カメラ
        SetCamera(New Vector3(0, 3, -10), New Vector3(0, 0, 0), New Vector3(0, 1, 0))
        ' プロジェクション マトリックス
        SetProjection(CSng(PictureBox1.ClientSize.Width _
            / PictureBox1.ClientSize.Height), 20, 1.0!, 1000.0!)

        ' 光源
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        ' マテリアルとテクスチャ
        SetMaterials()

        ' メッシュ
        Create3DObject()

        ' The timer starts only after imMesh exists, so RenderObject never draws a Nothing mesh.
        Timer1.Enabled = True
    End Sub

    Private Sub SetMaterials()
        ' マテリアル
        Dim mtrl As New Material
        mtrl.Ambient = Color.White
        mtrl.Diffuse = mtrl.Ambient
        D3DDevice.Material = mtrl

        ' ボリュームテクスチャ
        Dim tex As New VolumeTexture(D3DDevice, 4, 4, 4, 1, Usage.None, Format.X8R8G8B8, Pool.Managed)
        ' The texels are written as x fastest (i1), then y (i2), then z (i3), making 4*4*4 = 64
        ' Int32 values in a 4x4x4 X8R8G8B8 box.
        Dim gsVTex As GraphicsStream
        gsVTex = tex.LockBox(0, LockFlags.None)
        Dim col As Color
        Dim i1, i2, i3 As Long
        For i3 = 0 To 3
            For i2 = 0 To 3
                For i1 = 0 To 3
                    ' Red grows along x, while green falls and blue rises along z; y is ignored.
                    ' For example, i1=3 and i3=0 gives (255,255,0).
                    col = Color.FromArgb(255 * i1 / 3, 255 * (3 - i3) / 3, 255 * i3 / 3)
                    gsVTex.Write(col.ToArgb)
                Next
            Next
        Next
        tex.UnlockBox(0)
        D3DDevice.SetTexture(0, tex)
        ' Clamp stops coordinates at exactly 0 or 1 from wrapping to the opposite edge of the
        ' volume.
        D3DDevice.SamplerState(0).AddressU = TextureAddress.Clamp
        D3DDevice.SamplerState(0).AddressV = TextureAddress.Clamp
        D3DDevice.SamplerState(0).AddressW = TextureAddress.Clamp
    End Sub

    Private Sub Create3DObject()
        ' テクスチャ座標を含む頂点型
        Dim vt(3) As VertexElement
        ' Each Float3 takes 12 bytes, so the offsets are 0, 12 and 24. The write loop depends on
        ' the texture coordinate starting at byte 24.
        vt(0) = New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0)
        vt(1) = New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0)
        vt(2) = New VertexElement(0, 24, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.TextureCoordinate, 0)

        ' 終了
        vt(3) = VertexElement.VertexDeclarationEnd

        ' メッシュを作成(球)
        Dim sphere As Mesh
        ' The sphere has position and normal only, so cloning it with vt adds room for the
        ' three-component texture coordinate.
        sphere = Mesh.Sphere(D3DDevice, 1.5, 32, 16)

        ' テクスチャ座標を含む頂点型を割り当て
        imMesh = sphere.Clone(0, vt, D3DDevice)

        ' テクスチャ座標を設定する
        Dim i As Long
        Dim vx, vy, vz As Single
        Dim tu, tv, ts As Single
        Dim VMax, VMin As Vector3

        Dim VertexCount As Integer, BytesPerVertex As Integer
        VertexCount = imMesh.NumberVertices
        BytesPerVertex = imMesh.NumberBytesPerVertex

        ' 境界ボックスを計算(テクスチャ座標のスケーリングに使う)
        Call ComputeBoundingBox(imMesh, VMin, VMax)

        Dim pv As GraphicsStream
        ' 頂点バッファをロック
        pv = imMesh.LockVertexBuffer(LockFlags.None)

        ' 各頂点について
        For i = 0 To VertexCount - 1
            pv.Seek(i * BytesPerVertex, System.IO.SeekOrigin.Begin)

            ' 元の座標値
            vx = pv.Read(vx.GetType())
            vy = pv.Read(vy.GetType())
            vz = pv.Read(vz.GetType())

            ' 座標値を 0 ～ 1 にスケーリング
            tu = (vx - VMin.X) / (VMax.X - VMin.X)
            tv = (vy - VMin.Y) / (VMax.Y - VMin.Y)
            ts = (vz - VMin.Z) / (VMax.Z - VMin.Z)

            ' テクスチャ座標を設定
            pv.Seek(24 + i * BytesPerVertex, System.IO.SeekOrigin.Begin)
            pv.Write(tu)
            pv.Write(tv)
            pv.Write(ts)
        Next i

        ' ロック解除
        imMesh.UnlockVertexBuffer()
        ' imMesh の設定完了
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim matRotX As Matrix, matRotY As Matrix
        matRotX = Matrix.RotationX(CSng(DateAndTime.Timer / 3))
        matRotY = Matrix.RotationY(CSng(DateAndTime.Timer / 7))
        D3DDevice.Transform.World = matRotX * matRotY

        ' Linear blends neighbouring texels into smooth gradients, while Point shows the blocky
        ' 4x4x4 cells.
        If CheckBox1.Checked = True Then
            D3DDevice.SamplerState(0).MagFilter = TextureFilter.Linear
        Else
            D3DDevice.SamplerState(0).MagFilter = TextureFilter.Point
        End If

        Call RenderObject()
    End Sub

    Private Sub RenderObject()
        ClearScene()
        D3DDevice.BeginScene()

        imMesh.DrawSubset(0)
        ' Each "|" becomes a line break in ShowMessage.
        Call ShowMessage("ボリュームテクスチャを含む頂点型を作成し|球体を色分けして描いています。")

        D3DDevice.EndScene()
        PresentScene()
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        ' フォントの作成
        Dim oFont As New Direct3D.Font(D3DDevice, Me.Font)
        ' メッセージ文字列の文字位置(垂直)
        Dim pos As Integer
        ' oY starts at 0 and moves down 12 pixels for each line.
        Dim oY As Integer
        ' 文字列に｜が無くなるまで1行ずつ描画
        Do
            ' InStr is 1-based, so pos - 1 characters precede the bar and Substring(pos)
            ' starts just after it.
            pos = InStr(msg, "|")
            ' "|" がなくなったら最後の行を描画して終了
            If pos = 0 Then
                ' With no bar left, the rest of the string is the last line.
                oFont.DrawText(Nothing, msg, 0, oY, Color.White)
                Exit Do
            Else
                '|がある位置までを1行とする
                oFont.DrawText(Nothing, _
                msg.Substring(0, pos - 1), 0, oY, Color.White)
            End If

            ' 次行以降の描画
            msg = msg.Substring(pos, msg.Length - pos)
            ' 行数を1つカウントアップ
            oY += 12
        Loop

        ' 完了
        oFont.Dispose()
    End Sub

End Class
