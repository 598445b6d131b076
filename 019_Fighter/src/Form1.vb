' Builds a fighter model from meshes and spins it in a Direct3D view inside PictureBox1.
' Button1_Click starts the device, sets the camera, projection, lights and blending render states,
' then calls Create3DObject and starts Timer1. Create3DObject hangs every mesh on a child frame
' named "fighter" under fmRoot and fills the five orientation key vectors. Each Timer1_Tick steps
' OrnIndex, blends the child's facing between two neighbouring keys, and redraws the frame tree
' with a text overlay. The timer must start only after Create3DObject, since the tick reads
' fmRoot, vOrn and vOrnUp.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1
    Dim fmRoot As New SimpleFrame

    ''' <summary>
    ''' Holds five entries, indexed 0 to OrnMax - 1 by Timer1_Tick.
    ''' </summary>
    Dim vOrn() As Vector3   '作ったフレームの方向
    Dim vOrnUp() As Vector3   'フレームの上方向

    'アニメーションの進み具合を表す変数
    Dim OrnIndex As Integer
    ''' <summary>
    ''' Count of key orientations; it must equal the length of vOrn and vOrnUp.
    ''' </summary>
    Const OrnMax = 5

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Direct3Dの準備をする
        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        'カメラの位置を決める
        SetCamera(New Vector3(0, 0, -30), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        '透視投影を準備する
        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, _
            20, 1, 1000)

        '光源を配置する
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        SetMaterials()

        Create3DObject()

        ' Started last so the first tick finds the model and key arrays already built.
        Timer1.Enabled = True

    End Sub

    Private Sub Create3DObject()
        '戦闘機全体を含むSimpleFrameオブジェクトを作る
        '「名前」をつけると、完成後に操作するときに
        '名前を指定して操作できる
        ' A second click builds the fighter again on a new root, not beside the first one.
        fmRoot = New SimpleFrame
        ' Timer1_Tick finds this frame by the name "fighter" through fmRoot.Item.
        Dim m_3D As SimpleFrame = fmRoot.CreateChild("fighter")
        Dim k As Integer
        Dim i As Integer
        Dim dtypMesh As Mesh
        Dim pts() As Single
        Dim xs() As Single
        Dim ys() As Single

        '胴体を回転体で作る
        pts = New Single() {0, 10, 0, 0.5, 10, 1, 1, 9, 1, 2, 0, 1, 2, -8, 0, 0, -8, 0}

        dtypMesh = CreateRotator(D3DDevice, 32, pts)

        ' AddMesh returns the mesh's index, which is then used to reach its entry in Materials.
        i = m_3D.AddMesh(dtypMesh, "")

        '主翼を2つ作る
        xs = New Single() {0, -7, 0.3, -7, 0.3, -8, 0, -7.1}
        ys = New Single() {0, 2, 0.5, 2, 0.5, -8, -1, 0}

        ' The outline is extruded, then turned twice and shifted 3.5 to one side; the second wing
        ' swaps xs and ys and shifts -3.5 to the other side.
        dtypMesh = CreatePolygonColumn(D3DDevice, xs, ys, 7)
        RotateMesh(dtypMesh, 0, 0, 1, -Math.PI / 2, 12)
        RotateMesh(dtypMesh, 1, 0, 0, -Math.PI / 2, 12)
        TranslateMesh(dtypMesh, 3.5, 0, -0.3)
        i = m_3D.AddMesh(dtypMesh, "")

        dtypMesh = CreatePolygonColumn(D3DDevice, ys, xs, 7)
        ' 1.570796 is pi/2 written out, the same turn as the first wing.
        RotateMesh(dtypMesh, 0, 0, 1, -1.570796, 12)
        RotateMesh(dtypMesh, 1, 0, 0, -1.570796, 12)
        TranslateMesh(dtypMesh, -3.5, 0, -0.3)
        i = m_3D.AddMesh(dtypMesh, "")

        '尾翼
        xs = New Single() {-0.1, -1, -0.1, 0, 0, 0.2, 0.1, 0, 0.1, -1}
        ys = New Single() {-0.3, -0.8, -0.2, 3, 0, 5, 0.2, 3, 0.3, -0.8}
        dtypMesh = CreatePolygonColumn(D3DDevice, xs, ys, 3)
        RotateMesh(dtypMesh, 1, 0, 0, -1.570796, 12)
        TranslateMesh(dtypMesh, 0, -7, -4 + 0.7)
        i = m_3D.AddMesh(dtypMesh, "")

        '主翼などの色を設定する
        For k = 0 To i
            ' k runs from 0 to the index of the tail, so the fuselage, both wings and the tail get
            ' this grey.
            With m_3D
                .Materials(k).Diffuse = CColor(0.6!, 0.6!, 0.6!, 1)
                .Materials(k).Ambient = .Materials(k).Diffuse
                .Materials(k).Specular = Color.White
                .Materials(k).SpecularSharpness = 10

            End With
        Next

        'ノズル(外側)
        pts = New Single() {1.8, -7, 0, 1.3, -10, 0}

        i = m_3D.AddMesh(CreateRotator(D3DDevice, 16, pts), "")

        With m_3D
            .Materials(i).Diffuse = CColor(0, 0, 0.5!, 1)
            .Materials(i).Ambient = .Materials(i).Diffuse
        End With

        'ノズル(内側)
        pts = New Single() {1.3, -10, 0, 1, -9, 0}

        i = m_3D.AddMesh(CreateRotator(D3DDevice, 16, pts), "")
        With m_3D
            .Materials(i).Diffuse = CColor(1, 0, 0, 1)
            .Materials(i).Ambient = .Materials(i).Diffuse
        End With

        'ノズルの奥(発光)
        pts = New Single() {1, -9, 0, 0, -9, 0}

        i = m_3D.AddMesh(CreateRotator(D3DDevice, 16, pts), "")
        With m_3D
            .Materials(i).Diffuse = CColor(1, 1, 0, 1)
            .Materials(i).Ambient = .Materials(i).Diffuse
            ' Emissive equal to diffuse makes the nozzle core show yellow whatever the lighting,
            ' because SetMaterials takes emissive colour from the material.
            .Materials(i).Emissive = .Materials(i).Diffuse
        End With

        '風防ガラス
        dtypMesh = CreateSphere(D3DDevice, 16, 1, 1, 2, Math.PI / 2)
        RotateMesh(dtypMesh, 1, 0, 0, -Math.PI / 2, 12)
        TranslateMesh(dtypMesh, 0, 2.5, -1.2)
        i = m_3D.AddMesh(dtypMesh, "")

        With m_3D
            ' Alpha 0.3 with the blending set in SetMaterials makes the canopy see-through.
            .Materials(i).Diffuse = CColor(0.2!, 0.8!, 1, 0.3!)
        End With

        '小さな回転体を4つ作って配置する
        pts = New Single() {0, 3, 0, 0.5, 1.5, 0, 0.5, 0, 0, 0.4, 0, 0, 0.4, -3, 0, 0, -3, 0}

        ' One mesh is moved step by step and cloned before each move, so each copy keeps its
        ' place: (3,-2,0.5), (-3,-2,0.5), (-4.5,-3.5,0.5), and finally the mesh itself at
        ' (4.5,-3.5,0.5).
        dtypMesh = CreateRotator(D3DDevice, 8, pts)
        TranslateMesh(dtypMesh, 3, -2, 0.5)
        i = m_3D.AddMesh(dtypMesh.Clone(0, VertexFormats.Position Or VertexFormats.Normal, D3DDevice), "")
        TranslateMesh(dtypMesh, -6, 0, 0)
        i = m_3D.AddMesh(dtypMesh.Clone(0, VertexFormats.Position Or VertexFormats.Normal, D3DDevice), "")
        TranslateMesh(dtypMesh, -1.5, -1.5, 0)
        i = m_3D.AddMesh(dtypMesh.Clone(0, VertexFormats.Position Or VertexFormats.Normal, D3DDevice), "")
        TranslateMesh(dtypMesh, 9, 0, 0)
        i = m_3D.AddMesh(dtypMesh, "")

        For k = i - 3 To i
            ' k from i - 3 to i covers just the four small bodies.
            With m_3D
                .Materials(k).Diffuse = CColor(0.8!, 0, 0, 1)
                .Materials(k).Ambient = .Materials(k).Diffuse
            End With
        Next

        '親フレームを奥へ30移動する
        fmRoot.SetPosition(0, 0, 30)

        'アニメーションさせるためにフレームの向きを決めるための配列を用意する
        'vOrn()の5つはフレームの方向を決めるためのベクトル
        vOrn = New Vector3() {New Vector3(0, 0, 1), New Vector3(0, -1, 0), _
            New Vector3(0, -1, 0), New Vector3(0, -1, 0), New Vector3(0, -1, 0)}

        'vOrnUp()の5つはフレームの上方向を決めるベクトル
        vOrnUp = New Vector3() {New Vector3(0, 1, 0), New Vector3(0, 0, 1), _
            New Vector3(1, 0, 0), New Vector3(0, 0, -1), New Vector3(-1, 0, 0)}

        'フレームの方向を初期化する
        m_3D.Orientation = New Vector3(0, 0, 1)
        ' Matches key 0 of vOrn and vOrnUp.
        m_3D.OrientationUp = New Vector3(0, 1, 0)

    End Sub

    ''' <summary>
    ''' Must run after InitD3d, since it writes to D3DDevice.
    ''' </summary>
    Private Sub SetMaterials()
        'マテリアル用のレンダー状態を設定する

        'マテリアルのアルファを有効にする
        D3DDevice.RenderState.AlphaBlendEnable = True

        '半透明用のブレンド方法を設定する
        D3DDevice.RenderState.SourceBlend = Blend.SourceAlpha
        ' Result is source × alpha + background × (1 - alpha); with the canopy's 0.3, that is 30%
        ' canopy and 70% of what lies behind it.
        D3DDevice.RenderState.DestinationBlend = Blend.InvSourceAlpha

        '放射色とハイライトをマテリアルから取り出すようにする
        D3DDevice.RenderState.EmissiveMaterialSource = ColorSource.Material
        D3DDevice.RenderState.SpecularMaterialSource = ColorSource.Material

        'ハイライトを付ける
        D3DDevice.RenderState.SpecularEnable = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim i As Integer
        Dim i1 As Integer
        Dim r As Single

        ' OrnIndex cycles 0 to 499, 100 steps per key. Example: 250 gives i = 2, r = 0.5, i1 = 3,
        ' halfway from key 2 to key 3. At 499, i = 4 and i1 wraps to 0, so the motion loops back
        ' to the start.
        OrnIndex = (OrnIndex + 1) Mod 500
        i = Int(OrnIndex / 100)
        r = (OrnIndex - 100 * i) / 100
        i1 = (i + 1) Mod OrnMax

        fmRoot.Item("fighter").Orientation = Vector3.Lerp(vOrn(i), vOrn(i1), r)
        fmRoot.Item("fighter").OrientationUp = Vector3.Lerp(vOrnUp(i), vOrnUp(i1), r)

        RenderObject()

    End Sub
    ''' <summary>
    ''' The text is drawn between BeginScene and EndScene along with the model, then the frame is
    ''' presented.
    ''' </summary>
    Private Sub RenderObject()
        ClearScene()

        D3DDevice.BeginScene()
        fmRoot.Render(D3DDevice, Microsoft.VisualBasic.DateAndTime.Timer)

        ShowMessage("Timer1_Tickの中でフレームの方向を更新して|戦闘機をアニメーションさせています。")

        D3DDevice.EndScene()

        PresentScene()
    End Sub

    ''' <summary>
    ''' Each call creates a font and disposes of it at the end, so this happens on every tick.
    ''' </summary>
    Private Sub ShowMessage(ByVal msg As String)
        Dim fnt As Microsoft.DirectX.Direct3D.Font
        fnt = New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)
        Dim pos As Integer
        Dim y As Integer

        Do
            pos = InStr(msg, "|")
            If pos = 0 Then
                fnt.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            End If

            ' InStr counts from 1, so pos - 1 characters is the text before the bar, and
            ' Substring(pos) is the text after it.
            fnt.DrawText(Nothing, msg.Substring(0, pos - 1), 0, y, Color.White)
            msg = msg.Substring(pos)
            y += 12
        Loop

        fnt.Dispose()
    End Sub
End Class
