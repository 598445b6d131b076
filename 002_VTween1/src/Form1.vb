Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1

    ''' <summary>
    ''' Holds the mesh whose vertices carry both shapes. Create3DObject builds it and every timer
    ''' tick draws it.
    ''' </summary>
    Private imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' A zero result is treated as failure, and the handler returns before any other setup, so
        ' the timer stays off.
        If VbD3d9.InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Return
        End If

        VbD3d9.SetCamera(New Vector3(0, 3, -30), New Vector3(0, 0, 0), New Vector3(0, 1, 0))
        ' The aspect ratio is the client width over the client height, so a 400 by 300 box gives
        ' 1.333.
        VbD3d9.SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)
        VbD3d9.SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        VbD3d9.SetAmbientLight(0.2!, 0.2!, 0.2!)
        SetMaterials()
        Create3DObject()

        ' The timer starts last, so no tick renders before the material and mesh exist.
        Timer1.Enabled = True
    End Sub

    ' マテリアルを設定する
    Private Sub SetMaterials()
        Dim mtrl As Material
        mtrl.Diffuse = VbD3d9.CColor(0.5!, 0.5!, 1.0!, 1.0!)
        ' Ambient light tints the object in the same colour as diffuse light.
        mtrl.Ambient = mtrl.Diffuse
        VbD3d9.D3DDevice.Material = mtrl

        ' Tweening blends the first position and normal with the second using TweenFactor. Culling
        ' is off, so faces are drawn whichever way they turn.
        VbD3d9.D3DDevice.RenderState.VertexBlend = VertexBlend.Tweening
        VbD3d9.D3DDevice.RenderState.CullMode = Cull.None
        If CheckBox1.Checked Then
            VbD3d9.D3DDevice.RenderState.FillMode = FillMode.WireFrame
        Else
            VbD3d9.D3DDevice.RenderState.FillMode = FillMode.Solid
        End If
    End Sub

    ' 同じ点数の2つの断面から回転体を作り、その2つの形状を持つメッシュを作成する
    Private Sub Create3DObject()
        Dim f_mesh As Mesh, s_mesh As Mesh
        Dim f_vertex As GraphicsStream, s_vertex As GraphicsStream
        Dim i As Integer

        ' 断面の点の数と並びが同じなので、2つのメッシュの頂点は同じ順に並ぶ
        f_mesh = VbD3d9.CreateRotator(VbD3d9.D3DDevice, 24, 0, 4, 0, 1.5!, 3, 1, 2.5!, 0, 1, 1, -3, 1, 0, -4, 0)
        s_mesh = VbD3d9.CreateRotator(VbD3d9.D3DDevice, 24, 0, 3, 0, 2.5!, 2, 1, 1, 0, 1, 2.5!, -2, 1, 0, -3, 0)

        ' 位置と法線を2組ずつ持つ頂点型（2組目は48バイトの頂点の24バイト目から）
        Dim dec(4) As VertexElement
        dec(0) = New VertexElement(0, 0, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 0)
        dec(1) = New VertexElement(0, 12, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 0)
        dec(2) = New VertexElement(0, 24, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Position, 1)
        dec(3) = New VertexElement(0, 36, DeclarationType.Float3, DeclarationMethod.Default, DeclarationUsage.Normal, 1)
        dec(4) = VertexElement.VertexDeclarationEnd
        ' Clone carries f_mesh's vertices into the 48-byte layout as the first set. The second set
        ' has no source in f_mesh and is filled by the loop below.
        imMesh = f_mesh.Clone(0, dec, VbD3d9.D3DDevice)

        ' 第2の形状の位置と法線を2組目の頂点データに書き込む
        f_vertex = imMesh.LockVertexBuffer(LockFlags.None)
        s_vertex = s_mesh.LockVertexBuffer(LockFlags.None)
        ' The loop relies on s_mesh having at least as many vertices as imMesh, in the same order.
        ' With 48 bytes per vertex, vertex 2's second set starts at byte 2*48+24 = 120.
        For i = 0 To imMesh.NumberVertices - 1
            ' s_mesh keeps its own stride. The two reads take its first 24 bytes as position then
            ' normal.
            s_vertex.Seek(s_mesh.NumberBytesPerVertex * i, IO.SeekOrigin.Begin)
            f_vertex.Seek(imMesh.NumberBytesPerVertex * i + 24, IO.SeekOrigin.Begin)
            f_vertex.Write(CType(s_vertex.Read(GetType(Vector3)), Vector3))
            f_vertex.Write(CType(s_vertex.Read(GetType(Vector3)), Vector3))
        Next
        ' imMesh is unlocked here, before any tick calls DrawSubset on it.
        s_mesh.UnlockVertexBuffer()
        imMesh.UnlockVertexBuffer()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim mRot1 As Matrix
        Dim mRot2 As Matrix

        ' The angles are radians taken from seconds since midnight. X turns once every 6π seconds
        ' and Y once every 14π seconds.
        mRot1 = Matrix.RotationX(DateAndTime.Timer / 3)
        mRot2 = Matrix.RotationY(DateAndTime.Timer / 7)
        ' The product applies the X rotation first, then the Y rotation.
        VbD3d9.D3DDevice.Transform.World = mRot1 * mRot2
        ' Maps sin into the 0..1 range tweening expects: sin = -1 gives 0, 0 gives 0.5 and 1 gives
        ' 1, so the shape swings between its two forms every 2π seconds.
        VbD3d9.D3DDevice.RenderState.TweenFactor = (1.0 + Math.Sin(DateAndTime.Timer)) / 2
        RenderObject()
    End Sub

    Private Sub RenderObject()
        ' Drawing happens between BeginScene and EndScene, and the frame is presented only after
        ' EndScene.
        VbD3d9.ClearScene()
        VbD3d9.D3DDevice.BeginScene()
        imMesh.DrawSubset(0)
        ShowMessage("2つの頂点データを含む頂点型を作成し|2つの形状の間を行き来する物体を描いています。")
        VbD3d9.D3DDevice.EndScene()
        VbD3d9.PresentScene()
    End Sub

    ' msg を画面に描画する
    Private Sub ShowMessage(ByVal msg As String)
        ' A font is created and disposed on every call, which means once per tick.
        Dim f As New Direct3D.Font(VbD3d9.D3DDevice, Me.Font)
        Dim i As Integer
        Dim y As Integer
        While True
            ' InStr is 1-based, so for "A|B" i = 2: Substring(0, 1) gives "A" and Substring(2)
            ' leaves "B".
            i = InStr(msg, "|")
            If i = 0 Then
                f.DrawText(Nothing, msg, 0, y, Color.White)
                Exit While
            End If
            f.DrawText(Nothing, msg.Substring(0, i - 1), 0, y, Color.White)
            msg = msg.Substring(i)
            ' Each following line is drawn 12 pixels lower.
            y += 12
        End While
        f.Dispose()
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' CheckedChanged also fires while the designer sets Checked, before Button1 has created
        ' the device.
        If VbD3d9.D3DDevice IsNot Nothing Then
            ' This reapplies the material, tweening and culling along with the fill mode chosen by
            ' the checkbox.
            SetMaterials()
        End If
    End Sub
End Class
