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

    ' the Vector3 at the byte offset given in vertex n
    Friend Function VertexVector(ByVal mesh As BaseMesh, ByVal n As Integer, Optional ByVal offset As Integer = 0) As Vector3
        Dim gs As GraphicsStream = mesh.LockVertexBuffer(LockFlags.None)
        gs.Seek(n * mesh.NumberBytesPerVertex + offset, IO.SeekOrigin.Begin)
        VertexVector = CType(gs.Read(GetType(Vector3)), Vector3)
        mesh.UnlockVertexBuffer()
    End Function

    ' the smallest and largest of the vertices' vectors at the byte offset given
    Friend Function Box(ByVal mesh As BaseMesh, Optional ByVal offset As Integer = 0) As Vector3()
        Dim result() As Vector3 = Nothing
        For n As Integer = 0 To mesh.NumberVertices - 1
            Dim p As Vector3 = VertexVector(mesh, n, offset)
            If result Is Nothing Then result = New Vector3() {p, p}
            result(0) = New Vector3(Math.Min(result(0).X, p.X), Math.Min(result(0).Y, p.Y), Math.Min(result(0).Z, p.Z))
            result(1) = New Vector3(Math.Max(result(1).X, p.X), Math.Max(result(1).Y, p.Y), Math.Max(result(1).Z, p.Z))
        Next n
        Return result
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
