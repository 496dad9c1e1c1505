' Reads a collection record by its code, and records either a collection's cancellation or its
' link to a reference receipt, all against SQL Server. Each method gets its connection from
' ser.Abrir and releases it through ser.Cerrar. The methods share class-level fields (ser, cnn,
' cmd, da, sql), so calls on one instance must not overlap. In the shown code, ser and cmd are
' assigned only in dtCobranzasAnular, so AnularComprobante relies on that method, or other code,
' having run first on the same instance. Both writing methods open a named ReadCommitted
' transaction and commit on success; on any exception they show the error, roll back and return
' False.
Imports System.data
Imports System.Data.SqlClient
Partial Public Class Cobranzas

    Public Function dtCobranzasAnular(ByVal codigocobranza As Long) As DataTable

        Dim dt As New DataTable("COBRANZA")
        ' Creates a fresh BD.ABD on each call, and AnularComprobante and EnlaceRecibo later reuse
        ' this same instance.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""

        sql = "SELECT CODEMPRESA,CODSUCURSAL,CODMONEDA,MON_CODMONEDA,MONEDARECIBO,CODCOMPROBANTE, " & vbCrLf & _
              "CODCOBRADOR, CODCLIENTE, CODFORCOBRO,NUMCOMPROBANTE, TIPCOBRO,IMPORTECOBRO,SALDOCOBRO, " & vbCrLf & _
              "FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR, " & vbCrLf & _
              "FECGRA, VUELTOMR, FECHAPROCESO, IMPORTERECIBO, SALDORECIBO " & vbCrLf & _
              "FROM COBRANZAS WHERE CODCOBRANZA =" & codigocobranza & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            da = New SqlDataAdapter(cmd)
            ' Fill adds the selected columns to the empty table, so when no row matches the code
            ' the table comes back with columns and no rows.
            da.Fill(dt)
            Return dt

        Finally
            ' Runs after the return value is taken, so the connection is closed whether the query
            ' succeeds or throws.
            ser.Cerrar(cnn)

        End Try
    End Function
    Public Function AnularComprobante(ByVal codigo_sucursal As Long, ByVal codcomprobante As Long, ByVal numero As String, ByVal fecha As String, ByVal codCliente As Long, ByVal codCobrador As Long, _
                                    ByVal tipo As Integer, ByVal codmoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal codusuario As Long, ByVal codEmpresa As Long, _
                                    ByVal codforcobro As Long, ByVal total As String, ByVal codcobranza As Long) As Boolean
        ' The new SqlConnection is replaced at once by the one from ser.Abrir, which must already
        ' be open because BeginTransaction follows directly.
        cnn = New SqlConnection
        cnn = ser.Abrir
        Dim tran As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "AnularComprobante")
        ' Binding the shared command to this connection and transaction makes the insert part of
        ' the transaction.
        cmd.Connection = cnn
        cmd.Transaction = tran
        Try
            sql = ""
            ' Inserts one COBROSANULADOS row keyed by codcobranza. IMPORTECOBRO is fixed at 0,
            ' FECGRA comes from the server clock, and codmoneda fills both currency columns.
            ' Numeric codes are concatenated into the text, while text values go in as parameters.
            sql = " DECLARE @CODANULADO AS NUMERIC(18) " & vbCrLf & _
                  "       SET     @CODANULADO = (SELECT ISNULL(MAX(CODCOBROSANULADOS), 0) FROM COBROSANULADOS) + 1 " & vbCrLf & _
                  "       INSERT INTO COBROSANULADOS " & vbCrLf & _
                  "       (CODCOBROSANULADOS, CODCOMPROBANTE, CODCLIENTE, CODCOBRADOR, " & vbCrLf & _
                  "       CODMONEDA, CODUSUARIO, CODEMPRESA, NUMCOMPROBANTE, " & vbCrLf & _
                  "       IMPORTECOBRO, COTIZACION1, COTIZACION2, FECHACOBRO, " & vbCrLf & _
                  "       FECGRA, TIPCOBRO, CODFORCOBRO, MON_CODMONEDA, IMPORTERECIBO, CODSUCURSAL) " & vbCrLf & _
                  "       VALUES " & vbCrLf & _
                  "       (" & codcobranza & ", " & codcomprobante & ", " & codCliente & ", " & codCobrador & ", " & vbCrLf & _
                  "       " & codmoneda & ", " & codusuario & ", " & codEmpresa & ", @NUMERO, " & vbCrLf & _
                  "       0, @COTIZACION1, @COTIZACION2, @FECHA, " & vbCrLf & _
                  "       GETDATE(), " & tipo & ", " & codforcobro & ", " & codmoneda & ",@TOTAL, " & codigo_sucursal & ") "
            cmd.CommandText = sql
            ' Clears parameters left on the shared command by earlier use, so the names below are
            ' not added twice.
            cmd.Parameters.Clear()
            ' A Nothing number or date becomes an empty string, so the parameter always carries a
            ' value.
            cmd.Parameters.AddWithValue("@NUMERO", If(numero, ""))
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            cmd.Parameters.AddWithValue("@FECHA", If(fecha, ""))
            ' Exchange rates and the total are passed as strings, which leaves their conversion to
            ' SQL Server.
            cmd.Parameters.AddWithValue("@TOTAL", total)
            cmd.ExecuteNonQuery()

            tran.Commit()
            Return True
        Catch ex As Exception

            MsgBox(ex.ToString)
            Try
                ' Rolls back by the name given to BeginTransaction, undoing the insert. If the
                ' rollback itself fails, the method still returns False.
                tran.Rollback("AnularComprobante")
            Catch ex2 As Exception
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    Public Function EnlaceRecibo(ByVal CodCobranza As Long, ByVal CodCobranzaRef As Long, ByVal codigo_sucursal As Long, _
                                 ByVal codcomprobante As Long, ByVal codempresa As Long, ByVal numero As String, _
                                 ByVal codmoneda As Long, ByVal fecha As String, ByVal codusuario As Long) As Boolean


        cnn = New SqlConnection
        cnn = ser.Abrir

        ' This command of its own, not the shared cmd, carries both updates and the audit entry on
        ' this transaction.
        Dim cmd_calculo As SqlClient.SqlCommand = cnn.CreateCommand
        Dim tran As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EnlaceRecibo")
        cmd_calculo.Connection = cnn
        cmd_calculo.Transaction = tran
        Try

            sql = ""
            ' Example: CodCobranza 15, CodCobranzaRef 12 and company 1 set VUELTOCHE = 1 on record
            ' 12 and CODCOBRANZA_REF = 12 on record 15. Both filters also match on the company.
            sql = "UPDATE COBRANZAS SET VUELTOCHE = 1 " & vbCrLf & _
                  "WHERE CODCOBRANZA = " & CodCobranzaRef & " AND CODEMPRESA = " & codempresa & ""
            cmd_calculo.CommandText = sql
            cmd_calculo.ExecuteNonQuery()

            sql = ""
            sql = "UPDATE COBRANZAS SET CODCOBRANZA_REF = " & CodCobranzaRef & " " & vbCrLf & _
                 "WHERE CODCOBRANZA = " & CodCobranza & " AND CODEMPRESA = " & codempresa & ""
            cmd_calculo.CommandText = sql
            cmd_calculo.ExecuteNonQuery()

            ' The audit entry receives cmd_calculo, the command bound to the open transaction, and
            ' names the branch, voucher type and currency through lookups. For the example, the
            ' detail text reads "CodCobranzaRef = 12  CodCobranza  = 15".
            auditoria.InsertarMovimiento("Enlace de Recibo", sentfuncion.Descripcion_Tabla("DESSUCURSAL", "SUCURSAL", "CODSUCURSAL", codigo_sucursal, codempresa), _
                                            sentfuncion.Descripcion_Tabla("DESCOMPROBANTE", "TIPOCOMPROBANTE", "CODCOMPROBANTE", codcomprobante, codempresa) & "  ENLACE DE RECIBOS. ", _
                             numero, sentfuncion.Descripcion_Tabla("DESMONEDA", "MONEDA", "CODMONEDA", codmoneda, codempresa), _
                          0, 0, fecha, Now.ToShortDateString, "CodCobranzaRef = " & CodCobranzaRef & "  CodCobranza  = " & CodCobranza & " ", "0", 0, _
                            0, 1, 0, codusuario, codempresa, cmd_calculo)

            ' Commit comes only after both updates and the audit call succeed, so any exception
            ' before it leads to a rollback of both updates.
            tran.Commit()
            Return True
        Catch ex As Exception

            MsgBox(ex.ToString)
            Try
                tran.Rollback("EnlaceRecibo")
            Catch ex2 As Exception
                If tran.Connection IsNot Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
