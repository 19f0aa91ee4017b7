' Stand-in for the Managed DirectX 9 mesh (Microsoft.DirectX.Direct3D.Mesh): reads the first
' Mesh of a text-format .x file with its material list, or builds one from a text outline.
Imports Microsoft.DirectX

Namespace Microsoft.DirectX.Direct3D

    Public Class MeshOptions
        Public Value As MeshFlags
    End Class

    Public Class Mesh
        Implements IDisposable
        Private ReadOnly dev As Device
        Private positions As New List(Of Vector3)
        Private faces As New List(Of Integer()) ' triangles
        Private subsets As New List(Of Integer) ' subset of each triangle
        Public ReadOnly Options As New MeshOptions()
        Public VertexFormat As VertexFormats = VertexFormats.PositionNormal

        Private Sub New(ByVal d As Device, ByVal flags As MeshFlags)
            dev = d
            Options.Value = flags
        End Sub

        Public ReadOnly Property NumberVertices() As Integer
            Get
                Return positions.Count
            End Get
        End Property
        Public ReadOnly Property NumberFaces() As Integer
            Get
                Return faces.Count
            End Get
        End Property

        Public Sub DrawSubset(ByVal subset As Integer)
            ' Nothing is drawn here: each face of the subset only adds one to the device's
            ' TrianglesDrawn count, whereas the library issues a real draw call for the subset.
            For Each s As Integer In subsets
                If s = subset Then dev.TrianglesDrawn += 1
            Next
        End Sub

