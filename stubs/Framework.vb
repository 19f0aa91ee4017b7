' Stand-in for the DirectX SDK sample framework (Microsoft.Samples.DirectX.UtilityToolkit) on
' Windows Forms: a window, the main loop and the device events.
Imports System.Windows.Forms
Imports Microsoft.DirectX.Direct3D

Namespace Microsoft.Samples.DirectX.UtilityToolkit

    Public Interface IDeviceCreation
        Function IsDeviceAcceptable(ByVal caps As Caps, ByVal adapterFormat As Format, ByVal backBufferFormat As Format, ByVal windowed As Boolean) As Boolean
        Sub ModifyDeviceSettings(ByVal settings As DeviceSettings, ByVal caps As Caps)
    End Interface

    Public Interface IFrameworkCallback
        Sub OnFrameMove(ByVal device As Device, ByVal appTime As Double, ByVal elapsedTime As Single)
        Sub OnFrameRender(ByVal device As Device, ByVal appTime As Double, ByVal elapsedTime As Single)
    End Interface

    Public Class DeviceSettings
        Public AdapterOrdinal As Integer
        Public DeviceType As DeviceType = DeviceType.Hardware
        Public AdapterFormat As Format = Format.X8R8G8B8
        Public BehaviorFlags As CreateFlags = CreateFlags.HardwareVertexProcessing
        Public Windowed As Boolean = True
        Public BackBufferWidth, BackBufferHeight As Integer
    End Class

    Public Class DeviceEventArgs
        Inherits EventArgs
        Public ReadOnly Device As Device
        Public ReadOnly BackBufferDescription As SurfaceDescription
        Public Sub New(ByVal d As Device, ByVal desc As SurfaceDescription)
            Device = d : BackBufferDescription = desc
        End Sub
    End Class

    Public Delegate Sub DeviceEventHandler(ByVal sender As Object, ByVal e As DeviceEventArgs)
    Public Delegate Function WndProcCallback(ByVal hWnd As IntPtr, ByVal msg As NativeMethods.WindowMessage, ByVal wParam As IntPtr, _
                                             ByVal lParam As IntPtr, ByRef noFurtherProcessing As Boolean) As IntPtr

    Public NotInheritable Class NativeMethods
        Public Enum WindowMessage
            KeyDown = &H100
            KeyUp = &H101
            MouseMove = &H200
            LeftButtonDown = &H201
            LeftButtonUp = &H202
            RightButtonDown = &H204
            RightButtonUp = &H205
            MiddleButtonDown = &H207
            MiddleButtonUp = &H208
            MouseWheel = &H20A
        End Enum

        ''' <summary>The signed low and high words of a message parameter.</summary>
        Friend Shared Function LoWord(ByVal p As IntPtr) As Integer
            Dim v As Integer = CInt(p.ToInt64() And &HFFFF)
            Return If(v > 32767, v - 65536, v)
        End Function
        Friend Shared Function HiWord(ByVal p As IntPtr) As Integer
            Dim v As Integer = CInt((p.ToInt64() >> 16) And &HFFFF)
            Return If(v > 32767, v - 65536, v)
        End Function
    End Class

    Public Class Utility
        Public Shared Sub DisplaySwitchingToRefWarning(ByVal framework As Framework, ByVal title As String)
            MessageBox.Show("Switching to the reference device: a software device that draws everything the hardware can, very slowly.", _
                            title, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Sub
    End Class

    Public Class ResourceCache
        Private Shared ReadOnly instance As New ResourceCache()
        Private ReadOnly fonts As New Dictionary(Of Tuple(Of Device, String), Font)
        Public Shared Function GetGlobalInstance() As ResourceCache
            Return instance
        End Function
        Public Function CreateFont(ByVal d As Device, ByVal height As Integer, ByVal width As Integer, ByVal weight As FontWeight, ByVal mip As Integer, _
                ByVal italic As Boolean, ByVal charSet As CharacterSet, ByVal outputPrecision As Precision, ByVal quality As FontQuality, _
                ByVal pitch As PitchAndFamily, ByVal face As String) As Font
            Dim key As Tuple(Of Device, String) = Tuple.Create(d, String.Join("|", height, weight, italic, face))
            If Not fonts.ContainsKey(key) Then fonts(key) = New Font(d, height, width, weight, mip, italic, charSet, outputPrecision, quality, pitch, face)
            Return fonts(key)
        End Function
    End Class

    Friend Class FrameworkWindow
        Inherits Form
        Private ReadOnly fw As Framework

        Public Sub New(ByVal f As Framework)
            fw = f
            KeyPreview = True
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            Dim handled As Boolean
            If fw.WndProcFunction IsNot Nothing Then
                Try
                    fw.WndProcFunction(m.HWnd, CType(m.Msg, NativeMethods.WindowMessage), m.WParam, m.LParam, handled)
                Catch ex As Exception
                    fw.Fail(ex)
                End Try
            End If
            If Not handled Then MyBase.WndProc(m)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If fw.Device IsNot Nothing Then e.Graphics.DrawImageUnscaled(fw.Device.BackBuffer, 0, 0)
        End Sub

        ''' <summary>An edit box keeps the keys typed into it. Other controls leave the keys to
        ''' the viewer, and a list does not pick by the letters, digits and signs it leaves.</summary>
        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If TypeOf ActiveControl Is TextBox Then Return
            If TypeOf ActiveControl Is System.Windows.Forms.ComboBox AndAlso ((e.KeyCode >= Keys.D0 AndAlso e.KeyCode <= Keys.Z) OrElse e.KeyCode >= Keys.OemSemicolon) Then e.SuppressKeyPress = True
            Try
                MyBase.OnKeyDown(e)
            Catch ex As Exception
                fw.Fail(ex)
            End Try
        End Sub
        Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
            If TypeOf ActiveControl Is TextBox Then Return
            Try
                MyBase.OnKeyUp(e)
            Catch ex As Exception
                fw.Fail(ex)
            End Try
        End Sub
    End Class

    Public Class Framework
        Implements IDisposable
        Public Event Disposing As EventHandler
        Public Event DeviceLost As EventHandler
        Public Event DeviceCreated As DeviceEventHandler
        Public Event DeviceReset As DeviceEventHandler

        Friend WndProcFunction As WndProcCallback
        Friend ReadOnly Dialogs As New List(Of Dialog)
        Friend FrameNumber As Integer
        Private windowValue As FrameworkWindow
        Private deviceValue As Device
        Private settings As DeviceSettings
        Private caps As Caps
        Private creation As IDeviceCreation
        Private callback As IFrameworkCallback
        Private backBuffer As SurfaceDescription
        Private failure As Exception
        Private exitCodeValue As Integer
        Private clock As Diagnostics.Stopwatch
        Private lastTime, fpsStart As Double, fpsFrames As Integer, fps As Single
        Private windowedSize As Size
        Private settingsDialog As Form
        Private showCursor, clipCursor, parseCommandLine, handleHotkeys, showErrors As Boolean

        Public ReadOnly Property Device() As Device
            Get
                Return deviceValue
            End Get
        End Property
        Public ReadOnly Property Window() As Form
            Get
                Return windowValue
            End Get
        End Property
        Public ReadOnly Property BackBufferSurfaceDescription() As SurfaceDescription
            Get
                Return backBuffer
            End Get
        End Property
        Public ReadOnly Property ExitCode() As Integer
            Get
                Return exitCodeValue
            End Get
        End Property
        Public ReadOnly Property FrameStats() As String
            Get
                Return String.Format("{0:F2} fps ({1}x{2}), {3}", fps, backBuffer.Width, backBuffer.Height, backBuffer.Format)
            End Get
        End Property
        Public ReadOnly Property DeviceStats() As String
            Get
                Return String.Format("{0} ({1})", If(settings.DeviceType = DeviceType.Reference, "REF", "HAL"), settings.BehaviorFlags)
            End Get
        End Property
        Public ReadOnly Property IsD3DSettingsDialogShowing() As Boolean
            Get
                Return settingsDialog IsNot Nothing AndAlso settingsDialog.Visible
            End Get
        End Property

        Public Sub SetWndProcCallback(ByVal c As WndProcCallback)
            WndProcFunction = c
        End Sub
        Public Sub SetCallbackInterface(ByVal c As IFrameworkCallback)
            callback = c
        End Sub
        Public Sub SetCursorSettings(ByVal show As Boolean, ByVal clip As Boolean)
            showCursor = show : clipCursor = clip
        End Sub
        Public Sub Initialize(ByVal parseCmdLine As Boolean, ByVal hotkeys As Boolean, ByVal msgBoxOnError As Boolean)
            ' These values, like the cursor settings, are only stored. No command line is read, no
            ' hotkey is handled and errors show no message box, unlike in the real framework.
            parseCommandLine = parseCmdLine : handleHotkeys = hotkeys : showErrors = msgBoxOnError
        End Sub

        Public Sub CreateWindow(ByVal title As String)
            windowValue = New FrameworkWindow(Me) With {.Text = title, .ClientSize = New Size(640, 480)}
            For Each d As Dialog In Dialogs
                d.Attach()
            Next
        End Sub

        Public Sub CreateDevice(ByVal adapter As Integer, ByVal windowed As Boolean, ByVal width As Integer, ByVal height As Integer, ByVal c As IDeviceCreation)
            creation = c
            caps = New Caps() With {.AdapterOrdinal = adapter}
            ' Acceptability is asked once, with fixed caps and X8R8G8B8 for both formats, instead
            ' of for each adapter mode the real framework enumerates.
            If Not creation.IsDeviceAcceptable(caps, Format.X8R8G8B8, Format.X8R8G8B8, windowed) Then
                Throw New NotSupportedException("No device is acceptable to the application")
            End If
            settings = New DeviceSettings() With {.AdapterOrdinal = adapter, .Windowed = windowed, .BackBufferWidth = width, .BackBufferHeight = height}
            creation.ModifyDeviceSettings(settings, caps)
            If windowValue Is Nothing Then CreateWindow("Direct3D")
            windowValue.ClientSize = New Size(width, height)
            deviceValue = New Device(width, height, settings.DeviceType, settings.BehaviorFlags)
            backBuffer = New SurfaceDescription() With {.Width = width, .Height = height, .Format = settings.AdapterFormat}
            RaiseEvent DeviceCreated(Me, New DeviceEventArgs(deviceValue, backBuffer))
            RaiseEvent DeviceReset(Me, New DeviceEventArgs(deviceValue, backBuffer))
        End Sub

        Private Sub ResetDevice(ByVal size As Size)
            RaiseEvent DeviceLost(Me, EventArgs.Empty)
            settings.BackBufferWidth = size.Width : settings.BackBufferHeight = size.Height
            deviceValue.Resize(size.Width, size.Height)
            deviceValue.DeviceType = settings.DeviceType
            deviceValue.BehaviorFlags = settings.BehaviorFlags
            backBuffer.Width = size.Width : backBuffer.Height = size.Height
            RaiseEvent DeviceReset(Me, New DeviceEventArgs(deviceValue, backBuffer))
        End Sub

        Public Sub ToggleFullscreen()
            settings.Windowed = Not settings.Windowed
            If settings.Windowed Then
                windowValue.FormBorderStyle = FormBorderStyle.Sizable
                windowValue.ClientSize = windowedSize
            Else
                windowedSize = windowValue.ClientSize
                windowValue.FormBorderStyle = FormBorderStyle.None
                ' Fullscreen here only makes the window borderless and the size of the screen. The
                ' display mode is not changed.
                windowValue.Bounds = Screen.FromControl(windowValue).Bounds
            End If
            ResetDevice(windowValue.ClientSize)
        End Sub

        Public Sub ToggleReference()
            settings.DeviceType = If(settings.DeviceType = DeviceType.Hardware, DeviceType.Reference, DeviceType.Hardware)
            caps.DeviceType = settings.DeviceType
            creation.ModifyDeviceSettings(settings, caps)
            ' The same device is kept and resized, so DeviceCreated is not raised again, where the
            ' real framework builds a new device when the device type changes.
            ResetDevice(New Size(settings.BackBufferWidth, settings.BackBufferHeight))
        End Sub

        Public Sub ShowSettingsDialog(ByVal show As Boolean)
            If Not show Then
                If settingsDialog IsNot Nothing Then settingsDialog.Close()
                Return
            End If
            ' A read-only summary of the settings stands in for the real settings dialog, which
            ' lets them be changed.
            settingsDialog = New Form() With {.Text = "Direct3D Settings", .FormBorderStyle = FormBorderStyle.FixedToolWindow, .ClientSize = New Size(280, 110)}
            settingsDialog.Controls.Add(New Label() With {.Dock = DockStyle.Fill, .Text = String.Format( _
                "Adapter: {0}{6}Device type: {1}{6}Windowed: {2}{6}Back buffer: {3}x{4} {5}{6}Vertex processing: {7}", _
                settings.AdapterOrdinal, settings.DeviceType, settings.Windowed, settings.BackBufferWidth, settings.BackBufferHeight, _
                settings.AdapterFormat, Environment.NewLine, settings.BehaviorFlags)})
            settingsDialog.Show(windowValue)
        End Sub

        Friend Sub Fail(ByVal ex As Exception)
            If failure Is Nothing Then failure = ex : exitCodeValue = 1
            If windowValue IsNot Nothing Then windowValue.Close()
        End Sub

        ''' <summary>Shows the window and handles its messages until it is closed; each pass
        ''' moves and renders a frame, then paints the back buffer, so a message box shown from a
        ''' handler or a frame pauses the frames until it closes. An exception closes the window
        ''' and is thrown again here. The loop watches the window itself, as Mono drops the quit
        ''' message of Application.Run when the window's destruction is handled first.</summary>
        Public Sub MainLoop()
            ' A timer ticks in a modal box's own loop too, and notes the box.
            Dim boxShown As Boolean
            Dim watch As New Timer() With {.Interval = 50, .Enabled = True}
            AddHandler watch.Tick, Sub() boxShown = boxShown OrElse Application.OpenForms.Cast(Of Form)().Any(Function(f) f.Modal)
            clock = Diagnostics.Stopwatch.StartNew()
            windowValue.Show()
            Do
                Application.DoEvents()
                If Not windowValue.Created Then Exit Do
                ' Mono leaves the window without the keyboard once a modal box closes.
                If boxShown Then boxShown = False : windowValue.Focus()
                Frame()
                Threading.Thread.Sleep(Math.Max(1, 15 - CInt((clock.Elapsed.TotalSeconds - lastTime) * 1000)))
            Loop
            watch.Dispose()
            If failure IsNot Nothing Then Throw New InvalidOperationException(failure.Message, failure)
        End Sub

        Private Sub Frame()
            If deviceValue Is Nothing OrElse failure IsNot Nothing Then Return
            Try
                Dim t As Double = clock.Elapsed.TotalSeconds
                Dim dt As Single = CSng(t - lastTime)
                lastTime = t
                FrameNumber += 1 : fpsFrames += 1
                If t - fpsStart >= 1 Then
                    fps = CSng(fpsFrames / (t - fpsStart)) : fpsFrames = 0 : fpsStart = t
                End If
                callback.OnFrameMove(deviceValue, t, dt)
                callback.OnFrameRender(deviceValue, t, dt)
                For Each d As Dialog In Dialogs
                    d.EndFrame(FrameNumber)
                Next
                windowValue.Invalidate()
            Catch ex As Exception
                Fail(ex)
            End Try
        End Sub

        ''' <summary>Raises DeviceLost then Disposing for a created device, and closes the window.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If deviceValue IsNot Nothing Then
                RaiseEvent DeviceLost(Me, EventArgs.Empty)
                RaiseEvent Disposing(Me, EventArgs.Empty)
                deviceValue = Nothing
            End If
            If windowValue IsNot Nothing Then windowValue.Dispose()
        End Sub
    End Class
End Namespace
