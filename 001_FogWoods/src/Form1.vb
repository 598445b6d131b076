''' <summary>
''' Builds and animates a fogged forest in Direct3D. A button click starts Direct3D on the picture
''' box, sets the camera, projection, lights and fog, builds ground tiles and randomly placed trees
''' under one root frame, and then turns on the timer. Each timer tick clears the scene, renders the
''' root frame with the current time, draws a two-line caption and presents the result. The fog
''' settings follow the checkbox and are applied again whenever it changes, but only once the device
''' exists.
''' </summary>
Public Class Form1


    ' 基礎となるフレームオブジェクト。
    Private fmRoot As New VbD3d9.SimpleFrame

    ' Direct3D を初期化します。
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' PictureBox1 に Direct3D を初期化します。
        If VbD3d9.InitD3d(PictureBox1, Microsoft.DirectX.Direct3D.DeviceType.Hardware) = 0 Then
            ' When InitD3d returns 0 the rest of the setup is skipped and the timer stays off, so
            ' nothing later touches a device that does not exist.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' 初期設定です。
        Call VbD3d9.SetCamera(New Microsoft.DirectX.Vector3(0, 0, -80), New Microsoft.DirectX.Vector3(0, 0, 0), New Microsoft.DirectX.Vector3(0, 1, 0))
        ' The aspect ratio is the client width over the client height. For example, 400 by 300
        ' gives about 1.33.
        Call VbD3d9.SetProjection(CSng(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height), 20, 1, 1000)
        Call VbD3d9.SetDirectionalLight( _
          1, 1, 1, -1, -1, 1, 0)
        Call VbD3d9.SetAmbientLight( _
          0.2F, 0.2F, 0.2F)

        ' Fog is applied only after InitD3d succeeds, because SetMaterials writes to
        ' D3DDevice.RenderState.
        Call SetMaterials()

        ' オブジェクトを作成します。
        Call Create3DObject()

        ' タイマーを使い始めます。
        Timer1.Enabled = True
    End Sub

    ' オブジェクトをいくつか作成します。
    Private Sub Create3DObject()
        Dim mshCylinder As Microsoft.DirectX.Direct3D.Mesh
        Dim mshCrown1 As Microsoft.DirectX.Direct3D.Mesh
        Dim mshCrown2 As Microsoft.DirectX.Direct3D.Mesh
        Dim mshCrown3 As Microsoft.DirectX.Direct3D.Mesh
        Dim mshGround As Microsoft.DirectX.Direct3D.Mesh

        ' A second click builds the woods again on a new root, not beside the first ones.
        fmRoot = New VbD3d9.SimpleFrame

        ' The ground piece is one square at y = -5, 10 units on a side, drawn as a fan over
        ' vertices 0-1-2-3 (two triangles).
        With New VbD3d9.SimpleMeshBuilder
            ' 地面を作ります。
            Call .AddVertex(-5, -5, -5)
            Call .AddVertex(-5, -5, 5)
            Call .AddVertex(5, -5, 5)
            Call .AddVertex(5, -5, -5)
            Call .AddTriangleFan(New Short() {0, 1, 2, 3})
            mshGround = .GenerateMesh(VbD3d9.D3DDevice)
        End With

        ' 木の幹を作ります。
        mshCylinder = VbD3d9.CreateCylinder(VbD3d9.D3DDevice, 16, 0.5, 0.5, 6, 1)
        Call VbD3d9.TranslateMesh(mshCylinder, 0, -3, 0)

        ' 木の葉を作ります。3段重ねる事で木を作っています。
        ' 1段目
        mshCrown1 = VbD3d9.CreateCylinder(VbD3d9.D3DDevice, 16, 0, -2, 4, 1)
        ' 2段目
        mshCrown2 = mshCrown1.Clone(0, mshCrown1.VertexFormat, VbD3d9.D3DDevice)
        Call VbD3d9.TranslateMesh(mshCrown2, 0, 2, 0)
        Call VbD3d9.ScaleMesh(mshCrown2, 0.8)
        ' 3段目
        mshCrown3 = mshCrown2.Clone(0, mshCrown2.VertexFormat, VbD3d9.D3DDevice)
        Call VbD3d9.TranslateMesh(mshCrown3, 0, 1.6, 0)
        Call VbD3d9.ScaleMesh(mshCrown3, 0.8)

        ' 草を作ってルートフレームのすぐ下に追加します。
        Dim i, j As Integer
        Dim frChild As VbD3d9.SimpleFrame
        ' Both loops run from -65 to 65 in steps of 10, which is 14 values each, so there are 196
        ' tiles. The step equals the tile width, so neighbouring tiles meet edge to edge. All
        ' tiles share one ground mesh.
        For j = -65 To 65 Step 10
            For i = -65 To 65 Step 10
                frChild = fmRoot.CreateChild("")
                ' 座標を設定します。
                Call frChild.SetPosition(i, 0, j)
                ' 形状を設定します。
                Call frChild.AddMesh( _
                  mshGround, _
                  VbD3d9.CColor(0.8F, 0.7F, 0.2F, 1.0F), _
                  "")
            Next i
        Next j

        ' Randomize seeds Rnd from the clock, so the trees land in different places on each run.
        Randomize()

        ' 木を作ってルートフレームのすぐ下に追加します。
        For j = -45 To 45 Step 10
            ' This is a 10 by 10 grid of 100 trees. Rnd is in [0,1), so each offset is in [-2.5,
            ' 2.5). For example, i = 5 and Rnd = 0.2 give x = 3.5.
            For i = -45 To 45 Step 10
                frChild = fmRoot.CreateChild("")
                With frChild
                    ' 座標を設定します。それぞれ前後左右に 2.5 動かして乱数で
                    ' 座標を生成します。
                    Call .SetPosition( _
                      i - 2.5 + 5 * Rnd(), 0, j - 2.5 + 5 * Rnd())
                    ' 形状を設定します。
                    ' 幹には焦げた茶色を設定します。
                    Call .AddMesh( _
                      mshCylinder, _
                      VbD3d9.CColor(0.5F, 0, 0, 1.0F), _
                      "")
                    ' これらは全て葉なので明るい緑を設定します。
                    Call .AddMesh( _
                      mshCrown1, _
                      VbD3d9.CColor(0, 0.7F, 0, 1.0F), _
                      "")
                    Call .AddMesh( _
                      mshCrown2, _
                      VbD3d9.CColor(0, 0.8F, 0, 1.0F), _
                      "")
                    Call .AddMesh( _
                      mshCrown3, _
                      VbD3d9.CColor(0, 0.9F, 0, 1.0F), _
                      "")
                End With
            Next i
        Next j

        ' 地面が回転するように設定します。
        Call fmRoot.SetRotation(0, 1, 0, 0.1F)
    End Sub

    ''' <summary>
    ''' Linear fog grows from none at 10 to full at 100. At distance 55 it is (100-55)/(100-10) =
    ''' 0.5, so half fogged.
    ''' </summary>
    Private Sub SetMaterials()
        ' RenderState プロパティを設定して霧を使います。
        With VbD3d9.D3DDevice.RenderState
            ' 霧を有効にします。
            .FogEnable = CheckBox1.Checked
            ' 霧の色を設定します。
            .FogColor = Color.White
            ' 霧を掛け始める距離を設定します。
            .FogStart = 10.0F
            ' 霧が完全に掛かってしまう距離を設定します。
            .FogEnd = 100.0F
            ' 霧の計算方法を設定します。ここでは線形を指定しています。
            .FogVertexMode = _
              Microsoft.DirectX.Direct3D.FogMode.Linear
        End With
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Call RenderObject()
    End Sub

    Private Sub RenderObject()
        Call VbD3d9.ClearScene(1, 1, 1)
        ' All drawing, including the caption text, must happen between BeginScene and EndScene.
        Call VbD3d9.D3DDevice.BeginScene()

        ' Timer gives seconds since midnight as a Double, which is narrowed to Single here.
        Call fmRoot.Render(VbD3d9.D3DDevice, CSng(Microsoft.VisualBasic.DateAndTime.Timer))

        ' The "|" marks where ShowMessage starts a new line.
        Call ShowMessage( _
          "RenderState.FogEnableプロパティなどを使って" & _
          "|霧の効果を出しています。")

        Call VbD3d9.D3DDevice.EndScene()
        Call VbD3d9.PresentScene()
    End Sub

    ''' <summary>
    ''' The message is split at each "|" and each piece is drawn 12 pixels below the one before. For
    ''' "A|B", "A" is drawn at y 0 and "B" at y 12. A new Font is made and disposed on every frame.
    ''' </summary>
    Private Sub ShowMessage(ByVal msg As String)
        With New Microsoft.DirectX.Direct3D.Font(VbD3d9.D3DDevice, Me.Font)
            Dim i, y As Integer
            While True
                i = InStr(msg, "|")
                If i = 0 Then
                    Call .DrawText( _
                      Nothing, msg, 0, y, Color.Black)
                    Exit While
                Else
                    Call .DrawText( _
                      Nothing, msg.Substring(0, i - 1), 0, y, Color.Black)
                    ' InStr is 1-based, so Substring(i) drops both the drawn piece and the bar.
                    msg = msg.Substring(i)
                    y = y + 12
                End If
            End While
            Call .Dispose()
        End With
    End Sub

    ' チェックボックスをクリックしてフォグの設定を変更します。
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' The checkbox can change before the button creates the device. In that case fog setup is
        ' skipped here, and Button1_Click applies the current check state later.
        If VbD3d9.D3DDevice Is Nothing Then Exit Sub
        Call SetMaterials()
    End Sub

End Class
