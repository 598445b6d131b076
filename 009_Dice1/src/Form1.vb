' Sets up Direct3D on PictureBox1 and draws a spinning cube textured as a die. The button click
' builds the scene and then enables Timer1. Each tick rotates the world transform by the time of
' day, picks the texture magnification filter from CheckBox1 and redraws. imMesh is filled by
' Create3DObject, which runs before the timer is enabled. It must be filled before RenderObject
' runs, because RenderObject draws it. FileFind locates dice.bmp for the texture.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class Form1
    ''' <summary>
    ''' Direct3D Meshオブジェクト
    ''' </summary>
    Private imMesh As Microsoft.DirectX.Direct3D.Mesh

    '''<summary>3Dオブジェクトの初期化と描画を行う</summary>

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '===== Direct3Dを初期化する (PictureBox1を3D表示領域とする)
        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            'HALが使えない場合
            MsgBox("Direct3Dは使えません。")
            ' Leaving here keeps Timer1 disabled, so the tick handler never touches an
            ' uninitialised device or a missing mesh.
            Exit Sub
        End If

        '===== カメラの位置を設定する
        'オブジェクトの手前わずか(0,3,-10の位置から、
        '原点(0,0,0)の方向を見る。上方向がy軸方向
        SetCamera(New Vector3(0, 3, -10), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        'アスペクト比とビュー範囲を設定
        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)

        '===== ライト(照明)を設定する
        'ディレクショナル・ライト1灯とアンビエントライト(環境光)1灯
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2) '環境光で周りを照らす

        '=====マテリアルとテクスチャの設定
        SetMaterials()

        '===== 3Dオブジェクトの設定
        Create3DObject()

        '===== 動画開始
        Timer1.Enabled = True
    End Sub

    ''' <summary>マテリアルとテクスチャを設定する</summary>
    Private Sub SetMaterials()
        Dim fn As String

        '後でテクスチャを貼り込む場合も、白色で設定しておく
        Dim mtrl As Direct3D.Material
        ' The material is a structure used without New, so unset fields keep their defaults. With
        ' white ambient, the 0.2 ambient light lights faces turned away from the directional light
        ' at 20%.
        mtrl.Diffuse = Color.White
        mtrl.Ambient = Color.White
        D3DDevice.Material = mtrl

        'テクスチャの設定 dice.bmpを読み込む
        fn = FileFind("dice.bmp")
        ' FileFind returns an empty string after showing its own message, so a missing file leaves
        ' the cube untextured in the white material instead of failing.
        If fn <> "" Then
            Dim tx As Texture = TextureLoader.FromFile(D3DDevice, fn)
            D3DDevice.SetTexture(0, tx)
        End If
    End Sub


    ''' <summary>頂点配列の設定※Mesh配列で描画</summary>
    Private Sub Create3DObject()
        Dim V(23) As Direct3D.CustomVertex.PositionNormalTextured
        Dim I(35) As Short

        Const sz As Single = 1

        ' 1枚目の面を追加
        SetPositionTexture(V(0), sz, sz, -sz, 0.25, 0.25)
        SetPositionTexture(V(1), sz, -sz, -sz, 0.5, 0.25)
        SetPositionTexture(V(2), -sz, -sz, -sz, 0.5, 0.5)
        SetPositionTexture(V(3), -sz, sz, -sz, 0.25, 0.5)
        SetIndexData(I, 0, New Short() {0, 1, 2, 2, 3, 0})

        ' 2枚目の面を追加
        SetPositionTexture(V(4), sz, sz, -sz, 0.5, 0.25)
        SetPositionTexture(V(5), sz, sz, sz, 3 / 4, 1 / 4)
        SetPositionTexture(V(6), sz, -sz, sz, 3 / 4, 1 / 2)
        SetPositionTexture(V(7), sz, -sz, -sz, 0.5, 0.5)
        SetIndexData(I, 6, New Short() {4, 5, 6, 6, 7, 4})

        ' 3枚目の面を追加
        SetPositionTexture(V(8), sz, sz, sz, 1 / 4, 3 / 4)
        SetPositionTexture(V(9), -sz, sz, sz, 0.5, 3 / 4)
        SetPositionTexture(V(10), -sz, -sz, sz, 0.5, 1)
        SetPositionTexture(V(11), sz, -sz, sz, 1 / 4, 1)
        SetIndexData(I, 12, New Short() {8, 9, 10, 10, 11, 8})

        ' 4枚目の面を追加
        SetPositionTexture(V(12), -sz, sz, sz, 0, 1 / 4)
        SetPositionTexture(V(13), -sz, sz, -sz, 1 / 4, 1 / 4)
        SetPositionTexture(V(14), -sz, -sz, -sz, 1 / 4, 0.5)
        SetPositionTexture(V(15), -sz, -sz, sz, 0, 0.5)
        SetIndexData(I, 18, New Short() {12, 13, 14, 14, 15, 12})

        ' 5枚目の面を追加
        SetPositionTexture(V(16), -sz, sz, -sz, 1 / 4, 0)
        SetPositionTexture(V(17), -sz, sz, sz, 0.5, 0)
        SetPositionTexture(V(18), sz, sz, sz, 0.5, 1 / 4)
        SetPositionTexture(V(19), sz, sz, -sz, 1 / 4, 1 / 4)
        SetIndexData(I, 24, New Short() {16, 17, 18, 18, 19, 16})

        ' 6枚目の面を追加
        SetPositionTexture(V(20), -sz, -sz, -sz, 1 / 4, 0.5)
        SetPositionTexture(V(21), sz, -sz, -sz, 0.5, 0.5)
        SetPositionTexture(V(22), sz, -sz, sz, 0.5, 0.75)
        SetPositionTexture(V(23), -sz, -sz, sz, 1 / 4, 0.75)
        SetIndexData(I, 30, New Short() {20, 21, 22, 22, 23, 20})

        ' The arguments are 12 triangles and 24 vertices. ComputeNormals runs after both buffers
        ' are filled because it derives the normals from the triangles just stored.
        imMesh = New Direct3D.Mesh(12, 24, 0, CustomVertex.PositionNormalTextured.Format, D3DDevice)
        imMesh.SetVertexBufferData(V, LockFlags.None)
        imMesh.SetIndexBufferData(I, LockFlags.None)
        imMesh.ComputeNormals()
    End Sub


    ''' <summary>アニメーション開始</summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Microsoft.VisualBasic.Timer is seconds since midnight, so X turns 1 radian per second
        ' and Y 1/2.1 as fast; at 63 s that is 63 and 30 radians.
        Dim m1 As Matrix = Matrix.RotationX(CSng(Microsoft.VisualBasic.Timer))
        Dim m2 As Matrix = Matrix.RotationY(CSng(Microsoft.VisualBasic.Timer / 2.1))
        D3DDevice.Transform.World = m1 * m2

        ' The checkbox is read on every tick, so toggling it changes the very next frame.
        If CheckBox1.Checked Then
            D3DDevice.SamplerState(0).MagFilter = TextureFilter.Linear
        Else
            D3DDevice.SamplerState(0).MagFilter = TextureFilter.None
        End If

        RenderObject()
    End Sub

    ''' <summary>3Dオブジェクトの描画</summary>
    Private Sub RenderObject()
        '画面全体を初期化(バックバッファをクリア)
        ClearScene()

        '描画を開始
        D3DDevice.BeginScene()

        '=====  imMesh=立方体を描画
        imMesh.DrawSubset(0)

        ' "|" marks a line break for ShowMessage.
        ShowMessage("PositionNormalTextured型の頂点を利用して" + "|" + _
                    "立方体の表面にサイコロの目を描いています。")

        '描画を終了
        D3DDevice.EndScene()

        'バックバッファをフロントに転送
        PresentScene()
    End Sub


    Private Sub ShowMessage(ByVal msg As String)
        ' The font is created and disposed on every call, which here means once per frame.
        Dim fnt As New Direct3D.Font(D3DDevice, Me.Font)

        Dim vpos As Integer = 0
        Do
            ' InStr is 1-based while Substring is 0-based. For "ab|cd", p is 3: "ab" is drawn and
            ' msg becomes "cd". Lines are spaced a fixed 12 pixels apart.
            Dim p As Integer = InStr(msg, "|")
            If p = 0 Then
                fnt.DrawText(Nothing, msg, 0, vpos, Color.White)
                Exit Do
            Else
                fnt.DrawText(Nothing, msg.Substring(0, p - 1), 0, vpos, Color.White)
                msg = msg.Substring(p)
                vpos += 12
            End If
        Loop

        fnt.Dispose()
    End Sub

    'ファイル名を探す
    Private Function FileFind(ByVal f As String) As String
        ' Any error in a lookup falls through to the next statement rather than aborting the
        ' search.
        On Error Resume Next

        If My.Computer.FileSystem.FileExists(f) Then Return f

        'パスがある場合は除く
        Dim p As Integer = InStrRev(f, "\")
        If p > 0 Then
            f = Mid(f, p + 1)
        End If

        'カレントディレクトリ
        Dim path = My.Computer.FileSystem.CurrentDirectory
        If Not path Like "*\" Then path = path + "\"
        If My.Computer.FileSystem.FileExists(path + f) Then Return path + f

        'アプリの位置
        path = Application.StartupPath
        If Not path Like "*\" Then path = path + "\"
        If My.Computer.FileSystem.FileExists(path + f) Then Return path + f

        'デバッグ環境なら、1つ上がプロジェクトの場所
        Dim p2 As String
        ' "\bin\Debug\" is 11 characters, so dropping 10 keeps the trailing backslash:
        ' "X\bin\Debug\" becomes "X\". The Release and bin cases drop 12 of 13 and 4 of 5 the same
        ' way.
        If path Like "*\bin\Debug\" Then
            p2 = path.Substring(0, path.Length - 10)
            If My.Computer.FileSystem.FileExists(p2 + f) Then Return p2 + f
        End If

        If path Like "*\bin\Release\" Then
            p2 = path.Substring(0, path.Length - 12)
            If My.Computer.FileSystem.FileExists(p2 + f) Then Return p2 + f
        End If

        If path Like "*\bin\" Then
            p2 = path.Substring(0, path.Length - 4)
            If My.Computer.FileSystem.FileExists(p2 + f) Then Return p2 + f
        End If

        MsgBox("ファイル " + f + " が見つかりません。")
        ' Callers treat the empty string as "not found".
        Return String.Empty
    End Function

End Class
