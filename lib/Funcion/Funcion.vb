''' <summary>
''' Lookups shared by the data parts. Table and column names are the callers' own arguments;
''' values travel as parameters.
''' </summary>
Public Class Funcion

    Private ser As New BD.ABD

    Private Function Valor(ByVal sql As String, ByVal cnn As SqlConnection, ByVal tran As SqlTransaction, ParamArray valores() As Object) As Object
        Dim cmd As SqlCommand = cnn.CreateCommand
        cmd.Transaction = tran
        cmd.CommandText = sql
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, valores(i))
        Next
        Return cmd.ExecuteScalar
    End Function

    Private Function Consultar(ByVal sql As String, ParamArray valores() As Object) As Object
        Dim cnn As SqlConnection = ser.Abrir
        Try
            Return Valor(sql, cnn, Nothing, valores)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>The column's maximum, 0 for an empty table, -1 if the lookup fails.</summary>
    Public Function Maximo(ByVal columna As String, ByVal tabla As String) As Long
        Try
            Dim r As Object = Consultar("SELECT MAX(" & columna & ") FROM " & tabla)
            If IsDBNull(r) Then Return 0
            Return CLng(r)
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' The column's maximum plus one on the caller's connection; 0 for an empty table. On the
    ''' caller's transaction, the table stays locked until it ends.
    ''' </summary>
    Public Function MaximoMas1(ByVal columna As String, ByVal tabla As String, ByVal cnn As SqlConnection, Optional ByVal tran As SqlTransaction = Nothing) As Long
        Dim r As Object = Valor("SELECT MAX(" & columna & ") FROM " & tabla & " WITH (UPDLOCK, HOLDLOCK)", cnn, tran)
        If IsDBNull(r) Then Return 0
        Return CLng(r) + 1
    End Function

    ''' <summary>The description of the company's row whose key is codigo; "" when there is none.</summary>
    Public Function Descripcion_Tabla(ByVal descripcion As String, ByVal tabla As String, ByVal clave As String, ByVal codigo As Object, ByVal codEmpresa As Object) As String
        Dim r As Object = Consultar("SELECT " & descripcion & " FROM " & tabla & " WHERE " & clave & " = @p0 AND CODEMPRESA = @p1", codigo, codEmpresa)
        If r Is Nothing OrElse IsDBNull(r) Then Return ""
        Return RTrim(CStr(r))
    End Function

    ''' <summary>The code of the company's row whose column holds valor; 0 when there is none.</summary>
    Public Function Validar_Tabla(ByVal codigo As String, ByVal tabla As String, ByVal columna As String, ByVal valor As Object, ByVal codEmpresa As Object) As Long
        Dim r As Object = Consultar("SELECT " & codigo & " FROM " & tabla & " WHERE " & columna & " = @p0 AND CODEMPRESA = @p1", valor, codEmpresa)
        If r Is Nothing OrElse IsDBNull(r) Then Return 0
        Return CLng(r)
    End Function

    ''' <summary>True when the company already has a preferred row.</summary>
    Public Function ExistePrioridad(ByVal tabla As String, ByVal clave As String, ByVal codEmpresa As Integer, ByVal colEmpresa As String, ByVal colPrioridad As String) As Boolean
        Dim r As Object = Consultar("SELECT COUNT(" & clave & ") FROM " & tabla & " WHERE " & colEmpresa & " = @p0 AND " & colPrioridad & " = 1", codEmpresa)
        Return CLng(r) > 0
    End Function

    ''' <summary>
    ''' Clears the company's preferred row, so that another can take its place; on the caller's
    ''' command's connection and transaction, so it is undone with the caller's work.
    ''' </summary>
    Public Sub EstablerPrioridad(ByVal tabla As String, ByVal codUsuario As Integer, ByVal codEmpresa As Integer, ByVal colUsuario As String, ByVal colFecha As String, ByVal colEmpresa As String, ByVal colPrioridad As String, ByVal cmd As SqlCommand)
        Valor("UPDATE " & tabla & " SET " & colPrioridad & " = 0, " & colUsuario & " = @p0, " & colFecha & " = GETDATE() WHERE " & colEmpresa & " = @p1 AND " & colPrioridad & " = 1",
              cmd.Connection, cmd.Transaction, codUsuario, codEmpresa)
    End Sub

    ''' <summary>Now as day-first text, as the server reads dates.</summary>
    Public Function fechahora() As String
        Return Now.ToString("dd/MM/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
