' Stand-in for the sample framework's dialogs (Microsoft.Samples.DirectX.UtilityToolkit): each
' control is a real Windows Forms control on the framework's window, shown while the dialog is
' rendered each frame.
Imports System.Windows.Forms

Namespace Microsoft.Samples.DirectX.UtilityToolkit

    Public MustInherit Class DialogControl
        Friend Control As Control
        Friend Offset As Point
        Friend Owner As Framework
        Protected Quiet As Boolean

        ''' <summary>Raises an event of the control; an exception in a handler ends the main loop.</summary>
        Protected Sub Fire(ByVal raise As Action)
            If Quiet Then Return
            Try
                raise()
            Catch ex As Exception
                Owner.Fail(ex)
            End Try
        End Sub
        ''' <summary>Changes the control from code without raising its event.</summary>
        Protected Sub Quietly(ByVal change As Action)
            Quiet = True
            Try
                change()
            Finally
                Quiet = False
            End Try
        End Sub
    End Class

    Public Class Button
        Inherits DialogControl
        Public Event Click As EventHandler
        Friend Sub New(ByVal text As String)
            Control = New System.Windows.Forms.Button() With {.Text = text}
            AddHandler Control.Click, Sub(s, e) Fire(Sub() RaiseEvent Click(Me, EventArgs.Empty))
        End Sub
    End Class

    Public Class Checkbox
        Inherits DialogControl
        Public Event Changed As EventHandler
        Private ReadOnly box As System.Windows.Forms.CheckBox
        Friend Sub New(ByVal text As String, ByVal isChecked As Boolean)
            box = New System.Windows.Forms.CheckBox() With {.Text = text, .Checked = isChecked, .ForeColor = Color.White, .BackColor = Color.Transparent}
            Control = box
            AddHandler box.CheckedChanged, Sub(s, e) Fire(Sub() RaiseEvent Changed(Me, EventArgs.Empty))
        End Sub
        Public Property IsChecked() As Boolean
            Get
                Return box.Checked
            End Get
            Set(ByVal value As Boolean)
                Quietly(Sub() box.Checked = value)
            End Set
        End Property
    End Class

    Public Class Slider
        Inherits DialogControl
        Public Event ValueChanged As EventHandler
        Private ReadOnly bar As TrackBar
        Friend Sub New(ByVal min As Integer, ByVal max As Integer, ByVal value As Integer)
            bar = New TrackBar() With {.Minimum = min, .Maximum = max, .Value = value, .TickStyle = TickStyle.None, .AutoSize = False}
            Control = bar
            AddHandler bar.ValueChanged, Sub(s, e) Fire(Sub() RaiseEvent ValueChanged(Me, EventArgs.Empty))
        End Sub
        Public Property Value() As Integer
            Get
                Return bar.Value
            End Get
            Set(ByVal v As Integer)
                Quietly(Sub() bar.Value = Math.Max(bar.Minimum, Math.Min(bar.Maximum, v)))
            End Set
        End Property
    End Class

    Public Class StaticText
        Inherits DialogControl
        Friend Sub New(ByVal text As String)
            Control = New Label() With {.Text = text, .ForeColor = Color.White, .BackColor = Color.Transparent}
        End Sub
        Public Sub SetText(ByVal text As String)
            Control.Text = text
        End Sub
    End Class

    Public Class EditBox
        Inherits DialogControl
        Public Event Changed As EventHandler
        Friend Sub New(ByVal text As String)
            Control = New TextBox() With {.Text = text}
            AddHandler Control.TextChanged, Sub(s, e) Fire(Sub() RaiseEvent Changed(Me, EventArgs.Empty))
        End Sub
        Public Property Text() As String
            Get
                Return Control.Text
            End Get
            Set(ByVal value As String)
                Quietly(Sub() Control.Text = value)
            End Set
        End Property
    End Class

    Public Class ComboBoxItem
        Public ItemText As String
        Public ItemData As Object
    End Class

    ''' <summary>Its Changed event fires only on the user's pick, not on AddItem, Clear or
    ''' SetSelected.</summary>
    Public Class ComboBox
        Inherits DialogControl
        Public Event Changed As EventHandler
        Private ReadOnly box As System.Windows.Forms.ComboBox
        Private ReadOnly items As New List(Of ComboBoxItem)
        Friend Sub New()
            box = New System.Windows.Forms.ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList}
            Control = box
            AddHandler box.SelectedIndexChanged, Sub(s, e) Fire(Sub() RaiseEvent Changed(Me, EventArgs.Empty))
        End Sub
        Public Sub AddItem(ByVal text As String, ByVal data As Object)
            items.Add(New ComboBoxItem() With {.ItemText = text, .ItemData = data})
            Quietly(Sub()
                        box.Items.Add(text)
                        If box.Items.Count = 1 Then box.SelectedIndex = 0
                    End Sub)
        End Sub
        Public Sub Clear()
            items.Clear()
            Quietly(Sub() box.Items.Clear())
        End Sub
        Public ReadOnly Property NumberItems() As Integer
            Get
                Return items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As ComboBoxItem
            Get
                Return items(index)
            End Get
        End Property
        Public Function GetSelectedItem() As ComboBoxItem
            If box.SelectedIndex < 0 Then Return Nothing
            Return items(box.SelectedIndex)
        End Function
        Public Sub SetSelected(ByVal index As Integer)
            Quietly(Sub() box.SelectedIndex = index)
        End Sub
    End Class

    Public Class Dialog
        Private ReadOnly fw As Framework
        Private ReadOnly controls As New Dictionary(Of Integer, DialogControl)
        Private location, size As Point
        Private renderedFrame As Integer = -1

        Public Sub New(ByVal f As Framework)
            fw = f
            fw.Dialogs.Add(Me)
        End Sub

        ''' <summary>Puts the controls on the framework's window once it exists.</summary>
        Friend Sub Attach()
            If fw.Window Is Nothing Then Return
            For Each c As DialogControl In controls.Values
                If c.Control.Parent Is Nothing Then
                    c.Control.Visible = False
                    fw.Window.Controls.Add(c.Control)
                End If
                c.Control.Location = New Point(location.X + c.Offset.X, location.Y + c.Offset.Y)
            Next
        End Sub

        Friend Sub EndFrame(ByVal frame As Integer)
            If renderedFrame = frame Then Return
            For Each c As DialogControl In controls.Values
                c.Control.Visible = False
            Next
        End Sub

        Public Sub SetLocation(ByVal x As Integer, ByVal y As Integer)
            location = New Point(x, y)
            Attach()
        End Sub
        Public Sub SetSize(ByVal width As Integer, ByVal height As Integer)
            size = New Point(width, height)
        End Sub
        ''' <summary>
        ''' In this stub, rendering only makes the Windows Forms controls visible and records the
        ''' frame number; EndFrame hides them on any frame where OnRender was not called. The sample
        ''' framework's dialog instead draws each control itself with its sprite and font.
        ''' </summary>
        Public Sub OnRender(ByVal elapsedTime As Single)
            renderedFrame = fw.FrameNumber
            For Each c As DialogControl In controls.Values
                c.Control.Visible = True
            Next
        End Sub
        ''' <summary>
        ''' This stub always returns False, because the Windows Forms controls take their own mouse
        ''' and keyboard input. The sample framework's dialog handles those messages for its
        ''' controls and returns True for the ones it consumes.
        ''' </summary>
        Public Function MessageProc(ByVal hWnd As IntPtr, ByVal msg As NativeMethods.WindowMessage, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean
            Return False
        End Function

        Private Function Add(Of T As DialogControl)(ByVal id As Integer, ByVal c As T, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As T
            c.Owner = fw
            c.Offset = New Point(x, y)
            c.Control.Size = New Size(w, h)
            c.Control.Tag = id
            controls(id) = c
            Attach()
            Return c
        End Function

        Public Function AddButton(ByVal id As Integer, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Button
            Return Add(id, New Button(text), x, y, w, h)
        End Function
        Public Function AddCheckBox(ByVal id As Integer, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal isChecked As Boolean) As Checkbox
            Return Add(id, New Checkbox(text, isChecked), x, y, w, h)
        End Function
        Public Function AddSlider(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal min As Integer, ByVal max As Integer, ByVal value As Integer) As Slider
            Return Add(id, New Slider(min, max, value), x, y, w, h)
        End Function
        Public Function AddStatic(ByVal id As Integer, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As StaticText
            Return Add(id, New StaticText(text), x, y, w, h)
        End Function
        Public Function AddEditBox(ByVal id As Integer, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As EditBox
            Return Add(id, New EditBox(text), x, y, w, h)
        End Function
        Public Function AddComboBox(ByVal id As Integer, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As ComboBox
            Return Add(id, New ComboBox(), x, y, w, h)
        End Function

        Public Function GetComboBox(ByVal id As Integer) As ComboBox
            Return CType(controls(id), ComboBox)
        End Function
        Public Function GetSlider(ByVal id As Integer) As Slider
            Return CType(controls(id), Slider)
        End Function
        Public Function GetStaticText(ByVal id As Integer) As StaticText
            Return CType(controls(id), StaticText)
        End Function
    End Class
End Namespace
