' Stand-in for Managed DirectX (Microsoft.DirectX), not the real library: a GraphicsStream is a
' read/write view of the bytes of a buffer (a mesh's vertices or indices, a volume texture), so
' what is written through it stays in the buffer.

Imports System.Runtime.InteropServices

Namespace Microsoft.DirectX

    Public Class GraphicsStream
        Inherits System.IO.Stream

        Private ReadOnly Data() As Byte
        Private Offset As Integer

        Friend Sub New(ByVal buffer() As Byte)
            Data = buffer
        End Sub

        ' Reads one Vector3, Short or Single.
        Public Overloads Function Read(ByVal returnType As Type) As Object
            Dim at As Integer = Offset
            If returnType Is GetType(Short) Then
                Offset += 2
                Return BitConverter.ToInt16(Data, at)
            ElseIf returnType Is GetType(Single) Then
                Offset += 4
                Return BitConverter.ToSingle(Data, at)
            ElseIf returnType Is GetType(Vector3) Then
                Offset += 12
                Return New Vector3(BitConverter.ToSingle(Data, at), BitConverter.ToSingle(Data, at + 4), BitConverter.ToSingle(Data, at + 8))
            End If
            ' Only Short, Single and Vector3 can be read here, and any other type throws
            ' NotSupportedException, while the real GraphicsStream.Read(Type) reads any value
            ' type.
            Throw New NotSupportedException(returnType.Name)
        End Function

        ' Reads ranks(0) elements of the given type into a new array.
        Public Overloads Function Read(ByVal returnType As Type, ByVal ParamArray ranks() As Integer) As Array
            Dim result As Array = Array.CreateInstance(returnType, ranks(0))
            Dim count As Integer = ranks(0) * Marshal.SizeOf(returnType)
            Dim handle As GCHandle = GCHandle.Alloc(result, GCHandleType.Pinned)
            Try
                Marshal.Copy(Data, Offset, handle.AddrOfPinnedObject(), count)
            Finally
                handle.Free()
            End Try
            Offset += count
            Return result
        End Function

        Public Overloads Sub Write(ByVal value As Short)
            WriteBytes(BitConverter.GetBytes(value))
        End Sub

        Public Overloads Sub Write(ByVal value As Integer)
            WriteBytes(BitConverter.GetBytes(value))
        End Sub

        Public Overloads Sub Write(ByVal value As Single)
            WriteBytes(BitConverter.GetBytes(value))
        End Sub

        Public Overloads Sub Write(ByVal value As Vector2)
            Write(value.X)
            Write(value.Y)
        End Sub

        Public Overloads Sub Write(ByVal value As Vector3)
            Write(value.X)
            Write(value.Y)
            Write(value.Z)
        End Sub

        ' an array of numbers or of vertex structures, as its bytes
        Public Overloads Sub Write(ByVal value As Array)
            WriteBytes(ArrayBytes(value))
        End Sub

        Private Sub WriteBytes(ByVal bytes() As Byte)
            Array.Copy(bytes, 0, Data, Offset, bytes.Length)
            Offset += bytes.Length
        End Sub

        Friend Shared Function ArrayBytes(ByVal value As Array) As Byte()
            Dim result(value.Length * Marshal.SizeOf(value.GetType().GetElementType()) - 1) As Byte
            Dim handle As GCHandle = GCHandle.Alloc(value, GCHandleType.Pinned)
            Try
                Marshal.Copy(handle.AddrOfPinnedObject(), result, 0, result.Length)
            Finally
                handle.Free()
            End Try
            Return result
        End Function

        Public Overrides Function Seek(ByVal newOffset As Long, ByVal origin As System.IO.SeekOrigin) As Long
            Select Case origin
                Case System.IO.SeekOrigin.Begin : Offset = CInt(newOffset)
                Case System.IO.SeekOrigin.Current : Offset += CInt(newOffset)
                Case Else : Offset = Data.Length + CInt(newOffset)
            End Select
            Return Offset
        End Function

        Public Overrides ReadOnly Property Length() As Long
            Get
                Return Data.Length
            End Get
        End Property

        Public Overrides Property Position() As Long
            Get
                Return Offset
            End Get
            Set(ByVal value As Long)
                Offset = CInt(value)
            End Set
        End Property

        Public Overrides ReadOnly Property CanRead() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanSeek() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanWrite() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Sub Flush()
        End Sub

        Public Overrides Sub SetLength(ByVal value As Long)
            Throw New NotSupportedException()
        End Sub

        Public Overloads Overrides Function Read(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer) As Integer
            count = Math.Max(0, Math.Min(count, Data.Length - Offset))
            Array.Copy(Data, Offset, buffer, index, count)
            Offset += count
            Return count
        End Function

        Public Overloads Overrides Sub Write(ByVal buffer() As Byte, ByVal index As Integer, ByVal count As Integer)
            Array.Copy(buffer, index, Data, Offset, count)
            Offset += count
        End Sub
    End Class

End Namespace
