Imports Microsoft.DirectX.Direct3D
Imports nGE_mview

''' <summary>What the viewer does, each used as a user uses it in the started viewer.</summary>
Public Class ViewerTests

    ''' <summary>
    ''' Counts back-buffer pixels in area with R above 200, G between 100 and 180 and B below 80; a
    ''' pixel of 230, 140, 30 counts, 230, 200, 30 does not. Callers run it through v.Run so the
    ''' bitmap is read on the viewer's thread.
    ''' </summary>
    Private Shared Function Orange(ByVal v As Viewer, ByVal area As Rectangle) As Integer
        Dim bmp As Bitmap = CType(Viewer.Get(v.Framework.Device, "BackBuffer"), Bitmap)
        Dim n As Integer
        For x As Integer = area.Left To area.Right - 1
            For y As Integer = area.Top To area.Bottom - 1
                Dim c As Color = bmp.GetPixel(x, y)
                If c.R > 200 And c.G > 100 And c.G < 180 And c.B < 80 Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact()> Public Sub StartOpensTheWindowWithHudTextMeshAndDialogsAndQuitsWithZero()
        Using v As New Viewer()
            Assert.Equal("WellaRio-GE Model Viewer 1.1a (Alpha)", v.Window.Text)
            Assert.Equal(New Size(1024, 768), v.Window.ClientSize)
            Assert.True(CInt(v.Field("intPolyCount")) > 100, "polygons")
            Assert.True(v.Control(4).Visible And v.Control(17).Visible And v.Control(38).Visible, "dialogs")
            ' The help lines are drawn in dark orange at the bottom left.
            Assert.InRange(v.Run(Function() Orange(v, New Rectangle(20, 600, 150, 160))), 50, 100000)
            ' Quit sends Ctrl-Q and returns what Main returned, so 0 also shows the runner ended
            ' within its 30-second join.
            Assert.Equal(0, v.Quit())
        End Using
    End Sub

    <Fact()> Public Sub RaceAndClassListsFollowTheModelFolders()
        Using v As New Viewer()
            ' Items returns sorted copies, so expected arrays are alphabetical; the class list
            ' starts on Ships and the model list shows its entries.
            Assert.Equal({"Federation", "Planets"}, v.Items(14))
            Assert.Equal("Ships", v.Control(15).Text)
            Assert.Equal({"Probe", "Scout"}, v.Items(16))
            ' Picking an upper list refills the lists below it: a new race resets both class and
            ' model lists, a new class only the model list.
            v.Pick(15, "Bases")
            Assert.Equal({"Outpost"}, v.Items(16))
            v.Pick(14, "Planets")
            Assert.Equal({"Rocky"}, v.Items(15))
            Assert.Equal({"Terra"}, v.Items(16))
        End Using
    End Sub

    <Fact()> Public Sub LoadModelReplacesTheMainModelAndLoadsItsTexturesOverFrames()
        Using v As New Viewer()
            v.Pick(16, "Scout")
            ' Two frames rendered by hand right after the click: the second shows LOADING.
            Dim loading As Integer = v.Run(Function()
                                               CType(v.Control(8), Button).PerformClick()
                                               v.View.OnFrameRender(v.Framework.Device, 0, 0)
                                               v.View.OnFrameRender(v.Framework.Device, 0, 0)
                                               Return Orange(v, New Rectangle(400, 670, 300, 60))
                                           End Function)
            Assert.True(loading > 20)
            Assert.Equal("Scout", v.Model.Name)
            Assert.Equal(6, v.Field("intPolyCount"))
            v.Frames(10)
            Assert.Equal(0, v.Run(Function() Orange(v, New Rectangle(400, 670, 300, 60))))
            Assert.Equal(8, nGE_MV.rmResources.TextureMaps.Length)
            Assert.Equal(1.0F, v.Model.Scale)
            ' Loading again frees what the last load made: the texture memory comes back the same.
            Dim free As Integer = v.Run(Function() v.Framework.Device.AvailableTextureMemory)
            v.Click(8)
            v.Frames(10)
            Assert.Equal(free, v.Run(Function() v.Framework.Device.AvailableTextureMemory))
            v.Pick(14, "Planets")
            v.Click(8)
            Assert.Equal("Terra", v.Model.Name)
            ' A model from the Planets race loads at scale 6 where the Scout had 1.
            Assert.Equal(6.0F, v.Model.Scale)
        End Using
    End Sub

    <Fact()> Public Sub AddObjectPlacesRandomOrTypedTargetsAndGivesShipsAI()
        Using v As New Viewer()
            ' With control 26 checked the first added object uses AI and gets a random nonzero
            ' position whose PosY lies within twice its radius of 0.
            v.Check(26, True)
            v.Click(7)
            Dim first As nGE_Model = v.Objects()(0)
            Assert.True(first.UsesAI)
            Assert.NotEqual(Vector3.Empty, first.Position)
            Assert.InRange(first.PosY, -first.Radius * 2, first.Radius * 2)
            ' Typed X, Y, Z and rotation: abc for Y is expected to give 0, so the planet lands at
            ' 300, 0, -40 with 45 on its X rotation.
            v.Type(31, "300") : v.Type(32, "abc") : v.Type(33, "-40") : v.Type(36, "45")
            v.Pick(14, "Planets")
            Dim rotation As Vector3
            ' Rotation is captured in the same Invoke as the click, before any frame can alter it.
            Dim planet As nGE_Model = v.Run(Function()
                                                CType(v.Control(7), Button).PerformClick()
                                                rotation = v.Objects()(1).Rotation
                                                Return v.Objects()(1)
                                            End Function)
            Assert.Equal(New Vector3(300, 0, -40), planet.Position)
            Assert.Equal(45.0F, rotation.X)
            Assert.Equal(2000.0F, planet.Scale)
            Assert.False(planet.UsesAI)
            Assert.Same(first, v.Objects()(0))
            Assert.Equal(0, v.Field("intTarget"))
            v.Frames(5)
            Assert.NotEqual(0.0F, first.Speed)
            Assert.Equal(0.0F, planet.Speed)
        End Using
    End Sub

    <Fact()> Public Sub BrokenModelFileShowsItsMessageAndAddsTheTextMeshInItsPlace()
        ' A truncated text .x file in a new class folder gives the viewer a model that cannot
        ' load.
        Dim folder As String = Application.StartupPath & "/Gfx/Models/Federation/Bases/Wreck"
        Directory.CreateDirectory(folder)
        File.WriteAllText(folder & "/Wreck.x", "xof 0303txt 0032 Mesh Wreck { 4; -4;0.0;-4;,")
        Try
            Using v As New Viewer()
                Dim textMesh As Integer = CInt(v.Field("intPolyCount"))
                v.Pick(15, "Bases") : v.Pick(16, "Wreck")
                ' BeginInvoke, since the click does not return while the error box is open;
                ' CloseBox on this thread then dismisses it.
                v.Window.BeginInvoke(New Action(Sub() CType(v.Control(7), Button).PerformClick()))
                Viewer.CloseBox("Error Loading Model")
                v.Frames(3)
                Assert.Equal("Wreck", v.Objects()(0).Name)
                ' The text mesh takes the broken model's place, so the count doubles from the
                ' startup count.
                Assert.Equal(2 * textMesh, v.Field("intPolyCount"))
                Assert.Equal(0, v.Quit())
            End Using
        Finally
            ' The working directory is reset to the startup path before the folder is deleted, as
            ' Windows will not delete a process's current directory.
            Directory.SetCurrentDirectory(Application.StartupPath)
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact()> Public Sub CorruptNebulaShowsTheNebulasMessageAndTheViewerRunsOn()
        Dim bad As String = Application.StartupPath & "/Gfx/Environments/Nebulas/Bad.tga"
        File.WriteAllText(bad, "not an image")
        Try
            ' Closing starts before the viewer so the box is dismissed even if it appears during
            ' start-up; box.Wait then makes sure it was seen.
            Dim box As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() Viewer.CloseBox("Invaid Nebulas"))
            Using v As New Viewer()
                box.Wait()
                v.Pick(17, "Bad")
                v.Frames(3)
                Assert.Equal({0, 0, 0, 0, 0, 0}, nGE_MV.intNeb)
                Assert.Equal(0, v.Quit())
            End Using
        Finally
            File.Delete(bad)
        End Try
    End Sub

    <Fact()> Public Sub BackgroundListSwitchesAndTheFirstObjectRerollsIt()
        Using v As New Viewer()
            ' Each of the six nebula slots holds -1 at start, -2 after None and 0 after Nebula.
            Assert.Equal({-1, -1, -1, -1, -1, -1}, nGE_MV.intNeb)
            v.Pick(17, "None")
            Assert.Equal({-2, -2, -2, -2, -2, -2}, nGE_MV.intNeb)
            v.Pick(17, "Nebula")
            Assert.Equal({0, 0, 0, 0, 0, 0}, nGE_MV.intNeb)
            v.Frames(2)
            v.Pick(17, "None")
            ' With None picked, adding an object rerolls every slot to a value from -1 to
            ' intNebMax - 1.
            v.Click(7)
            Assert.All(nGE_MV.intNeb, Sub(n) Assert.InRange(n, -1, nGE_MV.intNebMax - 1))
            v.Frames(2)
        End Using
    End Sub

    <Fact()> Public Sub SlidersUpdateTheirLabelsAndTheModel()
        Using v As New Viewer()
            ' The bump label shows the slider value over ten with two decimals, so 15 becomes
            ' 1.50; the power and speed labels show the value as a percent.
            v.Slide(9, 15)
            Assert.Equal("Bump scale: 1.50", v.Control(10).Text)
            v.Slide(13, 40)
            Assert.Equal("Power Level: 40%", v.Control(12).Text)
            v.Slide(20, 50)
            Assert.Equal("Impulse Speed: 50%", v.Control(19).Text)
            v.Frames(2)
            Assert.Equal(50.0F, v.Model.Speed)
            Assert.Equal(40.0F, v.Model.Power)
        End Using
    End Sub

    <Fact()> Public Sub SpeedKeysMoveTheSliderAndTheModelAlongItsHeading()
        Using v As New Viewer()
            ' Each key sets the speed slider, its label and the model's speed to the mapped value
            ' at once; Oemtilde reaches -25, below the 0 set by Back.
            For Each k As KeyValuePair(Of Keys, Integer) In New Dictionary(Of Keys, Integer) From { _
                    {Keys.D1, 25}, {Keys.D2, 50}, {Keys.D3, 75}, {Keys.OemOpenBrackets, 33}, {Keys.OemCloseBrackets, 66}, _
                    {Keys.Back, 0}, {Keys.Oemtilde, -25}, {Keys.OemPipe, 100}, {Keys.D4, 100}}
                v.Key(k.Key)
                Assert.Equal(k.Value, CType(v.Control(20), TrackBar).Value)
                Assert.Equal(String.Format("Impulse Speed: {0}%", k.Value), v.Control(19).Text)
                Assert.Equal(CSng(k.Value), v.Model.Speed)
            Next
            Dim start As Vector3 = v.Model.Position
            ' At speed 100 over 40 frames the model must move more than 0.1 toward lower Z while X
            ' stays equal to three decimals.
            v.Frames(40)
            ' The model's forward axis is -Z.
            Assert.True(v.Model.PosZ < start.Z - 0.1)
            Assert.Equal(start.X, v.Model.PosX, 3)
        End Using
    End Sub

    <Fact()> Public Sub TurnKeysBankWithAutoRollAndNotWithout()
        Using v As New Viewer()
            v.Key(Keys.D, 30)
            Assert.True(v.Model.RotX > 0)
            Assert.True(v.Model.RotZ > 0)
            v.Frames(40)
            ' Once the key is released turning stops: yaw after 40 frames matches yaw 5 frames
            ' later to one decimal.
            Dim yaw As Single = v.Model.RotX
            v.Frames(5)
            Assert.Equal(yaw, v.Model.RotX, 1)
            v.Key(Keys.W, 10)
            Assert.True(v.Model.RotY > 0)
            ' Unchecking control 40 turns auto-roll off: roll is sampled after 40 frames, and
            ' turning with A then lowers yaw without changing roll.
            v.Check(40, False)
            v.Frames(40)
            Dim roll As Single = v.Model.RotZ
            v.Key(Keys.A, 30)
            Assert.True(v.Model.RotX < yaw)
            Assert.Equal(roll, v.Model.RotZ, 1)
        End Using
    End Sub

    <Fact()> Public Sub TargetKeysPickNextPreviousAndNearest()
        Using v As New Viewer()
            For Each x As String In {"900", "30", "500"}
                v.Type(31, x)
                v.Click(7)
            Next
            Dim order As New List(Of Integer)
            For Each k As Keys In {Keys.T, Keys.T, Keys.T, Keys.Y, Keys.U}
                v.Key(k)
                order.Add(CInt(v.Field("intTarget")))
            Next
            ' T steps forward from 0 and wraps (1, 2, 0), Y steps back to 2, and U picks 1, the
            ' object typed at X 30.
            Assert.Equal({1, 2, 0, 2, 1}, order)
        End Using
    End Sub

    <Fact()> Public Sub CameraModeKeySkipsTargetModesWithoutTargetAndPlacesTheEye()
        Using v As New Viewer()
            Dim cam As Microsoft.Samples.DirectX.UtilityToolkit.ModelViewerCamera = CType(v.Field("modelCamera"), Microsoft.Samples.DirectX.UtilityToolkit.ModelViewerCamera)
            Dim modes As New List(Of Integer)
            For i As Integer = 1 To 3
                v.Key(Keys.C)
                modes.Add(CInt(v.Field("intCameraView")))
            Next
            ' Without objects C cycles through three modes, 1, 2 and back to 0, skipping any that
            ' need a target.
            Assert.Equal({1, 2, 0}, modes)
            v.Key(Keys.C) : v.Key(Keys.C)
            v.Frames(2)
            Assert.Equal(v.Model.Position, cam.LookAtPoint)
            Assert.True(cam.EyeLocation.Y > v.Model.PosY)
            v.Type(31, "200")
            v.Click(7)
            ' With a target, from mode 2 C first looks at the object, then at the model again, and
            ' the third press returns to 0.
            v.Key(Keys.C)
            Assert.Equal(v.Objects()(0).Position, cam.LookAtPoint)
            v.Key(Keys.C)
            Assert.Equal(v.Model.Position, cam.LookAtPoint)
            v.Key(Keys.C)
            Assert.Equal(0, v.Field("intCameraView"))
        End Using
    End Sub

    <Fact()> Public Sub MouseOrbitsAndZoomsTheCameraAndTurnsTheLight()
        Using v As New Viewer()
            Dim cam As Microsoft.Samples.DirectX.UtilityToolkit.ModelViewerCamera = CType(v.Field("modelCamera"), Microsoft.Samples.DirectX.UtilityToolkit.ModelViewerCamera)
            Dim eye As Vector3 = cam.EyeLocation
            Dim distance As Single = Vector3.Length(eye - cam.LookAtPoint)
            ' Standard window messages: left button down (0x201) at 100,100, move (0x200) to
            ' 160,100 and up (0x202) orbit the eye while its distance stays equal to two decimals.
            v.Mouse(&H201, 100, 100) : v.Mouse(&H200, 160, 100) : v.Mouse(&H202, 160, 100)
            Assert.NotEqual(eye, cam.EyeLocation)
            Assert.Equal(distance, Vector3.Length(cam.EyeLocation - cam.LookAtPoint), 2)
            ' A wheel message (0x20A) with delta 120 in wParam's high word zooms in; after frames
            ' the distance is 0.9 of the old one.
            v.Mouse(&H20A, 100, 100, 120 << 16)
            v.Frames(2)
            Assert.Equal(distance * 0.9F, Vector3.Length(cam.EyeLocation - cam.LookAtPoint), 2)
            Dim light() As Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget = CType(v.Field("lightControl"), Microsoft.Samples.DirectX.UtilityToolkit.DirectionWidget())
            Dim dir As Vector3 = light(0).LightDirection
            ' A right-button drag (0x204, 0x200, 0x205) turns the first light's direction instead
            ' of the camera.
            v.Mouse(&H204, 100, 100) : v.Mouse(&H200, 140, 120) : v.Mouse(&H205, 140, 120)
            Assert.NotEqual(dir, light(0).LightDirection)
            v.Check(11, True)
            Dim lightPos As Vector4 = CType(v.Field("vLightPos"), Vector4)
            v.Frames(5)
            Assert.NotEqual(lightPos, CType(v.Field("vLightPos"), Vector4))
        End Using
    End Sub

    <Fact()> Public Sub FunctionKeysHelpNewSceneWireframeScreenshotShadersTextures()
        Using v As New Viewer()
            v.Key(Keys.F1)
            Assert.False(v.Control(17).Visible)
            v.Key(Keys.F1)
            Assert.True(v.Control(17).Visible)
            v.Key(Keys.F5)
            ' F5 builds a new scene whose main model is one of the two Ships entries, with 6
            ' polygons.
            Assert.Contains(v.Model.Name, {"Probe", "Scout"})
            Assert.Equal(6, v.Field("intPolyCount"))
            v.Key(Keys.F8)
            Assert.Equal(FillMode.WireFrame, v.Framework.Device.RenderState.FillMode)
            Dim shots As String() = {Application.StartupPath & "/Screenshot1.bmp", Application.StartupPath & "/Screenshot2.bmp"}
            ' The screenshot files are deleted first so their existence after two F10 presses
            ' proves those presses wrote them, numbered 1 and 2.
            Array.ForEach(shots, AddressOf File.Delete)
            v.Key(Keys.F10) : v.Key(Keys.F10)
            Assert.True(File.Exists(shots(0)) And File.Exists(shots(1)))
            Array.ForEach(shots, AddressOf File.Delete)
            Dim fx As Object = v.Field("fxModel")
            v.Key(Keys.F11)
            Assert.NotSame(fx, v.Field("fxModel"))
            v.Frames(10)
            ' After ten frames LoadTextures returns 0; after F12 is sent to View's own OnKeyDown
            ' with Nothing as sender, the second LoadTextures call returns 1.
            Assert.Equal(0, v.Run(Function() v.Model.LoadTextures(v.Framework.Device)))
            Assert.Equal(1, v.Run(Function()
                                      v.View.GetType().GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(v.View, New Object() {Nothing, New KeyEventArgs(Keys.F12)})
                                      v.Model.LoadTextures(v.Framework.Device)
                                      Return v.Model.LoadTextures(v.Framework.Device)
                                  End Function))
            Assert.Equal(0, v.Quit())
        End Using
    End Sub

    <Fact()> Public Sub FullscreenReferenceAndChangeDeviceButtons()
        Using v As New Viewer()
            v.Click(1)
            ' The first click makes the back buffer as wide as the primary screen, the second
            ' returns it to 1024.
            Assert.Equal(Screen.PrimaryScreen.Bounds.Width, v.Framework.BackBufferSurfaceDescription.Width)
            v.Click(1)
            Assert.Equal(1024, v.Framework.BackBufferSurfaceDescription.Width)
            ' BeginInvoke because the click shows a box titled with the viewer's name, which must
            ' be closed from this thread before the stats show the REF device.
            v.Window.BeginInvoke(New Action(Sub() CType(v.Control(3), Button).PerformClick()))
            Viewer.CloseBox("WellaRio-GE Model Viewer")
            Assert.StartsWith("REF", v.Framework.DeviceStats)
            v.Click(4)
            Assert.True(v.Framework.IsD3DSettingsDialogShowing)
            v.Click(4)
            Assert.False(v.Framework.IsD3DSettingsDialogShowing)
        End Using
    End Sub
End Class
