' Loads a DirectX mesh model with its per-material textures, steers it through space each frame
' and draws it with a shader effect. LoadModel must run first: it builds the mesh, sizes the
' per-material texture arrays through ResetTextures, computes the bounding sphere and creates the
' movement helper. LoadTextures is then called repeatedly and loads one texture per call, so
' loading can be spread over frames. Each frame, UpdateMatrix (or its test variant UpdateMatrix2)
' turns the turn inputs and target speed into angles, a position and the effect matrices. Render
' then uploads those matrices and draws every subset.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.Drawing
Imports Microsoft.Samples.DirectX
Imports Microsoft.Samples.DirectX.UtilityToolkit

Public Class nGE_Model


#Region "Public Atributes"

    ''' <summary>
    ''' Vertex layout with position, normal and three 2D texture coordinate sets; LoadModel ORs
    ''' Format into the cloned mesh's format to add these channels.
    ''' </summary>
    Public Structure ShipVertex
        Public p As Vector3
        Public n As Vector3
        Public tu, tv As Single
        Public tu2, tv2 As Single
        Public tu3, tv3 As Single
        Public Const Format As VertexFormats = VertexFormats.PositionNormal Or VertexFormats.Texture3
    End Structure 'Shipvertex

    ''' <summary>
    ''' Working mesh that LoadModel replaces with the cleaned and optimized clone, or with a 3D text
    ''' mesh when loading fails.
    ''' </summary>
    Private mModel As Mesh = Nothing
    ''' <summary>
    ''' Stays Nothing when the load fails before it is built, which CalculateBoundingSphere tests to
    ''' shift the fallback mesh.
    ''' </summary>
    Public pmModel As ProgressiveMesh = Nothing
    ' Mesh Arrays
    Private MeshMaterials() As Material = Nothing
    ''' <summary>
    ''' Filled by Mesh.FromFile; when it is Nothing, ResetTextures falls back to a single material
    ''' slot and LoadTextures returns at once.
    ''' </summary>
    Private ExtMaterials() As ExtendedMaterial = Nothing
    ''' <summary>
    ''' Per-material indices into the shared texture table nGE_MV.rmResources.TextureMaps, read by
    ''' Render for each subset.
    ''' </summary>
    Private intDiffuseNum() As Integer
    Private intNormalNum() As Integer
    Private intSpecNum() As Integer
    Private intBumpNum() As Integer
    ''' <summary>
    ''' Per-material flags that record which texture has been handled, so each LoadTextures call can
    ''' resume where the previous one stopped.
    ''' </summary>
    Private blnDiffuseNum() As Boolean
    Private blnNormalNum() As Boolean
    Private blnSpecNum() As Boolean
    Private blnBumpNum() As Boolean
    Private blnHasSpec As Boolean = False
    Private blnHasBump As Boolean = False
    Private blnHasEmissive As Boolean = False
    'Ships center position in space
    Private ShipPos As Vector3

    'Ships matricies for manipulation
    Public ShipMatrix As Matrix

    ''' <summary>
    ''' OrientationMatrix is also read by GetAheadPos, so it keeps whatever the last UpdateMatrix or
    ''' UpdateMatrix2 call left there.
    ''' </summary>
    Private PosMatrix As Matrix 'Ship in space
    Private OrientationMatrix As Matrix 'ship's orientation
    Private fRadius As Single

    'Move Object
    Private objMove As nGE_MovableObject

    'Transform Matricies
    Private matWVP As Matrix
    Private matWorld As Matrix
    Private matViewInv As Matrix
    ''' <summary>
    ''' Inverse transpose of the world matrix, sent to the effect so normals stay correct under the
    ''' scaling that UpdateMatrix applies.
    ''' </summary>
    Private matWorldIT As Matrix

    ''' <summary>
    ''' Turn inputs consumed by Move and Move2; nonzero values push the matching angular velocity,
    ''' and zero lets it decay.
    ''' </summary>
    Private sngRotX, sngRotY, sngRotZ As Single

    Private sngScale As Single = 1.0!
    Private strModelDir, strClass, strModelName As String
    Private blnAI As Boolean
    Public Property Radius() As Single
        Get
            Return (fRadius)
        End Get
        Set(ByVal Value As Single)
            fRadius = Value
        End Set
    End Property

    ''' <summary>
    ''' Uniform scale that UpdateMatrix folds into the orientation before translation, so it resizes
    ''' the model without moving it.
    ''' </summary>
    Public Property Scale() As Single
        Get
            Return (sngScale)
        End Get

        Set(ByVal Value As Single)
            sngScale = Value
        End Set
    End Property
    Private intNumTex As Integer
    ''' <summary>
    ''' Set by ResetTextures as material count times three minus two.
    ''' </summary>
    Public ReadOnly Property GetNumTextures() As Integer
        Get
            Return (intNumTex)
        End Get
    End Property
    ''' <summary>
    ''' Elapsed time at which the next random AI decision is made.
    ''' </summary>
    Private ElapsedEvent As Single = 0.0!

    ''' <summary>
    ''' sngSpeed is the current speed, which CalculateSpeed ramps toward sngSetSpeed, the target set
    ''' through Speed or by the AI.
    ''' </summary>
    Private sngSpeed As Single
    Private sngSpeedAccel As Single = 0.01!
    Private sngSetSpeed As Single
    Public Property Speed() As Single
        Get
            Return sngSetSpeed
        End Get
        Set(ByVal Value As Single)
            sngSetSpeed = Value
        End Set
    End Property

