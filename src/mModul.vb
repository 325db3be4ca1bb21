Imports Microsoft.DirectX.Direct3D
Public Module mModul
    Public Structure D3DVERTEX
        ''' <summary>
        ''' Field order must match Format: position, normal, then one texture pair, which makes
        ''' eight Singles or 32 bytes.
        ''' </summary>
        Public x, y, z, nx, ny, nz, tu, tv As Single
        Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Normal Or VertexFormats.Texture1
    End Structure
    ' Frames per second.
    Public Enum FRAMES
        FPS40 = 40
    End Enum
End Module
