' Clicking the button sets up Direct3D on the picture box, with a camera, a projection, lights and
' a textured material. It then builds a sphere mesh, saves it as a text .x file in the startup
' folder and starts the timer. Each timer tick rotates the world matrix about Y and redraws the
' mesh with a message. The device must exist before the material, texture and mesh are made, and
' the mesh must exist before it is saved and rendered.
Imports System.Math
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1

    Private imMesh As Mesh

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                    Handles Button1.Click

        If InitD3d(PictureBox1, DeviceType.Hardware) = 0 Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        SetCamera(New Vector3(0, 0, -10), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)

        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)

        SetAmbientLight(0.2, 0.2, 0.2)

        SetMaterials()

        Create3DObject()
        SaveObject()

        Timer1.Enabled = True

    End Sub

    Private Sub SetMaterials()

        Dim mtrl As Material
        mtrl.Ambient = System.Drawing.Color.White
        mtrl.Diffuse = System.Drawing.Color.White
        D3DDevice.Material = mtrl

        Dim mbmp As Image = New Bitmap(FileFind("hello.bmp"))
        Dim mTexture As Texture = New Texture(D3DDevice, CType(mbmp, Bitmap), Usage.None, Pool.Managed)

        D3DDevice.SetTexture(0, mTexture)
        D3DDevice.SamplerState(0).AddressU = TextureAddress.Clamp
        D3DDevice.SamplerState(0).AddressV = TextureAddress.Clamp
        D3DDevice.SamplerState(0).MagFilter = TextureFilter.GaussianQuad

    End Sub

    Private Sub Create3DObject()

        Dim X, Y, Z, r As Single
        Dim VCtr, ICtr As Integer

        ' There are 18 latitude rings of 37 vertices each; the seam column is repeated so u can
        ' reach 1. That gives 666 vertices. VB upper bounds are inclusive, so the arrays start
        ' oversized and the ReDim calls trim them.
        Dim xverts(18 * 37) As CustomVertex.PositionNormalTextured
        Dim xindx(17 * 36 * 6) As Short

        For j As Integer = 0 To 17

            ' j = 0..17 sweeps the polar angle from 0 to PI. At j = 0, Y = 1 and r = 0, which is
            ' the top pole.
            Y = Cos(j / 17 * PI)
            r = Sin(j / 17 * PI)

            For i As Integer = 0 To 36
                X = r * Cos(i / 36 * 2 * PI)
                Z = r * Sin(i / 36 * 2 * PI)

                ' On a unit sphere the position also serves as the normal. v runs from -0.2 to
                ' 1.2, so the Clamp addressing set in SetMaterials stretches the edge texels over
                ' the polar caps.
                SetPositionNormalTexture(xverts(VCtr), X, Y, Z, X, Y, Z, i / 36, -0.2 + 1.4 * j / 17)

                ' Each quad joins the current vertex and its left neighbour with the same two
                ' vertices one ring up, 37 entries back. It is split into two triangles. That
                ' makes 17*36 = 612 quads and 3672 indices, which fit in Short.
                If i > 0 And j > 0 Then
                    SetIndexData(xindx, ICtr, New Short() {VCtr - 1, VCtr - 1 - 37, _
                                 VCtr, VCtr, VCtr - 1 - 37, VCtr - 37})
                    ICtr = ICtr + 6
                End If
                VCtr = VCtr + 1
            Next i
        Next j

        ReDim Preserve xverts(VCtr - 1)
        ReDim Preserve xindx(ICtr - 1)

        ' The face count is ICtr / 3, which gives 1224 here.
        imMesh = New Mesh(ICtr / 3, VCtr, 0, CustomVertex.PositionNormalTextured.Format, D3DDevice)

        imMesh.SetVertexBufferData(xverts, LockFlags.None)
        imMesh.SetIndexBufferData(xindx, LockFlags.None)

        ScaleMesh(imMesh, 1.5)

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
                    Handles Timer1.Tick

        ' DateAndTime.Timer is seconds since midnight and is used as radians, so one turn takes
        ' about 6.3 seconds.
        Dim m1 As Matrix = Matrix.RotationY(DateAndTime.Timer)
        D3DDevice.Transform.World = m1

        RenderObject()

    End Sub

    Private Sub RenderObject()

        ClearScene()

        D3DDevice.BeginScene()

        imMesh.DrawSubset(0)
        ShowMessage("Hello1で使用するメッシュを作成して、Mesh.Save|メソッドで保存します。")

        D3DDevice.EndScene()

        PresentScene()

    End Sub

    Private Sub ShowMessage(ByVal msg As String)

        Dim MFo As Microsoft.DirectX.Direct3D.Font = New Microsoft.DirectX.Direct3D.Font(D3DDevice, Font)
        Dim y As Integer

        Do
            ' Each '|' starts a new line drawn 12 pixels lower.
            Dim i As Integer = InStr(msg, "|")
            If i = 0 Then
                MFo.DrawText(Nothing, msg, 0, y, Color.White)
                Exit Do
            End If
            MFo.DrawText(Nothing, msg.Substring(0, i - 1), 0, y, Color.White)
            msg = msg.Substring(i)
            y = y + 12
        Loop

        MFo.Dispose()

    End Sub

    Private Function FileFind(ByVal f As String) As String
        On Error Resume Next
        If My.Computer.FileSystem.FileExists(f) Then
            Return f
        End If
        Dim i As Integer = InStrRev(f, "\")
        If i > 0 Then
            f = Mid(f, i + 1)
        End If
        'カレントディレクトリ
        Dim p As String = My.Computer.FileSystem.CurrentDirectory
        If p Like "*\" = False Then
            p &= "\"
        End If
        If My.Computer.FileSystem.FileExists(p & f) Then
            Return p & f
        End If
        'アプリケーションの実行されているフォルダ
        p = Application.StartupPath
        If p Like "*\" = False Then
            p &= "\"
        End If
        If My.Computer.FileSystem.FileExists(p & f) Then
            Return p & f
        End If
        ' "bin\Debug\" is 10 characters long, so removing them leaves the project folder.
        If p Like "*\bin\Debug\" Then
            Dim p1 As String = p.Substring(0, p.Length - 10)
            If My.Computer.FileSystem.FileExists(p1 & f) Then
                Return p1 & f
            End If
        End If
        If p Like "*\bin\Release\" Then
            Dim p1 As String = p.Substring(0, p.Length - 12)
            If My.Computer.FileSystem.FileExists(p1 & f) Then
                Return p1 & f
            End If
        End If
        If p Like "*\bin\" Then
            Dim p1 As String = p.Substring(0, p.Length - 4)
            If My.Computer.FileSystem.FileExists(p1 & f) Then
                Return p1 & f
            End If
        End If
        MsgBox("ファイル " & f & " が見つかりません。")
        Return String.Empty
    End Function

    Private Sub SaveObject()

        ' Adjacency holds three entries per triangle, one for each edge.
        Dim adj(3 * imMesh.NumberFaces - 1) As Integer

        imMesh.GenerateAdjacency(0, adj)

        Dim xMt(0) As ExtendedMaterial
        imMesh.Save(Application.StartupPath & "\hello.x", adj, xMt, XFileFormat.Text)

    End Sub

    Private Sub LoadObject()

        Dim xMt(0) As ExtendedMaterial
        imMesh = Mesh.FromFile(FileFind("hello.x"), 0, D3DDevice, xMt)

    End Sub

End Class
