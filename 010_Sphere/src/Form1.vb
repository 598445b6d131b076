' Sets up Direct3D on the picture box when the button is clicked, builds three sphere meshes under
' one root frame, and redraws them on every timer tick. The click handler must finish first: it
' runs the device, camera, projection, light and object setup before enabling the timer, because
' the render path needs D3DDevice and fmRoot. Each tick clears, renders the frame tree with the
' current time, draws a caption, and presents.
Option Explicit On 

Imports System.Drawing
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3DX
Imports Microsoft.DirectX.Direct3D

Public Class Form1

    ''' <summary>
    ''' Render reads this field on every tick, so it must hold a built frame tree before the timer
    ''' runs.
    ''' </summary>
    Private fmRoot As New SimpleFrame  'ルートフレーム

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        
        '0. Direct3D環境を初期化
        If InitD3d(Me.PictureBox1, _
                   DeviceType.Hardware) = 0 Then
            ' When InitD3d returns 0, the handler leaves before the timer is enabled, so no
            ' rendering is attempted.
            MsgBox("Direct3Dは使えません。")
            Exit Sub
        End If
        
        '1. カメラを設定
        SetCamera(New Vector3(0,0,-30), New Vector3(0,0,0), New Vector3(0,1,0))
        
        '2. プロジェクションの設定
        With PictureBox1.ClientSize
            ' The aspect ratio is the client width over height; for example, 320 by 240 gives
            ' about 1.33.
            SetProjection(.Width / .Height, 20, 1.0, 1000.0)
        End With
        
        '3. ライトを設定
        SetDirectionalLight(1, 1.0, 1.0, -1.0, -1.0, 1.0, 0)
        SetAmbientLight(0.2, 0.2, 0.2)
        
        '4. マテリアルを設定
        SetMaterials()
        
        '5. 3Dオブジェクトを作成
        Create3DObject()
        
        '6. 画面を更新開始
        Timer1.Enabled = True
        
    End Sub
    
    '3Dオブジェクトを作成する
    Private Sub Create3DObject()
        
        ' A second click builds the spheres again on a new root, not beside the first ones.
        fmRoot = New SimpleFrame
        '左側の球体を作成
        With fmRoot.CreateChild("")
            ' The three children differ only in the optional CreateSphere argument, their colour
            ' and their x position of -4.5, 0 or 4.5.
            .AddMesh _
                (CreateSphere(D3DDevice, 32, 2.0), "")
            ' Materials(0) is set after AddMesh, once the mesh is there; the same colour for
            ' diffuse and ambient keeps the 0.2 ambient light in that hue.
            .Materials(0).Diffuse = Color.Lime
            .Materials(0).Ambient = Color.Lime
            .SetPosition(-4.5, 0, 0)
            .SetOrientation(0,-1,1, 0,1,0)
            .SetRotation(0, 1.0, 0, Math.PI)
        End With
            
        '中央の半球を作成
        With fmRoot.CreateChild("")
            .AddMesh _
                (CreateSphere(D3DDevice, 32, 2.0, Math.PI / 2), "")
            .Materials(0).Diffuse = Color.Cyan
            .Materials(0).Ambient = Color.Cyan
            .SetPosition(0, 0, 0)
            .SetOrientation(0,-1,1, 0,1,0)
            .SetRotation(0, 1.0, 0, Math.PI)
        End With
            
        '右側の半球を作成
        With fmRoot.CreateChild("")
            .AddMesh _
                (CreateSphere(D3DDevice, 32, 2.0, -Math.PI / 2), "")
            .Materials(0).Diffuse = Color.Yellow
            .Materials(0).Ambient = Color.Yellow
            .SetPosition(4.5, 0, 0)
            .SetOrientation(0,-1,1, 0,1,0)
            .SetRotation(0, 1.0, 0, Math.PI)
        End With
            
    End Sub
    
    '材質(マテリアル)を設定する
    Private Sub SetMaterials()
    End Sub
    
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        '画面を更新
        RenderObject()
    End Sub
    
    '3Dオブジェクトを描画する
    Private Sub RenderObject()
        '画面をクリア
        ClearScene()
        
        'シーンの描画を開始
        D3DDevice.BeginScene()
        
        'フレームをレンダリング
        fmRoot.Render(D3DDevice, DateAndTime.Timer)
        
        '説明を描く
        ShowMessage("VbD3d9.vbのCreateSphereプロシージャで球や半球|を描いています。")
        
        'シーンの描画を終了
        D3DDevice.EndScene()
        
        'レンダリング結果を表画面に反映
        PresentScene()
        
    End Sub
    
    Private Sub ShowMessage(ByVal msg As String)
        ' The font is made and disposed on every call, so once per tick.
        Dim tFont As New Direct3D.Font(D3DDevice, Me.Font)
        Dim pos As Integer, y As Integer
        
        While True
            ' InStr counts from 1, so Substring(0, pos-1) is the text before the bar and
            ' Substring(pos) skips the bar itself.
            pos = InStr(msg, "|")
            If pos = 0 Then
                tFont.DrawText(Nothing, msg, 0, y, Color.White)
                Exit While
            Else
                tFont.DrawText(Nothing, msg.Substring(0, pos-1), 0, y, Color.White)
                msg = msg.Substring(pos)
                ' Each line is drawn 12 pixels lower; for "ab|cd", pos is 3, so "ab" goes at y 0
                ' and "cd" at y 12.
                y += 12
            End If
        End While
        tFont.Dispose()
        
    End Sub
    
End Class
