' Stand-in for Managed DirectX (Microsoft.DirectX.Direct3D), not the real library: textures hold
' the picture or the texel bytes they were given or loaded; nothing samples them.

Imports System.IO

Namespace Microsoft.DirectX.Direct3D

    Public Class BaseTexture
    End Class

    Public Class Texture
        Inherits BaseTexture

        Friend ReadOnly Picture As Bitmap

        Public Sub New(ByVal device As Device, ByVal image As Bitmap, ByVal usage As Usage, ByVal pool As Pool)
            Picture = image
        End Sub
    End Class

    Public Class TextureLoader
        ' The file is read through System.IO, so a path with backslashes works under MONO_IOMAP.
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String) As Texture
            ' the stream stays with the picture, which reads from it while it lives
            Return New Texture(device, New Bitmap(New MemoryStream(File.ReadAllBytes(srcFile))), Usage.None, Pool.Managed)
        End Function
    End Class

    ' 32-bit texels, width * height * depth of them in level 0
    Public Class VolumeTexture
        Inherits BaseTexture

        Friend ReadOnly Texels() As Byte

        Public Sub New(ByVal device As Device, ByVal width As Integer, ByVal height As Integer, ByVal depth As Integer, ByVal numLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool)
            ReDim Texels(width * height * depth * 4 - 1)
        End Sub

        Public Function LockBox(ByVal level As Integer, ByVal flags As LockFlags) As GraphicsStream
            Return New GraphicsStream(Texels)
        End Function

        Public Sub UnlockBox(ByVal level As Integer)
        End Sub
    End Class

End Namespace
