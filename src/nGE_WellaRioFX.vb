Imports Microsoft.DirectX.Direct3D

Partial Public Class nGE_WellaRio
    ''' <summary>
    ''' Locks the buffer and writes one square, sngSize on a side and centred on the origin in the
    ''' XY plane, as two triangles. Texture coordinates run from 0 to intTile, so the texture
    ''' repeats intTile times along each side. The caller unlocks the buffer.
    ''' </summary>
    Private Sub MakeEffect(ByVal sngSize As Single, ByVal vb As VertexBuffer, ByVal intTile As Integer)
        Dim verts() As CustomVertex.PositionTextured = CType(vb.Lock(0, LockFlags.None), CustomVertex.PositionTextured())
        Dim h As Single = sngSize / 2

        verts(0) = New CustomVertex.PositionTextured(-h, -h, 0, 0, intTile)
        verts(1) = New CustomVertex.PositionTextured(-h, h, 0, 0, 0)
        verts(2) = New CustomVertex.PositionTextured(h, -h, 0, intTile, intTile)
        verts(3) = verts(2)
        verts(4) = verts(1)
        verts(5) = New CustomVertex.PositionTextured(h, h, 0, intTile, 0)
    End Sub
End Class
