' Runs a Direct3D model viewer built on the DirectX sample framework: one main model, any number
' of added objects and a six-sided space box. Main hooks the framework's device events to
' OnCreateDevice, OnResetDevice, OnLostDevice and OnDestroyDevice. Those handlers load and free
' the meshes, textures, fonts and effects in that lifecycle order. Main also registers this class
' for per-frame rendering and window messages. Dialog controls write into shared fields (speed,
' bump scale, background indices, and the position and rotation for the next object), which
' OnFrameRender and OnLoadObjectClick read later. Loading a new main model rebuilds every device
' resource by replaying the four device handlers, and this also drops all added objects.
Option Explicit On 
Option Strict On

Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Globalization
Imports System.IO
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.Samples.DirectX.UtilityToolkit
Imports Microsoft.Samples.DirectX.UtilityToolkit.NativeMethods


Partial Public Class nGE_MV
    Implements Microsoft.Samples.DirectX.UtilityToolkit.IDeviceCreation
    Implements IFrameworkCallback

#Region "Declarations"

    Private Shared WhiteColor, YellowColor As ColorValue

    ' Variables
    Private nGE_Framework As Framework = Nothing
    Private statsFont As Microsoft.DirectX.Direct3D.Font = Nothing
    Private LoadingFont As Microsoft.DirectX.Direct3D.Font = Nothing
    Private textSprite As Sprite = Nothing
    Private fxModel As Effect = Nothing
    Private fxPlanet As Effect = Nothing
    Private fxGlow As Effect = Nothing
    Private shipMesh As Mesh = Nothing
    ''' <summary>
    ''' Parallel to mObject: meshEnv(n) holds the mesh returned when mObject(n) was loaded. Both
    ''' arrays are grown together and cleared together.
    ''' </summary>
    Private meshEnv() As Mesh = Nothing
    Private mSpace As Mesh = Nothing
    Private mModel As nGE_Model
    Private mPlanet() As nGE_Model
    ''' <summary>
    ''' Added scene objects, grown by one element per OnLoadObjectClick. Nothing means no objects,
    ''' and the render, text and dispose code all test for that before indexing.
    ''' </summary>
    Private mObject() As nGE_Model
    Private texSpace As Texture = Nothing
    Private texInvSpace As Texture = Nothing
    Private texNeb() As Texture = Nothing
    ''' <summary>
    ''' Controls both the dialogs' rendering and the long help text in RenderText. When it is False,
    ''' only the "Press F1 for help" line is drawn.
    ''' </summary>
    Private isHelpShowing As Boolean = True
    Private isUsingPreshader As Boolean
    Private hud As Dialog
    Private sampleUi As Dialog
    Private worldSpaceBox As Matrix
    ''' <summary>
    ''' Set after the first pixel shader failure so that repeated calls to IsDeviceAcceptable show
    ''' the message box only once.
    ''' </summary>
    Private blnPixelFail As Boolean = False
    ''' <summary>
    ''' intObject is used as the loop counter in several methods, so after any of those loops it
    ''' holds mObject's length. intTarget indexes mObject for the target readout in RenderText.
    ''' </summary>
    Private intObject, intTarget As Integer
    ''' <summary>
    ''' Folder names passed to nGE_Model.LoadModel. They start with the default model and are
    ''' overwritten from combo boxes 14, 15 and 16 when a load button is clicked.
    ''' </summary>
    Private strRace As String = "Federation", strType As String = "Ships", strShip As String = "None"
    Private strHelpMode() As String = New String(4) {"All", "Help", "Controls", "ViewTarget", "TargetView"}
    Private blnUseAI As Boolean, blnAutoRoll As Boolean = True
    ''' <summary>
    ''' Position and rotation for the next added object, typed into edit boxes. An all-zero position
    ''' means "pick a random position", and an all-zero rotation leaves the model's own rotation
    ''' unchanged.
    ''' </summary>
    Private vObjPos, vObjRot As Vector3
    ''' <summary>
    ''' Faces of the main mesh plus every added mesh. It is reset to the main mesh's count whenever
    ''' the main model is reloaded.
    ''' </summary>
    Private intPolyCount As Integer

    ' Camera
    Private modelCamera As New ModelViewerCamera()
    ''' <summary>
    ''' Starting eye position for modelCamera. Only Z is set, to -30, during device creation.
    ''' </summary>
    Private vCam As Vector3
    ''' <summary>
    ''' Display names indexed by intCameraView, so intCameraView must stay within 0 to 4.
    ''' </summary>
    Private strCameraMode() As String = New String(4) {"Stationary", "Flyby", "Follow", "ViewTarget", "TargetView"}
    Private intCameraView As Integer

    'LightControls - set the constraints to widget size

    Private Const MaxNumberLights As Integer = 3
    ''' <summary>
    ''' The array holds four widgets, and the loops here touch indices 0 to MaxNumberLights-1.
    ''' OnMsgProc forwards input only to lightControl(activeLight).
    ''' </summary>
    Private lightControl(3) As Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget
    ''' <summary>
    ''' Slider value times 0.1, pushed into the model effect's "Bumpy" parameter every frame.
    ''' </summary>
    Private sngBumpScale As Single
    Private numberActiveLights As Integer
    Private activeLight As Integer
    Private blnAnimateLight As Boolean
    Private intPowerAmount As Integer = 100
    ''' <summary>
    ''' Impulse percentage shared by the slider, SetSpeed and mModel.Speed. Each writer updates the
    ''' other two.
    ''' </summary>
    Private intImpulse As Integer = 0
    Private sngDiff As Single = 0.1F
    ''' <summary>
    ''' Light position passed to every model's Render call.
    ''' </summary>
    Private vLightPos As Vector4

    'UI ID
    Private Const ToggleFullscreen As Integer = 1
    Private Const ToggleReference As Integer = 3
    Private Const ChangeDevice As Integer = 4

    Private Const LoadObjectControl As Integer = 7
    Private Const LoadModelControl As Integer = 8
    Private Const BumpScaleControl As Integer = 9
    Private Const BumpScaleStatic As Integer = 10
    Private Const EnableAnimate As Integer = 11

    Private Const PowerScaleStatic As Integer = 12
    Private Const PowerScaleControl As Integer = 13

    Private Const ImpulseScaleStatic As Integer = 19
    Private Const ImpulseScaleControl As Integer = 20

    Private Const UseAIControl As Integer = 26

    Private Const PosStatic As Integer = 30
    Private Const PosXControl As Integer = 31
    Private Const PosYControl As Integer = 32
    Private Const PosZControl As Integer = 33
    Private Const RotStatic As Integer = 35
    Private Const RotXControl As Integer = 36
    Private Const RotYControl As Integer = 37
    Private Const RotZControl As Integer = 38

    Private Const EnableAutoRoll As Integer = 40

    Private strNebName() As String
    ''' <summary>
    ''' One entry per face subset of the space box (six). -2 means draw no box at all, -1 means use
    ''' the resource manager's first texture map, and any other value indexes texNeb.
    ''' </summary>
    Public Shared intNeb() As Integer
    ''' <summary>
    ''' intNebMax scales the random nebula pick, and intShips is the index of the last model folder
    ''' listed for the selected race and type.
    ''' </summary>
    Public Shared intNebMax, intShips As Integer
    Private sngFrameTimer As Single, LastTick As Single = 0
    Private matWVP, matWorld, matViewInv, matWorldIT As Matrix

    ' Shared Declarations
    Private Shared strDebug As String
    ''' <summary>
    ''' Created during device creation and disposed during device destruction. The render code takes
    ''' the fallback box texture from its TextureMaps(0).
    ''' </summary>
    Public Shared rmResources As nGE_ResMgr
    Public Shared nFX As nGE_WellaRio
#End Region


    ''' <summary>
    ''' The dialogs are created here, before any device exists, because Main wires message handling
    ''' and creates the device afterwards and the device handlers lay them out.
    ''' </summary>
    Public Sub New(ByVal f As Framework)
        MyBase.New()
        nGE_Framework = f
        hud = New Dialog(nGE_Framework)
        sampleUi = New Dialog(nGE_Framework)

    End Sub

#Region "Creation & Destruction"

    Public Function IsDeviceAcceptable(ByVal caps As Caps, _
                                       ByVal adapterFormat As Format, _
                                       ByVal backBufferFormat As Format, _
                                       ByVal windowed As Boolean) _
           As Boolean _
           Implements IDeviceCreation.IsDeviceAcceptable
        ' strDebug records the name of the method last entered, set at the top of most methods.
        strDebug = "Function IsDeviceAcceptable"

        ' Devices below pixel shader 2.0 are rejected outright, whatever the formats.
        If caps.PixelShaderVersion < New Version(2, 0) Then
            If Not blnPixelFail Then
                MessageBox.Show("WellaRio GE requires Pixel Shader 2.0 or higher!!!", "Old Gfx Card", MessageBoxButtons.OK, MessageBoxIcon.Hand)
                blnPixelFail = True
            End If

            Return (False)
        End If

        ' The back buffer format must also support post-pixel-shader blending on textures for the
        ' candidate adapter format, or the device is rejected.
        If Not Manager.CheckDeviceFormat(caps.AdapterOrdinal, caps.DeviceType, _
            adapterFormat, _
            Usage.QueryPostPixelShaderBlending, _
            ResourceType.Textures, _
            backBufferFormat) Then

            Return (False)
        End If

        Return (True)
    End Function

    Public Sub ModifyDeviceSettings(ByVal settings As DeviceSettings, ByVal caps As Caps) _
     Implements IDeviceCreation.ModifyDeviceSettings


        strDebug = "Function ModifyDeviceSettings"

        ' Vertex processing falls back to software when the card lacks hardware transform and
        ' lighting or has vertex shaders below 1.1.
        If (Not caps.DeviceCaps.SupportsHardwareTransformAndLight OrElse caps.VertexShaderVersion < New Version(1, 1)) Then
            settings.BehaviorFlags = CreateFlags.SoftwareVertexProcessing
        Else
            settings.BehaviorFlags = CreateFlags.HardwareVertexProcessing
        End If

        ' A pure device is requested only on top of hardware vertex processing, since the bit test
        ' needs the hardware flag set in the step above.
        If (caps.DeviceCaps.SupportsPureDevice _
         AndAlso (settings.BehaviorFlags And CreateFlags.HardwareVertexProcessing) <> 0) Then
            settings.BehaviorFlags = settings.BehaviorFlags Or CreateFlags.PureDevice
        End If

        If settings.DeviceType = DeviceType.Reference Then
            Utility.DisplaySwitchingToRefWarning(nGE_Framework, "WellaRio-GE Model Viewer")
        End If
    End Sub

    Private Sub OnCreateDevice(ByVal sender As Object, ByVal e As DeviceEventArgs)

        strDebug = "Function OnCreateDevice"
        Dim c As Integer

        Dim i As Integer

        ' Seeds Rnd, which later picks nebulas and random object positions.
        Randomize()

        statsFont = ResourceCache.GetGlobalInstance().CreateFont(e.Device, 15, 0, FontWeight.Bold, 1, _
            False, CharacterSet.Default, Precision.Default, FontQuality.Default, _
            PitchAndFamily.DefaultPitch Or PitchAndFamily.FamilyDontCare, "Arial")

        LoadingFont = New Microsoft.DirectX.Direct3D.Font(e.Device, 50, 0, FontWeight.Regular, 1, _
            False, CharacterSet.Default, Precision.Default, FontQuality.Default, _
            PitchAndFamily.DefaultPitch Or PitchAndFamily.FamilyDontCare, "Swiss911 XCm BT")

        mModel = New nGE_Model()


        ' The space box mesh, whose six subsets are drawn one by one with per-face textures in
        ' OnFrameRender.
        mSpace = Mesh.FromFile((Application.StartupPath + "\Gfx\Environments\Space.x"), MeshFlags.Managed, nGE_Framework.Device)


        texSpace = TextureLoader.FromFile(e.Device, Application.StartupPath + "\Gfx\Environments\Stars.png", _
                                              0, _
                                              0, _
                                              0, _
                                              Usage.None, _
                                              Format.Dxt5, _
                                              Pool.Managed, _
                                              Filter.Linear, _
                                              Filter.Linear, _
                                              0)

        texInvSpace = TextureLoader.FromFile(e.Device, Application.StartupPath + "\Gfx\Environments\InvStars.png", _
                                              0, _
                                              0, _
                                              0, _
                                              Usage.None, _
                                              Format.Dxt5, _
                                              Pool.Managed, _
                                              Filter.Linear, _
                                              Filter.Linear, _
                                              0)

        Try
            For c = 0 To texNeb.Length - 1
                ' Nebula file names come from the background combo box, starting at item 2. Nebula
                ' c is item c+2 plus ".tga", so the combo order must match texNeb's order.
                texNeb(c) = TextureLoader.FromFile(e.Device, Application.StartupPath + "\Gfx\Environments\Nebulas\" + sampleUi.GetComboBox(17)(c + 2).ItemText + ".tga", _
                                              0, _
                                              0, _
                                              0, _
                                              Usage.None, _
                                              Format.Dxt5, _
                                              Pool.Managed, _
                                              Filter.Linear, _
                                              Filter.Linear, _
                                              0)

            Next

        Catch
            ' Any failure stops the loop, so the nebulas after the failing one keep whatever slot
            ' value they had.
            MessageBox.Show("There is a problem in the Nebulas Folder!  If you have added custom Nebulas make sure they are .tga format and not corrupt!", "Invaid Nebulas", _
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        rmResources = New nGE_ResMgr(e.Device)

        ' The main model's mesh. Its face count seeds intPolyCount, and its Radius drives the
        ' light widget radius and the camera limits below.
        shipMesh = mModel.LoadModel(e.Device, strRace, strType, strShip)
        intPolyCount = shipMesh.NumberFaces

        mModel.Speed = intImpulse


        Try
            ' The main model's matrix is stored before the light widgets are sized one unit beyond
            ' the model radius.
            worldSpaceBox = mModel.ShipMatrix

            Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget.OnCreateDevice(e.Device)

            For i = 0 To MaxNumberLights - 1
                lightControl(i).Radius = mModel.Radius + 1.0F
            Next i

            shipMesh.UnlockVertexBuffer()


        Finally
            Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget.OnDestroyDevice()
        End Try

        intCameraView = 0
        vCam.Z = -30
        ' Places the model relative to its own size. For example, radius 20 gives PosZ 10.
        mModel.PosZ = mModel.Radius - 10

        modelCamera.SetViewParameters(vCam, mModel.Position)
        ' Default, minimum and maximum camera distance come from the radius. For radius 20 they
        ' are 40, 10 and 100.
        modelCamera.SetRadius(CSng((mModel.Radius * 1.5) + 10), mModel.Radius * 0.5F, mModel.Radius * 5.0F)

    End Sub

    Private Sub OnResetDevice(ByVal sender As Object, ByVal e As DeviceEventArgs)

        strDebug = "Function OnResetDevice"
        Dim descSurface As SurfaceDescription
        descSurface = e.BackBufferDescription
        textSprite = New Sprite(e.Device)

        Dim i As Integer

        
        For i = 0 To MaxNumberLights - 1
            lightControl(i).OnResetDevice(descSurface)
        Next i

        ' Width over height of the new back buffer. For example, 1024x768 gives about 1.33.
        Dim AspectRatio As Single = Convert.ToSingle(descSurface.Width) / Convert.ToSingle(descSurface.Height)
        ' Quarter-pi field of view, near plane 1 and far plane 100000, which leaves room for
        ' planets placed thousands of units away.
        modelCamera.SetProjectionParameters((Convert.ToSingle(Math.PI) / 4), AspectRatio, 1.0F, 100000.0F)
        modelCamera.SetWindow(descSurface.Width, descSurface.Height)
        modelCamera.SetButtonMasks(2, 8, 1)

        Dim strPath As String
        Dim fxFlags As ShaderFlags = ShaderFlags.NotCloneable
        If isUsingPreshader Then
        End If


        strPath = (Application.StartupPath + "\Gfx\Shaders\nGE_ModelShader.fx")
        ' Each effect is loaded only if its .fx file exists. Otherwise the field keeps its
        ' previous value.
        If File.Exists(strPath) Then
            fxModel = Effect.FromFile(nGE_Framework.Device, strPath, Nothing, Nothing, _
                                  fxFlags, Nothing)

        End If

        strPath = (Application.StartupPath + "\Gfx\Shaders\nGE_PlanetShader.fx")
        If File.Exists(strPath) Then
            fxPlanet = Effect.FromFile(nGE_Framework.Device, strPath, Nothing, Nothing, _
                   fxFlags, Nothing)

        End If

        strPath = (Application.StartupPath + "\Gfx\Shaders\nGE_GlowShader.fx")
        If File.Exists(strPath) Then
            fxGlow = Effect.FromFile(nGE_Framework.Device, strPath, Nothing, Nothing, _
                   fxFlags, Nothing)

        End If

        ' Both dialogs are anchored to the right edge, 170 pixels wide. At 1024x768, hud sits at
        ' (854,0) and sampleUi at (854,468), filling the bottom 300 rows.
        hud.SetLocation(descSurface.Width - 170, 0)
        hud.SetSize(170, 170)
        sampleUi.SetLocation(descSurface.Width - 170, descSurface.Height - 300)
        sampleUi.SetSize(170, 300)

    End Sub

    Private Sub OnLostDevice(ByVal sender As Object, ByVal e As EventArgs)
        ' The sprite is recreated in OnResetDevice, so it is released and cleared here.
        If (Not textSprite Is Nothing) Then
            textSprite.Dispose()
            textSprite = Nothing
        End If

        fxModel.Dispose()
        fxPlanet.Dispose()
        fxGlow.Dispose()

        Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget.OnLostDevice()

    End Sub

    ''' <summary>
    ''' What OnCreateDevice made, the main model, the resource manager, the loading font, the space
    ''' box and its textures, is disposed only when shipMesh exists. mObject and meshEnv are set to
    ''' Nothing, so the next added object starts again at index 0 and rerolls the background.
    ''' </summary>
    Private Sub OnDestroyDevice(ByVal sender As Object, ByVal e As EventArgs)
        Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget.OnDestroyDevice()

        If Not shipMesh Is Nothing Then
            shipMesh.Dispose()

            mModel.Dispose()
            rmResources.Dispose()

            LoadingFont.Dispose()
            mSpace.Dispose()
            texSpace.Dispose()
            texInvSpace.Dispose()
            ' A nebula that fails to load next time leaves its slot Nothing, as on the first load.
            For c As Integer = 0 To texNeb.Length - 1
                If Not texNeb(c) Is Nothing Then texNeb(c).Dispose()
                texNeb(c) = Nothing
            Next
        End If


        If Not mObject Is Nothing Then

            For intObject = 0 To mObject.Length - 1
              
                If Not mObject(intObject) Is Nothing Then
                    mObject(intObject).Dispose()
                End If
                If Not meshEnv(intObject) Is Nothing Then
                    meshEnv(intObject).Dispose()
                End If
            Next

            mObject = Nothing
            meshEnv = Nothing

        End If
        GC.Collect()
    End Sub

