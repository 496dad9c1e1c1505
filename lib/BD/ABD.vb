''' <summary>
''' Connection access for every data part. The connection string is the calling program's
''' setting: connectionStrings entry "BD" in its .config file.
''' </summary>
Public Class ABD

    Private Function Cadena() As String
        Return ConfigurationManager.ConnectionStrings("BD").ConnectionString
    End Function

    ''' <summary>A new connection, already open.</summary>
    Public Function Abrir() As SqlConnection
        Dim cnn As New SqlConnection(Cadena())
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>Opens the caller's connection, giving it the setting's string if it has none.</summary>
    Public Sub Abrir(ByVal cnn As SqlConnection)
        If cnn.State = ConnectionState.Open Then Exit Sub
        If String.IsNullOrEmpty(cnn.ConnectionString) Then cnn.ConnectionString = Cadena()
        cnn.Open()
    End Sub

    Public Sub Cerrar(ByRef cnn As SqlConnection)
        If cnn IsNot Nothing Then cnn.Close()
    End Sub

End Class
