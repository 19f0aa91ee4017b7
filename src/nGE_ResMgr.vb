' Loads Direct3D textures as DXT5, managed-pool surfaces and hands out their slot numbers in
' TextureMaps. The constructor fills slots 0–3 with fixed 1×1 textures from the Gfx folder.
' GetTextureIndex returns the slot of an already loaded path and file, or loads it into the next
' slot. Dispose releases the loaded textures.
Option Explicit On

Imports Microsoft.DirectX.Direct3D

Public Class nGE_ResMgr
    Public TextureMaps() As Microsoft.DirectX.Direct3D.Texture = Nothing

    Private strTexturePaths() As String = Nothing
    Private strTextureFiles() As String = Nothing
    Private Format As Microsoft.DirectX.Direct3D.Format = Microsoft.DirectX.Direct3D.Format.Dxt5

    Public Sub New(ByVal Dev As Microsoft.DirectX.Direct3D.Device)

        ReDim TextureMaps(-1)
        ReDim strTexturePaths(-1)
        ReDim strTextureFiles(-1)

        IO.Directory.SetCurrentDirectory(Application.StartupPath & "\Gfx\")

        ReDim Preserve TextureMaps(3)
        TextureMaps(0) = TextureLoader.FromFile(Dev, "ntBlack.png", 1, 1, 0, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)
        TextureMaps(1) = TextureLoader.FromFile(Dev, "ntWhite.png", 1, 1, 0, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)
        TextureMaps(2) = TextureLoader.FromFile(Dev, "ntGrey.png", 1, 1, 0, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)
        TextureMaps(3) = TextureLoader.FromFile(Dev, "ntNormal.png", 1, 1, 0, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)


    End Sub
    Public Function GetTextureIndex(ByVal Dev As Device, ByVal strPath As String, ByVal strFileName As String) As Integer
        Dim i As Integer

        ' Returns the first slot whose stored path plus file equals the request.
        For i = 0 To strTextureFiles.Length - 1
            If (strPath & strFileName) = (strTexturePaths(i) & strTextureFiles(i)) Then
                Return i
            End If
        Next

        ' A new texture goes at TextureMaps.Length and the name arrays grow to the same size, so
        ' the first new load uses slot 4 and name slots 0–3 stay empty.
        i = TextureMaps.Length

        ReDim Preserve strTexturePaths(i)
        strTexturePaths(i) = strPath
        ReDim Preserve strTextureFiles(i)
        strTextureFiles(i) = strFileName

        ' strPath is appended straight onto the startup path, like the constructor's "\Gfx\"; the
        ' current-directory change is process-wide and persists after the call.
        IO.Directory.SetCurrentDirectory(Application.StartupPath & strPath)

        ReDim Preserve TextureMaps(i)
        TextureMaps(i) = TextureLoader.FromFile(Dev, strFileName, 0, 0, 12, 0, Format, Pool.Managed, Filter.Linear, Filter.Linear, 0)
        Return i
    End Function

    Public Sub Dispose()
        If TextureMaps Is Nothing = False Then
            For i As Integer = 0 To TextureMaps.Length - 1
                If TextureMaps(i) Is Nothing = False Then TextureMaps(i).Dispose()
            Next
        End If
        ' The guard skips the clear while no texture has been added, since the name arrays are
        ' then empty and shorter than TextureMaps.
        If strTexturePaths.Length Then Array.Clear(strTexturePaths, 0, TextureMaps.Length)
        If strTextureFiles.Length Then Array.Clear(strTextureFiles, 0, TextureMaps.Length)
    End Sub
End Class
