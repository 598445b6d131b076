' Draws a spinning cylinder with Direct3D. Clicking the button sets up the device, camera,
' projection, lights and vertex-colour materials, builds one mesh and only then starts the timer,
' so ticks never see an unbuilt mesh. The mesh holds a red top cap, a blue bottom cap and a yellow
' side, each with its own vertices. Each tick rotates the world matrix about Y and redraws the
' mesh and a two-line caption.
Option Explicit On

Imports Microsoft.DirectX.Direct3D

Public Class Form1

    ''' <summary>
    ''' Built by Create3DObject and drawn on every timer tick.
    ''' </summary>
    Private imMesh As Mesh
    
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

        'Direct3D9を利用できるように初期化する
        If (InitD3d(PictureBox1, DeviceType.Hardware) = False) Then
            MsgBox("Direct3Dは使えません。")
            ' Leaving here keeps the timer off, so nothing is ever drawn without a device.
            Exit Sub
        End If

        'モデルのビュー行列を作成する
        'カメラの位置と注視点および上方向を設定
        SetCamera(New Microsoft.DirectX.Vector3(0, 3, -10), _
            New Microsoft.DirectX.Vector3(0, 0, 0), _
            New Microsoft.DirectX.Vector3(0, 1, 0))

        '射影変換行列を作成する
        'ビューボリュームを設定
        SetProjection(CSng(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height), _
            20.0!, 1.0!, 1000.0!)

        'ライトを作成する
        '光源方向の設定
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)

        '環境光の設定
        SetAmbientLight(0.2!, 0.2!, 0.2!)

        '材質の設定
        SetMaterials()

        '3Dオブジェクトの作成
        Create3DObject()

        'タイマー開始
        Timer1.Enabled = True

    End Sub
    
    '材質を設定
    Private Sub SetMaterials()

        'オブジェクトのディフューズ色を使用
        D3DDevice.RenderState.DiffuseMaterialSource = ColorSource.Color1

        'オブジェクトのアンビエント色を使用
        D3DDevice.RenderState.AmbientMaterialSource = ColorSource.Color1

    End Sub


    '3Dオブジェクトの作成
    Private Sub Create3DObject()

        '分割数
        Const NN As Long = 32

        '頂点リストを宣言
        Dim objVertex(NN * 4 + 1) As CustomVertex.PositionNormalColored

        'インデックスリストを宣言
        Dim iIndex(NN * 12 - 1) As Short

        'ローカル変数の定義
        Dim StartIndex As Long
        ' Vertex layout for NN = 32: top centre 0 and rim 1..32, bottom centre 33 and rim 34..65,
        ' then side pairs 66..129. That is 130 vertices, exactly the NN*4+2 array slots.
        Dim CurIndex As Long
        Dim NextIndex As Long
        Dim IndexPos As Long
        Dim theta As Single

        'インデックス番号
        CurIndex = 0

        '【上面】
        'ポリゴン頂点リストの上面の頂点を設定
        SetPositionColor(objVertex(CurIndex), 0.0, 0.0, 2.0, Color.Red)
        CurIndex += 1

        For Cnt As Long = 0 To NN - 1

            ' The angle steps evenly round the circle. For example, Cnt = 8 gives pi/2 and rim
            ' point (0, 1). The cylinder's axis is Z, with radius 1 and caps at z = 2 and z = -2.
            theta = CSng(2 * Math.PI * Cnt / NN)
            SetPositionColor(objVertex(CurIndex), _
                CSng(1.0 * Math.Cos(theta)), _
                CSng(1.0 * Math.Sin(theta)), _
                2.0, Color.Red)

            'インデックス番号をインクリメント
            CurIndex += 1
        Next Cnt

        'インデックス配列に各頂点座標を順序よく記録
        '時計回りに頂点リストを指定し裏面にする＝非表示（レンダーステートのカリングが有効の場合）

        For Cnt As Long = 0 To NN - 1
            ' Mod wraps the last segment back to the first rim vertex. Cnt = 31 gives triangle (0,
            ' 32, 1), which closes the fan.
            NextIndex = (Cnt + 1) Mod NN
            SetIndexData(iIndex, _
                CInt(IndexPos), _
                CShort(0), _
                CShort(Cnt + 1), _
                CShort(NextIndex + 1))
            'インデックス番号をインクリメント
            IndexPos += 3
        Next Cnt

        ' Here StartIndex is 33, the bottom centre, so bottom indices are offset past the top's 33
        ' vertices.
        StartIndex = CurIndex

        '【下面】
        'ポリゴン頂点リストの下面の頂点を設定
        SetPositionColor(objVertex(CurIndex), 0.0, 0.0, -2.0, Color.Blue)
        CurIndex += 1

        For Cnt As Long = 0 To NN - 1

            theta = CSng(2 * Math.PI * Cnt / NN)
            SetPositionColor(objVertex(CurIndex), _
                CSng(1.0 * Math.Cos(theta)), _
                CSng(1.0 * Math.Sin(theta)), _
                -2.0, Color.Blue)

            'インデックス番号をインクリメント
            CurIndex += 1
        Next Cnt

        'インデックス配列に各頂点座標を順序よく記録
        '反時計回りに頂点リストを指定し裏面にする＝非表示（レンダーステートのカリングが有効の場合）
        For Cnt As Long = 0 To NN - 1
            NextIndex = (Cnt + 1) Mod NN
            ' The last two indices are swapped relative to the top cap, so the bottom faces the
            ' opposite way.
            SetIndexData(iIndex, _
                CInt(IndexPos), _
                CShort(StartIndex), _
                CShort(StartIndex + NextIndex + 1), _
                CShort(StartIndex + Cnt + 1))
            'インデックス番号をインクリメント
            IndexPos += 3
        Next Cnt

        ' Here StartIndex is 66. The side repeats the rim positions instead of reusing the cap
        ' vertices, so it can be yellow and ComputeNormals does not blend cap and side normals at
        ' the edge.
        StartIndex = CurIndex

        '【側面】
        'ポリゴン頂点リストの各頂点を設定

        For Cnt As Long = 0 To NN - 1

            theta = CSng(2 * Math.PI * Cnt / NN)
            SetPositionColor(objVertex(CurIndex), _
                CSng(1.0 * Math.Cos(theta)), _
                CSng(1.0 * Math.Sin(theta)), _
                2.0, Color.Yellow)

            SetPositionColor(objVertex(CurIndex + 1), _
                CSng(1.0 * Math.Cos(theta)), _
                CSng(1.0 * Math.Sin(theta)), _
                -2.0, Color.Yellow)

            'インデックス番号をインクリメント
            CurIndex += 2
        Next Cnt


        'インデックス配列に各頂点座標を順序よく記録
        '時計回りに頂点リストを指定し表面にする
        For Cnt As Long = 0 To NN - 1
            NextIndex = (Cnt + 1) Mod NN
            ' Each side segment becomes two triangles over a quad. For Cnt = 0 they are (66, 67,
            ' 68) and (67, 69, 68).
            SetIndexData(iIndex, _
                CInt(IndexPos), _
                CShort(StartIndex + 2 * Cnt), _
                CShort(StartIndex + 2 * Cnt + 1), _
                CShort(StartIndex + 2 * NextIndex))
            IndexPos += 3

            SetIndexData(iIndex, _
                CInt(IndexPos), _
                CShort(StartIndex + 2 * Cnt + 1), _
                CShort(StartIndex + 2 * NextIndex + 1), _
                CShort(StartIndex + 2 * NextIndex))
            'インデックス番号をインクリメント
            IndexPos += 3
        Next Cnt

        'メッシュを作成
        imMesh = New Mesh(NN * 4, CurIndex, _
            0, CustomVertex.PositionNormalColored.Format, D3DDevice)

        '頂点配列の内容をメッシュの頂点バッファー全域にコピー
        imMesh.SetVertexBufferData(objVertex, LockFlags.None)

        'インデックスの内容をメッシュのサブセット全域にコピー
        imMesh.SetIndexBufferData(iIndex, LockFlags.None)

        '法線の計算
        imMesh.ComputeNormals()

        '頂点バッファオブジェクトの設定
        D3DDevice.VertexFormat = CustomVertex.PositionNormalColored.Format

    End Sub


    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        '行列の初期化
        Dim matWorld As New Microsoft.DirectX.Matrix

        'モデリング行列の設定
        matWorld = Microsoft.DirectX.Matrix.RotationY(CSng(Microsoft.VisualBasic.DateAndTime.Timer))
        D3DDevice.Transform.World = matWorld

        '3Dオブジェクトを表示
        RenderObject()

    End Sub


    Private Sub RenderObject()
        'バックバッファとZバッファを更新
        ClearScene()

        'シーンの描画を開始
        D3DDevice.BeginScene()

        '3Dオブジェクトの描画
        imMesh.DrawSubset(0)
        ' The vertical bar is the caption's line separator.
        ShowMessage("PositionNormalColored型の頂点を利用して|面ごとに色の異なる円柱を作成しています。")

        'シーンの描画終了
        D3DDevice.EndScene()

        '描画結果の表示を実行
        PresentScene()

    End Sub

    Private Sub ShowMessage(ByVal msg As String)

        ' A new font is created from the form's font on every call and disposed at the end.
        Dim iFont As New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)

        Dim Pos As Integer
        Dim PosY As Integer

        Do
            ' InStr is 1-based, so Pos - 1 characters precede the bar, and Substring(Pos) resumes
            ' just after it. A one-bar message prints two lines, at y = 0 and y = 12.
            Pos = InStr(msg, "|")
            If (Pos = 0) Then
                '最終行を出力
                iFont.DrawText(Nothing, msg, 0, PosY, Color.White)
                Exit Do
            Else
                '１行ごとに出力
                iFont.DrawText(Nothing, msg.Substring(0, Pos - 1), 0, PosY, Color.White)
                msg = msg.Substring(Pos)
                PosY += 12
            End If
        Loop

        '後始末
        iFont.Dispose()

    End Sub

End Class
