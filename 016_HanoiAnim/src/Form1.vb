''' <summary>
''' Animates the Towers of Hanoi with eight disks on three pegs, using Direct3D frames moved by an
''' animation controller. Button1 sets up the device, camera, lights and meshes, stacks every disk
''' on peg 0, and starts Timer1. Each tick runs one step of the iterative solution, alternating
''' between moving the smallest disk one peg to the right and making the only other legal move.
''' ddata records each peg's stack, with slot 0 as the top disk and 0 meaning an empty slot, and
''' PutDisk and RemoveDisk keep it in step with the disk frames. MoveDisk plays a lift, carry and
''' lower keyframe path while pumping messages, until the path ends or Esc stops the timer.
''' </summary>
Public Class Form1

	Private fmRoot As New SimpleFrame               ' ルートフレーム

	Private Const nDisk = 8                         ' 円盤の数
	''' <summary>
	''' ddata(peg, 0) is the top disk, and deeper slots hold larger disks. Trailing slots hold 0, so
	''' counting the nonzero entries gives a peg's height.
	''' </summary>
	Private ddata(2, nDisk - 1) As Integer          ' 3列の情報（値はディスク番号）
	Private AnimControl As Microsoft.DirectX.Direct3D.AnimationController   ' アニメーションコントローラ

	Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click

		' Direct3Dの初期化
		If InitD3dFull(Me, Microsoft.DirectX.Direct3D.DeviceType.Hardware, 800, 600) = 0 Then
			MsgBox("Direct3Dは使えません。")
			Exit Sub
		End If
		SetCamera(New Microsoft.DirectX.Vector3(0, 20, -100), _
			New Microsoft.DirectX.Vector3(0, 0, 0), New Microsoft.DirectX.Vector3(0, 1, 0))
		SetProjection(4 / 3, 45, 1, 1000)
		SetDirectionalLight(1, 1, 1, -1, -1, 1, 0)
		SetAmbientLight(0.4, 0.4, 0.4)
		SetMaterials()
		Create3DObject()

		' タイマを有効にする
		Timer1.Enabled = True

	End Sub

	' 3次元オブジェクトを作成する
	Private Sub Create3DObject()

		Dim msh As Microsoft.DirectX.Direct3D.Mesh
		Dim i As Integer
		Dim vect(3) As Microsoft.DirectX.Vector3
		Dim tex() As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured
		Dim clist(8) As System.Drawing.Color

		' 塔の作成
		For i = 0 To 2
			msh = CreateCylinder(D3DDevice, 16, 0.8, 0.8, 16)
			' The pegs stand at x = -22, 0 and 22. MoveDisk and PutDisk use the same (column - 1)
			' * 22 formula to find a peg's x.
			TranslateMesh(msh, (i - 1) * 22, 4, 0)
			fmRoot.AddMesh(msh, Color.Gray, "")
		Next

		' 外枠（床）を作成する
		vect(0) = New Microsoft.DirectX.Vector3(-42, -4, 20)
		vect(1) = New Microsoft.DirectX.Vector3(42, -4, 20)
		vect(2) = New Microsoft.DirectX.Vector3(42, -4, -20)
		vect(3) = New Microsoft.DirectX.Vector3(-42, -4, -20)
		' The plane is cloned into a position, normal and texture format so that its four vertices
		' can be given texture coordinates below.
		msh = CreatePlane(D3DDevice, vect, False).Clone( _
			0, Microsoft.DirectX.Direct3D.VertexFormats.Position Or Microsoft.DirectX.Direct3D.VertexFormats.Normal _
			Or Microsoft.DirectX.Direct3D.VertexFormats.Texture1, D3DDevice)
		' テクスチャー座標を設定する
		tex = msh.LockVertexBuffer(GetType(Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured), Microsoft.DirectX.Direct3D.LockFlags.None, 4)
		' Mapping the four corners to the 0..1 range stretches the texture once across the whole
		' floor.
		tex(0).Tu = 0 : tex(0).Tv = 0
		tex(1).Tu = 1 : tex(1).Tv = 0
		tex(2).Tu = 1 : tex(2).Tv = 1
		tex(3).Tu = 0 : tex(3).Tv = 1
		msh.UnlockVertexBuffer()
		fmRoot.AddMesh(msh, Color.White, "")

		' ディスクの作成
		clist(1) = CColor(0, 0, 1, 1)		' ディスク１
		clist(2) = CColor(0, 0.7, 0, 1)		' ２
		clist(3) = CColor(0, 1, 0, 1)
		clist(4) = CColor(0, 1, 1, 1)
		clist(5) = CColor(1, 1, 0.5, 1)
		clist(6) = CColor(1, 0.6, 0, 1)
		clist(7) = CColor(0.7, 0, 0, 1)
		clist(8) = CColor(1, 0, 1, 1)
		For i = 1 To nDisk
			' The profile is a closed rectangle, 1.2 to 3 + i wide and 1 unit thick, turned around
			' the axis into a ring. Disk 1 has an outer radius of 4 and disk 8 an outer radius of
			' 11.
			msh = CreateRotator(D3DDevice, 32, New Microsoft.DirectX.Vector3() _
				{New Microsoft.DirectX.Vector3(1.2, 0.5, 0), New Microsoft.DirectX.Vector3(3 + i, 0.5, 0), _
				 New Microsoft.DirectX.Vector3(3 + i, -0.5, 0), New Microsoft.DirectX.Vector3(1.2, -0.5, 0), _
				 New Microsoft.DirectX.Vector3(1.2, 0.5, 0)})
			' Each frame is named "Disk" & i, and MoveDisk, PutDisk and the animation keys all
			' look it up by that name. For i = 1..8, 1 + (i - 1) Mod 8 picks clist(1)..clist(8),
			' so clist(0) is never used.
			fmRoot.CreateChild("Disk" & i).AddMesh(msh, clist(1 + (i - 1) Mod 8), "")
		Next i

		' ディスクを並べる
		For i = nDisk To 1 Step -1
			PutDisk(i, 0)
		Next i

		' アニメーションコントローラを作成
		AnimControl = New Microsoft.DirectX.Direct3D.AnimationController(nDisk, 2, 2, 1)
		' アニメーションを登録する
		For i = 1 To nDisk
			AnimControl.RegisterAnimationOutput(fmRoot("Disk" & i))
		Next i

		' 描画
		RenderObject()

	End Sub

	' テクスチャーを設定する（ファイルがあれば）
	Private Sub SetMaterials()
		Dim tex As Microsoft.DirectX.Direct3D.Texture
		Dim f As String
		' FileFind returns "" when the file is not found, so the scene is then drawn without a
		' texture.
		f = FileFind("bark.bmp")
		If f <> "" Then
			' テクスチャーセット
			tex = Microsoft.DirectX.Direct3D.TextureLoader.FromFile(D3DDevice, f)
			D3DDevice.SetTexture(0, tex)
		End If
	End Sub

	' タイマイベント
	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

		' MoveDisk calls Application.DoEvents, which can raise Tick again while a move is still
		' running. This flag makes such nested ticks return at once.
		Static bAnimating As Boolean

		' 二重起動防止（アニメーションをやっていなければ、開始する）
		If bAnimating Then Exit Sub

		bAnimating = True

		' アニメーション実行
		Animate()

		bAnimating = False

	End Sub

	' アニメーション
	Private Sub Animate()

		' nMove flips between 1 and 0, so odd-numbered steps move disk 1 and even-numbered steps
		' move another disk.
		Static nMove As Integer
		Dim i, n As Integer

		' フラグを逆転する
		nMove = 1 - nMove

		If nMove Then
			' 最も小さい円盤を一枚動かす
			For i = 0 To 2
				If ddata(i, 0) = 1 Then
					' The smallest disk always moves cyclically one peg to the right, from peg 2
					' back to peg 0.
					MoveDisk(1, i, (i + 1) Mod 3)
					Exit For
				End If
			Next i
		Else
			' 最小以外の円盤を移す（右隣を優先する）
			For i = 0 To 2
				' For example, after the first step, peg 0's top is 2 and peg 1's top is 1. Peg
				' 1's top is neither larger than 2 nor empty, so disk 2 goes to peg 2, which is
				' empty.
				n = ddata(i, 0)
				If n > 1 Then
					' 右隣に移せるか？
					Select Case ddata((i + 1) Mod 3, 0)
					' A target is legal when its top disk is larger or when it is empty, which is
					' the 0 case.
					Case Is > n, 0
						MoveDisk(n, i, (i + 1) Mod 3)
						Exit For
					Case Else
						Select Case ddata((i + 2) Mod 3, 0)
						Case Is > n, 0
							MoveDisk(n, i, (i + 2) Mod 3)
							Exit For
						End Select
					End Select
				End If
			Next i
		End If

	End Sub

	' ディスクを移す（上げる、横へ運ぶ、下ろすの3区間をアニメーションで描画する）
	' IN:	iDisk		ディスク番号
	'		iFrom		移動元の列番号（0..2）
	'		iTo			移動先の列番号（0..2）
	Private Sub MoveDisk(ByVal iDisk As Integer, ByVal iFrom As Integer, ByVal iTo As Integer)

		Dim i As Integer
		Dim j As Integer
		Dim fmDisk As SimpleFrame = fmRoot("Disk" & iDisk)
		Dim keys(3) As Microsoft.DirectX.Direct3D.KeyVector3
		Dim aset As Microsoft.DirectX.Direct3D.KeyframedAnimationSet
		Dim watch As Diagnostics.Stopwatch
		Dim t, tLast As Double

		' 移動元から外す
		RemoveDisk(iFrom)

		' 移動先に積まれている枚数（PutDiskと同じ高さまで下ろす）
		For i = 0 To nDisk - 1
			If ddata(iTo, i) > 0 Then j += 1
		Next i

		' キーフレーム（4キーで1秒）：塔より上へ上げ、移動先の上へ運び、積む高さまで下ろす
		keys(0).Time = 0 : keys(0).Value = fmDisk.Position
		keys(1).Time = 1 : keys(1).Value = New Microsoft.DirectX.Vector3(fmDisk.Position.X, 14, 0)
		keys(2).Time = 2 : keys(2).Value = New Microsoft.DirectX.Vector3((iTo - 1) * 22, 14, 0)
		' Keys 0..3 are read at times 0..3. The final height, j - 3.5, is the same one PutDisk
		' assigns, so the disk does not jump when the animation ends.
		keys(3).Time = 3 : keys(3).Value = New Microsoft.DirectX.Vector3((iTo - 1) * 22, CSng(j - 3.5), 0)
		aset = New Microsoft.DirectX.Direct3D.KeyframedAnimationSet("MoveDisk", 4, _
			Microsoft.DirectX.Direct3D.PlaybackType.Once, 1, Nothing)
		aset.RegisterAnimationKeys("Disk" & iDisk, Nothing, Nothing, keys)
		AnimControl.RegisterAnimationSet(aset)
		AnimControl.SetTrackAnimationSet(0, aset)
		' Track 0 is reused for every move and rewound to its start, so each move plays from key
		' 0.
		AnimControl.SetTrackPosition(0, 0)

		' 経過時間だけ進めては描画する（[ESC]でタイマが止まれば抜ける）
		watch = Diagnostics.Stopwatch.StartNew()
		Do
			t = watch.Elapsed.TotalSeconds
			' Time is advanced by only the wall-clock time since the last frame, so the motion
			' speed does not depend on the frame rate.
			AnimControl.AdvanceTime(t - tLast, Nothing)
			tLast = t
			RenderObject()
			Application.DoEvents()
		Loop While t < aset.Period And Timer1.Enabled
		AnimControl.UnregisterAnimationSet(aset)

		' 移動先に積み、フレームを自分の位置（Position）で描くように戻す
		PutDisk(iDisk, iTo)
		fmDisk.TransformationMatrix = Microsoft.DirectX.Matrix.Zero

	End Sub

	' ディスクを積む
	' IN:	iDisk		ディスク番号
	'		iColumn		列番号（0..2）
	Private Sub PutDisk(ByVal iDisk As Integer, ByVal iColumn As Integer)

		Dim i As Integer
		Dim j As Integer

		' データを移動する
		For i = nDisk - 1 To 1 Step -1
			ddata(iColumn, i) = ddata(iColumn, i - 1)
			' Before the new disk goes in, j counts the disks already on the peg. With an empty
			' peg, j = 0, so the disk sits at y = -3.5 and its lower face rests on the floor at
			' -4.
			If ddata(iColumn, i) > 0 Then j += 1
		Next i
		ddata(iColumn, 0) = iDisk

		' ディスクを移動する
		fmRoot("Disk" & iDisk).SetPosition((iColumn - 1) * 22, _
		 CSng(j - 3.5), 0)

	End Sub

	' ディスクを外す
	' IN:	iColumn		列番号（0..2）
	Private Sub RemoveDisk(ByVal iColumn As Integer)

		Dim i As Integer

		' データを移動する
		For i = 0 To nDisk - 2
			ddata(iColumn, i) = ddata(iColumn, i + 1)
		Next i
		' The caller must only remove from a non-empty peg. The vacated bottom slot is zeroed so
		' that the height counts stay correct.
		ddata(iColumn, nDisk - 1) = 0

	End Sub

	' 描画する
	Private Sub RenderObject()

		' シーンをクリアする
		ClearScene()
		' 描画開始
		D3DDevice.BeginScene()
		' 階層を再帰的に描画する
		fmRoot.Render(D3DDevice, 0)
		' メッセージを表示する
		ShowMessage("アニメーションコントローラを使ってフレームを動かす|サンプルプログラムです。|[ESC]で終了")
		' 描画終了
		D3DDevice.EndScene()
		' シーンを反映する
		PresentScene()

	End Sub

	' メッセージを表示する
	' IN:	msg		メッセージ（|は改行）
	Private Sub ShowMessage(ByVal msg As String)

		' The font is created and disposed on every call, which means once for every rendered
		' frame.
		Dim f As New Microsoft.DirectX.Direct3D.Font(D3DDevice, _
			New System.Drawing.Font("ＭＳ ゴシック", 20, System.Drawing.FontStyle.Regular, _
			System.Drawing.GraphicsUnit.Pixel, 128))
		Dim y, pos As Integer

		' 改行を含む場合がある
		Do
			' InStr is 1-based. The text before the bar is therefore Substring(0, pos - 1), and
			' the rest starts at Substring(pos). Each line is drawn 25 pixels lower than the one
			' before.
			pos = InStr(msg, "|")
			If pos = 0 Then
				f.DrawText(Nothing, msg, 0, y, Color.White)
				Exit Do
			End If
			f.DrawText(Nothing, msg.Substring(0, pos - 1), 0, y, Color.White)
			msg = msg.Substring(pos)
			y += 25
		Loop
		f.Dispose()

	End Sub

	' ファイルを探す（カレントフォルダ、実行ファイルのフォルダ、プロジェクトのフォルダ）
	' IN:	f		ファイル名
	' OUT:	見つかったファイルのパス（見つからなければ空文字列）
	Private Function FileFind(ByVal f As String) As String

		' Any error in the searches is skipped, and the function moves on to the next candidate
		' folder.
		On Error Resume Next
		Dim folder As String
		Dim baseFolder As String
		Dim pos As Integer

		If My.Computer.FileSystem.FileExists(f) Then
			FileFind = f
			Exit Function
		End If

		' ファイル名だけを取り出す
		pos = InStrRev(f, "\")
		If pos > 0 Then
			f = Mid(f, pos + 1)
		End If

		' カレントフォルダ
		folder = My.Computer.FileSystem.CurrentDirectory
		If Not folder Like "*\" Then
			folder &= "\"
		End If
		If My.Computer.FileSystem.FileExists(folder & f) Then
			FileFind = folder & f
			Exit Function
		End If

		' 実行ファイルのフォルダ
		folder = Application.StartupPath
		If Not folder Like "*\" Then
			folder &= "\"
		End If
		If My.Computer.FileSystem.FileExists(folder & f) Then
			FileFind = folder & f
			Exit Function
		End If

		' プロジェクトのフォルダ
		If folder Like "*\bin\Debug\" Then
			' "bin\Debug\" is 10 characters long, so removing them leaves the project folder. The
			' same reasoning gives 12 for "bin\Release\" and 4 for "bin\".
			baseFolder = folder.Substring(0, folder.Length - 10)
			If My.Computer.FileSystem.FileExists(baseFolder & f) Then
				FileFind = baseFolder & f
				Exit Function
			End If
		End If
		If folder Like "*\bin\Release\" Then
			baseFolder = folder.Substring(0, folder.Length - 12)
			If My.Computer.FileSystem.FileExists(baseFolder & f) Then
				FileFind = baseFolder & f
				Exit Function
			End If
		End If
		If folder Like "*\bin\" Then
			baseFolder = folder.Substring(0, folder.Length - 4)
			If My.Computer.FileSystem.FileExists(baseFolder & f) Then
				FileFind = baseFolder & f
				Exit Function
			End If
		End If

		MsgBox("ファイル " & f & " が見つかりません。")
		FileFind = ""

	End Function

	Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

		' Escなら終了する
		If e.KeyCode = Keys.Escape Then
			' Turning the timer off also ends MoveDisk's loop, so no further steps start after the
			' exit.
			Timer1.Enabled = False
			ExitD3d()
		End If

	End Sub

	Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

	End Sub
End Class
