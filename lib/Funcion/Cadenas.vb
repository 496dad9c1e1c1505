''' <summary>
''' Substring replacement where a Nothing text returns an empty string instead of failing.
''' </summary>
Public Class Cadenas

    Public Shared Function Reemplazar(ByVal texto As String, ByVal buscado As String, ByVal nuevo As String) As String
        If texto Is Nothing Then Return ""
        Return texto.Replace(buscado, nuevo)
    End Function

End Class
