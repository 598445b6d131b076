' Draws a rotating jewel whose specular highlight sharpness swings back and forth over time.
' Button1 sets up the device, camera, lights and specular rendering, builds the jewel into fmRoot,
' and only then starts Timer1. Each tick writes a new sharpness into the jewel's material, then
' renders one frame with a text readout of that value.
Imports Microsoft.DirectX.Direct3D
Imports VbD3d9
Imports Microsoft.DirectX

Public Class Form1
    Dim fmRoot As New SimpleFrame
    Dim vSharpness As Single

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' On failure the handler exits before Timer1 is enabled, so no tick ever runs without a
        ' device.
        If InitD3d(PictureBox1, DeviceType.Hardware) = False Then
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If

        SetCamera(New Vector3(0, 0, -20), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

        SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)

        SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
        SetAmbientLight(0.2, 0.2, 0.2)

        SetMaterials()
        Create3DObject()

        Timer1.Enabled = True
    End Sub

    Private Sub Create3DObject()

        ' Four x,y,z points: (0,2,0), (2,2,0), (3,0,0), (0,-3,0).
        Dim polyline(11) As Single   '折れ線オブジェクトの定義点
        polyline(0) = 0 : polyline(1) = 2 : polyline(2) = 0
        polyline(3) = 2 : polyline(4) = 2 : polyline(5) = 0
        polyline(6) = 3 : polyline(7) = 0 : polyline(8) = 0
        polyline(9) = 0 : polyline(10) = -3 : polyline(11) = 0

        Dim shape As Mesh
        shape = CreateFlatRotator(D3DDevice, 12, polyline)

        ' A second click builds the jewel again on a new root, not beside the first one.
        fmRoot = New SimpleFrame
        With fmRoot
            Dim index As Integer = .AddMesh(shape, "jewel")
            .Materials(index).Diffuse = CColor(0.0, 0.4, 1.0, 1.0)
            .Materials(index).Ambient = .Materials(index).Diffuse

            .Materials(index).Specular = Color.White


            .SetPosition(0, 0, 15)

            .SetOrientation(0, 0, 1, 1, 1, 0)
            .SetRotation(0, 1, 0, 1)
        End With
    End Sub

    Private Sub SetMaterials()

        ' Direct3D computes specular highlights only with this state on, so without it the
        ' SpecularSharpness changes would not show.
        D3DDevice.RenderState.SpecularEnable = True

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Sine's range of -1..1 maps to 1..10; for example, sin = 0 gives 1 + 1 × 4.5 = 5.5.
        ' Dividing Timer by 3 makes one cycle 6π seconds, about 18.8.
        vSharpness = 1.0 + (1.0 + Math.Sin(DateAndTime.Timer / 3)) * 4.5
        fmRoot.Materials(fmRoot.GetIndex("jewel")).SpecularSharpness = vSharpness   'この行が肝
        RenderObject()
    End Sub

    Private Sub RenderObject()
        ClearScene()
        D3DDevice.BeginScene()
        fmRoot.Render(D3DDevice, Math.PI * DateAndTime.Timer)
        ShowMessage("マテリアルのSpecularSharpnessを変更しながら描画|しています。|SpecularSharpness = " & Strings.Format(vSharpness, "##.0"))

        D3DDevice.EndScene()
        PresentScene()
    End Sub

    Private Sub ShowMessage(ByVal msg As String)
        Dim fnt As New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)
        Dim x, y As Integer

        While True
            ' InStr is 1-based, so Substring(0, x - 1) is the text before the bar and Substring(x)
            ' the rest; each piece is drawn 12 pixels lower.
            x = InStr(msg, "|")
            If x = 0 Then
                fnt.DrawText(Nothing, msg, 0, y, Color.White)
                Exit While
            End If
            fnt.DrawText(Nothing, msg.Substring(0, x - 1), 0, y, Color.White)
            msg = msg.Substring(x)
            y += 12

        End While

        ' The font is created and released on every call, so once per tick.
        fnt.Dispose()
    End Sub
End Class
