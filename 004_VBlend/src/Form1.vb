' Shows a wireframe cylinder bent by vertex blending. The button click sets up Direct3D, the
' camera, projection, lights and material, builds a mesh whose vertices each carry one blend
' weight, and starts the timer. Each tick sets World and World1 from the checkboxes and the clock,
' then redraws the mesh. With one weight, each vertex is transformed by weight times World plus
' one minus weight times World1. imMesh is built on each click and drawn on every tick.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1

    Dim imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Direct3Dが初期化できなければ処理を終了する
        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        'カメラを設定する
        SetCamera( _
            New Vector3(0, 3, -20), _
            New Vector3(0, 0, 0), _
            New Vector3(0, 1, 0))

        'プロジェクションを設定する
        SetProjection( _
            PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, _
20, 1, 1000)

        '光源を設定する
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        'マテリアル関連
        SetMaterials()

        '3D オブジェクトを作成する
        Create3DObject()

        ' The timer must start only after imMesh exists, because each tick draws it.
        Timer1.Enabled = True
    End Sub

    Private Sub SetMaterials()
        Dim mtltmp As Material

        ' デフォルトのマテリアル
        With mtltmp
            .Diffuse = CColor(1, 0, 1, 1)
            .Ambient = .Diffuse
        End With
        D3DDevice.Material = mtltmp

        'Blendできるようにする
        D3DDevice.RenderState.VertexBlend = VertexBlend.OneWeights

        '両面表示
        D3DDevice.RenderState.FillMode = FillMode.WireFrame
        D3DDevice.RenderState.CullMode = Cull.None
    End Sub

    Private Sub Create3DObject()
        Dim Mcyl As Mesh
        Dim vmin As Vector3, vmax As Vector3
        Dim iVtx As Integer
        Dim vctVtx As Vector3
        Dim fWgt As Single

        'Blend用の場所を確保するため VertexFormats.PositionBlend1 を含める
        Mcyl = Mesh.Cylinder(D3DDevice, 1, 1, 8, 16, 20)
        ' The cloned format adds one float after each position, so every vertex has room for its
        ' weight.
        imMesh = Mcyl.Clone(0, VertexFormats.PositionBlend1 Or VertexFormats.Normal, D3DDevice)

        'Blend用の値を用意する
        Dim g As GraphicsStream
        g = imMesh.LockVertexBuffer(LockFlags.None)

        'バウンディングボックスを取得する
        ComputeBoundingBox(Mcyl, vmin, vmax)
        'Z = -4 から Z = 4 に変形する係数を求めていく
        For iVtx = 0 To imMesh.NumberVertices - 1
            ' Each vertex starts at a multiple of the vertex size, and its position is the first
            ' 12 bytes.
            g.Seek(imMesh.NumberBytesPerVertex * iVtx, IO.SeekOrigin.Begin)
            vctVtx = g.Read(GetType(Vector3))
            ' The weight runs from 0 at the lowest Z to 1 at the highest. With Z from -10 to 10, a
            ' vertex at Z=5 gets 15/20=0.75.
            fWgt = (vctVtx.Z - vmin.Z) / (vmax.Z - vmin.Z)
            ' Reading the position leaves the stream on the weight slot, so this overwrites that
            ' slot.
            g.Write(fWgt)
        Next

        imMesh.UnlockVertexBuffer()
    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim matTmp As Matrix

        If CheckBox1.Checked Then
            ' Tilts within plus or minus 60 degrees, at a slower period than the Y swing.
            matTmp = Matrix.RotationX(Math.PI / 3 * Math.Cos(3 * DateAndTime.Timer / 7))
        Else
            matTmp = Matrix.Identity
        End If
        D3DDevice.Transform.World = matTmp

        If CheckBox2.Checked Then
            matTmp = Matrix.RotationY(Math.PI / 3 * Math.Cos(DateAndTime.Timer))
        Else
            matTmp = Matrix.Identity
        End If
        D3DDevice.Transform.World1 = matTmp

        RenderObject()
    End Sub

    'オブジェクトを描画する
    Private Sub RenderObject()
        ClearScene()    'シーンをクリアする

        D3DDevice.BeginScene()  'これ以降に描きこむ

        imMesh.DrawSubset(0)

        ShowMessage("Blend値を含む頂点を作成し|頂点ごとの座標変換を適用します。")

        D3DDevice.EndScene()    '描きこみを終了する

        PresentScene()  '結果をレンダーターゲットに転送する
    End Sub

    '文字列を表示する
    '引数msg   : 表示する文字列
    Private Sub ShowMessage(ByVal msg As String)

        Dim hFont As Direct3D.Font
        Dim PosY As Integer      '文字列を表示する位置

        Dim p As Integer


        hFont = New Direct3D.Font(D3DDevice, Me.Font)

        PosY = 0
        Do
            ' InStr is 1-based, so p-1 characters come before the bar and Substring(p) skips past
            ' it.
            p = InStr(msg, "|")
            If p = 0 Then Exit Do

            hFont.DrawText(Nothing, msg.Substring(0, p - 1), 0, PosY, System.Drawing.Color.White)
            msg = msg.Substring(p)
            PosY = PosY + 12
        Loop

        hFont.DrawText(Nothing, msg, 0, PosY, System.Drawing.Color.White)

        hFont.Dispose()
    End Sub
End Class
