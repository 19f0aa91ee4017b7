' Stand-in for the Managed DirectX 9 renderer (Microsoft.DirectX.Direct3D). It draws no 3D:
' the device is a back buffer bitmap that takes the clear colour and text, and counts or stores
' what the draw and state calls hand it.
Imports Microsoft.DirectX

Namespace Microsoft.DirectX.Direct3D

    Public Enum Format
        Unknown = 0
        A8R8G8B8 = 21
        X8R8G8B8 = 22
        Dxt5 = 894720068
    End Enum
    Public Enum Pool
        [Default] = 0
        Managed = 1
    End Enum
    Public Enum Filter
        None = 1
        Linear = 5
    End Enum
    Public Enum Usage
        None = 0
        QueryPostPixelShaderBlending = &H80000
    End Enum
    Public Enum ResourceType
        Textures = 3
    End Enum
    Public Enum DeviceType
        Hardware = 1
        Reference = 2
    End Enum
    <Flags()> Public Enum CreateFlags
        PureDevice = &H10
        SoftwareVertexProcessing = &H20
        HardwareVertexProcessing = &H40
    End Enum
    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum
    Public Enum FX
        None = 0
    End Enum
    <Flags()> Public Enum ShaderFlags
        None = 0
        NotCloneable = &H800
    End Enum
    Public Enum FontWeight
        Regular = 400
        Bold = 700
    End Enum
    Public Enum CharacterSet
        [Default] = 1
    End Enum
    Public Enum Precision
        [Default] = 0
    End Enum
    Public Enum FontQuality
        [Default] = 0
    End Enum
    <Flags()> Public Enum PitchAndFamily
        DefaultPitch = 0
        FamilyDontCare = 0
    End Enum
    <Flags()> Public Enum VertexFormats
        Position = 2
        Normal = &H10
        PositionNormal = &H12
        Texture1 = &H100
        Texture3 = &H300
    End Enum
    <Flags()> Public Enum MeshFlags
        DoNotClip = &H8000000
        Managed = &H220
        OptimizeVertexCache = &H4000000
    End Enum
    Public Enum CleanType
        Simplification = 4
    End Enum
    Public Enum LockFlags
        None = 0
    End Enum
    Public Enum PrimitiveType
        TriangleList = 4
    End Enum
    Public Enum FillMode
        Point = 1
        WireFrame = 2
        Solid = 3
    End Enum
    Public Enum BackBufferType
        Mono = 0
    End Enum
    Public Enum ImageFileFormat
        Bmp = 0
        Jpg = 1
        Png = 3
    End Enum

    Public Structure SurfaceDescription
        Public Width, Height As Integer
        Public Format As Format
    End Structure

    Public Class DeviceCaps
        Public SupportsHardwareTransformAndLight As Boolean = True
        Public SupportsPureDevice As Boolean = True
    End Class

    Public Class Caps
        Public AdapterOrdinal As Integer
        Public DeviceType As DeviceType = DeviceType.Hardware
        Public PixelShaderVersion As New Version(2, 0)
        Public VertexShaderVersion As New Version(2, 0)
        Public DeviceCaps As New DeviceCaps()
    End Class

    Public Class Manager
        Public Shared Function CheckDeviceFormat(ByVal adapter As Integer, ByVal type As DeviceType, ByVal adapterFormat As Format, _
                ByVal use As Usage, ByVal resource As ResourceType, ByVal checkFormat As Format) As Boolean
            ' Only the two 32-bit formats pass, whatever the adapter, device type, usage and
            ' resource are, where the real Manager asks the driver about that combination.
            Return checkFormat = Format.X8R8G8B8 OrElse checkFormat = Format.A8R8G8B8
        End Function
    End Class

    Public Class Transforms
        Public World As Matrix = Matrix.Identity
    End Class
    Public Class RenderStates
        Public FillMode As FillMode = FillMode.Solid
    End Class

    Public Class Device
        Public Const TextureBudget As Integer = 256 * 1024 * 1024
        Friend TextureBytes As Long
        Friend BackBuffer As Bitmap
        Friend DeviceType As DeviceType
        Friend BehaviorFlags As CreateFlags
        Friend InScene As Boolean
        Friend TrianglesDrawn As Integer
        Public VertexFormat As VertexFormats
        Public ReadOnly Transform As New Transforms()
        Public ReadOnly RenderState As New RenderStates()
        Friend Textures(7) As Texture
        Friend StreamSource As VertexBuffer

        Friend Sub New(ByVal width As Integer, ByVal height As Integer, ByVal type As DeviceType, ByVal flags As CreateFlags)
            BackBuffer = New Bitmap(width, height)
            DeviceType = type
            BehaviorFlags = flags
        End Sub

        Public ReadOnly Property AvailableTextureMemory() As Integer
            Get
                ' This is a fixed 256 MiB less what live stub textures take, where the real device
                ' reports the driver's estimate. One 256x256 A8R8G8B8 texture takes 4*256*256 =
                ' 262144 bytes of it.
                Return CInt(TextureBudget - TextureBytes)
            End Get
        End Property

        ''' <summary>
        ''' Only the Target flag has an effect. The ZBuffer flag and the z and stencil values are
        ''' ignored, unlike the real Clear, and the colour's alpha is forced to 255.
        ''' </summary>
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Integer, ByVal z As Single, ByVal stencil As Integer)
            If (flags And ClearFlags.Target) <> 0 Then
                Using g As Graphics = Graphics.FromImage(BackBuffer)
                    g.Clear(System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(color)))
                End Using
            End If
        End Sub
        Public Sub BeginScene()
            ' A second BeginScene throws InvalidOperationException here, where the real device
            ' throws InvalidCallException.
            If InScene Then Throw New InvalidOperationException("BeginScene called twice")
            InScene = True
            TrianglesDrawn = 0
        End Sub
        Public Sub EndScene()
            If Not InScene Then Throw New InvalidOperationException("EndScene without BeginScene")
            InScene = False
        End Sub
        Public Sub SetTexture(ByVal stage As Integer, ByVal tex As Texture)
            Textures(stage) = tex
        End Sub
        Public Sub SetStreamSource(ByVal stream As Integer, ByVal vb As VertexBuffer, ByVal offset As Integer)
            StreamSource = vb
        End Sub
        ''' <summary>
        ''' Nothing is drawn and the primitive type is ignored. Count is taken as triangles of three
        ''' vertices each and only added to TrianglesDrawn, so start 2 and count 4 need at least 18
        ''' vertices.
        ''' </summary>
        Public Sub DrawPrimitives(ByVal type As PrimitiveType, ByVal start As Integer, ByVal count As Integer)
            If StreamSource Is Nothing OrElse (start + count) * 3 > StreamSource.Count Then Throw New InvalidOperationException("Not enough vertices")
            TrianglesDrawn += count
        End Sub
        Public Function GetBackBuffer(ByVal swapChain As Integer, ByVal index As Integer, ByVal type As BackBufferType) As Surface
            Return New Surface(Me)
        End Function
        Friend Sub Resize(ByVal width As Integer, ByVal height As Integer)
            BackBuffer.Dispose()
            BackBuffer = New Bitmap(width, height)
        End Sub
    End Class

    Public Class Surface
        Friend ReadOnly Device As Device
        Friend Sub New(ByVal d As Device)
            Device = d
        End Sub
    End Class

    Public Class SurfaceLoader
        ''' <summary>Writes the back buffer to an image file (through a managed stream, so
        ''' MONO_IOMAP applies to the path).</summary>
        Public Shared Sub Save(ByVal file As String, ByVal format As ImageFileFormat, ByVal source As Surface)
            Dim fmt As Imaging.ImageFormat = Imaging.ImageFormat.Bmp
            If format = ImageFileFormat.Png Then fmt = Imaging.ImageFormat.Png
            If format = ImageFileFormat.Jpg Then fmt = Imaging.ImageFormat.Jpeg
            Using s As New IO.FileStream(file, IO.FileMode.Create)
                source.Device.BackBuffer.Save(s, fmt)
            End Using
        End Sub
    End Class

    Public Class Texture
        Implements IDisposable
        Public ReadOnly FileName As String
        Public ReadOnly SizeInBytes As Integer
        Friend ReadOnly Width, Height As Integer
        Private ReadOnly dev As Device

        ''' <summary>Dxt5 takes 16 bytes a block of 4x4 texels, other formats 4 bytes a texel.</summary>
        Friend Sub New(ByVal d As Device, ByVal file As String, ByVal w As Integer, ByVal h As Integer, ByVal fmt As Format)
            dev = d : FileName = file : Width = w : Height = h
            ' Mip levels are never counted, only the top level. A 256x256 Dxt5 texture counts
            ' 16*64*64 = 65536 bytes.
            SizeInBytes = If(fmt = Format.Dxt5, 16 * ((w + 3) \ 4) * ((h + 3) \ 4), 4 * w * h)
            If dev IsNot Nothing Then dev.TextureBytes += SizeInBytes
        End Sub
        Private disposedValue As Boolean
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not disposedValue AndAlso dev IsNot Nothing Then dev.TextureBytes -= SizeInBytes
            disposedValue = True
        End Sub
    End Class

    Public Class TextureLoader
        ''' <summary>Reads the file; a missing file, or one whose header is not that of an image
        ''' of its kind, throws, as the real loader does. A width or height of 0 takes the image's own.</summary>
        Public Shared Function FromFile(ByVal d As Device, ByVal file As String, ByVal width As Integer, ByVal height As Integer, _
                ByVal mipLevels As Integer, ByVal use As Usage, ByVal fmt As Format, ByVal pool As Pool, _
                ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            ' The mip count, usage, pool, filters and colour key are ignored. Any extension other
            ' than the five below always throws, where D3DX tells the kind from the file's
            ' contents.
            Dim data() As Byte = IO.File.ReadAllBytes(file)
            Dim magic As Func(Of Byte(), Boolean) = Function(m) data.Length > m.Length AndAlso data.Take(m.Length).SequenceEqual(m)
            Dim image As Boolean, ext As String = IO.Path.GetExtension(file).ToLowerInvariant()
            Select Case ext
                Case ".png" : image = magic({&H89, &H50, &H4E, &H47, &HD, &HA, &H1A, &HA})
                Case ".dds" : image = magic({&H44, &H44, &H53, &H20})
                Case ".bmp" : image = magic({&H42, &H4D})
                Case ".jpg", ".jpeg" : image = magic({&HFF, &HD8, &HFF})
                Case ".tga" ' No magic: a colour map flag, an image type, a size and a pixel depth.
                    image = data.Length > 18 AndAlso data(1) <= 1 AndAlso {1, 2, 3, 9, 10, 11}.Contains(data(2)) AndAlso _
                        BitConverter.ToUInt16(data, 12) > 0 AndAlso BitConverter.ToUInt16(data, 14) > 0 AndAlso {8, 15, 16, 24, 32}.Contains(data(16))
            End Select
            If Not image Then Throw New IO.InvalidDataException(file & " is not an image of its kind")
            Dim dims As Size
            Select Case ext
                Case ".dds" : dims = New Size(BitConverter.ToInt32(data, 16), BitConverter.ToInt32(data, 12))
                Case ".tga" : dims = New Size(BitConverter.ToUInt16(data, 12), BitConverter.ToUInt16(data, 14))
                Case Else
                    Using img As System.Drawing.Image = System.Drawing.Image.FromStream(New IO.MemoryStream(data), False, False)
                        dims = img.Size
                    End Using
            End Select
            Return New Texture(d, IO.Path.GetFullPath(file), If(width = 0, dims.Width, width), If(height = 0, dims.Height, height), fmt)
        End Function
    End Class

    Public Class EffectHandle
        Public ReadOnly Name As String
        Private Sub New(ByVal n As String)
            Name = n
        End Sub
        Public Shared Function FromString(ByVal name As String) As EffectHandle
            Return New EffectHandle(name)
        End Function
    End Class

    ''' <summary>Reads an .fx file's techniques (with their pass counts) and its top-level
    ''' parameter names, and checks the calls against them.</summary>
    Public Class Effect
        Implements IDisposable
        Public ReadOnly Techniques As New Dictionary(Of String, Integer)
        Public ReadOnly Values As New Dictionary(Of String, Object)
        Private current As String
        Private began, inPass, disposed As Boolean

        Public Shared Function FromFile(ByVal d As Device, ByVal file As String, ByVal defines As Object, ByVal include As Object, _
                ByVal flags As ShaderFlags, ByVal pool As Object) As Effect
            Dim e As New Effect()
            ' Nothing is compiled, and defines, includes, flags and pool are ignored. HLSL errors
            ' that the real Effect.FromFile reports go unnoticed here as long as a technique is
            ' found.
            Dim text As String = System.Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(file), "//[^\n]*|/\*[\s\S]*?\*/", "")
            Dim depth As Integer, tech As String = Nothing, techDepth As Integer
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, "[{}]|(\w+)\s+(\w+)\s*(?=[;=:<\[{])|\b(pass)\b")
                Select Case m.Value
                    Case "{" : depth += 1
                    Case "}"
                        depth -= 1
                        If tech IsNot Nothing AndAlso depth = techDepth Then tech = Nothing
                    Case Else
                        If m.Groups(3).Success OrElse m.Groups(1).Value = "pass" Then
                            If tech IsNot Nothing Then e.Techniques(tech) += 1
                        ElseIf depth = 0 AndAlso m.Groups(1).Value = "technique" Then
                            tech = m.Groups(2).Value : techDepth = 0 : e.Techniques(tech) = 0
                        ElseIf depth = 0 AndAlso m.Groups(1).Value <> "struct" Then
                            e.Values(m.Groups(2).Value) = Nothing
                        End If
                End Select
            Next
            If e.Techniques.Count = 0 Then Throw New InvalidOperationException("No technique in " & file)
            e.current = e.Techniques.Keys.First()
            Return e
        End Function

        Public Property Technique() As EffectHandle
            Get
                Return EffectHandle.FromString(current)
            End Get
            Set(ByVal value As EffectHandle)
                If Not Techniques.ContainsKey(value.Name) Then Throw New ArgumentException("No technique " & value.Name)
                current = value.Name
            End Set
        End Property

        Public Sub SetValue(ByVal handle As EffectHandle, ByVal value As Object)
            If Not Values.ContainsKey(handle.Name) Then Throw New ArgumentException("No parameter " & handle.Name)
            Values(handle.Name) = value
        End Sub

        Public Function Begin(ByVal flags As FX) As Integer
            If disposed Then Throw New ObjectDisposedException("Effect")
            began = True
            Return Techniques(current)
        End Function
        Public Sub BeginPass(ByVal pass As Integer)
            If Not began OrElse pass >= Techniques(current) Then Throw New InvalidOperationException("BeginPass outside Begin")
            inPass = True
        End Sub
        Public Sub CommitChanges()
            If Not inPass Then Throw New InvalidOperationException("CommitChanges outside a pass")
        End Sub
        Public Sub EndPass()
            inPass = False
        End Sub
        Public Sub [End]()
            began = False
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            disposed = True
        End Sub
    End Class

    ''' <summary>A System.Drawing font of that face, cell height in pixels and weight.</summary>
    Public Class Font
        Implements IDisposable
        Friend ReadOnly Device As Device
        Friend ReadOnly GdiFont As System.Drawing.Font

        Public Sub New(ByVal d As Device, ByVal height As Integer, ByVal width As Integer, ByVal weight As FontWeight, ByVal mip As Integer, _
                ByVal italic As Boolean, ByVal charSet As CharacterSet, ByVal outputPrecision As Precision, ByVal quality As FontQuality, _
                ByVal pitch As PitchAndFamily, ByVal face As String)
            Device = d
            ' Width, mip levels, character set, precision, quality and pitch are ignored, and the
            ' weight only picks bold at 700 and up.
            Dim style As FontStyle = If(weight >= FontWeight.Bold, FontStyle.Bold, FontStyle.Regular)
            If italic Then style = style Or FontStyle.Italic
            ' As in Direct3D, the height is the cell height, ascent and descent, not the em size.
            Dim family As FontFamily = New System.Drawing.Font(face, height, style, GraphicsUnit.Pixel).FontFamily
            GdiFont = New System.Drawing.Font(family, CSng(height * family.GetEmHeight(style) / (family.GetCellAscent(style) + family.GetCellDescent(style))), style, GraphicsUnit.Pixel)
        End Sub

        ''' <summary>
        ''' The sprite is ignored. The result is the font's single line height however many lines
        ''' the text takes, where the real DrawText returns the height of the text drawn.
        ''' </summary>
        Public Function DrawText(ByVal sprite As Sprite, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal color As Color) As Integer
            Using g As Graphics = Graphics.FromImage(Device.BackBuffer), b As New SolidBrush(color)
                g.DrawString(text, GdiFont, b, x, y)
            End Using
            Return GdiFont.Height
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            GdiFont.Dispose()
        End Sub
    End Class

    Public Class Sprite
        Implements IDisposable
        Public Sub New(ByVal d As Device)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class CustomVertex
        Public Structure PositionTextured
            Public X, Y, Z, Tu, Tv As Single
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Texture1
            Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal u As Single, ByVal v As Single)
                Me.X = x : Me.Y = y : Me.Z = z : Me.Tu = u : Me.Tv = v
            End Sub
        End Structure
    End Class

    ''' <summary>Lock hands out the typed vertex array itself.</summary>
    Public Class VertexBuffer
        Implements IDisposable
        Friend ReadOnly Data As Array
        Friend Locked As Boolean
        Public Sub New(ByVal vertexType As Type, ByVal count As Integer, ByVal d As Device, ByVal use As Usage, ByVal format As VertexFormats, ByVal pool As Pool)
            Data = Array.CreateInstance(vertexType, count)
        End Sub
        Public ReadOnly Property Count() As Integer
            Get
                Return Data.Length
            End Get
        End Property
        ''' <summary>
        ''' The offset and flags are ignored and the whole backing array comes back, so writes reach
        ''' the buffer whether or not Unlock is called.
        ''' </summary>
        Public Function Lock(ByVal offset As Integer, ByVal flags As LockFlags) As Array
            Locked = True
            Return Data
        End Function
        Public Sub Unlock()
            Locked = False
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure Material
        Public Diffuse, Ambient, Specular, Emissive As Color
        Public SpecularSharpness As Single
    End Structure

    Public Structure ExtendedMaterial
        Public Material3D As Material
        Public TextureFilename As String
    End Structure

    Public Class ProgressiveMesh
        Implements IDisposable
        Public ReadOnly MaxVertices As Integer
        Private num As Integer
        ''' <summary>
        ''' The mesh is not simplified and minValue is ignored, so NumberVertices is clamped to
        ''' between 1 and the mesh's own count rather than to the real mesh's minimum.
        ''' </summary>
        Public Sub New(ByVal m As Mesh, ByVal adjacency As GraphicsStream, ByVal weights As Object, ByVal minValue As Integer, ByVal flags As MeshFlags)
            MaxVertices = m.NumberVertices
            num = MaxVertices
        End Sub
        Public Property NumberVertices() As Integer
            Get
                Return num
            End Get
            Set(ByVal value As Integer)
                num = Math.Max(1, Math.Min(MaxVertices, value))
            End Set
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Geometry
        ''' <summary>Centre is the mean of the positions, radius the largest distance from it. Each
        ''' vertex takes VertexSize(format) bytes, the position its first three floats.</summary>
        Public Shared Function ComputeBoundingSphere(ByVal stream As GraphicsStream, ByVal count As Integer, ByVal format As VertexFormats, ByRef center As Vector3) As Single
            Dim pts As New List(Of Vector3)
            Dim r As New IO.BinaryReader(stream), stride As Integer = VertexSize(format)
            For i As Integer = 0 To count - 1
                stream.Position = i * stride
                pts.Add(New Vector3(r.ReadSingle(), r.ReadSingle(), r.ReadSingle()))
            Next
            center = Vector3.Empty
            For Each p As Vector3 In pts
                center += p
            Next
            If count > 0 Then center = Vector3.Multiply(center, 1.0F / count)
            Dim radius As Single
            For Each p As Vector3 In pts
                radius = Math.Max(radius, Vector3.Length(p - center))
            Next
            Return radius
        End Function

        ''' <summary>Bytes a vertex: 12 for the position, 12 for a normal, 8 a texture set.</summary>
        Friend Shared Function VertexSize(ByVal format As VertexFormats) As Integer
            Return If((format And VertexFormats.Position) <> 0, 12, 0) + If((format And VertexFormats.Normal) <> 0, 12, 0) + 8 * ((format >> 8) And &HF)
        End Function
    End Class
End Namespace