#Region "Text .x files"
        Private Class XNode
            Public Type, Name As String
            Public Data As New List(Of String)
            Public Children As New List(Of XNode)
        End Class

        Private Shared Function Tokenize(ByVal text As String) As List(Of String)
            Dim tokens As New List(Of String)
            text = System.Text.RegularExpressions.Regex.Replace(text, "(//|#)[^\n]*", "")
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(text, """[^""]*""|<[^>]*>|[{}]|[^\s,;{}""<]+")
                If Not m.Value.StartsWith("<") Then tokens.Add(m.Value)
            Next
            Return tokens
        End Function

        ' Reads the body of an object up to its closing brace; identifiers start child objects,
        ' "{ Name }" is a reference to a top-level object.
        Private Shared Function ParseBody(ByVal t As List(Of String), ByRef i As Integer, ByVal node As XNode) As XNode
            While i < t.Count AndAlso t(i) <> "}"
                Dim tok As String = t(i)
                If tok = "{" Then
                    node.Children.Add(New XNode With {.Type = "", .Name = t(i + 1)})
                    i += 3
                ElseIf tok.StartsWith("""") OrElse Char.IsDigit(tok(0)) OrElse tok(0) = "-"c OrElse tok(0) = "."c Then
                    node.Data.Add(tok.Trim(""""c))
                    i += 1
                Else
                    Dim child As New XNode With {.Type = tok, .Name = ""}
                    i += 1
                    If t(i) <> "{" Then child.Name = t(i) : i += 1
                    If t(i) <> "{" Then Throw New IO.InvalidDataException("Expected { after " & tok)
                    i += 1
                    ParseBody(t, i, child)
                    i += 1
                    node.Children.Add(child)
                End If
            End While
            Return node
        End Function

        Private Shared Function FindMesh(ByVal n As XNode) As XNode
            For Each c As XNode In n.Children
                If c.Type = "Mesh" Then Return c
                Dim m As XNode = FindMesh(c)
                If m IsNot Nothing Then Return m
            Next
            Return Nothing
        End Function

        Private Shared Function ReadMaterial(ByVal n As XNode) As ExtendedMaterial
            Dim f As Func(Of Integer, Integer) = Function(k) CInt(Math.Max(0, Math.Min(1, Val(n.Data(k)))) * 255)
            Dim em As ExtendedMaterial
            em.Material3D.Diffuse = Color.FromArgb(f(3), f(0), f(1), f(2))
            ' Ambient is copied from diffuse here, whereas the library's loader leaves Ambient
            ' unset in the materials it returns.
            em.Material3D.Ambient = em.Material3D.Diffuse
            em.Material3D.SpecularSharpness = CSng(Val(n.Data(4)))
            em.Material3D.Specular = Color.FromArgb(f(5), f(6), f(7))
            em.Material3D.Emissive = Color.FromArgb(f(8), f(9), f(10))
            For Each c As XNode In n.Children
                If c.Type = "TextureFilename" Then em.TextureFilename = c.Data(0)
            Next
            Return em
        End Function

        Public Shared Function FromFile(ByVal file As String, ByVal flags As MeshFlags, ByVal d As Device) As Mesh
            Return FromFile(file, flags, d, Nothing, Nothing)
        End Function

        Public Shared Function FromFile(ByVal file As String, ByVal flags As MeshFlags, ByVal d As Device, _
                ByRef adjacency As GraphicsStream, ByRef materials As ExtendedMaterial()) As Mesh
            Dim text As String = IO.File.ReadAllText(file)
            ' Only the text .x format is read; the library's loader also accepts binary and
            ' compressed .x files, which throw InvalidDataException in this stub.
            If Not text.StartsWith("xof ") OrElse text.Substring(8, 3) <> "txt" Then Throw New IO.InvalidDataException(file & " is not a text .x file")
            Dim t As List(Of String) = Tokenize(text.Substring(text.IndexOf(ControlChars.Lf) + 1))
            Dim root As XNode = ParseBody(t, 0, New XNode())
            ' Only the first Mesh met in a depth-first search is used, and no frame transform is
            ' applied; the library's loader merges every mesh in the file into one, applying the
            ' frame transforms.
            Dim mn As XNode = FindMesh(root)
            If mn Is Nothing Then Throw New IO.InvalidDataException(file & " holds no Mesh")

            Dim m As New Mesh(d, flags)
            Dim k As Integer = 0
            Dim nv As Integer = CInt(mn.Data(k)) : k += 1
            For v As Integer = 0 To nv - 1
                ' Only positions are kept; MeshNormals, MeshTextureCoords and other vertex data in
                ' the file are skipped, while the library loads them into the vertex buffer.
                m.positions.Add(New Vector3(CSng(Val(mn.Data(k))), CSng(Val(mn.Data(k + 1))), CSng(Val(mn.Data(k + 2)))))
                k += 3
            Next
            Dim nf As Integer = CInt(mn.Data(k)) : k += 1
            Dim faceOf As New List(Of Integer)
            For f As Integer = 0 To nf - 1
                Dim n As Integer = CInt(mn.Data(k))
                For c As Integer = 1 To n - 2
                    m.faces.Add(New Integer() {CInt(mn.Data(k + 1)), CInt(mn.Data(k + 1 + c)), CInt(mn.Data(k + 2 + c))})
                    faceOf.Add(f)
                Next
                k += n + 1
            Next

            Dim mats As New List(Of ExtendedMaterial)
            Dim faceMat(nf - 1) As Integer
            For Each c As XNode In mn.Children
                If c.Type = "MeshMaterialList" Then
                    Dim ni As Integer = CInt(c.Data(1))
                    For f As Integer = 0 To nf - 1
                        faceMat(f) = CInt(c.Data(2 + Math.Min(f, ni - 1)))
                    Next
                    For Each mc As XNode In c.Children
                        If mc.Type = "" Then
                            For Each top As XNode In root.Children
                                If top.Type = "Material" AndAlso top.Name = mc.Name Then mats.Add(ReadMaterial(top))
                            Next
                        ElseIf mc.Type = "Material" Then
                            mats.Add(ReadMaterial(mc))
                        End If
                    Next
                End If
            Next
            For Each f As Integer In faceOf
                m.subsets.Add(faceMat(f))
            Next
            If mats.Count > 0 Then materials = mats.ToArray()
            adjacency = m.WriteAdjacency(New GraphicsStream())
            Return m
        End Function
#End Region

        ''' <summary>Vertices from the glyph outlines of the text, one em high, front at z = 0
        ''' and back at z = extrusion; each outline is fanned on both sides and walled.</summary>
        Public Shared Function TextFromFont(ByVal d As Device, ByVal font As System.Drawing.Font, ByVal text As String, _
                ByVal deviation As Single, ByVal extrusion As Single) As Mesh
            Dim m As New Mesh(d, MeshFlags.Managed)
            Using path As New Drawing2D.GraphicsPath()
                path.AddString(text, font.FontFamily, CInt(font.Style), font.Size, New PointF(0, 0), StringFormat.GenericDefault)
                path.Flatten(Nothing, Math.Max(deviation * font.Size, 0.05F))
                If path.PointCount = 0 Then Throw New InvalidOperationException("No outline for the text")
                Dim pts() As PointF = path.PathPoints, types() As Byte = path.PathTypes
                Dim start As Integer = 0
                For i As Integer = 0 To pts.Length - 1
                    If i = pts.Length - 1 OrElse (types(i + 1) And 7) = 0 Then
                        Dim n As Integer = i - start + 1, b As Integer = m.positions.Count
                        For Each z As Single In New Single() {0, extrusion}
                            For p As Integer = start To i
                                m.positions.Add(New Vector3(pts(p).X / font.Size, -pts(p).Y / font.Size, z))
                            Next
                        Next
                        For c As Integer = 1 To n - 2
                            m.faces.Add(New Integer() {b, b + c, b + c + 1})
                            m.faces.Add(New Integer() {b + n, b + n + c + 1, b + n + c})
                        Next
                        For c As Integer = 0 To n - 1
                            Dim c2 As Integer = (c + 1) Mod n
                            m.faces.Add(New Integer() {b + c, b + n + c, b + c2})
                            m.faces.Add(New Integer() {b + c2, b + n + c, b + n + c2})
                        Next
                        start = i + 1
                    End If
                Next
            End Using
            For i As Integer = 1 To m.faces.Count
                m.subsets.Add(0)
            Next
            Return m
        End Function

        Public Function Clone(ByVal flags As MeshFlags, ByVal format As VertexFormats, ByVal d As Device) As Mesh
            Dim m As New Mesh(d, flags)
            m.positions = New List(Of Vector3)(positions)
            m.faces = New List(Of Integer())(faces)
            m.subsets = New List(Of Integer)(subsets)
            m.VertexFormat = format
            Return m
        End Function

        ''' <summary>Drops faces with a repeated corner and writes the new adjacency.</summary>
        Public Shared Function Clean(ByVal type As CleanType, ByVal source As Mesh, ByVal adjacencyIn As GraphicsStream, ByVal adjacencyOut As GraphicsStream) As Mesh
            ' The library's clean reads the clean type and the input adjacency; this stub ignores
            ' both and rebuilds adjacency from shared vertex indices alone.
            Dim m As Mesh = source.Clone(source.Options.Value, source.VertexFormat, source.dev)
            m.faces.Clear() : m.subsets.Clear()
            For f As Integer = 0 To source.faces.Count - 1
                Dim c() As Integer = source.faces(f)
                If c(0) <> c(1) AndAlso c(1) <> c(2) AndAlso c(0) <> c(2) Then
                    m.faces.Add(c) : m.subsets.Add(source.subsets(f))
                End If
            Next
            m.WriteAdjacency(adjacencyOut)
            Return m
        End Function

        Public Sub Validate(ByVal adjacency As GraphicsStream)
            ' Only the adjacency length and the index ranges are checked; the library's validation
            ' also inspects the adjacency itself, such as bowtie vertices.
            If adjacency Is Nothing OrElse adjacency.Length <> faces.Count * 12 Then Throw New InvalidOperationException("Adjacency does not fit the mesh")
            For Each f As Integer() In faces
                For Each v As Integer In f
                    If v < 0 OrElse v >= positions.Count Then Throw New InvalidOperationException("Face index out of range")
                Next
            Next
        End Sub

        ''' <summary>Three entries per face: the face across each edge, or -1.</summary>
        Public Function ConvertPointRepsToAdjacency(ByVal pointReps() As Integer) As Integer()
            Dim rep As Func(Of Integer, Integer) = Function(v) If(pointReps Is Nothing, v, pointReps(v))
            Dim edges As New Dictionary(Of Long, List(Of Integer))
            Dim key As Func(Of Integer, Integer, Long) = Function(a, b) CLng(Math.Min(a, b)) * &H100000000L + Math.Max(a, b)
            For f As Integer = 0 To faces.Count - 1
                For e As Integer = 0 To 2
                    Dim k As Long = key(rep(faces(f)(e)), rep(faces(f)((e + 1) Mod 3)))
                    If Not edges.ContainsKey(k) Then edges(k) = New List(Of Integer)
                    edges(k).Add(f)
                Next
            Next
            Dim adj(faces.Count * 3 - 1) As Integer
            For f As Integer = 0 To faces.Count - 1
                For e As Integer = 0 To 2
                    adj(f * 3 + e) = -1
                    For Each o As Integer In edges(key(rep(faces(f)(e)), rep(faces(f)((e + 1) Mod 3))))
                        If o <> f Then adj(f * 3 + e) = o : Exit For
                    Next
                Next
            Next
            Return adj
        End Function

        Private Function WriteAdjacency(ByVal s As GraphicsStream) As GraphicsStream
            s.SetLength(0)
            Dim w As New IO.BinaryWriter(s)
            For Each a As Integer In ConvertPointRepsToAdjacency(Nothing)
                w.Write(a)
            Next
            w.Flush()
            s.Position = 0
            Return s
        End Function

        ''' <summary>Sorts the faces by subset, keeping their order within each.</summary>
        Public Sub OptimizeInPlace(ByVal flags As MeshFlags, ByVal adjacency() As Integer)
            ' flags are not read and adjacency is only checked for length; vertices are never
            ' reordered, whereas the library's optimizer can also compact and reorder vertices
            ' when the flags ask for it.
            If adjacency.Length <> faces.Count * 3 Then Throw New ArgumentException("Adjacency does not fit the mesh")
            Dim order As New List(Of Integer)
            For f As Integer = 0 To faces.Count - 1
                order.Add(f)
            Next
            Dim sorted = order.OrderBy(Function(f) subsets(f)).ToList()
            faces = sorted.Select(Function(f) faces(f)).ToList()
            subsets = sorted.Select(Function(f) subsets(f)).ToList()
        End Sub

        ''' <summary>A stream of the vertices in VertexFormat's layout: the position first, then
        ''' the normal and texture sets, which this mesh keeps as zeros.</summary>
        Public Function LockVertexBuffer(ByVal flags As LockFlags) As GraphicsStream
            ' The stream is a fresh copy, so writes to it never reach the mesh, and flags is
            ' ignored; the library's lock exposes the mesh's own vertex memory.
            Dim s As New GraphicsStream()
            Dim w As New IO.BinaryWriter(s)
            Dim rest(Geometry.VertexSize(VertexFormat) - 13) As Byte
            For Each p As Vector3 In positions
                w.Write(p.X) : w.Write(p.Y) : w.Write(p.Z)
                w.Write(rest)
            Next
            w.Flush()
            s.Position = 0
            Return s
        End Function
        ''' <summary>
        ''' Does nothing, since the locked stream is a detached copy; in the library this releases
        ''' the lock taken by LockVertexBuffer.
        ''' </summary>
        Public Sub UnlockVertexBuffer()
        End Sub

        ''' <summary>
        ''' Releases nothing, unlike the library's Dispose, which frees the native mesh.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