#Region "Position"

    'Ship's position in space
    Public Property Position() As Vector3
        Get
            Return ShipPos
        End Get
        Set(ByVal Value As Vector3)
            ShipPos = Value
        End Set
    End Property

    Public Property PosX() As Single
        Get
            Return ShipPos.X
        End Get
        Set(ByVal Value As Single)
            ShipPos.X = Value
        End Set
    End Property

    Public Property PosY() As Single
        Get
            Return ShipPos.Y
        End Get
        Set(ByVal Value As Single)
            ShipPos.Y = Value
        End Set
    End Property

    Public Property PosZ() As Single
        Get
            Return ShipPos.Z
        End Get
        Set(ByVal Value As Single)
            ShipPos.Z = Value
        End Set
    End Property
#End Region

    'Rotation vectors for speed and direction
    Private vYawPitchRoll As Vector3
    ''' <summary>
    ''' Largest angular velocity that input may build up; LoadTextures lowers it to 0.01 for models
    ''' in the Planets directory.
    ''' </summary>
    Private sngMaxRot As Single = 0.15!
    Private sngRotAccel As Single = 0.001!
    ''' <summary>
    ''' Angular velocity in degrees per update for yaw (X), pitch (Y) and roll (Z).
    ''' </summary>
    Private vRotVelocity As Vector3

#Region "Rotation"

    ''' <summary>
    ''' Angles in degrees, in the order yaw, pitch, roll, matching the arguments UpdateMatrix passes
    ''' to Matrix.RotationYawPitchRoll.
    ''' </summary>
    Public Property Rotation() As Vector3
        Get
            Return vYawPitchRoll
        End Get
        Set(ByVal Value As Vector3)
            vYawPitchRoll = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reports the current yaw angle, while the setter stores the turn input in sngRotX.
    ''' The same holds for RotY and RotZ.
    ''' </summary>
    Public Property RotX() As Single
        Get
            Return vYawPitchRoll.X
        End Get
        Set(ByVal Value As Single)
            sngRotX = Value
        End Set
    End Property

    Public Property RotY() As Single
        Get
            Return vYawPitchRoll.Y
        End Get
        Set(ByVal Value As Single)
            sngRotY = Value
        End Set
    End Property

    Public Property RotZ() As Single
        Get
            Return vYawPitchRoll.Z
        End Get
        Set(ByVal Value As Single)
            sngRotZ = Value
        End Set
    End Property
#End Region

    'Ship's destination
    Private vDestPoint As Vector3

    ''' <summary>
    ''' Sent to the effect as GlowAmount on every Render call.
    ''' </summary>
    Private sngPowerLevel As Single = -255.0!

    Public Property UsesAI() As Boolean
        Get
            Return blnAI
        End Get
        Set(ByVal Value As Boolean)
            blnAI = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return strModelName
        End Get
        Set(ByVal Value As String)
            strModelName = Value
        End Set
    End Property

    Public Property ClassName() As String
        Get
            Return strClass
        End Get
        Set(ByVal Value As String)
            strClass = Value
        End Set
    End Property

    Public Property ModelDir() As String
        Get
            Return strModelDir
        End Get
        Set(ByVal Value As String)
            strModelDir = Value
        End Set
    End Property


#End Region

