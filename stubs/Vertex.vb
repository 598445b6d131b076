' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library: vertex layouts,
' from vertex format flags or from a declaration, with the strides and offsets the meshes use.

Imports System.Runtime.InteropServices

Namespace Microsoft.DirectX.Direct3D

    Public Class CustomVertex

        <StructLayout(LayoutKind.Sequential)> Public Structure PositionNormal
            Public X, Y, Z As Single
            Public Nx, Ny, Nz As Single
            Public Const StrideSize As Integer = 24
        End Structure

        <StructLayout(LayoutKind.Sequential)> Public Structure PositionNormalColored
            Public X, Y, Z As Single
            Public Nx, Ny, Nz As Single
            Public Color As Integer
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Diffuse
        End Structure

        <StructLayout(LayoutKind.Sequential)> Public Structure PositionNormalTextured
            Public X, Y, Z As Single
            Public Nx, Ny, Nz As Single
            Public Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1
        End Structure

    End Class

    Public Structure VertexElement
        Friend Stream As Short
        Friend Offset As Short
        Friend DeclarationType As DeclarationType
        Friend DeclarationUsage As DeclarationUsage
        Friend UsageIndex As Byte

        ''' <summary>
        ''' declMethod is accepted but never stored here, while Managed DirectX keeps it in the
        ''' element's DeclarationMethod.
        ''' </summary>
        Public Sub New(ByVal stream As Short, ByVal offset As Short, ByVal declType As DeclarationType, ByVal declMethod As DeclarationMethod, ByVal declUsage As DeclarationUsage, ByVal usageIndex As Byte)
            Me.Stream = stream
            Me.Offset = offset
            DeclarationType = declType
            DeclarationUsage = declUsage
            Me.UsageIndex = usageIndex
        End Sub

        ' closes a declaration
        Public Shared ReadOnly VertexDeclarationEnd As New VertexElement(&HFF, 0, 0, 0, 0, 0)
    End Structure

    ' Where each part of a vertex lies: usage, usage index, byte offset and size.
    Friend Class VertexLayout
        Friend Const BlendWeight As DeclarationUsage = CType(1, DeclarationUsage)
        Friend Const Color As DeclarationUsage = CType(10, DeclarationUsage)

        Friend Structure Part
            Friend Usage As DeclarationUsage
            Friend Index As Integer
            Friend Offset As Integer
            Friend Size As Integer
        End Structure

        Friend ReadOnly Parts As New List(Of Part)
        Friend Stride As Integer

        Private Sub Add(ByVal usage As DeclarationUsage, ByVal index As Integer, ByVal offset As Integer, ByVal size As Integer)
            Dim p As Part
            p.Usage = usage
            p.Index = index
            p.Offset = offset
            p.Size = size
            Parts.Add(p)
            Stride = Math.Max(Stride, offset + size)
        End Sub

        ' Position (12 bytes, then a 4-byte blend weight for PositionBlend1), normal (12), diffuse
        ' colour (4), then one pair of texture coordinates (8) per texture.
        Friend Shared Function FromFormat(ByVal format As VertexFormats) As VertexLayout
            Dim layout As New VertexLayout
            If (format And VertexFormats.PositionBlend1) = VertexFormats.PositionBlend1 Then
                layout.Add(DeclarationUsage.Position, 0, 0, 12)
                layout.Add(BlendWeight, 0, 12, 4)
            ElseIf (format And VertexFormats.Position) <> 0 Then
                layout.Add(DeclarationUsage.Position, 0, 0, 12)
            End If
            If (format And VertexFormats.Normal) <> 0 Then layout.Add(DeclarationUsage.Normal, 0, layout.Stride, 12)
            If (format And VertexFormats.Diffuse) <> 0 Then layout.Add(Color, 0, layout.Stride, 4)
            ' Each texture set is taken as two floats (8 bytes); the per-set coordinate size bits
            ' that Direct3D reads to give one, three or four floats are ignored. Flags such as
            ' Specular add no room either, though Direct3D makes room for them.
            For i As Integer = 0 To ((format And &HF00) >> 8) - 1
                layout.Add(DeclarationUsage.TextureCoordinate, i, layout.Stride, 8)
            Next i
            Return layout
        End Function

        ' every element before VertexDeclarationEnd; Float3 is the only type, 12 bytes
        Friend Shared Function FromDeclaration(ByVal declaration() As VertexElement) As VertexLayout
            Dim layout As New VertexLayout
            For Each element As VertexElement In declaration
                If element.Stream = &HFF Then Exit For
                ' Every element gets 12 bytes whatever its DeclarationType, whereas Direct3D sizes
                ' each element by its type (8 for Float2, 4 for Color).
                layout.Add(element.DeclarationUsage, element.UsageIndex, element.Offset, 12)
            Next element
            Return layout
        End Function

        ' the part with this usage and index, or Nothing
        Friend Function Find(ByVal usage As DeclarationUsage, ByVal index As Integer) As Part?
            For Each p As Part In Parts
                If p.Usage = usage AndAlso p.Index = index Then Return p
            Next p
            Return Nothing
        End Function
    End Class

End Namespace
