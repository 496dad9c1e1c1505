''' <summary>
''' A combo box that lists known color names and draws each entry with a swatch of its color. The
''' list is filled by reflection at construction, and the DrawItem handler draws each item. Choosing
''' an item sets Color from its name and paints the closed box in that color.
''' </summary>
Public Class cbxColor
    Inherits System.Windows.Forms.ComboBox
    Private _color As Color
    Public Sub New()
        MyBase.New()
        ' With owner drawing at a fixed height, Me_DrawItem draws every entry at 20 pixels.
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
        Me.ItemHeight = 20
        Me.CargarColores()
    End Sub
    Public Property Color As Color
        Get
            Return _color
        End Get
        Set(value As Color)
            _color = value
        End Set
    End Property
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
    End Sub

    Private Sub CargarColores()
        Dim t = GetType(Color)
        ' Each Color-typed property name taken here is a known color name, so Color.FromName can
        ' later turn the stored string back into its color.
        For Each p As System.Reflection.PropertyInfo In t.GetProperties
            If p.PropertyType Is GetType(Color) Then
                Me.Items.Add(p.Name)
            End If
        Next

        t = GetType(SystemColors)
        For Each p As System.Reflection.PropertyInfo In t.GetProperties
            If p.PropertyType Is GetType(Color) Then
                Me.Items.Add(p.Name)
            End If
        Next
    End Sub

    Private Sub Me_DrawItem(sender As Object, e As DrawItemEventArgs) Handles Me.DrawItem
        ' Index -1 arrives when there is no item to draw.
        If e.Index = -1 Then Exit Sub

        Dim mybrush As System.Drawing.Brush
        mybrush = New SolidBrush(Color.FromName(DirectCast(Me.Items(e.Index), String)))

        e.Graphics.DrawRectangle(Pens.Black, e.Bounds.Left + 2, e.Bounds.Top + 2, 30, e.Bounds.Height - 5)
        e.Graphics.FillRectangle(mybrush, e.Bounds.Left + 3, e.Bounds.Top + 3, 29, e.Bounds.Height - 6)
        mybrush.Dispose()
        e.Graphics.DrawString(DirectCast(Me.Items(e.Index), String), Me.Font, Brushes.Black, 35, e.Bounds.Top + 2)

    End Sub

    Private Sub cbxColor_SelectedIndexChanged(sender As Object, e As EventArgs) Handles Me.SelectedIndexChanged
        If Me.SelectedIndex = -1 Then
            ' With nothing selected, the color falls back to White.
            Me.Color = Color.White
        Else
            Me.Color = Color.FromName(Me.Items(Me.SelectedIndex))
        End If
        ' The closed box shows the choice as its background instead of its name; a see-through
        ' choice such as Transparent is shown opaque, as a combo box takes no transparent background.
        Me.BackColor = If(Me.Color.A = 255, Me.Color, Color.FromArgb(255, Me.Color))
        Me.Text = ""
    End Sub
End Class
