' Keeps an object's placement in one Direct3D matrix whose rows act as a local frame: row 1 is the
' left axis, row 2 up, row 3 forward and row 4 the position. The move and set methods change only
' row 4, and the align methods overwrite the three axis rows. Pitch, yaw and roll blend one axis
' toward another by the cosine and sine of the angle, then rebuild a second axis by a cross
' product. The getters read these rows back, negating them for right, down and backward.
Option Explicit On
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Public Class nGE_MovableObject
    ''' <summary>
    ''' Every method below changes this in place; M11–M13 are left, M21–M23 up, M31–M33 forward and
    ''' M41–M43 the position.
    ''' </summary>
    Public pModelSpace As Matrix

    Public Function getTranslate() As Vector3
        getTranslate = New Vector3(pModelSpace.M41, pModelSpace.M42, pModelSpace.M43)
    End Function
    ''' <summary>
    ''' oVector is not normalised, so its length multiplies the step: (0,2,0) with distance 3 moves
    ''' the position 6 units along y.
    ''' </summary>
    Public Sub moveInVectorByDistance(ByVal oVector As Vector3, ByVal fDistance As Single)
        pModelSpace.M41 += oVector.X * fDistance
        pModelSpace.M42 += oVector.Y * fDistance
        pModelSpace.M43 += oVector.Z * fDistance
    End Sub
    ''' <summary>
    ''' Steps along the forward row; pitch and yaw leave that row at unit length, so fDistance is
    ''' then in world units.
    ''' </summary>
    Public Sub moveForwardByDistance(ByVal fDistance As Single)
        pModelSpace.M41 += pModelSpace.M31 * fDistance
        pModelSpace.M42 += pModelSpace.M32 * fDistance
        pModelSpace.M43 += pModelSpace.M33 * fDistance
    End Sub

    Public Sub setTranslateXYZ(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        pModelSpace.M41 = x
        pModelSpace.M42 = y
        pModelSpace.M43 = z
    End Sub
    Public Sub setTranslate(ByVal oPoint As Vector3)
        pModelSpace.M41 = oPoint.X
        pModelSpace.M42 = oPoint.Y
        pModelSpace.M43 = oPoint.Z
    End Sub

    ''' <summary>
    ''' Left is the normalised cross product of forward and up, negated; forward and up are stored
    ''' exactly as passed, so callers must normalise them if unit axes are needed.
    ''' </summary>
    Public Sub alignToVectors(ByVal oForward As Vector3, ByVal oUp As Vector3)
        Dim oLeftVector As Vector3

        oLeftVector = Vector3.Cross(oForward, oUp)
        oLeftVector.Normalize()
        oLeftVector.Scale(-1)

        pModelSpace.M11 = oLeftVector.X   'left vector
        pModelSpace.M12 = oLeftVector.Y
        pModelSpace.M13 = oLeftVector.Z

        pModelSpace.M21 = oUp.X   'up vector
        pModelSpace.M22 = oUp.Y
        pModelSpace.M23 = oUp.Z

        pModelSpace.M31 = oForward.X   'forward vector
        pModelSpace.M32 = oForward.Y
        pModelSpace.M33 = oForward.Z
    End Sub
    ''' <summary>
    ''' All three axes are written verbatim with no cross product or normalising.
    ''' </summary>
    Public Sub alignToVectors(ByVal oForward As Vector3, ByVal oUp As Vector3, ByVal oLeft As Vector3)
        pModelSpace.M11 = oLeft.X   'left vector
        pModelSpace.M12 = oLeft.Y
        pModelSpace.M13 = oLeft.Z

        pModelSpace.M21 = oUp.X   'up vector
        pModelSpace.M22 = oUp.Y
        pModelSpace.M23 = oUp.Z

        pModelSpace.M31 = oForward.X   'forward vector
        pModelSpace.M32 = oForward.Y
        pModelSpace.M33 = oForward.Z
    End Sub

    ''' <summary>
    ''' Forward becomes cos(−a)·forward + sin(−a)·up, with degrees converted by 0.0175 (close to
    ''' π/180). For a = 10 that is about 0.985·F − 0.174·U before normalising. Left is never
    ''' touched.
    ''' </summary>
    Public Sub pitch(ByVal fAngle As Double)
        Dim fC As Single

        fC = CSng(Math.Cos(-fAngle * 0.0175!)) 'should be negative for pitch
        pModelSpace.M31 *= fC
        pModelSpace.M32 *= fC
        pModelSpace.M33 *= fC
        fC = CSng(Math.Sin(-fAngle * 0.0175!))
        ' Up is overwritten by its scaled value before the add, which is why it must be rebuilt
        ' from forward and left below.
        pModelSpace.M21 *= fC
        pModelSpace.M22 *= fC
        pModelSpace.M23 *= fC
        pModelSpace.M31 += pModelSpace.M21
        pModelSpace.M32 += pModelSpace.M22
        pModelSpace.M33 += pModelSpace.M23

        ' A zero-length forward here would give NaN components, since Single division does not
        ' throw.
        fC = CSng(Math.Sqrt(pModelSpace.M31 * pModelSpace.M31 + pModelSpace.M32 * pModelSpace.M32 + pModelSpace.M33 * pModelSpace.M33))
        pModelSpace.M31 = pModelSpace.M31 / fC
        pModelSpace.M32 = pModelSpace.M32 / fC
        pModelSpace.M33 = pModelSpace.M33 / fC

        ' Up = forward × left, using the new forward, keeps up perpendicular to both after the
        ' blend.
        pModelSpace.M21 = pModelSpace.M32 * pModelSpace.M13 - pModelSpace.M33 * pModelSpace.M12
        pModelSpace.M22 = pModelSpace.M33 * pModelSpace.M11 - pModelSpace.M31 * pModelSpace.M13
        pModelSpace.M23 = pModelSpace.M31 * pModelSpace.M12 - pModelSpace.M32 * pModelSpace.M11
        fC = CSng(Math.Sqrt(pModelSpace.M21 * pModelSpace.M21 + pModelSpace.M22 * pModelSpace.M22 + pModelSpace.M23 * pModelSpace.M23))
        pModelSpace.M21 = pModelSpace.M21 / fC
        pModelSpace.M22 = pModelSpace.M22 / fC
        pModelSpace.M23 = pModelSpace.M23 / fC
    End Sub
    ''' <summary>
    ''' Forward becomes cos(a)·forward + sin(a)·left, then is normalised; up is not changed. For a =
    ''' 90, cos is about −0.004 and sin about 1.0, so forward ends almost on the old left.
    ''' </summary>
    Public Sub yaw(ByVal fAngle As Double)
        Dim fC As Single

        fC = CSng(Math.Cos(-fAngle * 0.0175!)) 'should be negative for yaw
        pModelSpace.M31 *= fC
        pModelSpace.M32 *= fC
        pModelSpace.M33 *= fC
        fC = CSng(Math.Sin(fAngle * 0.0175!))
        pModelSpace.M11 *= fC
        pModelSpace.M12 *= fC
        pModelSpace.M13 *= fC
        pModelSpace.M31 += pModelSpace.M11
        pModelSpace.M32 += pModelSpace.M12
        pModelSpace.M33 += pModelSpace.M13

        fC = CSng(Math.Sqrt(pModelSpace.M31 * pModelSpace.M31 + pModelSpace.M32 * pModelSpace.M32 + pModelSpace.M33 * pModelSpace.M33))
        pModelSpace.M31 = pModelSpace.M31 / fC
        pModelSpace.M32 = pModelSpace.M32 / fC
        pModelSpace.M33 = pModelSpace.M33 / fC

        ' Left = forward × up divided by minus its length, i.e. up × forward normalised, the same
        ' sign as the two-argument alignToVectors.
        pModelSpace.M11 = pModelSpace.M32 * pModelSpace.M23 - pModelSpace.M33 * pModelSpace.M22
        pModelSpace.M12 = pModelSpace.M33 * pModelSpace.M21 - pModelSpace.M31 * pModelSpace.M23
        pModelSpace.M13 = pModelSpace.M31 * pModelSpace.M22 - pModelSpace.M32 * pModelSpace.M21
        fC = CSng(Math.Sqrt(pModelSpace.M11 * pModelSpace.M11 + pModelSpace.M12 * pModelSpace.M12 + pModelSpace.M13 * pModelSpace.M13))
        pModelSpace.M11 = pModelSpace.M11 / (fC * -1)
        pModelSpace.M12 = pModelSpace.M12 / (fC * -1)
        pModelSpace.M13 = pModelSpace.M13 / (fC * -1)
    End Sub
    ''' <summary>
    ''' Left becomes cos(a)·left + sin(a)·up and up is rebuilt from forward and the new left;
    ''' forward stays fixed, so it is the roll axis.
    ''' </summary>
    Public Sub roll(ByVal fAngle As Double)
        Dim fC As Single

        fC = CSng(Math.Cos(fAngle * 0.0175!))
        pModelSpace.M11 *= fC
        pModelSpace.M12 *= fC
        pModelSpace.M13 *= fC
        fC = CSng(Math.Sin(fAngle * 0.0175!))
        pModelSpace.M21 *= fC
        pModelSpace.M22 *= fC
        pModelSpace.M23 *= fC
        pModelSpace.M11 += pModelSpace.M21
        pModelSpace.M12 += pModelSpace.M22
        pModelSpace.M13 += pModelSpace.M23

        pModelSpace.M21 = pModelSpace.M32 * pModelSpace.M13 - pModelSpace.M33 * pModelSpace.M12
        pModelSpace.M22 = pModelSpace.M33 * pModelSpace.M11 - pModelSpace.M31 * pModelSpace.M13
        pModelSpace.M23 = pModelSpace.M31 * pModelSpace.M12 - pModelSpace.M32 * pModelSpace.M11
        fC = CSng(Math.Sqrt(pModelSpace.M21 * pModelSpace.M21 + pModelSpace.M22 * pModelSpace.M22 + pModelSpace.M23 * pModelSpace.M23))
        pModelSpace.M21 = pModelSpace.M21 / fC
        pModelSpace.M22 = pModelSpace.M22 / fC
        pModelSpace.M23 = pModelSpace.M23 / fC
    End Sub

    ''' <summary>
    ''' Right, down and backward are the stored rows negated, so they share those rows' lengths.
    ''' </summary>
    Public Function getWorldRight() As Vector3
        getWorldRight = getWorldLeft()
        getWorldRight.Scale(-1)
    End Function
    Public Function getWorldLeft() As Vector3
        getWorldLeft = New Vector3(pModelSpace.M11, pModelSpace.M12, pModelSpace.M13)
    End Function
    Public Function getWorldUp() As Vector3
        getWorldUp = New Vector3(pModelSpace.M21, pModelSpace.M22, pModelSpace.M23)
    End Function
    Public Function getWorldDown() As Vector3
        getWorldDown = getWorldUp()
        getWorldDown.Scale(-1)
    End Function
    Public Function getWorldForward() As Vector3
        getWorldForward = New Vector3(pModelSpace.M31, pModelSpace.M32, pModelSpace.M33)
    End Function
    Public Function getWorldBackward() As Vector3
        getWorldBackward = getWorldForward()
        getWorldBackward.Scale(-1)
    End Function
End Class
