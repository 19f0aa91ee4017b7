' Draws a two-triangle, six-vertex textured shape made in the constructor, picking its texture by
' name from a list loaded out of Gfx\WellaRio. AddTextureFX must load a name before RenderWellaRio
' uses it. GetIndexNum maps the name to an array slot, and the render call builds the world matrix
' from position, rotation and size before drawing.
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX

Partial Public Class nGE_WellaRio
    Private vbWellaRio As VertexBuffer
    Private Plane As Microsoft.DirectX.Plane

    Public WellaRioTexture() As Texture
    Private TextureIndex As Integer
    Private WellaRioName() As String
    Private strLastName As String
    Private intLastIndex As Integer

    Private WellaRioPosition As Vector3
    Private WellaRioMatrix As Matrix
    Private PositionMatrix As Matrix
    Private WellaRioRotMatrix As Matrix
    Private OrientationMatrix As Matrix

    Private Format As Microsoft.DirectX.Direct3D.Format

    ''' <summary>
    ''' Reuses the cached slot when the same name repeats. An unknown name leaves the result at its
    ''' default 0, the first texture, and leaves the cache unchanged.
    ''' </summary>
    Public Function GetIndexNum(ByVal strFileName As String) As Integer
        If strLastName <> strFileName Then
            For I As Integer = 0 To TextureIndex - 1
                If WellaRioName(I) = strFileName Then
                    GetIndexNum = I
                    strLastName = strFileName
                    intLastIndex = I
                    Exit For
                End If
            Next
        Else
            GetIndexNum = intLastIndex
        End If
    End Function

    Public Sub RenderWellaRio(ByVal Dev As Device, ByVal strName As String, ByVal sngSize As Single, ByVal vPosition As Vector3, ByVal WellaRioRotMatrix As Matrix, Optional ByVal sType As String = "Normal")
        ' Size 2 becomes a uniform scale of 20.02.
        sngSize *= 10.01
        Dev.VertexFormat = CustomVertex.PositionTextured.Format
        Dev.SetTexture(0, WellaRioTexture(GetIndexNum(strName)))
        ' The parameter shadows the field of the same name, so the field is not written; a fixed
        ' quarter-turn pitch and roll is applied ahead of the caller's rotation.
        WellaRioRotMatrix = Matrix.RotationYawPitchRoll(0, CSng(Math.PI / 2), CSng(Math.PI / 2)) * WellaRioRotMatrix
        WellaRioRotMatrix *= Matrix.Scaling(sngSize, sngSize, sngSize)
        WellaRioMatrix = Matrix.Translation(vPosition)
        WellaRioMatrix *= WellaRioRotMatrix
        ' The world transform is the inverse of translation × rotation × scale.
        Dev.Transform.World = Matrix.Invert(WellaRioMatrix)

        ' Any other sType sets the texture and world matrix but draws nothing; the two triangles
        ' use all six vertices.
        If sType = "Normal" Then
            Dev.SetStreamSource(0, vbWellaRio, 0)
            Dev.DrawPrimitives(PrimitiveType.TriangleList, 0, 2)
        End If

    End Sub

    Public Sub AddTextureFX(ByVal Dev As Device, ByVal strFileName As String)
        Format = Microsoft.DirectX.Direct3D.Format.Dxt5
        System.IO.Directory.SetCurrentDirectory(Application.StartupPath & "\Gfx\WellaRio\")
        ReDim Preserve WellaRioTexture(TextureIndex)
        ReDim Preserve WellaRioName(TextureIndex)
        WellaRioTexture(TextureIndex) = TextureLoader.FromFile(Dev, strFileName, 0, 0, 0, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)
        ' Passing Nothing strips the extension, so "smoke.png" is found later as "smoke".
        WellaRioName(TextureIndex) = System.IO.Path.ChangeExtension(strFileName, Nothing)
        TextureIndex += 1
    End Sub
    Public Sub New(ByVal Dev As Device)
        vbWellaRio = New VertexBuffer(GetType(CustomVertex.PositionTextured), 6, Dev, 0, CustomVertex.PositionTextured.Format, Pool.Managed)
        MakeEffect(70.0!, vbWellaRio, 1)
        vbWellaRio.Unlock()
    End Sub
End Class
