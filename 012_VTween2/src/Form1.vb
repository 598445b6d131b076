Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports VbD3d9

Public Class Form1

    'シーン内の 3D オブジェクト
    Dim imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Button1.Click

        If InitD3d(Me.PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        '視点を設定します。
        SetCamera(New Vector3(0, 3, -30), _
            New Vector3(0, 0, 0), _
            New Vector3(0, 1, 0))

        '投影変換を設定します。
        SetProjection(CSng(Me.PictureBox1.ClientSize.Width / _
            Me.PictureBox1.ClientSize.Height), _
            20, 1, 1000)

        'デフォルトでライティングは有効です
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        'マテリアルを設定します。
        SetMaterials()

        'オブジェクトを作成します。
        Create3DObject()

        'タイマーを起動します。
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Without tweening, the TweenFactor set each tick has no effect on the shape.
    ''' </summary>
    Private Sub SetMaterials()
        '頂点の重み計算を有効にする
        D3DDevice.RenderState.VertexBlend = _
            Microsoft.DirectX.Direct3D.VertexBlend.Tweening
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles Timer1.Tick

        'ワールド変換を設定します。
        D3DDevice.Transform.World = _
            Matrix.Multiply( _
                Matrix.RotationX(CSng(Timer / 3)), _
                Matrix.RotationY(CSng(Timer / 7)))

        '0から1までの値を求めます
        Dim 正弦 As Single = CSng((1 + Math.Sin(2 * Timer)) / 2.0)
        '2つの頂点の重みを設定します
        D3DDevice.RenderState.TweenFactor = 正弦

        'ブレンドされたカラーを設定します。
        Dim mtrlBlend As Material
        ' 正弦 runs 0 to 1, so the colour moves from pure blue to pure red.
        mtrlBlend.Diffuse = ColorOperator.Lerp( _
            Color.Blue, Color.Red, 正弦)
        ' Material is a structure, so an unset Ambient stays zero and the 0.2 ambient light would
        ' add nothing to the blend.
        mtrlBlend.Ambient = mtrlBlend.Diffuse
        D3DDevice.Material = mtrlBlend

        '表示を更新します。
        RenderObject()
    End Sub

    Private Sub RenderObject()
        'ビューポートをクリアします。
        ClearScene(Color.Green)

        'シーンの描画を開始します。
        D3DDevice.BeginScene()

        '物体を描画します。
        imMesh.DrawSubset(0)

        ' "|" marks the line break for ShowMessage.
        ShowMessage("2つの頂点データを含む頂点型を作成し" & _
            "|2つの形状の間を行き来する物体を描いています。")

        'シーンの描画を終了します。
        D3DDevice.EndScene()

        'シーンを表示します。
        PresentScene()
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        ' A new font is created and disposed on every tick.
        Dim font As New Direct3D.Font(D3DDevice, Me.Font)

        'msg 内の "|" で改行します。
        Dim i As Integer, y As Integer
        Do
            i = InStr(msg, "|")
            If i = 0 Then
                'これが最後の行です。
                font.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            End If

            'i-1 文字目までを描画します。
            font.DrawText(Nothing, msg.Substring(0, i - 1), 0, y, Color.White)
            ' InStr is 1-based, so i is the bar's position and Substring(i) drops the bar itself,
            ' e.g. "ab|cd" gives i = 3, draws "ab" and leaves "cd".
            msg = msg.Substring(i)

            '１行下へ移動します。
            y += 12
        Loop

        font.Dispose()
    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs)

        If Not D3DDevice Is Nothing Then
            SetMaterials()
        End If
    End Sub
End Class
