' Builds a branching tree of cylinders, merges it into one mesh and turns that into a progressive
' mesh, which a timer spins and draws. Button1_Click sets up the device, camera, lights and
' material before Create3DObject, because Branch makes its meshes on D3DDevice. Create3DObject
' fills imPMesh, nFaceMin and nFaceMax, which every tick reads.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class Form1
	Private imPMesh As ProgressiveMesh
	Private nFaceMin, nFaceMax, nCylinders As Integer

	Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
		' A zero result means there is no device, so setup stops here.
		If InitD3d(PictureBox1, Microsoft.DirectX.Direct3D.DeviceType.Hardware) = 0 Then
			MsgBox("Direct3Dは使えません。")
			Exit Sub
		End If

		' カメラとビューポートの設定を行います。
		' カメラの位置を設定します。
		SetCamera(New Vector3(0, 3, -50), New Vector3(0, 0, 0), New Vector3(0, 1, 0))

		' 遠近感を設定します。
		SetProjection(PictureBox1.ClientSize.Width / PictureBox1.ClientSize.Height, 20, 1, 1000)

		'色と光の設定を行います。
		' 平行光源を設定します。
		SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)

		'環境光の設定を行います。
		SetAmbientLight(0.2, 0.2, 0.2)

		'反射率を設定します。
		SetMaterials()

		' 3Dオブジェクトを作成します。
		Create3DObject()

		Timer1.Enabled = True
	End Sub

	Private Sub SetMaterials()
		Dim md3dMaterial As Material
		With md3dMaterial
			.Ambient = Drawing.Color.White
			.Diffuse = .Ambient
		End With
		D3DDevice.Material = md3dMaterial
	End Sub

	Private Sub Create3DObject()
		' 3Dオブジェクトの作成を行います。
		' Branch lets events through, so no tick draws and no click starts another build until the
		' tree is done; Button1_Click starts Timer1 again.
		Timer1.Enabled = False
		Button1.Enabled = False
		Form2.StartPosition = FormStartPosition.Manual
		With Form2
			.Location = New Point(Me.Left + (Me.Width - .Width) / 2, Me.Top + (Me.Height - .Height) / 2)
			.Show()
		End With
		nCylinders = 0
		Dim ramus As Mesh = Nothing
		' Depth 6 makes 1 + 3 + ... + 3^6 = 1093 cylinders, so Percent ends at 1093 / 11, rounded
		' to 99.
		ramus = Branch(ramus, 0, 0, 0, 6)

		Dim vMin As Vector3
		Dim vMax As Vector3
		ComputeBoundingBox(ramus, vMin, vMax)
		' Moves the mesh only along z, so the middle of its z extent sits at the origin the
		' rotations turn around.
		TranslateMesh(ramus, 0, 0, -(vMin.Z + vMax.Z) / 2)

		Dim nFace As Integer = ramus.NumberFaces
		Dim rgdwAdj(3 * nFace - 1) As Integer
		ramus.GenerateAdjacency(0, rgdwAdj)
		imPMesh = New ProgressiveMesh(ramus, rgdwAdj, 0, MeshFlags.SimplifyFace)
		nFaceMin = imPMesh.MinFaces
		nFaceMax = imPMesh.MaxFaces
		Form2.Close()
		Button1.Enabled = True
	End Sub

	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
		' オブジェクトの回転を行います。
		Dim matWorldX As Matrix = Matrix.RotationX(DateAndTime.Timer / 3)
		' Different divisors make the two rotations run at different rates.
		Dim matWorldY As Matrix = Matrix.RotationY(DateAndTime.Timer / 7)
		D3DDevice.Transform.World = matWorldX * matWorldY

		RenderObject()
	End Sub

	Private Sub RenderObject()
		' バックバッファを消去し、描画を開始します。
		ClearScene()
		D3DDevice.BeginScene()

		' プログレシブメッシュの面の数を設定します。
		Dim nFaces As Long = nFaceMin + (nFaceMax - nFaceMin) * HScrollBar1.Value / 10
		imPMesh.NumberFaces = nFaces

		' プログレシブメッシュを描画します。
		imPMesh.DrawSubset(0)

		ShowMessage("プログレシブメッシュを使って樹木を描いています。|" & _
			"面の数:" & nFaces)

		D3DDevice.EndScene()

		' バックバッファの内容を画面に表示します。
		PresentScene()
	End Sub

	Private Sub ShowMessage(ByVal msg As String)
		Dim mfntMessage As New Microsoft.DirectX.Direct3D.Font(D3DDevice, Me.Font)
		Dim iPosition, iLine As Integer

		' InStr is 1-based, so each pass draws the text before the first bar and moves 12 pixels
		' down; the remainder is drawn last.
		While True
			iPosition = InStr(msg, "|")
			If iPosition = 0 Then
				mfntMessage.DrawText(Nothing, msg, 0, iLine, Drawing.Color.White)
				Exit While
			End If
			mfntMessage.DrawText( _
				Nothing, _
				msg.Substring(0, iPosition - 1), 0, iLine, Drawing.Color.White)
			msg = msg.Substring(iPosition)
			iLine += 12
		End While

		mfntMessage.Dispose()
	End Sub

	Private Function Branch(ByVal ramus As Mesh, ByVal n As Integer, _
			ByVal a As Single, ByVal b As Single, ByVal nBranch As Integer) As Mesh
		' 長さ。
		' 6 * 0.7 ^ n
		Dim fLength As Single = 6 * Math.Pow(0.7F, n)
		' 円柱を作ります。
		Dim cylinder As Mesh = Mesh.Cylinder(D3DDevice, fLength / 10, fLength / 10, fLength, 6, 1)
		' 円柱を平行移動し、z軸の正の方向へ並べます。
		' ２本の円柱を結合する場合は、連結部分を繋げます。
		' z軸方向に長さの半分だけ移動し、円柱の底面をxy平面の原点に置きます。
		TranslateMesh(cylinder, 0, 0, fLength / 2)

		nCylinders += 1
		Form2.Percent(nCylinders / 11)
		If n < nBranch Then
			' Children are merged in this cylinder's frame before it is rotated itself, so the
			' rotations accumulate down the tree.
			cylinder = Branch(cylinder, n + 1, 40 * 3.141592 / 180, 0, nBranch)
			cylinder = Branch(cylinder, n + 1, 40 * 3.141592 / 180, 120 * 3.141592 / 180, nBranch)
			cylinder = Branch(cylinder, n + 1, 40 * 3.141592 / 180, 240 * 3.141592 / 180, nBranch)
		End If

		' The root has no ramus and is returned unrotated; deeper cylinders are tilted 40 degrees,
		' turned to 0, 120 or 240 degrees, and moved by fLength / 0.7, the parent's length, onto
		' the parent's tip.
		If n > 0 Then
			' ２本目以降の処理です。
			' x軸方向を指定された角度回転する
			RotateMesh(cylinder, 1, 0, 0, a, 12)
			' z軸方向を指定された角度回転する
			RotateMesh(cylinder, 0, 0, 1, b, 12)
			' z軸の正の方向に親の円柱の長さだけ平行移動する
			TranslateMesh(cylinder, 0, 0, fLength / 0.7F)

			' イベントを処理させて、フォームの描画や画面がフリーズしないようにします。
			My.Application.DoEvents()

			' ramusとcylinderを結合する
			Return CombineMesh(ramus, cylinder)
		End If
		' 生成された円柱を返します。
		Return cylinder
	End Function
End Class
