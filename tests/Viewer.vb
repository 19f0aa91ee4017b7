Imports System.Reflection
Imports System.Threading
Imports nGE_mview

''' <summary>Starts the viewer as its user does, through nGE_MV.Main on an STA thread of its
''' own, and drives it through its window: clicks, picks, typing, keys and mouse messages.</summary>
Public Class Viewer
    Implements IDisposable
    ''' <summary>
    ''' Instance members of any visibility; Get, Key, Mouse and Quit all look members up with it, so
    ''' private viewer state and protected window handlers are reachable.
    ''' </summary>
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Private ReadOnly runner As Thread
    ''' <summary>
    ''' Stays -1 until nGE_MV.Main returns on the runner thread.
    ''' </summary>
    Public ExitCode As Integer = -1
    Public Window As Form
    Public ReadOnly Framework As Microsoft.Samples.DirectX.UtilityToolkit.Framework
    Public ReadOnly View As nGE_MV

    ''' <summary>
    ''' Returns only after the window exists and more than two frames have been counted; each wait
    ''' gives up with TimeoutException after 30 seconds.
    ''' </summary>
    Public Sub New()
        runner = New Thread(Sub() ExitCode = nGE_MV.Main())
        runner.SetApartmentState(ApartmentState.STA)
        runner.Start()
        WaitFor(Function()
                    ' The viewer's window is recognized as the open form whose type has a field
                    ' named fw, not by its title.
                    Window = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().GetField("fw", Any) IsNot Nothing)
                    Return Window IsNot Nothing
                End Function)
        Framework = CType([Get](Window, "fw"), Microsoft.Samples.DirectX.UtilityToolkit.Framework)
        ' Waiting for both the callback and more than two frames means View below is read only
        ' once rendering is under way.
        WaitFor(Function() [Get](Framework, "callback") IsNot Nothing AndAlso CInt([Get](Framework, "FrameNumber")) > 2)
        View = CType([Get](Framework, "callback"), nGE_MV)
    End Sub

    ''' <summary>
    ''' Reads a field by reflection on the object's runtime type; when no such field is found
    ''' GetField returns Nothing and GetValue fails.
    ''' </summary>
    Public Shared Function [Get](ByVal o As Object, ByVal name As String) As Object
        Return o.GetType().GetField(name, Any).GetValue(o)
    End Function
    ''' <summary>
    ''' Polls every 20 ms for up to 30 seconds; only InvalidOperationException is swallowed, so any
    ''' other exception from the condition ends the wait at once.
    ''' </summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Date.Now.AddSeconds(30)
        Do
            Try
                If condition() Then Return
            Catch ex As InvalidOperationException
                ' The viewer's thread changed the list of forms during the look: look again.
            End Try
            If Date.Now > until Then Throw New TimeoutException()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>Waits for the message box with that title, closes it, and waits until it is gone.</summary>
    Public Shared Sub CloseBox(ByVal title As String)
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = title AndAlso f.Visible)
                    Return box IsNot Nothing
                End Function)
        ' BeginInvoke posts Close to the box's own thread without waiting, so this thread is not
        ' blocked by the call showing the box; the next wait confirms the form left OpenForms.
        box.BeginInvoke(New Action(AddressOf box.Close))
        WaitFor(Function() Not Application.OpenForms.Cast(Of Form)().Contains(box))
    End Sub

    Public Function Run(Of T)(ByVal f As Func(Of T)) As T
        ' Invoke runs the function on the window's thread and blocks until it returns, so reads
        ' and changes never overlap that thread's own work.
        Return CType(Window.Invoke(f), T)
    End Function
    Public Sub Run(ByVal a As Action)
        Window.Invoke(a)
    End Sub
    ''' <summary>A field of the viewer, read between frames.</summary>
    Public Function Field(ByVal name As String) As Object
        Return Run(Function() [Get](View, name))
    End Function
    Public ReadOnly Property Model() As nGE_Model
        Get
            Return CType(Field("mModel"), nGE_Model)
        End Get
    End Property
    Public Function Objects() As nGE_Model()
        Return CType(Field("mObject"), nGE_Model())
    End Function
    Public Sub Frames(ByVal n As Integer)
        ' The target is relative to the count at the call: at FrameNumber 10, Frames(3) waits
        ' until it reaches 13.
        Dim target As Integer = CInt([Get](Framework, "FrameNumber")) + n
        WaitFor(Function() CInt([Get](Framework, "FrameNumber")) >= target)
    End Sub

    Public Function Control(ByVal id As Integer) As Control
        ' Only direct children of the window are searched and Tag must hold an Integer equal to
        ' id; First throws when none matches.
        Return Run(Function() Window.Controls.Cast(Of Control)().First(Function(c) Equals(c.Tag, id)))
    End Function
    Public Sub Click(ByVal id As Integer)
        Run(Sub() CType(Control(id), Button).PerformClick())
    End Sub
    Public Sub Pick(ByVal id As Integer, ByVal text As String)
        Run(Sub()
                Dim box As ComboBox = CType(Control(id), ComboBox)
                ' IndexOf gives -1 for text not in the list, which clears the selection instead of
                ' failing.
                box.SelectedIndex = box.Items.IndexOf(text)
            End Sub)
    End Sub
    Public Function Items(ByVal id As Integer) As String()
        Return Run(Function() CType(Control(id), ComboBox).Items.Cast(Of String)().OrderBy(Function(s) s).ToArray())
    End Function
    Public Sub Type(ByVal id As Integer, ByVal text As String)
        Run(Sub() Control(id).Text = text)
    End Sub
    Public Sub Check(ByVal id As Integer, ByVal value As Boolean)
        Run(Sub() CType(Control(id), CheckBox).Checked = value)
    End Sub
    Public Sub Slide(ByVal id As Integer, ByVal value As Integer)
        Run(Sub() CType(Control(id), TrackBar).Value = value)
    End Sub

    ''' <summary>Presses a key, holds it for the given frames, and releases it.</summary>
    Public Sub Key(ByVal k As Keys, Optional ByVal held As Integer = 0)
        Run(Sub() Window.GetType().GetMethod("OnKeyDown", Any).Invoke(Window, New Object() {New KeyEventArgs(k)}))
        ' held + 1 frames pass between press and release, so even held = 0 lets one frame see the
        ' key down.
        Frames(held + 1)
        Run(Sub() Window.GetType().GetMethod("OnKeyUp", Any).Invoke(Window, New Object() {New KeyEventArgs(k)}))
    End Sub
    ''' <summary>Hands a window message (x and y in lParam) to the window's WndProc.</summary>
    Public Sub Mouse(ByVal msg As Integer, ByVal x As Integer, ByVal y As Integer, Optional ByVal wParam As Integer = 0)
        ' lParam packs y in the high 16 bits and x in the low: x = 160, y = 100 gives 100 * 65536
        ' + 160 = 6553760.
        Run(Sub() Window.GetType().GetMethod("WndProc", Any).Invoke(Window, New Object() {Message.Create(Window.Handle, msg, New IntPtr(wParam), New IntPtr(y << 16 Or x))}))
    End Sub

    ''' <summary>Ctrl-Q, then the value Main returns.</summary>
    Public Function Quit() As Integer
        Run(Sub() Window.GetType().GetMethod("OnKeyDown", Any).Invoke(Window, New Object() {New KeyEventArgs(Keys.Control Or Keys.Q)}))
        runner.Join(30000)
        Return ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The close is posted only while the runner lives; a viewer still running after 30 seconds
        ' fails the test with TimeoutException.
        If runner.IsAlive Then Window.BeginInvoke(New Action(AddressOf Window.Close))
        If Not runner.Join(30000) Then Throw New TimeoutException("The viewer did not end")
    End Sub
End Class
