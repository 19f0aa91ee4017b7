' Stand-in for the sample framework's camera, light direction widget and text helper
' (Microsoft.Samples.DirectX.UtilityToolkit).
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.Samples.DirectX.UtilityToolkit.NativeMethods

Namespace Microsoft.Samples.DirectX.UtilityToolkit

    ''' <summary>Orbits the eye round the look-at point while the rotate-camera button drags;
    ''' the wheel zooms within the radius limits. Masks: 1 left, 2 middle, 4 right, 8 wheel.</summary>
    Public Class ModelViewerCamera
        Private eye As New Vector3(0, 0, -5), lookAt As Vector3
        Private radius As Single = 5, minRadius As Single = 1, maxRadius As Single = Single.MaxValue
        Private view As Matrix = Matrix.Identity, proj As Matrix = Matrix.Identity
        Private rotateModelMask As Integer = 1, zoomMask As Integer = 8, rotateCameraMask As Integer = 4
        Private width, height, dragButton, wheel As Integer
        Private last As Point

        Public Sub SetViewParameters(ByVal eyePt As Vector3, ByVal lookAtPt As Vector3)
            eye = eyePt : lookAt = lookAtPt
            radius = Vector3.Length(eye - lookAt)
            view = Matrix.LookAtLH(eye, lookAt, New Vector3(0, 1, 0))
        End Sub
        Public Sub SetRadius(ByVal defaultRadius As Single, ByVal min As Single, ByVal max As Single)
            minRadius = min : maxRadius = max
            SetDistance(defaultRadius)
        End Sub
        Private Sub SetDistance(ByVal r As Single)
            radius = Math.Max(minRadius, Math.Min(maxRadius, r))
            eye = lookAt + Vector3.Multiply(Vector3.Normalize(eye - lookAt), radius)
            view = Matrix.LookAtLH(eye, lookAt, New Vector3(0, 1, 0))
        End Sub
        Public Sub SetProjectionParameters(ByVal fov As Single, ByVal aspect As Single, ByVal near As Single, ByVal far As Single)
            proj = Matrix.PerspectiveFovLH(fov, aspect, near, far)
        End Sub
        Public Sub SetWindow(ByVal w As Integer, ByVal h As Integer)
            width = w : height = h
        End Sub
        ''' <summary>
        ''' The rotate-model mask is stored, but nothing in this stub reads it, so no mouse button
        ''' turns the model. In the sample framework, the camera rotates the model's world matrix
        ''' while that button drags.
        ''' </summary>
        Public Sub SetButtonMasks(ByVal rotateModel As Integer, ByVal zoom As Integer, ByVal rotateCamera As Integer)
            rotateModelMask = rotateModel : zoomMask = zoom : rotateCameraMask = rotateCamera
        End Sub

        Friend Shared Function ButtonOf(ByVal msg As WindowMessage) As Integer
            Select Case msg
                Case WindowMessage.LeftButtonDown, WindowMessage.LeftButtonUp : Return 1
                Case WindowMessage.MiddleButtonDown, WindowMessage.MiddleButtonUp : Return 2
                Case WindowMessage.RightButtonDown, WindowMessage.RightButtonUp : Return 4
            End Select
            Return 0
        End Function

        ''' <summary>Turns v about the unit axis k by angle a (radians).</summary>
        Friend Shared Function Turn(ByVal v As Vector3, ByVal k As Vector3, ByVal a As Single) As Vector3
            Dim c As Single = CSng(Math.Cos(a)), s As Single = CSng(Math.Sin(a))
            Return Vector3.Multiply(v, c) + Vector3.Multiply(Vector3.Cross(k, v), s) + Vector3.Multiply(k, Vector3.Dot(k, v) * (1 - c))
        End Function

        Public Function HandleMessages(ByVal hWnd As IntPtr, ByVal msg As WindowMessage, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
            Select Case msg
                Case WindowMessage.LeftButtonDown, WindowMessage.MiddleButtonDown, WindowMessage.RightButtonDown
                    If (rotateCameraMask And ButtonOf(msg)) = 0 Then Return False
                    dragButton = ButtonOf(msg)
                    last = New Point(LoWord(lParam), HiWord(lParam))
                Case WindowMessage.LeftButtonUp, WindowMessage.MiddleButtonUp, WindowMessage.RightButtonUp
                    If ButtonOf(msg) <> dragButton Then Return False
                    dragButton = 0
                Case WindowMessage.MouseMove
                    If dragButton = 0 Then Return False
                    Dim p As New Point(LoWord(lParam), HiWord(lParam))
                    Dim offset As Vector3 = Turn(eye - lookAt, New Vector3(0, 1, 0), (p.X - last.X) * 0.01F)
                    Dim turned As Vector3 = Turn(offset, Vector3.Normalize(Vector3.Cross(New Vector3(0, 1, 0), offset)), (p.Y - last.Y) * 0.01F)
                    If Math.Abs(Vector3.Normalize(turned).Y) < 0.99F Then offset = turned
                    eye = lookAt + offset
                    last = p
                Case WindowMessage.MouseWheel
                    If (zoomMask And 8) = 0 Then Return False
                    wheel += HiWord(wParam)
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Public Sub FrameMove(ByVal elapsedTime As Single)
            If wheel <> 0 Then SetDistance(radius - wheel * radius * 0.1F / 120)
            wheel = 0
            view = Matrix.LookAtLH(eye, lookAt, New Vector3(0, 1, 0))
        End Sub

        Public ReadOnly Property ViewMatrix() As Matrix
            Get
                Return view
            End Get
        End Property
        Public ReadOnly Property ProjectionMatrix() As Matrix
            Get
                Return proj
            End Get
        End Property
        Public ReadOnly Property EyeLocation() As Vector3
            Get
                Return eye
            End Get
        End Property
        Public ReadOnly Property LookAtPoint() As Vector3
            Get
                Return lookAt
            End Get
        End Property
    End Class

    ''' <summary>A light direction that a right-button drag turns.</summary>
    Public Class DirectionWidget
        Public LightDirection As New Vector3(0, 0, -1)
        Public Radius As Single = 1
        Private width, height As Integer
        Private dragging As Boolean, last As Point
        Private Shared device As Device

        Public Shared Sub OnCreateDevice(ByVal d As Device)
            device = d
        End Sub
        Public Shared Sub OnLostDevice()
        End Sub
        Public Shared Sub OnDestroyDevice()
            device = Nothing
        End Sub
        Public Sub OnResetDevice(ByVal desc As SurfaceDescription)
            width = desc.Width : height = desc.Height
        End Sub

        Public Function HandleMessages(ByVal hWnd As IntPtr, ByVal msg As WindowMessage, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
            Select Case msg
                Case WindowMessage.RightButtonDown
                    dragging = True
                    last = New Point(LoWord(lParam), HiWord(lParam))
                Case WindowMessage.RightButtonUp
                    dragging = False
                Case WindowMessage.MouseMove
                    If Not dragging Then Return False
                    Dim p As New Point(LoWord(lParam), HiWord(lParam))
                    Dim d As Vector3 = ModelViewerCamera.Turn(LightDirection, New Vector3(0, 1, 0), (p.X - last.X) * 0.01F)
                    d = ModelViewerCamera.Turn(d, New Vector3(1, 0, 0), (p.Y - last.Y) * 0.01F)
                    LightDirection = Vector3.Normalize(d)
                    last = p
                Case Else
                    Return False
            End Select
            Return True
        End Function
    End Class

    Public Class TextHelper
        Private ReadOnly font As Font, sprite As Sprite, lineHeight As Integer
        Private x, y As Integer, color As Color = Color.White

        Public Sub New(ByVal f As Font, ByVal s As Sprite, ByVal line As Integer)
            font = f : sprite = s : lineHeight = line
        End Sub
        ''' <summary>
        ''' Begin and End do nothing in this stub, and DrawTextLine draws straight through the font
        ''' and sprite it was given. In the sample framework, Begin starts the sprite batch and End
        ''' flushes it.
        ''' </summary>
        Public Sub Begin()
        End Sub
        Public Sub [End]()
        End Sub
        Public Sub SetInsertionPoint(ByVal px As Integer, ByVal py As Integer)
            x = px : y = py
        End Sub
        Public Sub SetForegroundColor(ByVal argb As Integer)
            color = Color.FromArgb(argb)
        End Sub
        Public Sub SetForegroundColor(ByVal c As Color)
            color = c
        End Sub
        Public Sub DrawTextLine(ByVal text As String)
            font.DrawText(sprite, text, x, y, color)
            y += lineHeight
        End Sub
    End Class
End Namespace
