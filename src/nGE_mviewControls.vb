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


Partial Public Class nGE_MV

#Region "Initialization"

    ''' <summary>
    ''' This creates the light widgets and every control of both dialogs, fills the race, class,
    ''' ship and background lists from the Gfx folders, and sizes the nebula arrays to the nebula
    ''' files found. It runs before the window and the device exist.
    ''' </summary>
    Public Sub InitializeApplication()
        strDebug = "Function InitializeApplication"
        Dim i As Integer
        Dim dirModels As New DirectoryInfo(Application.StartupPath + "\Gfx\Models\")
        Dim strRaces() As String
        Dim nebFiles() As FileInfo

        For i = 0 To MaxNumberLights - 1
            lightControl(i) = New DirectionWidget()
        Next i

        AddHandler hud.AddButton(ToggleFullscreen, "Toggle full screen", 35, 10, 125, 22).Click, AddressOf OnFullscreenClicked
        AddHandler hud.AddButton(ToggleReference, "Toggle REF", 35, 34, 125, 22).Click, AddressOf OnRefClicked
        AddHandler hud.AddButton(ChangeDevice, "Change device", 35, 58, 125, 22).Click, AddressOf OnChangeDeviceClicked

        ' Race, class and ship lists, the two load buttons and the background list.
        AddHandler sampleUi.AddComboBox(14, 10, 0, 150, 22).Changed, AddressOf OnUIRaceChanged
        AddHandler sampleUi.AddComboBox(15, 10, 24, 150, 22).Changed, AddressOf OnUIClassChanged
        sampleUi.AddComboBox(16, 10, 48, 150, 22)
        AddHandler sampleUi.AddButton(LoadModelControl, "Load Model", 10, 72, 73, 22).Click, AddressOf OnLoadModelClick
        AddHandler sampleUi.AddButton(LoadObjectControl, "Add Object", 87, 72, 73, 22).Click, AddressOf OnLoadObjectClick
        AddHandler sampleUi.AddComboBox(17, 10, 96, 150, 22).Changed, AddressOf OnUIBGChanged

        ' The slider value is ten times the bump scale. The impulse slider reaches -25, the
        ' "1/4 Reverse" speed.
        sngBumpScale = 1.0F
        sampleUi.AddStatic(BumpScaleStatic, String.Format("Bump scale: {0}", sngBumpScale.ToString("f2", CultureInfo.CurrentUICulture)), 10, 120, 150, 14)
        AddHandler sampleUi.AddSlider(BumpScaleControl, 10, 134, 150, 18, 0, 50, CInt(sngBumpScale * 10)).ValueChanged, AddressOf OnBumpScaleChanged
        sampleUi.AddStatic(PowerScaleStatic, String.Format("Power Level: {0}%", intPowerAmount), 10, 154, 150, 14)
        AddHandler sampleUi.AddSlider(PowerScaleControl, 10, 168, 150, 18, 0, 100, intPowerAmount).ValueChanged, AddressOf OnPowerAmountChanged
        sampleUi.AddStatic(ImpulseScaleStatic, String.Format("Impulse Speed: {0}%", intImpulse), 10, 188, 150, 14)
        AddHandler sampleUi.AddSlider(ImpulseScaleControl, 10, 202, 150, 18, -25, 100, intImpulse).ValueChanged, AddressOf OnImpulseChanged

        AddHandler sampleUi.AddCheckBox(EnableAnimate, "Animate light", 10, 222, 92, 18, blnAnimateLight).Changed, AddressOf OnAnimateClick
        AddHandler sampleUi.AddCheckBox(UseAIControl, "Use AI", 102, 222, 66, 18, blnUseAI).Changed, AddressOf OnAIChanged
        AddHandler sampleUi.AddCheckBox(EnableAutoRoll, "Auto roll", 10, 240, 150, 18, blnAutoRoll).Changed, AddressOf OnAutoRollClick

        ' Typed position and rotation of the next added object; empty boxes leave it random.
        sampleUi.AddStatic(PosStatic, "Pos", 10, 260, 30, 20)
        AddHandler sampleUi.AddEditBox(PosXControl, "", 40, 260, 38, 20).Changed, AddressOf OnPosXChanged
        AddHandler sampleUi.AddEditBox(PosYControl, "", 81, 260, 38, 20).Changed, AddressOf OnPosYChanged
        AddHandler sampleUi.AddEditBox(PosZControl, "", 122, 260, 38, 20).Changed, AddressOf OnPosZChanged
        sampleUi.AddStatic(RotStatic, "Rot", 10, 282, 30, 20)
        AddHandler sampleUi.AddEditBox(RotXControl, "", 40, 282, 38, 20).Changed, AddressOf OnRotXChanged
        AddHandler sampleUi.AddEditBox(RotYControl, "", 81, 282, 38, 20).Changed, AddressOf OnRotYChanged
        AddHandler sampleUi.AddEditBox(RotZControl, "", 122, 282, 38, 20).Changed, AddressOf OnRotZChanged

        ' Each folder of Gfx\Models is a race. strRace is selected where present, otherwise the
        ' first race, and OnUIRaceChanged fills the class and ship lists from it.
        strRaces = Array.ConvertAll(dirModels.GetDirectories(), Function(d As DirectoryInfo) d.Name)
        Array.Sort(strRaces)
        For i = 0 To strRaces.Length - 1
            sampleUi.GetComboBox(14).AddItem(strRaces(i), Nothing)
            If strRaces(i) = strRace Then sampleUi.GetComboBox(14).SetSelected(i)
        Next i
        If sampleUi.GetComboBox(14).NumberItems <> 0 Then OnUIRaceChanged(Nothing, EventArgs.Empty)

        ' The background list is "None", "Space", then the nebula names, so nebula c is item
        ' c + 2 and texNeb(c). intNebMax is the nebula count.
        nebFiles = New DirectoryInfo(Application.StartupPath + "\Gfx\Environments\Nebulas\").GetFiles("*.tga")
        Array.Sort(nebFiles, Function(a As FileInfo, b As FileInfo) String.CompareOrdinal(a.Name, b.Name))
        intNebMax = nebFiles.Length
        ReDim strNebName(intNebMax - 1)
        ReDim texNeb(intNebMax - 1)
        sampleUi.GetComboBox(17).AddItem("None", Nothing)
        sampleUi.GetComboBox(17).AddItem("Space", Nothing)
        For i = 0 To intNebMax - 1
            strNebName(i) = Path.GetFileNameWithoutExtension(nebFiles(i).Name)
            sampleUi.GetComboBox(17).AddItem(strNebName(i), Nothing)
        Next i

        ' The scene starts with plain stars on all six faces.
        sampleUi.GetComboBox(17).SetSelected(1)
        intNeb = New Integer() {-1, -1, -1, -1, -1, -1}
    End Sub

#End Region

#Region "Frame Move"

    ''' <summary>
    ''' This places the camera for the current camera mode, moves the main model and every added
    ''' object, and sets the light and the space box matrices that OnFrameRender hands to the
    ''' shaders.
    ''' </summary>
    Public Sub OnFrameMove(ByVal D3D As Microsoft.DirectX.Direct3D.Device, ByVal appTime As Double, _
                     ByVal elapsedTime As Single) Implements Microsoft.Samples.DirectX.UtilityToolkit.IFrameworkCallback.OnFrameMove
        strDebug = "Function OnFrameMove"
        Dim vDir As Vector3

        ' Stationary leaves the camera to the mouse. Flyby waits ahead of the model's path and
        ' moves ahead again once the model is ten radii away. The target modes look from one
        ' model past the other.
        Select Case intCameraView
            Case 1
                If Vector3.Length(vCam - mModel.Position) > mModel.Radius * 10 Then
                    vCam = mModel.GetAheadPos(mModel.Radius * 5) + New Vector3(mModel.Radius, mModel.Radius, 0)
                End If
                modelCamera.SetViewParameters(vCam, mModel.Position)
            Case 2
                modelCamera.SetViewParameters(mModel.GetAheadPos(-mModel.Radius * 3) + New Vector3(0, mModel.Radius, 0), mModel.Position)
            Case 3
                vDir = Vector3.Normalize(mObject(intTarget).Position - mModel.Position)
                modelCamera.SetViewParameters(mModel.Position - Vector3.Multiply(vDir, mModel.Radius * 3) + New Vector3(0, mModel.Radius, 0), mObject(intTarget).Position)
            Case 4
                vDir = Vector3.Normalize(mModel.Position - mObject(intTarget).Position)
                modelCamera.SetViewParameters(mObject(intTarget).Position - Vector3.Multiply(vDir, mObject(intTarget).Radius * 3) + New Vector3(0, mObject(intTarget).Radius, 0), mModel.Position)
        End Select
        modelCamera.FrameMove(elapsedTime)

        ' UpdateMatrix levels the main model while auto-roll is on; UpdateMatrix2 turns it
        ' without levelling.
        mModel.Power = intPowerAmount
        If blnAutoRoll Then
            mModel.UpdateMatrix(modelCamera, CSng(appTime))
        Else
            mModel.UpdateMatrix2(modelCamera, CSng(appTime))
        End If

        If Not mObject Is Nothing Then
            For intObject = 0 To mObject.Length - 1
                If Not mObject(intObject) Is Nothing Then
                    mObject(intObject).Power = intPowerAmount
                    mObject(intObject).UpdateMatrix(modelCamera, CSng(appTime))
                End If
            Next
        End If

        ' The active light turns about Y, one radian a second, while light animation is on.
        If blnAnimateLight Then
            lightControl(activeLight).LightDirection = Vector3.TransformCoordinate(lightControl(activeLight).LightDirection, Matrix.RotationYawPitchRoll(elapsedTime, 0, 0))
        End If
        vDir = lightControl(activeLight).LightDirection
        vLightPos = New Vector4(vDir.X, vDir.Y, vDir.Z, 0.0F)

        ' The space box is centred on the eye, so the stars stay at the same distance.
        worldSpaceBox.M41 = modelCamera.EyeLocation.X
        worldSpaceBox.M42 = modelCamera.EyeLocation.Y
        worldSpaceBox.M43 = modelCamera.EyeLocation.Z
        matWorld = worldSpaceBox
        matWVP = Matrix.Multiply(Matrix.Multiply(matWorld, modelCamera.ViewMatrix), modelCamera.ProjectionMatrix)
        matViewInv = Matrix.Invert(modelCamera.ViewMatrix)
        matWorldIT = Matrix.Invert(matWorld)
        matWorldIT.Transpose(matWorldIT)
    End Sub

