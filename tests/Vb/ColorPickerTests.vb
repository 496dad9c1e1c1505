Imports ColorPickerNORRITRO

''' <summary>
''' Tests the ColorPicker button and its cbxColor colour list. Elegir drives the picker's popup: a
''' Windows Forms timer is started before the click, ticks on the same message loop the popup runs,
''' finds the form holding a cbxColor, records its starting text, runs the caller's choice and
''' presses "Cambiar". The tests rely on PerformClick returning only after the popup has closed,
''' since the recorded text is read right after it. Dibujable makes the list's protected OnDrawItem
''' callable so a single entry can be painted onto a bitmap and its pixels checked.
''' </summary>
Public Class ColorPickerTests

    ''' <summary>Exposes the combo's own drawing, as the list calls it for each entry.</summary>
    Private Class Dibujable
        Inherits cbxColor
        ''' <summary>
        ''' OnDrawItem is protected, so this public wrapper is how the test reaches the list's
        ''' drawing.
        ''' </summary>
        Public Sub Dibujar(e As DrawItemEventArgs)
            OnDrawItem(e)
        End Sub
    End Class

    ''' <summary>Clicks the picker; while its popup is open, choose runs on it, then "Cambiar" is pressed.</summary>
    Private Shared Function Elegir(picker As ColorPicker, choose As Action(Of cbxColor)) As String
        Dim seleccionInicial As String = Nothing
        ' The tick runs on the UI thread and polls every 100 ms until the popup form exists.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim popup = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Controls.OfType(Of cbxColor).Any())
                                   If popup Is Nothing Then Return
                                   ' Stopping first makes the choice and the button press happen
                                   ' once, even if later ticks fire.
                                   timer.Stop()
                                   Dim combo = popup.Controls.OfType(Of cbxColor).First()
                                   ' The text captured before the choice shows which colour the
                                   ' popup opened on.
                                   seleccionInicial = combo.Text
                                   choose(combo)
                                   popup.Controls.OfType(Of Button).First(Function(b) b.Text = "Cambiar").PerformClick()
                               End Sub
        timer.Start()
        picker.PerformClick()
        Return seleccionInicial
    End Function

    <Fact>
    Public Sub a_click_opens_the_popup_and_the_choice_becomes_Color()
        Using host As New Form, picker As New ColorPicker
            host.Controls.Add(picker)
            host.Show()
            picker.Color = Color.Red
            Dim cambios = 0
            AddHandler picker.ColorChanged, Sub() cambios += 1
            ' The popup opens on the current colour, Red, and Blue is chosen.
            Assert.Equal("Red", Elegir(picker, Sub(c) c.SelectedItem = "Blue"))
            Assert.Equal(Color.Blue, picker.Color)
            ' The handler is attached after Color was set to Red, so only the choice is counted.
            Assert.Equal(1, cambios)
        End Using
    End Sub

    <Fact>
    Public Sub no_choice_keeps_the_colour_and_an_empty_colour_becomes_White()
        Using host As New Form, picker As New ColorPicker
            host.Controls.Add(picker)
            host.Show()
            picker.Color = Color.Green
            ' The choice does nothing, so pressing "Cambiar" with the opening selection keeps
            ' Green.
            Elegir(picker, Sub(c) Return)
            Assert.Equal(Color.Green, picker.Color)
            ' Both Color.Empty and a fully transparent black, ARGB 0,0,0,0, come back as White.
            picker.Color = Color.Empty
            Assert.Equal(Color.White, picker.Color)
            picker.Color = Color.FromArgb(0, 0, 0, 0)
            Assert.Equal(Color.White, picker.Color)
        End Using
    End Sub

    <Fact>
    Public Sub the_list_holds_the_colour_names_draws_a_swatch_and_a_choice_sets_the_colour()
        Using host As New Form, combo As New Dibujable
            host.Controls.Add(combo)
            host.Show()
            Assert.Contains("Red", combo.Items.Cast(Of String))
            Assert.Contains("ActiveBorder", combo.Items.Cast(Of String))
            Dim indice = combo.Items.IndexOf("Yellow")
            Using imagen As New Bitmap(200, 20), g = Graphics.FromImage(imagen)
                g.Clear(Color.White)
                ' The Yellow entry is painted into a 200 × 20 bitmap; the test expects yellow at x
                ' 10 and black at x 2, the swatch's left edge.
                combo.Dibujar(New DrawItemEventArgs(g, combo.Font, New Rectangle(0, 0, 200, 20), indice, DrawItemState.None))
                Assert.Equal(Color.Yellow.ToArgb(), imagen.GetPixel(10, 10).ToArgb())
                Assert.Equal(Color.Black.ToArgb(), imagen.GetPixel(2, 10).ToArgb())
            End Using
            combo.SelectedIndex = indice
            Assert.Equal(Color.Yellow, combo.Color)
            Assert.Equal(Color.Yellow, combo.BackColor)
            combo.SelectedItem = "Transparent"
            Assert.Equal(Color.Transparent, combo.Color)
            ' With no selection the list reports White.
            combo.SelectedIndex = -1
            Assert.Equal(Color.White, combo.Color)
        End Using
    End Sub

End Class
