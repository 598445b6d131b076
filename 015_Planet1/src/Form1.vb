' Sets up Direct3D when the button is clicked and builds a sun with three planets and a moon as a
' tree of SimpleFrame objects. A timer then redraws the scene on every tick. Each redraw tilts the
' root frame about the X axis by the scroll bar's value and renders the tree with a time value
' taken from the clock. The caption is split at "|" and drawn as one line of text per part. The
' button must run first, because the timer and the frames rely on the device it creates.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1
    Dim fmRoot As New SimpleFrame

    ' ボタンをクリックしたとき呼び出されます。
    Private Sub Button1_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles Button1.Click
        ' Direct3D を初期化します。
        If (InitD3d(PictureBox1, DeviceType.Hardware) = 0) Then
            ' A zero result from InitD3d stops the setup here, so no camera, light or frame is
            ' made and the timer stays off.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' カメラを設定します。
        Dim eye As New Vector3(0, 0, -50)
        Dim center As New Vector3(0, 0, 0)
        Dim up As New Vector3(0, 1, 0)
        SetCamera(eye, center, up)

        ' 透視図法を設定します。
        SetProjection(CSng(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height), _
            20, 1, 1000)

        ' ライトを設定します。
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        ' 材質を設定します。
        SetMaterials()

        ' オブジェクトを作成します。
        Create3DObject()

        ' タイマーを作動させます。
        Timer1.Enabled = True
    End Sub

    ' 材質を設定します。
    Private Sub SetMaterials()


    End Sub

    ' オブジェクトを作成します。
    Private Sub Create3DObject()
        ' ルート フレームに太陽を用意します。
        Dim sphere As Mesh
        ' A second click builds the system again on a new root, not beside the first one.
        fmRoot = New SimpleFrame
        sphere = Mesh.Sphere(D3DDevice, 2, 24, 12)
        fmRoot.AddMesh(sphere, Color.Yellow, "")

        '水星
        Dim mer As SimpleFrame
        mer = fmRoot.CreateChild("")
        mer.SetRotation(0, 1, 0, 4.15)
        sphere = Mesh.Sphere(D3DDevice, 0.244, 12, 6)
        ' The mesh is shifted 3.87 units along X away from its frame's origin, which is where the
        ' sun sits at the root; the planets after it use 7.23 and 10.
        TranslateMesh(sphere, 3.87, 0, 0)
        mer.AddMesh(sphere, Color.Yellow, "")

        '金星
        Dim ven As SimpleFrame
        ven = fmRoot.CreateChild("")
        ven.SetRotation(0, 1, 0, 1.6252781)
        sphere = Mesh.Sphere(D3DDevice, 0.6052, 24, 12)
        TranslateMesh(sphere, 7.23, 0, 0)
        ven.AddMesh(sphere, Color.Lime, "")

        '地球
        Dim ear As SimpleFrame
        ear = fmRoot.CreateChild("")
        ear.SetRotation(0, 1, 0, 1)
        sphere = Mesh.Sphere(D3DDevice, 0.6378, 24, 12)
        TranslateMesh(sphere, 10, 0, 0)
        ear.AddMesh(sphere, Color.LightBlue, "")



        Dim gc As SimpleFrame
        gc = ear.CreateChild("")
        ' The position (10, 0, 0) matches the shift given to the earth mesh, and the rotation
        ' value -1 is the negative of the earth frame's 1 on the same Y axis.
        gc.SetPosition(10.0#, 0.0#, 0.0#)   ' 移動する位置への変換を設定します。
        gc.SetRotation(0, 1, 0, -1)
        '月
        Dim moon As SimpleFrame
        moon = gc.CreateChild("")
        ' This axis (0.5, 1, 0) leans away from Y, unlike the planets' axes.
        moon.SetRotation(0.5, 1, 0, 13.525926)
        sphere = Mesh.Sphere(D3DDevice, 0.1738, 12, 6)
        TranslateMesh(sphere, 0, 0, 0.8)
        moon.AddMesh(sphere, Color.Orange, "")


    End Sub

    ' 表示します。
    Private Sub Timer1_Tick(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) _
        Handles Timer1.Tick
        RenderObject()                 ' オブジェクトを描画します。
    End Sub

    ' オブジェクトを描画します。
    Private Sub RenderObject()
        ' 描画をクリアします。
        ClearScene()

        ' 描画を開始します。
        D3DDevice.BeginScene()

        ' オブジェクトを描画します。

        Dim tilt As Single
        ' For example, a scroll value of 5 gives 45 multiplied by C_DEG.
        tilt = (HScrollBar1.Value * 9) * C_DEG

        fmRoot.SetOrientationByRotation(1, 0, 0, -tilt)

        ' DateAndTime.Timer counts seconds since midnight, so the value passed here keeps changing
        ' from one tick to the next.
        fmRoot.Render(D3DDevice, -DateAndTime.Timer / 3)

        ' 説明を表示します。
        ShowMessage("独自のSimpleFrameオブジェクトを使って惑星の|モデルを描いたものです。")

        ' 描画を終了します。
        D3DDevice.EndScene()

        ' 描画内容を表示します。
        PresentScene()
    End Sub

    ' メッセージを表示します。
    Private Sub ShowMessage(ByVal msg As String)
        Dim txt As Microsoft.DirectX.Direct3D.Font
        Dim i As Integer
        Dim y As Integer

        ' Font オブジェクトを作成します。
        txt = New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)

        ' | を区切りとしてメッセージを表示します。
Again:
        ' メッセージを表示します。
        i = InStr(msg, "|")
        If (i = 0) Then
            txt.DrawText(Nothing, msg, _
                0, y, System.Drawing.Color.White)
        Else
            ' InStr counts from 1, so for "ab|cd" i is 3, this draws "ab", and Substring(3) then
            ' leaves "cd".
            txt.DrawText(Nothing, msg.Substring(0, i - 1), _
                0, y, System.Drawing.Color.White)

            ' 残りの部分を取得します。
            msg = msg.Substring(i)

            ' 表示する位置を設定します。
            y += 12

            ' Each part is drawn 12 pixels below the one before, starting from a y of 0.
            GoTo Again
        End If

        ' Font オブジェクトを破棄します。
        txt.Dispose()
    End Sub

End Class
