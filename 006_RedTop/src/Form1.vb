' Builds a spinning red-and-gray top over a textured square floor and animates it with Direct3D.
' The button click sets up the device, camera, projection, lights and texture through helper
' calls, then Create3DObject builds a frame tree in fmRoot and a shadow plane in sdPlane. Only
' after that is the timer enabled, and each tick RenderObject redraws fmRoot against sdPlane along
' with an on-screen caption. FileFind locates the texture by checking the current, startup and
' project folders.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports VbD3d9

Public Class Form1
    ''' <summary>
    ''' Root of the frame tree drawn on every tick; Create3DObject replaces it before the timer
    ''' starts.
    ''' </summary>
    Dim fmRoot As New VbD3d9.SimpleFrame
    ''' <summary>
    ''' Plane at y = -5 with its normal pointing up (+y), passed to Render together with fmRoot.
    ''' </summary>
    Dim sdPlane As Microsoft.DirectX.Plane
    '--------------------------------------------------------------------------
    '  作成
    '--------------------------------------------------------------------------
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'Direct3D 初期化
        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            ' InitD3d returning 0 means failure, so setup stops here and the timer is never
            ' started.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        'カメラ設定
        SetCamera(New Vector3(0, 5, -50), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        '投影マトリクス設定
        SetProjection( _
            PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, _
            20, 1, 1000)

        '光源設定
        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.4, 0.4, 0.4)

        'マテリアル読み込み
        SetMaterials()

        ' Objectを作る
        Create3DObject()

        ' Enabled last, so no tick renders before fmRoot and sdPlane are built.
        Timer1.Enabled = True

    End Sub

    Private Sub Create3DObject()
        Dim bldQuad As SimpleMeshBuilder

        ' Points in the x-y plane from (0,10) out to x 0.5 and down to y 5; passed to
        ' CreateRotator with 12, they form the thin mesh later given the gray material.
        Dim ptsLath(2) As Vector3
        ptsLath(0) = New Vector3(0, 10, 0)
        ptsLath(1) = New Vector3(0.5, 10, 0)
        ptsLath(2) = New Vector3(0.5, 5, 0)
        Dim meshLathe2 As Mesh = CreateRotator(D3DDevice, 12, ptsLath)

        ' Seven points running from (0.4,6) out to x 5 and down to the origin; passed to
        ' CreateRotator with 32, they form the mesh later given the red material.
        Dim ptsLathe(6) As Vector3
        ptsLathe(0) = New Vector3(0.4, 6, 0)
        ptsLathe(1) = New Vector3(4, 5.8, 0)
        ptsLathe(2) = New Vector3(4, 6, 0)
        ptsLathe(3) = New Vector3(5, 6, 0)
        ptsLathe(4) = New Vector3(5, 5, 0)
        ptsLathe(5) = New Vector3(2, 2, 0)
        ptsLathe(6) = New Vector3(0, 0, 0)
        Dim meshLathe As Mesh = CreateRotator(D3DDevice, 32, ptsLathe)

        ' A second click builds the top again on a new root, not beside the first one.
        fmRoot = New VbD3d9.SimpleFrame
        ' Create the cone.
        Dim fmCone As SimpleFrame = fmRoot.CreateChild("")
        ' Materials(0) is set after the first AddMesh and Materials(1) after the second, so
        ' reordering the AddMesh calls changes which mesh is gray and which is red.
        With fmCone
            .AddMesh(meshLathe2, "")
            With .Materials(0)
                .Diffuse = System.Drawing.Color.Gray
                .Ambient = System.Drawing.Color.Gray
                .Specular = System.Drawing.Color.White
                .SpecularSharpness = 10
            End With
            .AddMesh(meshLathe, "")
            With .Materials(1)
                .Diffuse = System.Drawing.Color.Red
                .Ambient = System.Drawing.Color.Red
                .Specular = System.Drawing.Color.White
                .SpecularSharpness = 5
            End With
            ' Lowering the frame by 5 brings the profile point at y 0 down to y -5, the height of
            ' sdPlane.
            .SetPosition(0, -5, 0)
            .SetOrientation(0, 0, 1, 1 / 2, 1, 0)
            .SetRotation(0, 1, 0, 1)
            .ShadowColor = CColor(0.2, 0.2, 0.2, 1)
            .ShadowEnable = True
        End With

        ' Create a triangle-fan plane.

        bldQuad = New SimpleMeshBuilder
        With bldQuad
            ' Corners of a 100 by 100 square at y -5.01, just below sdPlane at -5, so the floor
            ' does not share its depth with the plane.
            .AddVertex(-50, -5.01, -50)
            .AddVertex(-50, -5.01, 50)
            .AddVertex(50, -5.01, 50)
            .AddVertex(50, -5.01, -50)

            ' The fan 0,1,2,3 yields the triangles (0,1,2) and (0,2,3), which together cover the
            ' square.
            .AddTriangleFan(New Short() {0, 1, 2, 3})
        End With

        Dim meshQuad As Mesh = bldQuad.GenerateMesh(D3DDevice)
        ' The clone adds normals and one texture-coordinate set, which the PositionNormalTextured
        ' lock below relies on.
        meshQuad = meshQuad.Clone(CType(0, MeshFlags), VertexFormats.Normal _
            Or VertexFormats.Position _
            Or VertexFormats.Texture1, D3DDevice)
        bldQuad = Nothing

        ' Lock the mesh buffer so we can change the texture coordinates.
        Dim verts() As CustomVertex.PositionNormalTextured = _
            meshQuad.LockVertexBuffer( _
            GetType(CustomVertex.PositionNormalTextured), _
            LockFlags.None, _
            4)

        'テクスチャマッピング
        '--- 前面 ----
        verts(0).Tu = 0
        ' Vertex 0 at (-50,-50) gets (0,0) and vertex 2 at (50,50) gets (1,1), so the texture
        ' covers the square exactly once.
        verts(0).Tv = 0
        verts(1).Tu = 0
        verts(1).Tv = 1
        verts(2).Tu = 1
        verts(2).Tv = 1
        verts(3).Tu = 1
        verts(3).Tv = 0

        ' The vertex buffer is unlocked before the mesh is handed to the frame.
        meshQuad.UnlockVertexBuffer()
        fmRoot.AddMesh(meshQuad, System.Drawing.Color.White, "")
        ' The floor on the root frame casts no shadow, while the cone frame turns its own shadow
        ' on.
        fmRoot.ShadowEnable = False

        ' 平面オブジェクトを生成
        sdPlane = Plane.FromPointNormal(
            New Vector3(0, -5, 0),
            New Vector3(0, 1, 0))
    End Sub

    '--------------------------------------------------------------------------
    '  表示
    '--------------------------------------------------------------------------
    Private Sub SetMaterials()
        ' Enable specular lighting.
        D3DDevice.RenderState.SpecularEnable = True
        ' The texture is bound to stage 0 on the device once here. If the file is missing,
        ' FileFind returns an empty string and the scene renders without a texture.
        Dim file As String = FileFind("bark.bmp")


        If file <> "" Then
            Dim tex As Microsoft.DirectX.Direct3D.Texture = TextureLoader.FromFile(D3DDevice, file)
            D3DDevice.SetTexture(0, tex)
        End If

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        '物体を描く
        RenderObject()

    End Sub


    '-----------------------------------------------------------------------------------------------
    Private Sub RenderObject()

        ClearScene()

        D3DDevice.BeginScene()

        ' DateAndTime.Timer counts seconds since midnight, so the value passed in grows by pi each
        ' second.
        fmRoot.Render(D3DDevice, sdPlane, 0, Math.PI * DateAndTime.Timer)

        ' The "|" in the string marks a line break for ShowMessage.
        ShowMessage("テクスチャの設定や影の表示などを組み合わせた|" _
                    + "総合的なサンプルプログラムです。")
        D3DDevice.EndScene()
        PresentScene()
    End Sub

    ' Draw the text.
    Private Sub ShowMessage(ByVal msg As String)
        ' メッセージ表示
        Dim txtFont As Microsoft.DirectX.Direct3D.Font
        ' The font is created and disposed on every call, which means once per timer tick.
        txtFont = New Microsoft.DirectX.Direct3D.Font(D3DDevice, _
            Me.Font)
        Dim pos As Integer
        Dim y As Integer = 0
        Do
            ' InStr is 1-based. For "ab|cd", pos is 3, the first line drawn is "ab", Substring(3)
            ' leaves "cd", and y moves down 12 pixels.
            pos = InStr(msg, "|")
            If pos = 0 Then
                txtFont.DrawText(Nothing, _
                    msg, 0, y, System.Drawing.Color.White)
                Exit Do
            End If

            txtFont.DrawText(Nothing, _
                msg.Substring(0, pos - 1), 0, y, _
                System.Drawing.Color.White)
            msg = msg.Substring(pos)
            y += 12
        Loop
        txtFont.Dispose()
    End Sub

    '--------------------------------------------------------------------------
    '    ファイルを検索する
    '--------------------------------------------------------------------------
    Private Function FileFind(ByVal f As String) As String
        ' With this set, any file-system error simply falls through to the next location checked.
        On Error Resume Next
        Dim root As String
        Dim p As Integer
        Dim uproot As String

        '見つかればそのまま
        If My.Computer.FileSystem.FileExists(f) Then Return (f)

        'パスは取り除いてカレントフォルダで検索
        p = InStrRev(f, "\")
        ' Keeps only the name after the last backslash, so a full path reduces to "bark.bmp".
        If p > 0 Then f = Mid(f, p + 1)

        'カレントフォルダーで検索
        root = My.Computer.FileSystem.CurrentDirectory
        If Not root Like "*\" Then root &= "\"
        If My.Computer.FileSystem.FileExists(root & f) Then _
            Return (root & f)

        'アプリケーションフォルダ
        root = Application.StartupPath
        If Not root Like "*\" Then root &= "\"
        If My.Computer.FileSystem.FileExists(root & f) Then _
            Return (root & f)

        'デバッグの時は起動フォルダの\bin\Debug
        '上位の階層で検索してみる
        If root Like "*\bin\Debug\" Then
            ' Removes the 10 characters of "bin\Debug\", leaving the folder above bin with its
            ' trailing backslash.
            uproot = root.Substring(0, root.Length - 10)
            If My.Computer.FileSystem.FileExists(uproot & f) Then _
                Return (uproot & f)
        End If

        'リリースの時は起動フォルダの\bin\Release
        '上位の階層で検索してみる
        If root Like "*\bin\Release\" Then
            ' Removes the 12 characters of "bin\Release\".
            uproot = root.Substring(0, root.Length - 12)
            If My.Computer.FileSystem.FileExists(uproot & f) Then _
                Return (uproot & f)
        End If

        '\binフォルダのチェック
        If root Like "*\bin\" Then
            ' Removes the 4 characters of "bin\".
            uproot = root.Substring(0, root.Length - 4)
            If My.Computer.FileSystem.FileExists(uproot & f) Then _
                Return (uproot & f)
        End If

        ' After the message, the empty return tells the caller to skip loading.
        MsgBox("ファイル " & f & " が見つかりません。")
        Return (String.Empty)

    End Function

End Class
