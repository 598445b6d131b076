''' <summary>
''' Builds twenty frames of an animated, decaying circular wave as a 3D surface plot and plays them
''' back in a loop. The button click sets up Direct3D, the camera, the projection and the lights,
''' and then builds the frames. Each frame's height grid becomes a mesh whose vertex bytes are
''' copied into pd. The last mesh goes into fmRoot. On each tick, Timer1 copies the next frame's
''' bytes into that mesh and draws the scene, so it must start only after pd and fmRoot are filled.
''' </summary>
Public Class Form1

    Private fmRoot As New VbD3d9.SimpleFrame
    Private Structure PlotData
        Dim vdata() As Byte
    End Structure
    ''' <summary>
    ''' Holds one vertex-byte snapshot per animation frame, indexed 0 to 19 to match the build loop
    ''' and the Mod 20 in Timer1_Tick.
    ''' </summary>
    Private pd(19) As PlotData

    '
    'Button1(プロット作成ボタン)クリック時
    '
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        'Direct3Dオブジェクトの初期化
        If VbD3d9.InitD3d(PictureBox1, Microsoft.DirectX.Direct3D.DeviceType.Hardware) = 0 Then

            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        'シーンの描画
        VbD3d9.SetCamera(New Microsoft.DirectX.Vector3(0.0!, 40.0!, -40.0!), New Microsoft.DirectX.Vector3(0.0!, 0.0!, 0.0!), New Microsoft.DirectX.Vector3(0.0!, 1.0!, 0.0!))
        VbD3d9.SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20.0!, 1.0!, 1000.0!)
        VbD3d9.SetDirectionalLight(1.0!, 1.0!, 1.0!, -1.0!, -1.0!, 1.0!, 0)
        VbD3d9.SetAmbientLight(0.2!, 0.2!, 0.2!)
        Call SetMaterials()
        Call Create3DObject()

        '操作できる様にする
        Timer1.Enabled = True

    End Sub

    Private Sub SetMaterials()

        VbD3d9.D3DDevice.RenderState.SpecularEnable = True

    End Sub

    Private Sub Create3DObject()
        Dim xnum, ynum As Integer
        Dim r As Single
        Dim frame As Integer
        Dim stmp As Microsoft.DirectX.GraphicsStream '頂点情報の一括取得対策用
        Dim zdata(20, 20) As Single
        Dim mPlot As Microsoft.DirectX.Direct3D.Mesh = Nothing

        '進行状況表示クラスを作成
        Dim f2 As Form2 = Form2
        f2.StartPosition = FormStartPosition.Manual
        f2.Location = New System.Drawing.Point(Me.Left + (Me.Width - f2.Width) / 2, _
                                                Me.Top + (Me.Height - f2.Height) / 2)
        f2.Percent(0)
        f2.Show()
        f2 = Nothing

        'プロット作成
        For frame = 0 To 19
            ' Frame 5 shows 25 percent, and the bar stops at 95 before the dialog closes.
            Form2.Percent((frame / 20.0!) * 100.0!)

            'データを用意
            For xnum = 0 To 20
                For ynum = 0 To 20
                    ' Grid indices 0 to 20 become coordinates from -10 to 10, so the wave is
                    ' centred on the origin. For example, x=3 and y=4 give r=5.
                    Dim x As Integer = xnum - 10
                    Dim y As Integer = ynum - 10
                    r = Math.Sqrt(x * x + y * y)
                    ' The phase advances by 2π/20 per frame, so a frame 20 would match frame 0 and
                    ' the loop has no seam. The amplitude 3 shrinks by e^(-r/5), to about 0.37 of
                    ' it at r=5.
                    zdata(xnum, ynum) = 3 * Math.Cos(r - 2 * 3.141592 * frame / 20) * Math.Exp(-r / 5)
                Next ynum
            Next xnum

            'プロットメッシュ作成
            mPlot = VbD3d9.CreatePlot(VbD3d9.D3DDevice, zdata, 10, 10, True, True)

            'アニメーション
            stmp = mPlot.LockVertexBuffer(Microsoft.DirectX.Direct3D.LockFlags.None)
            ' Playback writes these bytes into the mesh from the last frame, so every snapshot
            ' must share that mesh's vertex layout and length.
            pd(frame).vdata = CType(stmp.Read(GetType(Byte), CInt(stmp.Length)), Byte())
            mPlot.UnlockVertexBuffer()
        Next

        '進行状況表示クラスを閉じる
        Form2.Close()

        'メッシュをフレームにセット
        ' A second click builds the plot again on a new root, not beside the first one.
        fmRoot = New VbD3d9.SimpleFrame
        With fmRoot
            ' Only the frame-19 mesh is kept for display, and the earlier meshes serve only as
            ' sources of vertex bytes.
            .AddMesh(mPlot, "")
            'マテリアル
            With .Materials(0)
                .Diffuse = VbD3d9.CColor(1.0, 0.5, 0.0, 1.0)
                .Ambient = .Diffuse
                .Specular = Color.White
                .SpecularSharpness = 5
            End With
            .SetRotation(0.0!, 1.0!, 0.0!, Math.PI)
        End With

    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Static keeps the index between ticks. It starts at 0, so the first tick shows frame 1,
        ' and Mod 20 wraps 19 back to 0.
        Static frame As Integer

        frame = (frame + 1) Mod 20
        fmRoot.Meshes(0).SetVertexBufferData(pd(frame).vdata, Microsoft.DirectX.Direct3D.LockFlags.None)
        RenderObject()

    End Sub

    Private Sub RenderObject()

        'シーンをクリア
        VbD3d9.ClearScene()

        'シーンの描画を開始
        VbD3d9.D3DDevice.BeginScene()

        fmRoot.Render(VbD3d9.D3DDevice, DateAndTime.Timer)

        'メッセージを表示
        ShowMessage("VbD3d9.vb内のCreatePlotプロシージャで二次元|配列を元に三次元プロットを描いています。")

        '描画を終了
        VbD3d9.D3DDevice.EndScene()

        'シーンを表示
        VbD3d9.PresentScene()
    End Sub

    '文字列を描画するプロシージャ
    Private Sub ShowMessage(ByVal msg As String)
        Dim f As New Microsoft.DirectX.Direct3D.Font(VbD3d9.D3DDevice, Me.Font)
        Dim pos, y As Integer

        Do
            ' A bar marks a line break. InStr returns a 1-based position, or 0 when no bar is
            ' left.
            pos = InStr(msg, "|")
            If pos = 0 Then
                'バーが含まれない場合は、最後の行を表示
                f.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            Else
                'バーの前までを表示
                f.DrawText(Nothing, msg.Substring(0, pos - 1), 0, y, Color.White)
            End If
            ' InStr is 1-based, so Substring(pos) drops the bar itself.
            msg = msg.Substring(pos)
            ' Each following line is drawn 12 pixels lower.
            y += 12
        Loop

        f.Dispose()

    End Sub
End Class
