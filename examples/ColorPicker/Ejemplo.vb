Imports ColorPickerNORRITRO

''' <summary>A ColorPicker and a cbxColor on one form; the title follows what is chosen.</summary>
Public Class Ejemplo
    Inherits Form

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to this control; docked at the top with
    ''' height 40, it spans the form above the list.
    ''' </summary>
    Private WithEvents picker As New ColorPicker With {.Text = "Elegir color", .Dock = DockStyle.Top, .Height = 40}
    Private WithEvents lista As New cbxColor With {.Dock = DockStyle.Bottom}

    Public Sub New()
        Text = "Color: ninguno"
        Size = New Size(320, 140)
        Controls.Add(picker)
        Controls.Add(lista)
    End Sub

    Private Sub picker_ColorChanged(sender As Object, e As EventArgs) Handles picker.ColorChanged
        Text = "Color: " & picker.Color.Name
        ' The picker's background then shows the chosen color, while the title shows its name.
        picker.BackColor = picker.Color
    End Sub

    Private Sub lista_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lista.SelectedIndexChanged
        Text = "Lista: " & lista.Color.Name
    End Sub

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment on its UI thread.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()
        Application.Run(New Ejemplo)
    End Sub
End Class