#End Region

#Region "Scene Render"


    Public Sub OnFrameRender(ByVal D3D As Microsoft.DirectX.Direct3D.Device, ByVal appTime As Double, _
                     ByVal elapsedTime As Single) Implements Microsoft.Samples.DirectX.UtilityToolkit.IFrameworkCallback.OnFrameRender
        strDebug = "Function OnFrameRender"
        Dim num As Integer
        Dim renderPass, i As Integer
        Dim bBeganSceneCalled As Boolean = False

        ' Clears the colour and depth buffers each frame before anything is drawn.
        D3D.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, &H2D32AA, 1.0F, 0)

        Try

            ' bBeganSceneCalled lets the Finally block call EndScene only when BeginScene
            ' succeeded.
            D3D.BeginScene()
            bBeganSceneCalled = True

            ' Set render state

            fxModel.Technique = EffectHandle.FromString("ModelShader")
            fxPlanet.Technique = EffectHandle.FromString("PlanetShader")
            ' The bump scale from the slider is sent every frame, so slider changes take effect on
            ' the next frame.
            fxModel.SetValue(EffectHandle.FromString("Bumpy"), sngBumpScale)

            ' Render scene
            num = fxModel.Begin(FX.None)

            ' Both effects are begun, but the pass loop runs for the pass count of fxModel. Planet
            ' objects render through fxPlanet and all other models through fxModel.
            fxPlanet.Begin(FX.None)
            For renderPass = 0 To num - 1

                mModel.Render(D3D, fxModel, vLightPos)

                If Not mObject Is Nothing Then

                    For intObject = 0 To mObject.Length - 1

                        If Not mObject(intObject) Is Nothing Then
                            If mObject(intObject).ModelDir = "Planets" Then
                                mObject(intObject).Render(D3D, fxPlanet, vLightPos)
                            Else
                                mObject(intObject).Render(D3D, fxModel, vLightPos)

                            End If
                        End If
                    Next

                End If

            Next renderPass
            fxModel.End()
            fxPlanet.End()

            ' -2 in the first slot, set by the "None" choice, skips the whole space box. A random
            ' pick or "Space" leaves it at -1 or above.
            If intNeb(0) >= -1 Then
                fxModel.Technique = EffectHandle.FromString("BoxShader")
                num = fxModel.Begin(FX.None)
                For renderPass = 0 To num - 1
                    fxModel.BeginPass(renderPass)
                    ' The box reuses the model effect with the "BoxShader" technique. The matrix
                    ' fields are sent as they stand, and texSpace and texInvSpace fill the diffuse
                    ' and specular slots.
                    fxModel.SetValue(EffectHandle.FromString("matWVP"), matWVP)
                    fxModel.SetValue(EffectHandle.FromString("matWorld"), matWorld)
                    fxModel.SetValue(EffectHandle.FromString("matWorldIT"), matWorldIT)
                    fxModel.SetValue(EffectHandle.FromString("matViewInv"), matViewInv)
                    fxModel.SetValue(EffectHandle.FromString("txDiffuse"), texSpace)
                    fxModel.SetValue(EffectHandle.FromString("txSpec"), texInvSpace)

                    ' Draws the six box subsets. Each face either gets its nebula from texNeb or,
                    ' for -1, the resource manager's first texture map. CommitChanges must come
                    ' before DrawSubset so the new texture is used inside the open pass.
                    For i = 0 To 5
                        If intNeb(i) <> -1 Then
                            fxModel.SetValue(EffectHandle.FromString("txBump"), texNeb(intNeb(i)))
                            fxModel.CommitChanges()

                            mSpace.DrawSubset(i)

                        Else
                            fxModel.SetValue(EffectHandle.FromString("txBump"), rmResources.TextureMaps(0))
                            fxModel.CommitChanges()

                            mSpace.DrawSubset(i)

                        End If
                    Next

                    fxModel.EndPass()

                Next renderPass
                fxModel.End()
            End If

            ' Output statistics, and the dialogs while the help shows
            RenderText()
            If isHelpShowing Then
                hud.OnRender(elapsedTime)
                sampleUi.OnRender(elapsedTime)

            End If

            ' LoadTextures is called every frame for the main model and each object. Its return
            ' value, together with the texture count, drives the loading banner, so textures keep
            ' loading across frames.
            RenderLoadingText(mModel.LoadTextures(D3D), mModel.GetNumTextures)
            If Not mObject Is Nothing Then
                
                For intObject = 0 To mObject.Length - 1
                    If Not mObject(intObject) Is Nothing Then
                        RenderLoadingText(mObject(intObject).LoadTextures(D3D), mObject(intObject).GetNumTextures)
                    End If
                Next
            End If

        Finally
            If bBeganSceneCalled Then
                D3D.EndScene()
            End If
        End Try
    End Sub

   
    Private Sub RenderText()
        strDebug = "Function RenderText"
        Dim txtHelper As Microsoft.Samples.DirectX.UtilityToolkit.TextHelper = New Microsoft.Samples.DirectX.UtilityToolkit.TextHelper(statsFont, textSprite, 15)
        txtHelper.Begin()
        txtHelper.SetInsertionPoint(2, 0)
        txtHelper.SetForegroundColor(&HFFFFFF00)
        ' Frame and device statistics are drawn first, in yellow, from the top-left corner.
        txtHelper.DrawTextLine(nGE_Framework.FrameStats)
        txtHelper.DrawTextLine(nGE_Framework.DeviceStats)

        ' Draw help
        txtHelper.SetForegroundColor(&HFFFFFFFF)

        ' The "/" operator here gives a Double. For example, 268435456 bytes shows as "256MB".
        txtHelper.DrawTextLine("Texture Memory: " + CStr(nGE_Framework.Device.AvailableTextureMemory / (1024 * 1024)) + "MB")
        txtHelper.DrawTextLine("Polygon Count: " + CStr(intPolyCount))

        ' Rows are placed up from the bottom of the back buffer. For example, on a 768-pixel
        ' buffer this block starts at row 528.
        txtHelper.SetInsertionPoint(2, nGE_Framework.BackBufferSurfaceDescription.Height - (24 * 10))
        txtHelper.SetForegroundColor(Color.PaleGreen)
        txtHelper.DrawTextLine("Position X:" + CStr(CInt(mModel.PosX)) + " Y:" + CStr(CInt(mModel.PosY)) + " Z:" + CStr(CInt(mModel.PosZ)))
        txtHelper.DrawTextLine("Rotation Yaw:" + CStr(CInt(mModel.RotX)) + " Pitch:" + CStr(CInt(mModel.RotY)) + " Roll:" + CStr(CInt(mModel.RotZ)))
        If Not mObject Is Nothing Then
            ' The target block is drawn only when objects exist, because it indexes mObject with
            ' intTarget.
            txtHelper.SetInsertionPoint(2, nGE_Framework.BackBufferSurfaceDescription.Height - (33 * 10))
            txtHelper.SetForegroundColor(Color.Crimson)
            txtHelper.DrawTextLine("Target: " + mObject(intTarget).Name)
            txtHelper.DrawTextLine("Target Position X:" + CStr(CInt(mObject(intTarget).PosX)) + " Y:" + CStr(CInt(mObject(intTarget).PosY)) + " Z:" + CStr(CInt(mObject(intTarget).PosZ)))
            txtHelper.DrawTextLine("Target Rotation Yaw:" + CStr(CInt(mObject(intTarget).RotX)) + " Pitch:" + CStr(CInt(mObject(intTarget).RotY)) + " Roll:" + CStr(CInt(mObject(intTarget).RotZ)))
            txtHelper.DrawTextLine("Target Speed:" + CStr(CInt(mObject(intTarget).Speed)) + "%")
            ' Distance is the length of the vector between the main model and the target,
            ' truncated to an integer for display.
            txtHelper.DrawTextLine("Distance:" + CStr(CInt(Math.Abs(Vector3.Length(mModel.Position - mObject(intTarget).Position)))))
        End If

        If isHelpShowing Then
            txtHelper.SetInsertionPoint(10, nGE_Framework.BackBufferSurfaceDescription.Height - (13 * 15))
            txtHelper.SetForegroundColor(Color.White)
            txtHelper.DrawTextLine("Controls (F1 to hide):")
            txtHelper.SetForegroundColor(Color.DarkOrange)
            txtHelper.SetInsertionPoint(20, nGE_Framework.BackBufferSurfaceDescription.Height - (12 * 15))
            txtHelper.DrawTextLine("Hide help: F1")
            txtHelper.DrawTextLine("New Scene (Random Ship): F5")
            txtHelper.DrawTextLine("Wireframe Rendering: F8")
            txtHelper.DrawTextLine("Take Screenshot: F10")
            txtHelper.DrawTextLine("Reload Shader: F11")
            txtHelper.DrawTextLine("Reload Textures: F12")
            txtHelper.DrawTextLine("Move/Rotate Ship: A,S,D,W,Q,E")
            txtHelper.DrawTextLine("Speed 1/4 Increments: 1,2,3,4")
            txtHelper.DrawTextLine("Speed 1/3 Increments: [,],\")
            txtHelper.DrawTextLine("Full Stop: Backspace")
            txtHelper.DrawTextLine("1/4 Reverse: ~")
            txtHelper.DrawTextLine("Quit: Ctrl-Q")

            txtHelper.SetInsertionPoint(215, nGE_Framework.BackBufferSurfaceDescription.Height - (9 * 10))
            txtHelper.DrawTextLine("Next Target: T")
            txtHelper.DrawTextLine("Previous Target: Y")
            txtHelper.DrawTextLine("Nearest Target: U")
            txtHelper.DrawTextLine("Camera Mode: ""C""")
            txtHelper.DrawTextLine("Rotate Camera: Left mouse button")
            txtHelper.DrawTextLine("Zoom camera: Mouse wheel scroll")

            txtHelper.SetForegroundColor(Color.LightYellow)
            txtHelper.SetInsertionPoint(435, nGE_Framework.BackBufferSurfaceDescription.Height - (3 * 15))
            ' The active camera mode name is looked up by intCameraView.
            txtHelper.DrawTextLine("Camera Mode: " + strCameraMode(intCameraView))
            txtHelper.DrawTextLine("Cam Eye X:" + CStr(CInt(modelCamera.EyeLocation.X)) + " Y:" + CStr(CInt(modelCamera.EyeLocation.Y)) + " Z:" + CStr(CInt(modelCamera.EyeLocation.Z)))
            txtHelper.DrawTextLine("Cam LookAt X:" + CStr(CInt(modelCamera.LookAtPoint.X)) + " Y:" + CStr(CInt(modelCamera.LookAtPoint.Y)) + " Z:" + CStr(CInt(modelCamera.LookAtPoint.Z)))


        Else
            txtHelper.SetForegroundColor(&HFFFFFFFF)
            txtHelper.DrawTextLine("Press F1 for help")

        End If

        txtHelper.End()
    End Sub

    Private Sub RenderLoadingText(ByVal intLoad As Integer, ByVal intNumTextures As Integer)
        strDebug = "Function RenderLoadingText"
        Dim txtHelper As Microsoft.Samples.DirectX.UtilityToolkit.TextHelper = New Microsoft.Samples.DirectX.UtilityToolkit.TextHelper(LoadingFont, textSprite, 25)
        Dim intPercent As Integer
        ' The banner shows only while some textures have loaded and the loaded-to-total ratio is
        ' under 2. For example, 3 of 12 shows 25%, 15 of 12 shows 100% after the clamp, and 24 of
        ' 12 shows nothing. The "/" operator gives a Double, so the ratio keeps its fraction.
        If (intLoad / intNumTextures) < 2 And intLoad <> 0 Then
            intPercent = CType((intLoad / intNumTextures) * 100, Integer)
            txtHelper.Begin()
            txtHelper.SetInsertionPoint(CType(nGE_Framework.BackBufferSurfaceDescription.Width / 2.5, Integer), nGE_Framework.BackBufferSurfaceDescription.Height - 90)
            txtHelper.SetForegroundColor(Color.DarkOrange)
            If intPercent > 100 Then intPercent = 100
            txtHelper.DrawTextLine("LOADING...  " + CStr(intPercent) + "%")

            txtHelper.End()
        End If
    End Sub

#End Region

#Region "Remote Control"

    ''' <summary>
    ''' Keeps the impulse slider, its label and the model's speed in step for keyboard-driven speed
    ''' changes.
    ''' </summary>
    Private Sub SetSpeed(ByVal intSpeed As Integer)

        intImpulse = intSpeed
        sampleUi.GetSlider(ImpulseScaleControl).Value = intImpulse
        sampleUi.GetStaticText(ImpulseScaleStatic).SetText(String.Format("Impulse Speed: {0}%", intImpulse))
        mModel.Speed = intImpulse

    End Sub

    Private Sub OnKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        strDebug = "Function OnKeyUp"
        Select Case e.KeyCode
            ' Releasing either key of a pair zeroes that axis on the main model: A/D for yaw, W/S
            ' for pitch and Q/E for roll.
            Case Keys.A : mModel.RotX = 0
            Case Keys.D : mModel.RotX = 0

            Case Keys.W : mModel.RotY = 0.0F
            Case Keys.S : mModel.RotY = 0.0F

            Case Keys.Q : mModel.RotZ = 0.0F
            Case Keys.E : mModel.RotZ = 0.0F
            End Select

    End Sub

    Public Function OnMsgProc(ByVal hWnd As IntPtr, ByVal msg As Microsoft.Samples.DirectX.UtilityToolkit.NativeMethods.WindowMessage, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef noFurtherProcessing As Boolean) As IntPtr

        ' Messages go to hud first and then to sampleUi. Either can stop further handling. Only
        ' when neither does do the active light widget and the camera see the message.
        noFurtherProcessing = hud.MessageProc(hWnd, msg, wParam, lParam)

        If (noFurtherProcessing) Then
            Return IntPtr.Zero
        End If

        noFurtherProcessing = sampleUi.MessageProc(hWnd, msg, wParam, lParam)
        If (noFurtherProcessing) Then
            Return IntPtr.Zero
        End If

        lightControl(activeLight).HandleMessages(hWnd, msg, wParam, lParam)
        modelCamera.HandleMessages(hWnd, msg, wParam, lParam)
        Return IntPtr.Zero
    End Function

#End Region

#Region "UI Control"

    Private Sub OnUIRaceChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnUIRaceChanged"
        Dim dirs() As String
        Dim a, c As Integer

        ' The current directory is changed so the race name from combo 14 can be listed as a
        ' relative path.
        Directory.SetCurrentDirectory(Application.StartupPath + "\Gfx\Models\")
        dirs = Directory.GetDirectories(sampleUi.GetComboBox(14).GetSelectedItem().ItemText)

        sampleUi.GetComboBox(15).Clear()

        For a = 0 To dirs.Length - 1
            ' Removing the race name plus one separator turns "Federation\Ships" into "Ships" when
            ' the race is "Federation".
            sampleUi.GetComboBox(15).AddItem(dirs(a).Remove(0, (sampleUi.GetComboBox(14).GetSelectedItem().ItemText).Length + 1), Nothing)
            If sampleUi.GetComboBox(15)(a).ItemText = "Ships" Then
                ' The "Ships" entry is preselected when present. Otherwise c stays 0 and the first
                ' type is chosen.
                c = a
            End If
        Next

        sampleUi.GetComboBox(16).Clear()
        ' The model list for combo 16 is rebuilt only if the race has at least one type folder.
        ' Otherwise combo 16 stays empty and the load buttons do nothing.
        If sampleUi.GetComboBox(15).NumberItems <> 0 Then
            sampleUi.GetComboBox(15).SetSelected(c)
            Directory.SetCurrentDirectory((Application.StartupPath + "\Gfx\Models\" + sampleUi.GetComboBox(14).GetSelectedItem().ItemText) + "\")
            dirs = Directory.GetDirectories((sampleUi.GetComboBox(15).GetSelectedItem().ItemText))

            ' Index of the last listed model folder, so -1 when there are none.
            intShips = dirs.Length - 1

            For a = 0 To dirs.Length - 1
                sampleUi.GetComboBox(16).AddItem(dirs(a).Remove(0, (sampleUi.GetComboBox(15).GetSelectedItem().ItemText).Length + 1), Nothing)

            Next

        End If
    End Sub

    Private Sub OnUIClassChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnUIClassChanged"
        Dim dirs() As String
        Dim a As Integer
        ' Lists the model folders for the selected race and type and replaces the contents of
        ' combo 16, stripping the type prefix from each path the same way OnUIRaceChanged does.
        Directory.SetCurrentDirectory((Application.StartupPath + "\Gfx\Models\" + sampleUi.GetComboBox(14).GetSelectedItem().ItemText) + "\")
        dirs = Directory.GetDirectories((sampleUi.GetComboBox(15).GetSelectedItem().ItemText))

        sampleUi.GetComboBox(16).Clear()

        intShips = dirs.Length - 1
        For a = 0 To dirs.Length - 1
            sampleUi.GetComboBox(16).AddItem(dirs(a).Remove(0, (sampleUi.GetComboBox(15).GetSelectedItem().ItemText).Length + 1), Nothing)
        Next
    End Sub

    Private Sub OnUIBGChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnUIBGChanged"
        Dim intCount As Integer

        ' "None" and "Space" set every face to -2 or -1. A name matching strNebName(n) sets every
        ' face to n, which must line up with texNeb's order.
        For intCount = 0 To strNebName.Length - 1
            ' Create a shortcut to the comboboxitem class' itemtext
            ' property.
            Dim iclass As ComboBoxItem = sampleUi.GetComboBox(17).GetSelectedItem()
            Select Case iclass.ItemText
                Case "None"
                    intNeb = New Integer() {-2, -2, -2, -2, -2, -2}
                Case "Space"
                    intNeb = New Integer() {-1, -1, -1, -1, -1, -1}

                Case strNebName(intCount)
                    intNeb = New Integer() {intCount, intCount, intCount, intCount, intCount, intCount}

            End Select

        Next

    End Sub

    Private Sub OnBumpScaleChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnBumpScaleChanged"
        Dim sld As Microsoft.Samples.DirectX.UtilityToolkit.Slider = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Slider)
        ' For example, slider value 15 gives a bump scale of 1.5, shown as "1.50".
        sngBumpScale = sld.Value * 0.1F
        sampleUi.GetStaticText(BumpScaleStatic).SetText(String.Format("Bump scale: {0}", sngBumpScale.ToString("f2", CultureInfo.CurrentUICulture)))
    End Sub

    Private Sub OnPowerAmountChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnPowerAmountChanged"
        Dim sld As Microsoft.Samples.DirectX.UtilityToolkit.Slider = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Slider)
        ' Only stored and shown in the label here. Nothing in this class reads it during
        ' rendering.
        intPowerAmount = sld.Value
        sampleUi.GetStaticText(PowerScaleStatic).SetText(String.Format("Power Level: {0}%", intPowerAmount))
    End Sub



    Private Sub OnImpulseChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnImpulseChanged"
        Dim sld As Microsoft.Samples.DirectX.UtilityToolkit.Slider = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Slider)
        intImpulse = sld.Value
        sampleUi.GetStaticText(ImpulseScaleStatic).SetText(String.Format("Impulse Speed: {0}%", intImpulse))
        mModel.Speed = intImpulse
    End Sub


    Private Sub OnLoadObjectClick(ByVal sender As Object, ByVal e As EventArgs)

        strDebug = "Function OnLoadObjectClick"

        Dim b As Integer

        If sampleUi.GetComboBox(16).NumberItems <> 0 Then
            strRace = sampleUi.GetComboBox(14).GetSelectedItem().ItemText
            strType = sampleUi.GetComboBox(15).GetSelectedItem().ItemText
            strShip = sampleUi.GetComboBox(16).GetSelectedItem().ItemText

            ' The first object resets the target and loop indices and rerolls each box face.
            ' intNebMax * Rnd() - 1 is rounded to an integer, so with intNebMax 4 and Rnd 0.5 a
            ' face gets nebula 1, while Rnd 0.1 gives -0.6, which rounds to -1 and selects the
            ' fallback texture.
            If mObject Is Nothing Then
                b = 0
                intTarget = 0
                intObject = 0
                intNeb(0) = CType(intNebMax * Rnd() - 1, Integer)
                intNeb(1) = CType(intNebMax * Rnd() - 1, Integer)
                intNeb(2) = CType(intNebMax * Rnd() - 1, Integer)
                intNeb(3) = CType(intNebMax * Rnd() - 1, Integer)
                intNeb(4) = CType(intNebMax * Rnd() - 1, Integer)
                intNeb(5) = CType(intNebMax * Rnd() - 1, Integer)
            Else
                b = mObject.Length
            End If

            ' Both arrays grow by one with their contents kept, so index b is the new last slot in
            ' each.
            ReDim Preserve mObject(b)
            ReDim Preserve meshEnv(b)
            mObject(b) = New nGE_Model()

            meshEnv(b) = mObject(b).LoadModel(nGE_Framework.Device, strRace, strType, strShip)

            intPolyCount = intPolyCount + meshEnv(b).NumberFaces

            ' Without a typed position, the object lands randomly within a box scaled by its
            ' radius. Radius 20 gives X and Z in about -100 to 100 and Y in about -40 to 40.
            ' Planets use a much wider spread.
            If vObjPos = Vector3.Empty Then
                mObject(b).PosX = (mObject(b).Radius * 10) * Rnd() - (mObject(b).Radius * 5)
                mObject(b).PosY = (mObject(b).Radius * 4) * Rnd() - (mObject(b).Radius * 2)
                mObject(b).PosZ = (mObject(b).Radius * 10) * Rnd() - (mObject(b).Radius * 5)

                If sampleUi.GetComboBox(14).GetSelectedItem().ItemText = "Planets" Then
                    mObject(b).PosX = (mObject(b).Radius * 8000) * Rnd() - (mObject(b).Radius * 4000)
                    mObject(b).PosY = (mObject(b).Radius * 1000) * Rnd() - (mObject(b).Radius * 500)
                    mObject(b).PosZ = (mObject(b).Radius * 8000) * Rnd() - (mObject(b).Radius * 4000)
                End If
            Else
                mObject(b).Position = vObjPos

            End If

            ' Planets get a fixed scale of 2000 and a small negative RotX.
            If sampleUi.GetComboBox(14).GetSelectedItem().ItemText = "Planets" Then
                mObject(b).Scale = 2000
                mObject(b).RotX = -0.02F
            End If


            ' AI is enabled only when the checkbox is on and the object is neither a base nor a
            ' planet.
            If mObject(b).ClassName <> "Bases" And mObject(b).ModelDir <> "Planets" And blnUseAI Then
                mObject(b).UsesAI = True

            End If
            ' Positions beyond 10000 on an axis are pulled back to 5000 on X and Z, or 500 on Y.
            ' For example, a planet of radius 5 can roll an X of 15000, which becomes 5000.
            If mObject(b).PosX > 10000 Then mObject(b).PosX = 5000
            If mObject(b).PosX < -10000 Then mObject(b).PosX = -5000

            If mObject(b).PosY > 10000 Then mObject(b).PosY = 500
            If mObject(b).PosY < -10000 Then mObject(b).PosY = -500

            If mObject(b).PosZ > 10000 Then mObject(b).PosZ = 5000
            If mObject(b).PosZ < -10000 Then mObject(b).PosZ = -5000

            If vObjRot <> Vector3.Empty Then
                mObject(b).Rotation = vObjRot
            End If


        End If


    End Sub

    Private Sub OnLoadModelClick(ByVal sender As Object, ByVal e As EventArgs)

        strDebug = "Function OnLoadModelClick"

        If sampleUi.GetComboBox(16).NumberItems <> 0 Then
            strRace = sampleUi.GetComboBox(14).GetSelectedItem().ItemText
            strType = sampleUi.GetComboBox(15).GetSelectedItem().ItemText
            strShip = sampleUi.GetComboBox(16).GetSelectedItem().ItemText

            ' Replays the device lifecycle in order: lost, destroy, create, reset. This reloads
            ' the main model from the new strRace, strType and strShip. Destroy clears mObject, so
            ' every added object is dropped.
            If Not nGE_Framework.Device Is Nothing Then
                OnLostDevice(Nothing, EventArgs.Empty)
                OnDestroyDevice(Nothing, EventArgs.Empty)
                OnCreateDevice(Nothing, New DeviceEventArgs(nGE_Framework.Device, nGE_Framework.BackBufferSurfaceDescription))
                OnResetDevice(Nothing, New DeviceEventArgs(nGE_Framework.Device, nGE_Framework.BackBufferSurfaceDescription))
            End If
        End If

        ' The polygon count restarts from the new main mesh alone, matching the emptied object
        ' list.
        intPolyCount = shipMesh.NumberFaces
        ' Planets chosen as the main model are drawn at scale 6. Everything else is drawn at scale
        ' 1.
        If sampleUi.GetComboBox(14).GetSelectedItem().ItemText = "Planets" Then
            mModel.Scale = 6
        Else
            mModel.Scale = 1
        End If
    End Sub


    Private Sub OnAutoRollClick(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnAutoRollClick"
        Dim chk As Microsoft.Samples.DirectX.UtilityToolkit.Checkbox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Checkbox)
        ' Only stored here. Nothing in this class reads blnAutoRoll after it is set.
        blnAutoRoll = chk.IsChecked

    End Sub

    Private Sub OnAnimateClick(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnAnimateClick"
        Dim chk As Microsoft.Samples.DirectX.UtilityToolkit.Checkbox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Checkbox)
        blnAnimateLight = chk.IsChecked
    End Sub

    Private Sub OnAIChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnAIChanged"
        Dim chk As Microsoft.Samples.DirectX.UtilityToolkit.Checkbox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.Checkbox)
        blnUseAI = chk.IsChecked
    End Sub

    Private Sub OnPosXChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnPosXChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        ' Non-numeric text is ignored, so the previous coordinate stays. The same pattern is used
        ' by the other five position and rotation boxes.
        If IsNumeric(txtBox.Text) Then vObjPos.X = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnPosYChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnPosYChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        If IsNumeric(txtBox.Text) Then vObjPos.Y = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnPosZChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnPosZChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        If IsNumeric(txtBox.Text) Then vObjPos.Z = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnRotXChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnRotXChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        If IsNumeric(txtBox.Text) Then vObjRot.X = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnRotYChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnRotYChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        If IsNumeric(txtBox.Text) Then vObjRot.Y = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnRotZChanged(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnRotZChanged"

        Dim txtBox As Microsoft.Samples.DirectX.UtilityToolkit.EditBox = CType(sender, Microsoft.Samples.DirectX.UtilityToolkit.EditBox)


        If IsNumeric(txtBox.Text) Then vObjRot.Z = CType(txtBox.Text, Single)

    End Sub

    Private Sub OnChangeDeviceClicked(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnChangeDeviceClicked"
        ' Toggles the framework's settings dialog, showing it when hidden and hiding it when
        ' shown.
        nGE_Framework.ShowSettingsDialog(Not nGE_Framework.IsD3DSettingsDialogShowing)
    End Sub

    Private Sub OnFullscreenClicked(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnFullscreenClicked"
        nGE_Framework.ToggleFullscreen()
    End Sub

    Private Sub OnRefClicked(ByVal sender As Object, ByVal e As EventArgs)
        strDebug = "Function OnRefClicked"
        nGE_Framework.ToggleReference()

    End Sub

#End Region

#Region "Main Class"
    <STAThread()> _
    Public Shared Function Main() As Integer
        Application.EnableVisualStyles()

        Dim appFramework As New Framework()

        Try
            Dim modelView As New nGE_MV(appFramework)

            ' Device event handlers are attached before the device is created, so the first
            ' DeviceCreated and DeviceReset reach this instance.
            AddHandler appFramework.Disposing, AddressOf modelView.OnDestroyDevice
            AddHandler appFramework.DeviceLost, AddressOf modelView.OnLostDevice
            AddHandler appFramework.DeviceCreated, AddressOf modelView.OnCreateDevice
            AddHandler appFramework.DeviceReset, AddressOf modelView.OnResetDevice


            ' OnMsgProc receives window messages before the framework's own handling, and
            ' SetCallbackInterface routes OnFrameRender through IFrameworkCallback.
            appFramework.SetWndProcCallback(New WndProcCallback(AddressOf modelView.OnMsgProc))
            appFramework.SetCallbackInterface(modelView)

            Try
                appFramework.SetCursorSettings(True, True)

                ' Initialize the sample framework and create the desired window
                ' and Direct3D device
                modelView.InitializeApplication()
                ' InitializeApplication runs before the framework is initialized.
                appFramework.Initialize(True, True, True)

                appFramework.CreateWindow("WellaRio-GE Model Viewer 1.1a (Alpha)")
                ' Key handlers are attached after CreateWindow, the point at which
                ' appFramework.Window is available.
                AddHandler appFramework.Window.KeyDown, AddressOf modelView.OnKeyDown
                AddHandler appFramework.Window.KeyUp, AddressOf modelView.OnKeyUp

                ' Requests a windowed 1024x768 device on adapter 0, with modelView answering the
                ' IDeviceCreation callbacks.
                appFramework.CreateDevice(0, True, 1024, 768, modelView)

                appFramework.MainLoop()
            Catch e As Exception
                ' A failure that leaves the exit code at 0 is reported as 1, so callers can still
                ' tell that startup or the main loop failed.
                If (appFramework.ExitCode = 0) Then
                    Return 1
                Else
                    Return (appFramework.ExitCode)
                End If
            End Try

            Return (appFramework.ExitCode)
        Finally
            ' The framework is disposed on every path out of Main. Its Disposing event runs
            ' OnDestroyDevice.
            appFramework.Dispose()
        End Try
    End Function
#End Region
End Class
