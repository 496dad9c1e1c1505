''' <summary>
''' The audit trail: one AUDITORIA row per movement, written on the caller's connection and
''' transaction, so it stands or falls with the caller's work.
''' </summary>
Public Class Auditoria

    ''' <summary>
    ''' Builds its own command on the connection of the caller's command, so the caller's
    ''' CommandText and parameters are left untouched.
    ''' </summary>
    Public Sub InsertarMovimiento(ByVal proceso As Object, ByVal sucursal As Object, ByVal comprobante As Object, ByVal numero As Object,
                                  ByVal moneda As Object, ByVal importe As Object, ByVal cotizacion As Object, ByVal fecha As Object,
                                  ByVal fechaGrabacion As Object, ByVal detalle As Object, ByVal referencia As Object, ByVal cantidad As Object,
                                  ByVal alta As Object, ByVal modificacion As Object, ByVal baja As Object, ByVal codUsuario As Object,
                                  ByVal codEmpresa As Object, ByVal cmd As SqlCommand)
        Dim com As SqlCommand = cmd.Connection.CreateCommand
        ' SqlClient refuses a command without the pending transaction on its connection; sharing
        ' it also makes a rollback undo this row.
        com.Transaction = cmd.Transaction
        com.CommandText = "INSERT INTO AUDITORIA(PROCESO, SUCURSAL, COMPROBANTE, NUMERO, MONEDA, IMPORTE, COTIZACION, FECHA, FECHAGRABACION, " &
            "DETALLE, REFERENCIA, CANTIDAD, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) VALUES(@PROCESO, @SUCURSAL, @COMPROBANTE, " &
            "@NUMERO, @MONEDA, @IMPORTE, @COTIZACION, @FECHA, @FECHAGRABACION, @DETALLE, @REFERENCIA, @CANTIDAD, @ALTA, @MODIFICACION, @BAJA, " &
            "@CODUSUARIO, @CODEMPRESA, GETDATE())"
        ' These values and the names on the next line pair up by position, so the two arrays must
        ' stay the same length and order.
        Dim valores() As Object = {proceso, sucursal, comprobante, numero, moneda, importe, cotizacion, fecha, fechaGrabacion, detalle, referencia}
        Dim nombres() As String = {"@PROCESO", "@SUCURSAL", "@COMPROBANTE", "@NUMERO", "@MONEDA", "@IMPORTE", "@COTIZACION", "@FECHA", "@FECHAGRABACION", "@DETALLE", "@REFERENCIA"}
        For i As Integer = 0 To valores.Length - 1
            ' Nothing becomes DBNull; any other value is sent as its text, a Date in the current
            ' culture's format.
            com.Parameters.AddWithValue(nombres(i), If(valores(i) Is Nothing, DBNull.Value, CStr(valores(i))))
        Next
        ' Val reads the leading number of the text: "12abc" gives 12 and "abc" gives 0.
        com.Parameters.AddWithValue("@CANTIDAD", CLng(Val(cantidad)))
        com.Parameters.AddWithValue("@ALTA", CInt(Val(alta)))
        com.Parameters.AddWithValue("@MODIFICACION", CInt(Val(modificacion)))
        com.Parameters.AddWithValue("@BAJA", CInt(Val(baja)))
        com.Parameters.AddWithValue("@CODUSUARIO", CLng(Val(codUsuario)))
        com.Parameters.AddWithValue("@CODEMPRESA", CLng(Val(codEmpresa)))
        ' A failure throws to the caller, which decides whether to roll back.
        com.ExecuteNonQuery()
    End Sub

End Class
