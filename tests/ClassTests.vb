Imports Microsoft.DirectX.Direct3D
Imports Microsoft.Samples.DirectX.UtilityToolkit
Imports nGE_mview

''' <summary>The public classes and the device rules, on a device that the framework creates
''' for the viewer.</summary>
Public Class ClassTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for every Fact, so each test gets its own framework, viewer and
    ''' 64 by 64 windowed device from the constructor, and Dispose closes that window.
    ''' </summary>
    Private ReadOnly fw As New Framework()
    Private ReadOnly view As New nGE_MV(fw)
    Private ReadOnly dev As Device

    Public Sub New()
        fw.CreateDevice(0, True, 64, 64, view)
        dev = fw.Device
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
        fw.Window.Dispose()
    End Sub
    ''' <summary>
    ''' Reads the device's TrianglesDrawn count, which Mesh.DrawSubset raises by one for each face
    ''' of the subset it draws.
    ''' </summary>
    Private Function Triangles() As Integer
        Return CInt(Viewer.Get(dev, "TrianglesDrawn"))
    End Function

    <Fact()> Public Sub DeviceSettingsFollowTheCaps()
        Dim caps As New Caps()
        Assert.True(view.IsDeviceAcceptable(caps, Format.X8R8G8B8, Format.X8R8G8B8, True))
        Assert.False(view.IsDeviceAcceptable(caps, Format.X8R8G8B8, Format.Dxt5, True))
        Dim s As New DeviceSettings()
        ' The same settings object goes to every call below, so each assertion only holds if
        ' ModifyDeviceSettings replaces BehaviorFlags rather than adding to them.
        view.ModifyDeviceSettings(s, caps)
        Assert.Equal(CreateFlags.HardwareVertexProcessing Or CreateFlags.PureDevice, s.BehaviorFlags)
        ' A vertex shader version of 1.0, or version 2.0 without hardware transform and lighting,
        ' must drop to software vertex processing with no pure device.
        caps.VertexShaderVersion = New Version(1, 0)
        view.ModifyDeviceSettings(s, caps)
        Assert.Equal(CreateFlags.SoftwareVertexProcessing, s.BehaviorFlags)
        caps.VertexShaderVersion = New Version(2, 0)
        caps.DeviceCaps.SupportsHardwareTransformAndLight = False
        view.ModifyDeviceSettings(s, caps)
        Assert.Equal(CreateFlags.SoftwareVertexProcessing, s.BehaviorFlags)
    End Sub

    <Fact()> Public Sub ResMgrCachesTexturesByPathAndNameFromIndexFour()
        Dim rm As New nGE_ResMgr(dev)
        Dim high As String = "\Gfx\Models\Federation\Ships\Probe\High\"
        ' Indices start at 4 and each new name takes the next one; asking again, even with the
        ' folder split differently between path and name, returns the cached index.
        Assert.Equal(4, rm.GetTextureIndex(dev, high, "probe.png"))
        Assert.Equal(5, rm.GetTextureIndex(dev, high, "probe_spec.png"))
        Assert.Equal(4, rm.GetTextureIndex(dev, high, "probe.png"))
        Assert.Equal(4, rm.GetTextureIndex(dev, "\Gfx\Models\Federation\Ships\Probe\", "High\probe.png"))
        ' A missing file throws once; its name keeps the index.
        Assert.ThrowsAny(Of IOException)(Sub() rm.GetTextureIndex(dev, high, "missing.png"))
        Assert.Equal(6, rm.GetTextureIndex(dev, high, "missing.png"))
        Dim used As Integer = Device.TextureBudget - dev.AvailableTextureMemory
        rm.Dispose()
        ' Disposing must hand every used byte back: with a budget of 100 and 30 used, 70 was
        ' available, so this holds only if 100 is available again.
        Assert.True(dev.AvailableTextureMemory - (Device.TextureBudget - used) = used)
    End Sub

    <Fact()> Public Sub MovableObjectTurnsKeepAnOrthonormalBasis()
        Dim o As New nGE_MovableObject()
        ' Forward +Z and up +Y give left +X; the yaw of 90 that follows must swing forward onto
        ' +X, so the turn angles are in degrees.
        o.alignToVectors(New Vector3(0, 0, 1), New Vector3(0, 1, 0))
        Assert.Equal(New Vector3(1, 0, 0), o.getWorldLeft())
        o.yaw(90)
        Assert.Equal(1.0F, o.getWorldForward().X, 2)
        ' Six hundred mixed turns give rounding a chance to drift the axes; the checks below
        ' require each one to stay unit length and at right angles to the next, to three places.
        For i As Integer = 1 To 200
            o.yaw(7) : o.pitch(-5) : o.roll(3)
        Next
        Dim axes() As Vector3 = {o.getWorldLeft(), o.getWorldUp(), o.getWorldForward()}
        For a As Integer = 0 To 2
            Assert.Equal(1.0F, axes(a).Length(), 3)
            Assert.Equal(0.0F, Vector3.Dot(axes(a), axes((a + 1) Mod 3)), 3)
        Next
        ' With forward (0,0,1) and up (0,1,0), forward × up is (-1,0,0), so its dot with left
        ' (1,0,0) is -1 and the sum is 0 while the basis keeps its handedness.
        Assert.Equal(0.0F, Vector3.Dot(Vector3.Cross(axes(2), axes(1)), axes(0)) + 1, 3)
        o.setTranslateXYZ(1, 2, 3)
        o.moveForwardByDistance(2)
        ' Exact equality: moving 2 along the forward axis from (1,2,3) must land precisely on the
        ' start plus twice that axis.
        Assert.Equal(New Vector3(1, 2, 3) + Vector3.Multiply(axes(2), 2), o.getTranslate())
    End Sub

    <Fact()> Public Sub WellaRioFindsTexturesByNameAndDrawsOneSquare()
        Directory.CreateDirectory(Application.StartupPath & "/Gfx/WellaRio")
        File.Copy(Application.StartupPath & "/Gfx/ntBlack.png", Application.StartupPath & "/Gfx/WellaRio/flare.png", True)
        Dim dds(127) As Byte ' "DDS ", then a header whose height and width are 4.
        Text.Encoding.ASCII.GetBytes("DDS ").CopyTo(dds, 0) : dds(12) = 4 : dds(16) = 4
        File.WriteAllBytes(Application.StartupPath & "/Gfx/WellaRio/glow.dds", dds)
        Dim fx As New nGE_WellaRio(dev)
        Dim vb As VertexBuffer = CType(Viewer.Get(fx, "vbWellaRio"), VertexBuffer)
        Assert.False(CBool(Viewer.Get(vb, "Locked")))
        Dim v() As CustomVertex.PositionTextured = CType(vb.Lock(0, LockFlags.None), CustomVertex.PositionTextured())
        Dim area As Single
        ' Each triangle's area is half the Z of the cross product of its two edges; the two
        ' triangles formed by the six vertices must together cover 70 × 70 = 4900.
        For t As Integer = 0 To 5 Step 3
            Dim e1 As New Vector3(v(t + 1).X - v(t).X, v(t + 1).Y - v(t).Y, 0), e2 As New Vector3(v(t + 2).X - v(t).X, v(t + 2).Y - v(t).Y, 0)
            area += Math.Abs(Vector3.Cross(e1, e2).Z) / 2
        Next
        Assert.Equal(70.0F * 70.0F, area)
        Assert.Equal({0.0F, 1.0F}, v.Select(Function(p) p.Tu).Distinct().OrderBy(Function(u) u))
        Assert.Equal(35.0F, v.Max(Function(p) p.X))
        ' flare.png gets index 0 and glow.dds index 1, in the order they are added; GetIndexNum
        ' also gives 0 for an unknown name, the same as the first texture.
        fx.AddTextureFX(dev, "flare.png")
        fx.AddTextureFX(dev, "glow.dds")
        ' Effect textures keep the image's own size (flare.png is 2x2).
        Assert.Equal(2, CInt(Viewer.Get(fx.WellaRioTexture(0), "Width")))
        Assert.Equal(1, fx.GetIndexNum("glow"))
        Assert.Equal(0, fx.GetIndexNum("flare"))
        Assert.Equal(0, fx.GetIndexNum("unknown"))
        dev.BeginScene()
        fx.RenderWellaRio(dev, "glow", 2, New Vector3(1, 2, 3), Matrix.Identity)
        Dim unturned As Matrix = dev.Transform.World
        fx.RenderWellaRio(dev, "glow", 2, New Vector3(1, 2, 3), Matrix.RotationYawPitchRoll(1, 0, 0), "Other")
        Assert.NotEqual(unturned, dev.Transform.World)
        ' Both render calls together count two triangles, and the device's first texture slot
        ' holds glow's texture from the last call.
        Assert.Equal(2, Triangles())
        Assert.Same(fx.WellaRioTexture(1), CType(Viewer.Get(dev, "Textures"), Texture())(0))
    End Sub

    <Fact()> Public Sub ModelLoadsItsMeshAndOneTextureEachStep()
        ' The assertions below read texture maps from this shared manager, so it is replaced first
        ' and holds only the maps this test loads.
        nGE_MV.rmResources = New nGE_ResMgr(dev)
        Dim m As New nGE_Model()
        Dim mesh As Mesh = m.LoadModel(dev, "Federation", "Ships", "Probe")
        Assert.Equal(6, mesh.NumberFaces)
        Assert.Equal(6.4F, m.Radius, 3)
        Assert.Equal(4, m.GetNumTextures)
        Dim steps As New List(Of Integer)
        For i As Integer = 1 To 7
            steps.Add(m.LoadTextures(dev))
        Next
        Assert.Equal({0, 1, 2, 3, 4, 5, 0}, steps)
        ' probe.png, its _normal and _spec, and probe_glow.png whose maps are the same files.
        Assert.Equal(8, nGE_MV.rmResources.TextureMaps.Length)
        Dim shader As Effect = Effect.FromFile(dev, Application.StartupPath & "/Gfx/Shaders/nGE_ModelShader.fx", Nothing, Nothing, ShaderFlags.None, Nothing)
        Dim cam As New ModelViewerCamera()
        ' The model's matrix is updated from the camera and the shader is begun before Render,
        ' which must then draw all six faces.
        m.UpdateMatrix(cam, 0)
        dev.BeginScene()
        shader.Technique = EffectHandle.FromString("ModelShader")
        shader.Begin(FX.None)
        m.Render(dev, shader, New Vector4(0, 0, 1, 0))
        Assert.Equal(6, Triangles())
        ' The last subset's maps: probe_glow.png, with probe_normal.png as its normal map.
        Assert.Same(nGE_MV.rmResources.TextureMaps(7), shader.Values("txDiffuse"))
        Assert.Same(nGE_MV.rmResources.TextureMaps(5), shader.Values("txBump"))
        ' A model named "None" falls back to the text mesh.
        Dim none As New nGE_Model()
        Assert.True(none.LoadModel(dev, "Federation", "Ships", "None").NumberFaces > 100)
        Assert.Equal(150.0F, none.PosZ)
    End Sub
End Class
