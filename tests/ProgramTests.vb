Public Class FogWoodsTest
    <Fact>
    Public Sub FogFollowsCheckBoxBeforeAndAfterButton1AndTheWoodsRender()
        Using form As FogWoods.Form1 = Show(Of FogWoods.Form1)()
            form.CheckBox1.Checked = False
            Click(form.Button1)
            Dim device As Device = FogWoods.VbD3d9.D3DDevice
            Assert.False(device.RenderState.FogEnable)
            form.CheckBox1.Checked = True
            Assert.True(device.RenderState.FogEnable)
            Assert.Equal(FogMode.Linear, device.RenderState.FogVertexMode)

            Dim root As FogWoods.VbD3d9.SimpleFrame = CType(Field(form, "fmRoot"), FogWoods.VbD3d9.SimpleFrame)
            Dim frames As List(Of Frame) = Children(root)
            Assert.Equal(14 * 14 + 10 * 10, frames.Count)
            Tick(form.Timer1)
            Dim faces As Integer = frames.Sum(Function(f) CType(f, FogWoods.VbD3d9.SimpleFrame).Meshes.Sum(Function(m) m.NumberFaces))
            Assert.Equal(faces, Drawn(device))
        End Using
    End Sub
End Class
