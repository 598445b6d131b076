' Builds a cylinder of radius 1 from z = -2 to z = 2 in one Direct3D vertex buffer and spins it
' about the Y axis on a timer. Button1_Click sets up the device, camera, projection, lights and
' material. It then has Create3DObject fill and bind the buffer before it enables the timer, so
' every Timer1_Tick can rely on the bound stream. Each tick sets the world rotation, and
' RenderObject draws the two caps and the side from fixed offsets into that single buffer, then
' overlays text.
Imports Microsoft.DirectX

Public Class Form1
    ''' <summary>
    ''' Number of points around the circle; the vertex array size, the buffer offsets and the
    ''' primitive counts in RenderObject all derive from it.
    ''' </summary>
    Private Const nSlices As Integer = 32

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '描画環境を初期化する
        If InitD3d(PictureBox1, Microsoft.DirectX.Direct3D.DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        ' カメラの位置と注視点を設定する
        SetCamera(New Microsoft.DirectX.Vector3(0, 3, -10), New Microsoft.DirectX.Vector3(0, 0, 0), New Microsoft.DirectX.Vector3(0, 1, 0))

        ' 視野を設定する
        SetProjection(CSng(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height), 20, 1, 1000)

        ' ライトを設定する
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        ' 環境光を設定する()
        SetAmbientLight(0.2, 0.2, 0.2)


        '使用する材質をセットする
        SetMaterials()
        ' 3D物体の作成
        Create3DObject()
        ' カメラ等の設定完了
        Timer1.Enabled = True

    End Sub
    Private Sub SetMaterials()
        Dim Mtrl As Direct3D.Material

        ' 物体の材質を設定する
        Mtrl.Diffuse = Color.Red
        ' Copying diffuse into ambient lets the 0.2 ambient light also show red on faces turned
        ' away from the directional light.
        Mtrl.Ambient = Mtrl.Diffuse

        D3DDevice.Material = Mtrl
    End Sub

    Private Sub Create3DObject()
        Dim i, iV As Integer
        Dim Theta As Single
        ' Holds 32 top-cap, 32 bottom-cap and 66 side vertices, 130 in all, since a Visual Basic
        ' array bound is the length minus one.
        Dim vPN(2 * nSlices + (nSlices + 1) * 2 - 1) As Direct3D.CustomVertex.PositionNormal
        Dim vb As Direct3D.VertexBuffer

        ' 上面の点を定義
        iV = 0
        For i = 0 To nSlices - 1
            Theta = 2 * Math.PI * i / nSlices
            SetPositionNormal(vPN(iV), CSng(1 * Math.Cos(Theta)), _
                                       CSng(1 * Math.Sin(Theta)), 2, _
                                       0, 0, 1)
            iV = iV + 1
        Next i
        ' 底面の点を定義
        For i = 0 To nSlices - 1
            Theta = 2 * Math.PI * i / nSlices
            ' Negating the sine walks the bottom circle the other way, so its fan winds opposite
            ' to the top's, matching a face that points toward -z.
            SetPositionNormal(vPN(iV), CSng(1 * Math.Cos(Theta)), _
                                       CSng(-1 * Math.Sin(Theta)), -2, _
                                       0, 0, -1)
            iV = iV + 1
        Next i
        ' 側面の点を定義
        For i = 0 To nSlices
            ' The loop runs to nSlices inclusive, so the last top/bottom pair repeats angle 0 and
            ' closes the strip; each pair shares an outward radial normal.
            Theta = 2 * Math.PI * i / nSlices
            SetPositionNormal(vPN(iV), CSng(1 * Math.Cos(Theta)), _
                              CSng(1 * Math.Sin(Theta)), 2, _
                              CSng(Math.Cos(Theta)), _
                              CSng(Math.Sin(Theta)), _
                              0)
            iV = iV + 1
            SetPositionNormal(vPN(iV), CSng(1 * Math.Cos(Theta)), _
                              CSng(1 * Math.Sin(Theta)), -2, _
                              CSng(Math.Cos(Theta)), _
                              CSng(Math.Sin(Theta)), _
                              0)
            iV = iV + 1
        Next i
        ' バッファオブジェクトを作成
        vb = New Direct3D.VertexBuffer(D3DDevice, Direct3D.CustomVertex.PositionNormal.StrideSize * iV, Direct3D.Usage.SoftwareProcessing, Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Normal, Direct3D.Pool.Default)
        ' 頂点バッファにデータをコピー
        vb.SetData(vPN, 0, 0)
        ' バッファをストリームソースに設定
        D3DDevice.SetStreamSource(0, vb, 0, Direct3D.CustomVertex.PositionNormal.StrideSize)
        ' 頂点フォーマットを設定
        D3DDevice.VertexFormat = Direct3D.VertexFormats.Position Or Direct3D.VertexFormats.Normal

    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' 回転変換(時間をベースに回転させる)
        Dim MatWorld As Microsoft.DirectX.Matrix
        ' DateAndTime.Timer is seconds since midnight used directly as radians, so the cylinder
        ' turns once about every 6.28 seconds.
        MatWorld = Microsoft.DirectX.Matrix.RotationY(CSng(DateAndTime.Timer))
        D3DDevice.Transform.World = MatWorld

        ' 回転後のシーンを描画
        RenderObject()

    End Sub

    Private Sub RenderObject()

        ClearScene()         ' 画面をクリア
        ' A fan of n vertices gives n - 2 triangles, so each cap is 30 triangles starting at
        ' offsets 0 and 32, and the 66-vertex strip from offset 64 gives 64 triangles.
        D3DDevice.BeginScene()                 ' 描画を開始

        ' 上面を描画
        D3DDevice.DrawPrimitives(Direct3D.PrimitiveType.TriangleFan, 0, nSlices - 2)
        ' 底面を描画
        D3DDevice.DrawPrimitives(Direct3D.PrimitiveType.TriangleFan, nSlices, nSlices - 2)
        ' 側面を描画
        D3DDevice.DrawPrimitives(Direct3D.PrimitiveType.TriangleStrip, 2 * nSlices, 2 * (nSlices))

        ShowMessage("DrawPrimitiveメソッドのTriangleFanモードで底面を|TriangleStripモードで側面を描画しています。")


        D3DDevice.EndScene()                   ' 描画を終了
        PresentScene()       ' 画面を更新


    End Sub
    ''' <summary>
    ''' Draws each '|'-separated segment on its own row, 12 pixels below the last; RenderObject's
    ''' message has one separator, so it draws rows at Y = 0 and Y = 12.
    ''' </summary>
    Private Sub ShowMessage(ByVal msg As String)
        Dim i, Y As Integer
        Dim MyFont As New Direct3D.Font(D3DDevice, Me.Font)  ' フォント設定

        Y = 0
        Do
            i = InStr(msg, "|")                     ' 区切りマークを検索
            If i = 0 Then                           ' 区切りマークがなければ
                MyFont.DrawText(Nothing, msg, 0, Y, Color.White)   ' 画面に表示
                Exit Do
            End If
            'メッセージを表示
            MyFont.DrawText(Nothing, Mid(msg, 1, i - 1), 0, Y, Color.White)
            ' Mid with only a start position keeps everything after the separator for the next
            ' pass.
            msg = Mid(msg, i + 1)                   ' 区切りマーク以降のメッセージ
            Y = Y + 12
        Loop
        MyFont.Dispose()
    End Sub

End Class