#End Region

#Region "Keyboard"

    ''' <summary>
    ''' The keys listed in the help text. Turning keys set the main model's turn input, which
    ''' OnKeyUp clears; speed keys go through SetSpeed so the impulse slider follows.
    ''' </summary>
    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        strDebug = "Function OnKeyDown"
        Dim i As Integer
        Dim strFile As String

        If e.Control AndAlso e.KeyCode = Keys.Q Then
            nGE_Framework.Window.Close()
            Return
        End If

        Select Case e.KeyCode
            Case Keys.F1 : isHelpShowing = Not isHelpShowing

            Case Keys.F5
                ' A new scene with a random ship of the current list, loaded as by Load Model.
                If intShips >= 0 Then
                    sampleUi.GetComboBox(16).SetSelected(CInt(Int(Rnd() * (intShips + 1))))
                    OnLoadModelClick(Nothing, EventArgs.Empty)
                End If

            Case Keys.F8
                If nGE_Framework.Device.RenderState.FillMode = FillMode.WireFrame Then
                    nGE_Framework.Device.RenderState.FillMode = FillMode.Solid
                Else
                    nGE_Framework.Device.RenderState.FillMode = FillMode.WireFrame
                End If

            Case Keys.F10
                ' Screenshots are numbered from 1 beside the program; an existing file is kept.
                Do
                    i += 1
                    strFile = Application.StartupPath + "\Screenshot" + CStr(i) + ".bmp"
                Loop While File.Exists(strFile)
                SurfaceLoader.Save(strFile, ImageFileFormat.Bmp, nGE_Framework.Device.GetBackBuffer(0, 0, BackBufferType.Mono))

            Case Keys.F11
                OnLostDevice(Nothing, EventArgs.Empty)
                OnResetDevice(Nothing, New DeviceEventArgs(nGE_Framework.Device, nGE_Framework.BackBufferSurfaceDescription))

            Case Keys.F12
                mModel.ResetTextures()
                If Not mObject Is Nothing Then
                    For i = 0 To mObject.Length - 1
                        mObject(i).ResetTextures()
                    Next
                End If

            Case Keys.A : mModel.RotX = -1.0F
            Case Keys.D : mModel.RotX = 1.0F
            Case Keys.W : mModel.RotY = 1.0F
            Case Keys.S : mModel.RotY = -1.0F
            Case Keys.Q : mModel.RotZ = 1.0F
            Case Keys.E : mModel.RotZ = -1.0F

            Case Keys.D1 : SetSpeed(25)
            Case Keys.D2 : SetSpeed(50)
            Case Keys.D3 : SetSpeed(75)
            Case Keys.D4 : SetSpeed(100)
            Case Keys.OemOpenBrackets : SetSpeed(33)
            Case Keys.OemCloseBrackets : SetSpeed(66)
            Case Keys.OemPipe : SetSpeed(100)
            Case Keys.Back : SetSpeed(0)
            Case Keys.Oemtilde : SetSpeed(-25)

            Case Keys.T
                If Not mObject Is Nothing Then intTarget = (intTarget + 1) Mod mObject.Length
            Case Keys.Y
                If Not mObject Is Nothing Then intTarget = (intTarget + mObject.Length - 1) Mod mObject.Length
            Case Keys.U
                If Not mObject Is Nothing Then
                    For i = 0 To mObject.Length - 1
                        If Vector3.Length(mObject(i).Position - mModel.Position) < Vector3.Length(mObject(intTarget).Position - mModel.Position) Then intTarget = i
                    Next
                End If

            Case Keys.C
                ' ViewTarget and TargetView are skipped while there is no target. Flyby starts
                ' from where the eye is.
                intCameraView = (intCameraView + 1) Mod strCameraMode.Length
                If intCameraView > 2 And mObject Is Nothing Then intCameraView = 0
                If intCameraView = 1 Then vCam = modelCamera.EyeLocation
        End Select
    End Sub

#End Region

End Class
