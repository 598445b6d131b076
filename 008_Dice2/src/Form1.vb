' Builds a textured, spinning cube in a picture box with Direct3D. A button click prepares the
' device, camera, lights and two texture stages, then fills a 24-vertex mesh and starts a timer.
' Each tick sets a time-based world rotation, picks the magnification filter and redraws the frame
' with a text overlay. The mesh field is shared between creation and drawing, so the timer must
' not run before the click handler finishes. File lookup searches several folders so the images
' are found whether the program runs from the project folder or its build output.
Imports Microsoft.DirectX.Direct3D
Imports m3 = Microsoft.DirectX

Public Class Form1

    ' Direct3D DeviceのMeshを宣言。
    Dim imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        ' Direct3Dを初期化し、使えない場合は終了。
        If VbD3d9.InitD3d(PictureBox1) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If
        Dim CameraPos As New m3.Vector3(0, 3, -10)
        Dim LookPos As New m3.Vector3(0, 0, 0)
        Dim UpVector As New m3.Vector3(0, 1, 0)
        VbD3d9.SetCamera(CameraPos, LookPos, UpVector)
        ' The aspect ratio is width over height as a Double, e.g. a 320 by 240 client area gives
        ' 1.333.
        VbD3d9.SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)
        VbD3d9.SetDirectionalLight(1, 1, 1, -1, -1, 1)
        VbD3d9.SetAmbientLight(0.2, 0.2, 0.2)
        SetMaterials()
        ' The mesh has to exist before the timer is enabled below, since every tick draws imMesh.
        Create3DObject()

        ' タイマを有効化して、描画を行う。
        Timer1.Enabled = True

    End Sub

    Private Sub SetMaterials()

        Dim Bark As String
        Dim Origin As String

        '板に描かれる模様のマテリアル。
        Dim oriMtrl As Material
        ' A white material leaves the modulated texture colours unchanged apart from lighting.
        oriMtrl.Diffuse = Color.White
        oriMtrl.Ambient = Color.White
        VbD3d9.D3DDevice.Material = oriMtrl

        ' ファイルの有無を確認。
        Origin = FileFind("dice.bmp")
        ' FileFind returns an empty string when the image is missing, so this stage is skipped and
        ' the cube is drawn without the dice pattern.
        If Origin <> "" Then

            ' 模様を読み込み、0(TSS0)番目にセット。
            Dim oriTex As Texture
            oriTex = TextureLoader.FromFile(VbD3d9.D3DDevice, Origin)
            VbD3d9.D3DDevice.SetTexture(0, oriTex)

            ' テクスチャをマテリアルと掛け合わせる。
            VbD3d9.D3DDevice.TextureState(0).ColorArgument1 = TextureArgument.TextureColor
            ' At stage 0, Current is the lit vertex colour, so the dice image is multiplied by the
            ' lighting result.
            VbD3d9.D3DDevice.TextureState(0).ColorArgument2 = TextureArgument.Current
            VbD3d9.D3DDevice.TextureState(0).ColorOperation = TextureOperation.Modulate

        End If

        ' ファイルの有無を確認。
        Bark = FileFind("bark.bmp")
        If Bark <> "" Then

            ' 樹皮を読み込み、1(TSS1)番目にセット。
            Dim barkTex As Texture
            barkTex = TextureLoader.FromFile(VbD3d9.D3DDevice, Bark)
            VbD3d9.D3DDevice.SetTexture(1, barkTex)

            ' テクスチャを前段の結果と掛け合わせる。
            VbD3d9.D3DDevice.TextureState(1).ColorArgument1 = TextureArgument.TextureColor
            ' At stage 1, Current is the stage 0 output, so the bark and dice colours are
            ' multiplied together.
            VbD3d9.D3DDevice.TextureState(1).ColorArgument2 = TextureArgument.Current
            VbD3d9.D3DDevice.TextureState(1).ColorOperation = TextureOperation.Modulate
        End If

    End Sub

    Private Sub Create3DObject()

        ' 6面体を入れるMesh（箱）を作る。
        imMesh = New Mesh(12, 24, 0, VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture2, VbD3d9.D3DDevice)
        Dim VertexArray As m3.GraphicsStream
        Dim IndexArray As m3.GraphicsStream

        ' 中身接続用のスイッチ（栓）を作る。
        VertexArray = imMesh.LockVertexBuffer(LockFlags.None)
        IndexArray = imMesh.LockIndexBuffer(LockFlags.None)

        ' 四角形1面目を作る。
        WritePositionTexture(VertexArray, 1, 1, -1, 0.25, 0.25)
        WritePositionTexture(VertexArray, 1, -1, -1, 0.5, 0.25)
        WritePositionTexture(VertexArray, -1, -1, -1, 0.5, 0.5)
        WritePositionTexture(VertexArray, -1, 1, -1, 0.25, 0.5)
        ' Indices count from the start of the whole vertex buffer, so face n uses 4n to 4n+3. This
        ' face splits into triangles 0-1-2 and 2-3-0.
        WriteIndexData(IndexArray, 0, 1, 2, 2, 3, 0)

        ' 四角形2面目を作る。
        WritePositionTexture(VertexArray, 1, 1, -1, 0.5, 0.25)
        WritePositionTexture(VertexArray, 1, 1, 1, 0.75, 0.25)
        WritePositionTexture(VertexArray, 1, -1, 1, 0.75, 0.5)
        WritePositionTexture(VertexArray, 1, -1, -1, 0.5, 0.5)
        WriteIndexData(IndexArray, 4, 5, 6, 6, 7, 4)

        '四角形3面目を作る。
        WritePositionTexture(VertexArray, 1, 1, 1, 0.25, 0.75)
        WritePositionTexture(VertexArray, -1, 1, 1, 0.5, 0.75)
        WritePositionTexture(VertexArray, -1, -1, 1, 0.5, 1)
        WritePositionTexture(VertexArray, 1, -1, 1, 0.25, 1)
        WriteIndexData(IndexArray, 8, 9, 10, 10, 11, 8)

        ' 四角形4面目を作る。
        WritePositionTexture(VertexArray, -1, 1, 1, 0, 0.25)
        WritePositionTexture(VertexArray, -1, 1, -1, 0.25, 0.25)
        WritePositionTexture(VertexArray, -1, -1, -1, 0.25, 0.5)
        WritePositionTexture(VertexArray, -1, -1, 1, 0, 0.5)
        WriteIndexData(IndexArray, 12, 13, 14, 14, 15, 12)

        ' 四角形5面目を作成。
        WritePositionTexture(VertexArray, -1, 1, -1, 0.25, 0)
        WritePositionTexture(VertexArray, -1, 1, 1, 0.5, 0)
        WritePositionTexture(VertexArray, 1, 1, 1, 0.5, 0.25)
        WritePositionTexture(VertexArray, 1, 1, -1, 0.25, 0.25)
        WriteIndexData(IndexArray, 16, 17, 18, 18, 19, 16)

        ' 四角形6面目を作成。
        WritePositionTexture(VertexArray, -1, -1, -1, 0.25, 0.5)
        WritePositionTexture(VertexArray, 1, -1, -1, 0.5, 0.5)
        WritePositionTexture(VertexArray, 1, -1, 1, 0.5, 0.75)
        WritePositionTexture(VertexArray, -1, -1, 1, 0.25, 0.75)
        WriteIndexData(IndexArray, 20, 21, 22, 22, 23, 20)

        ' スイッチ（栓）を閉じる。
        imMesh.UnlockVertexBuffer()
        ' Normals are computed only after both buffers are unlocked, and they replace the zero
        ' normals written for each vertex.
        imMesh.UnlockIndexBuffer()

        ' 面の向きが自動計算でできるようにする。
        imMesh.ComputeNormals()

    End Sub

    Private Sub WritePositionTexture(ByVal s As m3.GraphicsStream, ByVal X As Single, ByVal Y As Single, ByVal Z As Single, _
                                                                ByVal Tu As Single, ByVal Tv As Single)
        ' 頂点を書き込む。

        ' 位置、法線、テクスチャ座標2つをストリームに書き込む。
        s.Write(New m3.Vector3(X, Y, Z))
        ' The zero normal is a placeholder that ComputeNormals overwrites.
        s.Write(New m3.Vector3(0, 0, 0))
        s.Write(New m3.Vector2(Tu, Tv))
        ' Both coordinate sets get the same values, so the two textures share one mapping. Each
        ' vertex is 3+3+2+2 floats, 40 bytes.
        s.Write(New m3.Vector2(Tu, Tv))

    End Sub

    ''' <summary>
    ''' Each call writes six 16-bit indices (12 bytes), and Short matches a mesh created without a
    ''' 32-bit index option.
    ''' </summary>
    Private Sub WriteIndexData(ByVal s As m3.GraphicsStream, ByVal ParamArray d() As Short)
        ' ポリゴン（四角形）をPriimitiveとして書き込む。

        s.Write(d)

    End Sub

    ''' <summary>
    ''' The checkbox is read on every tick, so a change takes effect on the next frame. Only sampler
    ''' 0, the dice stage, gets this filter.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' 行列を作る。
        Dim RotationMatX As m3.Matrix
        Dim RotationMatY As m3.Matrix

        ' 行列の3次元軸を回転させる。
        RotationMatX = m3.Matrix.RotationX(Microsoft.VisualBasic.DateAndTime.Timer)
        ' Timer gives seconds since midnight, so the cube turns one radian per second about X and
        ' 1/2.1 radian per second about Y. With DirectX row vectors, X * Y applies the X turn
        ' first.
        RotationMatY = m3.Matrix.RotationY(Microsoft.VisualBasic.DateAndTime.Timer / 2.1)

        ' 回転した行列をデバイスに書き戻し、結合行列としてセット。
        VbD3d9.D3DDevice.Transform.World = RotationMatX * RotationMatY

        ' フィルタリングによる画像の補間をチェック。
        If CheckBox1.Checked Then
            ' 描かれる模様画像を滑らかにする。
            VbD3d9.D3DDevice.SamplerState(0).MagFilter = TextureFilter.Linear
        Else
            ' 格子がくっきりした板になる。
            VbD3d9.D3DDevice.SamplerState(0).MagFilter = TextureFilter.None
        End If

        ' 3次元の描画を行う。
        RenderObject()

    End Sub

    ''' <summary>
    ''' The steps run in order: clear, BeginScene, draw the mesh and text, EndScene, then present.
    ''' Direct3D accepts drawing only between BeginScene and EndScene.
    ''' </summary>
    Private Sub RenderObject()

        ' バッファをクリア。
        VbD3d9.ClearScene()

        ' 描画開始。
        VbD3d9.D3DDevice.BeginScene()

        ' 3DObjectMeshの描画を行う。
        imMesh.DrawSubset(0)

        ' ヘルプメッセージの描画。
        ShowMessage("テクスチャ座標を2つ持つ独自の頂点型を利用して|" & _
                    "立方体に木の模様とサイコロの目を描いています。")

        ' 描画終了。
        VbD3d9.D3DDevice.EndScene()

        ' バッファの内容をPictureBoxへ転送。
        VbD3d9.PresentScene()

    End Sub

    ''' <summary>
    ''' Splits msg at each bar and draws each piece 12 pixels below the previous one, starting at
    ''' the top left. The font is created and disposed on every call, so once per frame.
    ''' </summary>
    Private Sub ShowMessage(ByVal msg As String)
        ' ピクチャーボックスにメッセージを表示。

        Dim d3dFont As Font
        Dim iPos, TextY As Integer

        ' Fontオブジェクトを生成。
        d3dFont = New Font(VbD3d9.D3DDevice, Font)

        ' For "ab|cd", InStr gives 3 (1-based), so "ab" is drawn at Y 0. msg then becomes "cd",
        ' which is drawn at Y 12 before the loop exits.
        Do
            ' Buffer内に"|"を検索。
            iPos = InStr(msg, "|")

            ' バッファに"|"があるか？
            If iPos = 0 Then
                ' "|"がない場合、ここで処理を終える。

                ' 文字列の描画。
                d3dFont.DrawText(Nothing, msg, 0, TextY, Color.White)
                Exit Do
            Else
                ' "|"の前までを描画。
                d3dFont.DrawText(Nothing, msg.Substring(0, iPos - 1), 0, TextY, Color.White)
                ' "|"の後ろをバッファに代入。
                msg = msg.Substring(iPos)
                ' Y軸のポジションをインクリメント。
                TextY = TextY + 12
            End If
        Loop

        ' Fontオブジェクトを破棄。
        d3dFont.Dispose()

    End Sub

    ''' <summary>
    ''' Returns a usable path for f, or an empty string after a message box. The search order is f
    ''' as given, then its file name in the current directory, the executable folder, and the
    ''' project folder above bin\Debug, bin\Release or bin.
    ''' </summary>
    Private Function FileFind(ByVal f As String) As String

        ' ファイル検索ルーチン（使用不要機能は削除）

        On Error Resume Next

        ' 変数宣言
        Dim FilePath As String
        Dim PosPtr As Integer

        ' 指定されたパスにあるか？
        If My.Computer.FileSystem.FileExists(f) Then Return f

        ' ファイルパスからフォルダ部分を取り除く。
        PosPtr = InStrRev(f, "\") '逆算でファイルパスがあるかを調べる。
        ' Mid$ is 1-based, so "tex\dice.bmp", with its backslash at position 4, becomes
        ' "dice.bmp".
        If PosPtr > 0 Then f = Mid$(f, PosPtr + 1) '左側からカウントしてファイル名だけにする。

        ' カレントディレクトリにあるか？
        FilePath = My.Computer.FileSystem.CurrentDirectory 'カレントディレクトリを調べる。
        ' The Like "*\" test checks for a trailing backslash so the file name can be appended
        ' directly.
        If Not FilePath Like "*\" Then FilePath = FilePath + "\" '末尾に"\"がない場合は付け加える。
        If My.Computer.FileSystem.FileExists(FilePath & f) Then Return FilePath + f

        ' 実行ファイルパスにあるか？
        FilePath = Application.StartupPath 'この処理を行っている実行ファイルのパスを調べる。
        If Not FilePath Like "*\" Then FilePath = FilePath + "\"
        If My.Computer.FileSystem.FileExists(FilePath & f) Then Return FilePath + f

        ' *\bin\Debugディレクトリにあるか？
        If FilePath Like "*\bin\Debug\" Then '実行ファイルパスが特定の文字列で終わるかを調べる。
            ' Ten is the length of "bin\Debug\", so what remains is the project folder with its
            ' trailing backslash.
            Dim ProjectFilePath As String = FilePath.Substring(0, FilePath.Length - 10)

            'プロジェクトディレクトリの検索。
            If My.Computer.FileSystem.FileExists(ProjectFilePath & f) Then Return ProjectFilePath & f
        End If

        ' *\bin\Releaseディレクトリにあるか？
        If FilePath Like "*\bin\Release\" Then '実行ファイルパスが特定の文字列で終わるかを調べる。
            ' Twelve is the length of "bin\Release\".
            Dim ProjectFilePath As String = FilePath.Substring(0, FilePath.Length - 12)

            'プロジェクトディレクトリの検索。
            If My.Computer.FileSystem.FileExists(ProjectFilePath & f) Then Return ProjectFilePath & f
        End If

        ' *\binディレクトリにあるか？
        If FilePath Like "*\bin\" Then '実行ファイルパスが特定の文字列で終わるかを調べる。
            ' Four is the length of "bin\". A Debug or Release path never reaches this branch's
            ' match, because it does not end in "bin\".
            Dim ProjectFilePath As String = FilePath.Substring(0, FilePath.Length - 4)

            'プロジェクトディレクトリの検索。
            If My.Computer.FileSystem.FileExists(ProjectFilePath & f) Then Return ProjectFilePath & f
        End If

        ' 最後にファイルがなかった場合にメッセージを表示する。
        MsgBox("ファイル " & f & " が見つかりません。")
        ' SetMaterials tests for this empty string to skip loading a texture.
        Return String.Empty
    End Function

End Class
