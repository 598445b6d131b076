Imports System.Reflection

' The forms share each program's device and Windows Forms' one message loop, so no two tests run
' at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives a program's Form1 as its user does: shows it, clicks, lets Timer1 tick; and reads the
''' private fields where the form keeps its scene.
''' </summary>
Friend Module Ui

    ' Shows the form from the test output folder, where the programs' bitmaps are copied, as a
    ' program started from its own output folder.
    Friend Function Show(Of T As {Form, New})() As T
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' no device yet, as when the program has just started
        GetType(T).Assembly.GetType(GetType(T).Namespace & ".VbD3d9").GetField("D3DDevice").SetValue(Nothing, Nothing)
        Dim form As New T
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Friend Sub Click(ByVal button As Button)
        button.PerformClick()
        Application.DoEvents()
    End Sub

    ' Raises the Tick event of a running timer, as its interval does.
    Friend Sub Tick(ByVal timer As Timer)
        Assert.True(timer.Enabled, "the timer was not started")
        GetType(Timer).GetMethod("OnTick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(timer, New Object() {EventArgs.Empty})
    End Sub

    Friend Function Field(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(owner)
    End Function

    ' the primitives that the last finished scene drew
    Friend Function Drawn(ByVal device As Device) As Integer
        Return device.LastScenePrimitives
    End Function

    ' the vector at this byte offset of every vertex: 0 positions, 12 normals
    Friend Function Vectors(ByVal mesh As BaseMesh, Optional ByVal offset As Integer = 0) As Vector3()
        Dim gs As GraphicsStream = mesh.LockVertexBuffer(LockFlags.None)
        Dim result(mesh.NumberVertices - 1) As Vector3
        For n As Integer = 0 To mesh.NumberVertices - 1
            gs.Seek(n * mesh.NumberBytesPerVertex + offset, IO.SeekOrigin.Begin)
            result(n) = CType(gs.Read(GetType(Vector3)), Vector3)
        Next n
        mesh.UnlockVertexBuffer()
        Return result
    End Function

    ' the smallest and largest of the vertices' vectors at the byte offset given
    Friend Function Box(ByVal mesh As BaseMesh, Optional ByVal offset As Integer = 0) As Vector3()
        Dim all() As Vector3 = Vectors(mesh, offset)
        Return {New Vector3(all.Min(Function(p) p.X), all.Min(Function(p) p.Y), all.Min(Function(p) p.Z)),
            New Vector3(all.Max(Function(p) p.X), all.Max(Function(p) p.Y), all.Max(Function(p) p.Z))}
    End Function

    ' the children of a frame, in order
    Friend Function Children(ByVal frame As Frame) As List(Of Frame)
        Dim result As New List(Of Frame)
        Dim child As Frame = frame.FrameFirstChild
        Do While child IsNot Nothing
            result.Add(child)
            child = child.FrameSibling
        Loop
        Return result
    End Function

    Friend Sub Near(ByVal expected As Double, ByVal actual As Double, Optional ByVal tolerance As Double = 0.0001)
        Assert.InRange(actual, expected - tolerance, expected + tolerance)
    End Sub

End Module