#Region "Public Methods"

    Public Property Power() As Single
        Get
            Return sngPowerLevel
        End Get
        Set(ByVal Value As Single)
            sngPowerLevel = Value
        End Set
    End Property

    ''' <summary>
    ''' Input accelerates the velocity by rotation times 0.001 while its magnitude is under
    ''' sngMaxRot. With no input it decays by 0.002: for example 0.05 becomes 0.048 and -0.05
    ''' becomes -0.048, while 0 gets +0.002 then -0.002 and stays 0.
    ''' </summary>
    Private Function ProcessVelocity(ByVal sngVelocity As Single, ByVal sngRotation As Single) As Single
        If Math.Abs(sngVelocity) < sngMaxRot And sngRotation <> 0.0! Then sngVelocity += (sngRotation * sngRotAccel)
        If sngRotation = 0.0! Then
            If sngVelocity <= 0.0! Then sngVelocity += (sngRotAccel * 2)
            If sngVelocity >= 0.0! Then sngVelocity -= (sngRotAccel * 2)
        End If

        Return (sngVelocity)
    End Function

    ''' <summary>
    ''' Wraps by jumping to the opposite limit instead of subtracting 360, so 181 becomes -180 and
    ''' -181 becomes 180.
    ''' </summary>
    Private Function NormalizeAngle(ByVal sngAngle As Single) As Single
        If sngAngle > 180 Then sngAngle = -180!
        If sngAngle < -180 Then sngAngle = 180!
        Return sngAngle
    End Function

    ''' <summary>
    ''' Speeds up by 0.15 per call and slows down by 0.25, stopping at the target speed. A value
    ''' within ±0.01 snaps to 0 only while slowing down.
    ''' </summary>
    Private Sub CalculateSpeed()
        If sngSpeed < sngSetSpeed Then sngSpeed = Math.Min(sngSpeed + (sngSpeedAccel * 15.0!), sngSetSpeed)
        If sngSpeed > sngSetSpeed Then
            sngSpeed = Math.Max(sngSpeed - (sngSpeedAccel * 25.0!), sngSetSpeed)
            If sngSpeed < 0.01 And sngSpeed > -0.01 Then sngSpeed = 0.0!
        End If
    End Sub

    ''' <summary>
    ''' Updates speed and angular velocity, applies auto-levelling and banking, then integrates and
    ''' wraps the angles. Must run before the position step that UpdateMatrix performs.
    ''' </summary>
    Public Sub Move()
        CalculateSpeed()

        vRotVelocity.X = ProcessVelocity(vRotVelocity.X, sngRotX)
        vRotVelocity.Y = ProcessVelocity(vRotVelocity.Y, sngRotY)
        vRotVelocity.Z = ProcessVelocity(vRotVelocity.Z, sngRotZ)

        ' With yaw input but no pitch input, pitch beyond ±10 degrees is nudged back toward level
        ' by 0.004 per call, but only while pitch velocity stays under half the maximum.
        If sngRotY = 0.0! And sngRotX <> 0.0! Then
            If vYawPitchRoll.Y < -10 And Math.Abs(vRotVelocity.Y) < sngMaxRot / 2 Then
                vRotVelocity.Y += 4 * sngRotAccel
            End If
            If vYawPitchRoll.Y > 10 And Math.Abs(vRotVelocity.Y) < sngMaxRot / 2 Then
                vRotVelocity.Y += -4 * sngRotAccel
            End If
        End If
        ' With no roll input, roll beyond ±5 degrees is nudged back by 0.006 per call, unless the
        ' yaw input is steering into that bank.
        If sngRotZ = 0.0! Then
            If vYawPitchRoll.Z < -5 And Math.Abs(vRotVelocity.Z) < sngMaxRot / 2 And sngRotX >= 0.0! Then
                vRotVelocity.Z += 6 * sngRotAccel
            End If
            If vYawPitchRoll.Z > 5 And Math.Abs(vRotVelocity.Z) < sngMaxRot / 2 And sngRotX <= 0.0! Then
                vRotVelocity.Z += -6 * sngRotAccel
            End If

        End If

        'Apply Rotation to angle
        vYawPitchRoll.X = vYawPitchRoll.X + vRotVelocity.X * ((sngSpeed * 0.05) + 1)
        ' The (speed × 0.05 + 1) factor makes turns faster at speed; at speed 20 each velocity
        ' unit moves the angle 2 degrees.
        vYawPitchRoll.Y = vYawPitchRoll.Y + vRotVelocity.Y * ((sngSpeed * 0.05) + 1)

        ' Banks into a turn, except for planets. While roll is within (-25, 5] and yaw input is
        ' negative, roll velocity is held at or below yaw velocity; the mirrored rule applies for
        ' positive input. The result is roll following the yaw up to 25 degrees.
        If strModelDir <> "Planets" Then
            If vYawPitchRoll.Z > -20 * 1.25 And vYawPitchRoll.Z <= (4 * 1.25) And sngRotX < 0.0! Then
                If vRotVelocity.Z > vRotVelocity.X Then vRotVelocity.Z = vRotVelocity.X
            End If
            If vYawPitchRoll.Z >= (-4 * 1.25) And vYawPitchRoll.Z < (20 * 1.25) And sngRotX > 0.0! Then
                If vRotVelocity.Z < vRotVelocity.X Then vRotVelocity.Z = vRotVelocity.X
            End If
        End If

        ' Roll is integrated after the banking rule so that the adjusted velocity takes effect
        ' this same update.
        vYawPitchRoll.Z = vYawPitchRoll.Z + vRotVelocity.Z * ((sngSpeed * 0.05) + 1)

        ' Wrapping keeps each angle within [-180, 180].
        vYawPitchRoll.X = NormalizeAngle(vYawPitchRoll.X)
        vYawPitchRoll.Y = NormalizeAngle(vYawPitchRoll.Y)
        vYawPitchRoll.Z = NormalizeAngle(vYawPitchRoll.Z)
    End Sub


    ''' <summary>
    ''' Per-frame update. The orientation is built from the angles before Move, so this frame's
    ''' translation uses the previous frame's heading.
    ''' </summary>
    Public Sub UpdateMatrix(ByVal Camera As UtilityToolkit.ModelViewerCamera, ByVal ElapsedTime As Single)

        'Create Orientation Matrix
        OrientationMatrix = Matrix.RotationYawPitchRoll(vYawPitchRoll.X * Math.PI / 180, vYawPitchRoll.Y * Math.PI / 180, vYawPitchRoll.Z * Math.PI / 180)

        'Process Desired movement
        Move()

        ' Forward is -Z in model space; at speed 100 the ship moves 0.5 units per call along its
        ' heading.
        ShipPos += Vector3.TransformCoordinate(New Vector3(0, 0, -0.005 * sngSpeed), OrientationMatrix)

        'Create Position Matrix
        OrientationMatrix *= Matrix.Scaling(sngScale, sngScale, sngScale)
        ' Scale is applied after the translation step, so movement distance does not depend on
        ' Scale; row-vector order gives scale, then rotate, then translate.
        PosMatrix = Matrix.Translation(ShipPos)


        'Calculate Ship's matix
        ShipMatrix = Matrix.Multiply(OrientationMatrix, PosMatrix)

        'Transform ship for camera
        matWVP = Matrix.Multiply(Matrix.Multiply(ShipMatrix, Camera.ViewMatrix), Camera.ProjectionMatrix)
        ' matWorld and ShipMatrix are rebuilt on every call, replacing the centering translation
        ' that CalculateBoundingSphere stored.
        matWorld = ShipMatrix

        ' These two matrices feed the effect's lighting and view-dependent terms through Render.
        matViewInv = Matrix.Invert(Camera.ViewMatrix)
        matWorldIT = Matrix.Invert(ShipMatrix)
        matWorldIT.Transpose(matWorldIT)

        ' When AI is on and the scheduled time has passed, the next decision is set 0 to 15
        ' seconds ahead. The AI alternates between stopping a turn and starting a random yaw input
        ' in [-0.5, 0.5) with a new target speed in [0, 100).
        If ElapsedTime > ElapsedEvent And blnAI Then
            ElapsedEvent = ElapsedTime + (15 * Rnd())
            If sngRotX <> 0.0! Then
                sngRotX = 0.0!
            Else
                sngRotX = (1 * Rnd()) - 0.5
                sngSetSpeed = 100 * Rnd()

            End If
        End If

    End Sub


    ''' <summary>
    ''' Same integration as Move, without auto-levelling or banking, for UpdateMatrix2.
    ''' </summary>
    Public Sub Move2()
        CalculateSpeed()

        vRotVelocity.X = ProcessVelocity(vRotVelocity.X, sngRotX)
        vRotVelocity.Y = ProcessVelocity(vRotVelocity.Y, sngRotY)
        vRotVelocity.Z = ProcessVelocity(vRotVelocity.Z, sngRotZ)

        'Apply Rotation to angle
        vYawPitchRoll.X = vYawPitchRoll.X + vRotVelocity.X * ((sngSpeed * 0.05) + 1)
        vYawPitchRoll.Y = vYawPitchRoll.Y + vRotVelocity.Y * ((sngSpeed * 0.05) + 1)
        vYawPitchRoll.Z = vYawPitchRoll.Z + vRotVelocity.Z * ((sngSpeed * 0.05) + 1)

        vYawPitchRoll.X = NormalizeAngle(vYawPitchRoll.X)
        vYawPitchRoll.Y = NormalizeAngle(vYawPitchRoll.Y)
        vYawPitchRoll.Z = NormalizeAngle(vYawPitchRoll.Z)
    End Sub

    ''' <summary>
    ''' Uses the nGE_MovableObject created in LoadModel, so LoadModel must have run first.
    ''' ShipMatrix carries state from frame to frame instead of being rebuilt from the angles.
    ''' </summary>
    Public Sub UpdateMatrix2(ByVal Camera As UtilityToolkit.ModelViewerCamera, ByVal ElapsedTime As Single)
        'This sub is used to test the movement system
        'Create Orientation Matrix
        OrientationMatrix = ShipMatrix
        ' Clearing the translation row leaves only rotation and scale, which GetAheadPos then
        ' transforms with.
        OrientationMatrix.M41 = 0.0!
        OrientationMatrix.M42 = 0.0!
        OrientationMatrix.M43 = 0.0!
        'Process Desired movement
        Move2()
        ' The helper gets the current matrix and position, then scaled angle increments rather
        ' than absolute angles; the resulting position and matrix are read back.
        objMove.pModelSpace = ShipMatrix

        objMove.setTranslate(ShipPos)
        objMove.yaw(vRotVelocity.X * ((sngSpeed * 0.05) + 1))
        objMove.pitch(vRotVelocity.Y * ((sngSpeed * 0.05) + 1))
        objMove.roll(vRotVelocity.Z * ((sngSpeed * 0.05) + 1))
        objMove.moveForwardByDistance(-0.005 * sngSpeed)
        ' Reading the position back keeps ShipPos in step with the helper's matrix for the next
        ' frame.
        ShipPos = objMove.getTranslate()
        ShipMatrix = objMove.pModelSpace

        'Transform ship for camera
        matWVP = Matrix.Multiply(Matrix.Multiply(ShipMatrix, Camera.ViewMatrix), Camera.ProjectionMatrix)
        matWorld = ShipMatrix

        matViewInv = Matrix.Invert(Camera.ViewMatrix)
        matWorldIT = Matrix.Invert(ShipMatrix)
        matWorldIT.Transpose(matWorldIT)

        If ElapsedTime > ElapsedEvent And blnAI Then
            ElapsedEvent = ElapsedTime + (15 * Rnd())
            If sngRotX <> 0.0! Then
                sngRotX = 0.0!
            Else
                sngRotX = (1 * Rnd()) - 0.5
                sngSetSpeed = 100 * Rnd()

            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns a point sngAmount units ahead along -Z of the last orientation. In UpdateMatrix that
    ''' orientation includes Scale, so with Scale 2 an amount of 10 lands 20 units ahead.
    ''' </summary>
    Public Function GetAheadPos(ByVal sngAmount As Single) As Vector3
        Dim frontvec As Vector3 = ShipPos
        frontvec += Vector3.TransformCoordinate(New Vector3(0, 0, -sngAmount), OrientationMatrix)
        Return (frontvec)
    End Function

    ''' <summary>
    ''' Reads matrices from the last UpdateMatrix or UpdateMatrix2 call. The caller must already
    ''' have called Begin on the effect, because only the pass is opened here.
    ''' </summary>
    Public Sub Render(ByVal Dev As Device, ByVal gFX As Effect, ByVal vLight As Vector4)
        gFX.SetValue(EffectHandle.FromString("matWVP"), matWVP)
        gFX.SetValue(EffectHandle.FromString("matWorld"), matWorld)
        gFX.SetValue(EffectHandle.FromString("matWorldIT"), matWorldIT)
        gFX.SetValue(EffectHandle.FromString("matViewInv"), matViewInv)
        gFX.SetValue(EffectHandle.FromString("vLightPos"), vLight)
        gFX.SetValue(EffectHandle.FromString("GlowAmount"), sngPowerLevel)


        gFX.BeginPass(0)

        ' One subset per material slot, so MeshMaterials must match the mesh's subset count;
        ' ResetTextures and LoadTextures size it from ExtMaterials.
        For i As Integer = 0 To MeshMaterials.Length - 1
            gFX.SetValue(EffectHandle.FromString("txDiffuse"), nGE_MV.rmResources.TextureMaps(intDiffuseNum(i)))
            gFX.SetValue(EffectHandle.FromString("txBump"), nGE_MV.rmResources.TextureMaps(intNormalNum(i)))
            gFX.SetValue(EffectHandle.FromString("txSpec"), nGE_MV.rmResources.TextureMaps(intSpecNum(i)))
            ' Parameters changed inside an open pass reach the device only after CommitChanges, so
            ' each subset gets its own textures.
            gFX.CommitChanges()
            mModel.DrawSubset(i)

        Next i

        gFX.EndPass()

    End Sub


    'Initializes Object's Variables
    Public Sub New()
        strModelName = "New Object"
    End Sub


    'Creates the Mesh for the Object and Loads Textures
    Public Function LoadModel(ByVal Dev As Device, ByVal strRace As String, ByVal strType As String, ByVal strName As String) As Mesh
        ' The adjacency stream from FromFile is passed through Clean and used to build the
        ' progressive mesh.
        Dim adj As GraphicsStream = Nothing
        Dim tempMesh As Mesh = Nothing


        Try
            ' Changes the process working directory so that name.x and its relative texture names
            ' resolve; LoadTextures later changes it again to the High subfolder.
            System.IO.Directory.SetCurrentDirectory(Application.StartupPath & "\Gfx\Models\" & strRace & "\" & strType & "\" & strName)
            ' Also fills ExtMaterials, which later drives texture loading.
            mModel = Mesh.FromFile(strName & ".x", MeshFlags.Managed, Dev, adj, ExtMaterials)

            'Create Multichannel UVW for lightmaps
            tempMesh = mModel.Clone(mModel.Options.Value, mModel.VertexFormat Or VertexFormats.Normal Or ShipVertex.Format, Dev)
            ' The clone is kept only long enough for Clean to produce a new mesh from it, then
            ' disposed; the original mesh is released once the cleaned mesh replaces it.
            Dim clonedMesh As Mesh = tempMesh
            tempMesh = Mesh.Clean(CleanType.Simplification, tempMesh, adj, adj)
            clonedMesh.Dispose()
            tempMesh.Validate(adj)

            mModel.Dispose()
            mModel = tempMesh

            'Create Progressive Mesh
            pmModel = New ProgressiveMesh(mModel, adj, Nothing, 1, MeshFlags.DoNotClip)
            ' Starts the progressive mesh at full detail.
            pmModel.NumberVertices = pmModel.MaxVertices

            'Optimize mesh in place
            Dim rgdwAdjacency() As Integer = mModel.ConvertPointRepsToAdjacency(Nothing)
            ' Reorders faces for the vertex cache using adjacency rebuilt from the cleaned mesh's
            ' point reps.
            mModel.OptimizeInPlace(MeshFlags.OptimizeVertexCache, rgdwAdjacency)

            adj.Close()
            adj = Nothing
        Catch
            ' Any failure in the steps above lands here; the message is skipped when the name is
            ' "None".
            If strName <> "None" Then
                System.Windows.Forms.MessageBox.Show(strName & " Failed to Load!!!  Please check .X file", "Error Loading Model", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If

            Dim tmpFont As System.Drawing.Font = New System.Drawing.Font("Arial", 64, FontStyle.Bold)
            ' A 3D text mesh stands in for the model so that the rest of the setup and Render
            ' still have geometry.
            mModel = Mesh.TextFromFont(Dev, tmpFont, "WellaRio-GE", 0.001, 0.25)
            tmpFont.Dispose()

            ' Moves the fallback mesh away from the origin.
            ShipPos.Z = 150
            ShipPos.X = 5
        End Try
        ' These fields form the texture path that LoadTextures uses, so they are stored on both
        ' the success and the failure path.
        strModelDir = strRace : strClass = strType : strModelName = strName
        ResetTextures()

        ' Also seeds ShipMatrix and matWorld with a centering translation.
        CalculateBoundingSphere(mModel)

        'Set up Move Object
        objMove = New nGE_MovableObject()

        LoadModel = mModel
    End Function

    'Call after loading model to load the next texture, returns the number already loaded (0 once all are)
    Public Function LoadTextures(ByVal Dev As Device) As Integer
        ' Each call handles at most one texture and leaves at the first Exit For. The count is how
        ' many diffuse, normal and spec steps were passed on the way. With two materials, calls
        ' return 0, 1, 2, 3 and so on, finishing diffuse, normal and spec for material 0 before
        ' material 1.
        Dim intLoaded As Integer 'number of textures already loaded
        If blnSpecNum Is Nothing Or ExtMaterials Is Nothing Then Exit Function

        ' Spec is the last step of the last material, so its flag marks completion.
        If blnSpecNum(blnSpecNum.Length - 1) Then Exit Function 'If this texture has been loaded then they have all been loaded


        ' Relative path appended to the startup path; texture lookups receive it as the directory
        ' argument.
        Dim strDirectory As String = "\Gfx\Models\" & strModelDir & "\" & strClass & "\" & strModelName & "\High"


        Dim strDiffuse As String
        Dim strLight As String

        Try
            'Set Directory and check if it exists.

            System.IO.Directory.SetCurrentDirectory(Application.StartupPath & strDirectory)

        Catch
            ' Clearing blnSpecNum makes later calls return at the guard above.
            If strModelName <> "None" Then
                System.Windows.Forms.MessageBox.Show("Texture Folder not found!!!  Please check your Folders and try again.", "Missing Folder", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                blnSpecNum = Nothing
            End If
        End Try

        If ExtMaterials Is Nothing = False Then
            'Load textures if all required files exist
            ReDim MeshMaterials(ExtMaterials.Length - 1)
            ' Materials are rebuilt on every call with white diffuse, ambient and specular, black
            ' emissive and a specular sharpness of 20, replacing what the file supplied.
            For i As Integer = 0 To ExtMaterials.Length - 1
                MeshMaterials(i) = ExtMaterials(i).Material3D

                MeshMaterials(i).Diffuse = Color.White
                MeshMaterials(i).Ambient = Color.White
                MeshMaterials(i).Specular = Color.FromArgb(255, 255, 255)
                MeshMaterials(i).Emissive = Color.Black

                MeshMaterials(i).SpecularSharpness = 20.0!
                If ExtMaterials(i).TextureFilename Is Nothing = False Then
                    strDiffuse = ExtMaterials(i).TextureFilename
                    ' File.Exists is given a relative name, so it relies on the working directory
                    ' set above; a missing diffuse file gets index 0.
                    If blnDiffuseNum(i) = False Then
                        If System.IO.File.Exists(ExtMaterials(i).TextureFilename) Then
                            intDiffuseNum(i) = nGE_MV.rmResources.GetTextureIndex(Dev, strDirectory, strDiffuse)
                        Else
                            intDiffuseNum(i) = 0
                        End If
                        blnDiffuseNum(i) = True
                        ' Stops after one load, so the next call resumes with this material's
                        ' normal map.
                        Exit For
                    Else
                        intLoaded += 1
                    End If

                    'Normal -----------------------------------------------
                    If blnBumpNum(i) = False Then
                        ' Derives the companion name by dropping "_glow" and inserting a suffix
                        ' before the extension, so "hull_glow.dds" becomes "hull_normal.dds";
                        ' names without .dds or .png are treated as .tga.
                        If InStr(strDiffuse, ".dds") Then 'Contains Diffuse
                            strLight = Replace(strDiffuse, "_glow", "")
                            strLight = Replace(strLight, ".dds", "_normal.dds")
                        ElseIf InStr(strDiffuse, ".png") Then 'Contains Diffuse
                            strLight = Replace(strDiffuse, "_glow", "")
                            strLight = Replace(strLight, ".png", "_normal.png")
                        Else
                            strLight = Replace(strDiffuse, "_glow", "")
                            strLight = Replace(strLight, ".tga", "_normal.tga")
                        End If

                        ' blnHasBump records that at least one real normal map was found;
                        ' otherwise the fixed index 3 is used.
                        If System.IO.File.Exists(strLight) Then
                            intNormalNum(i) = nGE_MV.rmResources.GetTextureIndex(Dev, strDirectory, strLight)
                            blnHasBump = True
                        Else
                            intNormalNum(i) = 3

                        End If
                        blnBumpNum(i) = True
                        Exit For
                    Else
                        intLoaded += 1
                    End If

                    'Spec
                    If blnSpecNum(i) = False Then
                        ' Same name derivation as the normal map, with a "_spec" suffix.
                        If InStr(strDiffuse, ".dds") Then
                            strLight = Replace(strDiffuse, "_glow", "") 'Contains Diffuse
                            strLight = Replace(strLight, ".dds", "_spec.dds")
                        ElseIf InStr(strDiffuse, ".png") Then
                            strLight = Replace(strDiffuse, "_glow", "") 'Contains Diffuse
                            strLight = Replace(strLight, ".png", "_spec.png")
                        Else
                            strLight = Replace(strDiffuse, "_glow", "") 'Contains Diffuse
                            strLight = Replace(strLight, ".tga", "_spec.tga")
                        End If

                        If System.IO.File.Exists(strLight) Then
                            intSpecNum(i) = nGE_MV.rmResources.GetTextureIndex(Dev, strDirectory, strLight)
                            blnHasSpec = True
                        Else
                            ' Missing spec maps fall back to the fixed index 2.
                            intSpecNum(i) = 2

                        End If
                        blnSpecNum(i) = True
                        Exit For
                    Else
                        intLoaded += 1
                    End If

                End If
            Next
        Else
            ReDim MeshMaterials(0) : ReDim intDiffuseNum(0) : ReDim intNormalNum(0) : ReDim intSpecNum(0) : ReDim intBumpNum(0)
            intDiffuseNum(0) = 2 : intNormalNum(0) = 3 : intSpecNum(0) = 1 : intBumpNum(0) = 0
        End If
        ' Lowers the rotation limit that ProcessVelocity uses for planet models.
        If strModelDir = "Planets" Then sngMaxRot = 0.01
        Return intLoaded
    End Function

    'Reset Textures
    Public Sub ResetTextures()
        ' ReDim without Preserve zeroes every array, clearing all load flags, so the next
        ' LoadTextures calls start over from the first material.
        If ExtMaterials Is Nothing = False Then
            ReDim MeshMaterials(ExtMaterials.Length - 1)
            ReDim intDiffuseNum(ExtMaterials.Length - 1)
            ReDim intNormalNum(ExtMaterials.Length - 1)
            ReDim intSpecNum(ExtMaterials.Length - 1)
            ReDim intBumpNum(ExtMaterials.Length - 1)
            ReDim blnDiffuseNum(ExtMaterials.Length - 1)
            ReDim blnNormalNum(ExtMaterials.Length - 1)
            ReDim blnSpecNum(ExtMaterials.Length - 1)
            ReDim blnBumpNum(ExtMaterials.Length - 1)


            For i As Integer = 0 To MeshMaterials.Length - 1
                ' Each diffuse slot shows texture index 3 until LoadTextures replaces it.
                intDiffuseNum(i) = 3
            Next

            ' Four materials, for example, give 4 × 3 − 2 = 10.
            intNumTex = (intDiffuseNum.Length * 3) - 2
        Else
            ' With no materials a single slot with fixed indices is set up; the flag arrays are
            ' not allocated here.
            ReDim MeshMaterials(0) : ReDim intDiffuseNum(0) : ReDim intNormalNum(0) : ReDim intSpecNum(0) : ReDim intBumpNum(0)
            intDiffuseNum(0) = 2 : intNormalNum(0) = 3 : intSpecNum(0) = 1 : intBumpNum(0) = 0
        End If

    End Sub

    'Calculate Bounding Sphere
    Private Sub CalculateBoundingSphere(ByVal mesh As Mesh)
        ' Stores the mesh's bounding radius in Radius and seeds the world matrices with a
        ' translation by the negated center.
        Dim vtxBuffer As GraphicsStream = Nothing
        Dim objectCenter As Vector3
        Dim CenterMatrix As Matrix
        vtxBuffer = mesh.LockVertexBuffer(LockFlags.None)

        'Calculate bounding Sphere
        Try
            ' Reads the locked vertex stream using the mesh's own vertex format, so it works on
            ' the cloned layout.
            Radius = Geometry.ComputeBoundingSphere( _
                        vtxBuffer, _
                        mesh.NumberVertices, _
                        mesh.VertexFormat, objectCenter)
            ' Only X and Y of the computed center are kept; Z is forced to 100, which pushes the
            ' model to Z = -100 after the negation below.
            objectCenter.Z = 100

            ' Shifts the fallback text mesh, recognized by the "None" name or by a missing
            ' progressive mesh, 1.8 units further left after negation.
            If strModelName = "None" Or pmModel Is Nothing Then
                objectCenter.X += 1.8
            End If

            'Calculate Center of Model (or where model should be centered)
            CenterMatrix = Matrix.Translation(Vector3.Multiply(objectCenter, -1))
            ' UpdateMatrix2 starts from this ShipMatrix, while UpdateMatrix replaces it on its
            ' first call.
            matWorld = CenterMatrix
            ShipMatrix = CenterMatrix

            mesh.UnlockVertexBuffer()
        Finally
            vtxBuffer.Dispose()
        End Try
    End Sub


    ''' <summary>
    ''' Setting each field to Nothing after disposing lets a second call skip it.
    ''' </summary>
    Public Sub Dispose()

        If Not mModel Is Nothing Then
            mModel.Dispose()
            mModel = Nothing
        End If

        If Not pmModel Is Nothing Then
            pmModel.Dispose()
            pmModel = Nothing
        End If

    End Sub

#End Region

End Class
