''' <summary>
''' A button that, when clicked, lets the user pick a color from a cbxColor list shown in a small
''' borderless modal form. The click handler builds that form, waits for it to close, copies the
''' list's Color back through the Color property and then raises ColorChanged.
''' </summary>
Public Class ColorPicker
    Inherits System.Windows.Forms.Button
    Private _color1 As Color
    Private _color2 As Color


    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    Public Sub _MeOnClick(sender As Object, e As EventArgs) Handles Me.Click
        Dim selectorColor As New Form
        selectorColor.StartPosition = FormStartPosition.CenterParent
        Dim screen_size As Size = Screen.PrimaryScreen.Bounds.Size
        Dim actualLeft As Integer = selectorColor.Left
        Dim actualTop As Integer = selectorColor.Top
        selectorColor.Size = New Size(100, 60)

        Dim _cbxColor As New cbxColor

        ' Default selection
        For Each element As String In _cbxColor.Items
            ' Preselects the entry whose name matches the current color, so a color with no
            ' matching known name leaves nothing selected and the list's Color at its default.
            If element = Me.Color.Name Then
                _cbxColor.SelectedText = element
                _cbxColor.Color = Me.Color
            End If
        Next

        selectorColor.Controls.Add(_cbxColor)
        _cbxColor.Dock = DockStyle.Fill
        selectorColor.ControlBox = False

        selectorColor.FormBorderStyle = FormBorderStyle.None

        Dim _closeBtn As New Button
        _closeBtn.Text = "Cambiar"
        _closeBtn.Dock = DockStyle.Bottom
        _closeBtn.Size = New Size(80, 30)
        ' The form has no control box or border, so this button is the only control given for
        ' closing it.
        AddHandler _closeBtn.Click, Sub()
                                        selectorColor.Close()
                                    End Sub

        selectorColor.Controls.Add(_closeBtn)

        selectorColor.ShowDialog()

        Me.Color = _cbxColor.Color
        selectorColor.Dispose()
        ' Raised after every close, even when the color did not change.
        RaiseEvent ColorChanged(Me, Nothing)
    End Sub

    Public Property TextDisplayed As String
    Public Event ColorChanged(sender As Object, e As EventArgs)

    Public Property Color As Color
        Get
            Return _color1
        End Get
        Set(value As Color)
            SetColor1(value)
        End Set
    End Property
    Public Property Color2 As Color
        Get
            Return _color2
        End Get
        Set(value As Color)
            SetColor2(value)
        End Set
    End Property
    Private Sub SetColor1(newColor As Color)

        ' Only an all-zero ARGB value, such as Color.Empty, is replaced by White; every other
        ' color, Transparent included, is stored as given.
        If Not newColor.ToArgb = Nothing Then
            Me._color1 = newColor
        Else
            Me._color1 = Color.White
        End If
    End Sub

    Private Sub SetControlColor(_color As Color, _control As Control)
    End Sub
    Private Sub SetColor2(newColor As Color)
        _color2 = newColor
    End Sub

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub
End Class
