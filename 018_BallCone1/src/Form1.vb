''' <summary>
''' Draws a rotating red sphere joined to a yellow cone in PictureBox1 with Direct3D. The button
''' sets up the device, camera, projection, lights and the two materials, then builds one combined
''' mesh and starts Timer1. Each tick sets a Y rotation and redraws, showing each subset only while
''' its checkbox is checked. The mesh and materials are shared with the tick, so the timer must not
''' run before the button has built them.
''' </summary>
Public Class Form1
    Private imMesh As Microsoft.DirectX.Direct3D.Mesh

    Dim m(1) As Microsoft.DirectX.Direct3D.Material

    ' 初期化
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Direct3Dの初期化
        If (InitD3d(PictureBox1, Microsoft.DirectX.Direct3D.DeviceType.Hardware) = 0) Then
            ' A zero result means no device, so the timer is never enabled.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' カメラの設定
        SetCamera(New Microsoft.DirectX.Vector3(0, 3, -10), New Microsoft.DirectX.Vector3(0, 0, 0), New Microsoft.DirectX.Vector3(0, 1, 0))

        ' 射影の設定
        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)

        ' ライトの設定
        ' 方向性のライトを生成する
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        ' アンビエントライトを設定する
        SetAmbientLight(0.2, 0.2, 0.2)

        ' マテリアルの設定
        SetMaterials()

        ' 3Dオブジェクトの生成
        Create3DObject()

        ' オブジェクトの描画ループ
        Timer1.Enabled = True
    End Sub

    ' マテリアルを設定する
    Private Sub SetMaterials()
        ' Index 0 goes with subset 0 and index 1 with subset 1. Ambient copies diffuse so the 0.2
        ' ambient light keeps each object's hue.
        m(0).Diffuse = Color.Red
        m(0).Ambient = m(0).Diffuse

        m(1).Diffuse = Color.Yellow
        m(1).Ambient = m(1).Diffuse
    End Sub

    ' メッシュの生成
    Private Sub Create3DObject()
        Dim imSphere As Microsoft.DirectX.Direct3D.Mesh
        Dim imCone As Microsoft.DirectX.Direct3D.Mesh

        ' 球と円錐を作る
        imSphere = Microsoft.DirectX.Direct3D.Mesh.Sphere(D3DDevice, 1, 32, 16)
        SetAttributeID(imSphere, 0)
        ' Radius 0 at one end and 1 at the other, with length 2, makes a cone along Z.
        imCone = Microsoft.DirectX.Direct3D.Mesh.Cylinder(D3DDevice, 0, 1, 2, 32, 4)
        SetAttributeID(imCone, 1)

        ' 位置を調整する
        ' 球の上半分と円錐を重ねる
        TranslateMesh(imSphere, 0, 0, -0.5)
        ' The sphere now spans z from -1.5 to 0.5 and the cone from -0.25 to 1.75, so they
        ' overlap.
        TranslateMesh(imCone, 0, 0, 0.75)

        'メッシュを結合する
        imMesh = CombineMesh(imSphere, imCone)

        '属性テーブルを作成する
        GenerateAttributeTable(imMesh)
    End Sub

    ' オブジェクトの描画ループ
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' ワールド座標変換行列を計算する
        Dim mt As Microsoft.DirectX.Matrix
        ' The angle is seconds since midnight in radians, so the object turns about once per 6.3 s
        ' whatever the tick rate.
        mt = Microsoft.DirectX.Matrix.RotationY(DateAndTime.Timer)
        D3DDevice.Transform.World = mt

        ' オブジェクトを描画する
        RenderObject()
    End Sub

    ' 3Dオブジェクトを描画する
    Private Sub RenderObject()
        ' 画面をクリアする
        ClearScene()

        ' 描画を開始する
        D3DDevice.BeginScene()

        ' 球を描く
        If CheckBox1.Checked Then
            ' The device keeps the last material, so it is set before each subset.
            D3DDevice.Material = m(0)
            imMesh.DrawSubset(0)
        End If

        ' 円錐を描く
        If CheckBox2.Checked Then
            D3DDevice.Material = m(1)
            imMesh.DrawSubset(1)
        End If

        ' メッセージを表示する
        ShowMessage("CombineMeshで球と円錐を合成し|Mesh.DrawSubsetメソッドで描き分けます。")

        ' 描画を終了する
        D3DDevice.EndScene()

        ' 表示を更新する
        PresentScene()
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        Dim fnt As Microsoft.DirectX.Direct3D.Font
        Dim pos As Integer
        Dim y As Integer

        fnt = New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)

        Do
            ' InStr is 1-based. For "ab|cd", pos is 3, "ab" is drawn, and msg becomes "cd".
            pos = InStr(msg, "|")
            If pos = 0 Then
                fnt.DrawText(Nothing, msg, 0, y, System.Drawing.Color.White)
                Exit Do
            End If

            fnt.DrawText(Nothing, msg.Substring(0, pos - 1), 0, y, System.Drawing.Color.White)
            msg = msg.Substring(pos)
            ' Each split line is drawn 12 pixels lower.
            y += 12
        Loop

        ' A font is created and disposed on every frame.
        fnt.Dispose()
    End Sub

End Class
