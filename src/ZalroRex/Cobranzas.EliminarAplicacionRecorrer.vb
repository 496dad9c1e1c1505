' Reverses a receipt's application to invoices and promissory notes, and reads receipts back for
' browsing and display. EliminarAplicacionRecibo first copies the application rows into memory,
' then gives each applied amount back to its installment or note. It then deletes the application
' and its affected-invoice rows and adds the amounts back to each receipt balance, all in one
' transaction. The two DsRecorrer functions fill DataSets through adapters, and
' Cobranzas_FormaCobro returns a live reader. All of them reuse the class fields cnn, sql, dr, da,
' ds and cmd, so each call replaces whatever an earlier call left there.
Imports System.Data.SqlClient
Partial Public Class Cobranzas

#Region "Eliminar Cobranza"

    ''' <summary>
    ''' Returns True only after every statement has run and the transaction has committed. On any
    ''' failure it rolls back, shows the error in a message box and returns False. Only the rows of
    ''' DetFactura whose CodAplicada matches row 0 are reversed.
    ''' </summary>
    Public Function EliminarAplicacionRecibo( _
      ByVal valor_de_la_clave_primaria As String, _
      ByVal DetFactura As System.Data.DataTable, ByVal CodEmpresa As Int64) As Boolean

        cnn = New SqlConnection

        Dim oConexion As New BD.ABD
        cnn = oConexion.Abrir
        Dim cmd As SqlCommand = cnn.CreateCommand()
        ' The transaction is named so the rollback below can refer to it by the same name. Every
        ' command in this method runs on cmd, which is bound to this transaction.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CobranzasEliminar")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try


            ' Row 0 decides which application is removed, so an empty DetFactura throws here,
            ' inside the Try, and ends in rollback and False.
            Dim codaplicada As Int64 = DetFactura.Rows(0)("CodAplicada")

            sql = ""
            sql = "select * from APLICACIONRECIBO where CODAPLICACION = " & CStr(codaplicada) & ""
            cmd.CommandText = sql
            ' The application rows are read before anything is deleted, because the DELETE further
            ' down removes them and the later steps still need their amounts and links.
            dr = cmd.ExecuteReader

            Dim DetAplicada As New DataTable("DetAplicada")
            Dim col1 As New DataColumn("CodAplicacion", GetType(System.Int64))
            Dim col2 As New DataColumn("CodAfectada", GetType(System.Int64))
            Dim col3 As New DataColumn("Codcobranza", GetType(System.Int64))
            Dim col4 As New DataColumn("CodMoneda", GetType(System.Int64))
            Dim col5 As New DataColumn("CodForcobro", GetType(System.Int64))
            Dim col6 As New DataColumn("TipoAfectado", GetType(System.Int64))
            Dim col7 As New DataColumn("Codventa", GetType(System.Int64))
            Dim col8 As New DataColumn("Numcuota", GetType(System.Int64))
            Dim col9 As New DataColumn("ImporteMonedaCobro", GetType(System.Decimal))

            DetAplicada.Columns.Add(col1)
            DetAplicada.Columns.Add(col2)
            DetAplicada.Columns.Add(col3)
            DetAplicada.Columns.Add(col4)
            DetAplicada.Columns.Add(col5)
            DetAplicada.Columns.Add(col6)
            DetAplicada.Columns.Add(col7)
            DetAplicada.Columns.Add(col8)
            DetAplicada.Columns.Add(col9)

            Dim i1, i2 As Integer

            ' Copies every reader row into DetAplicada. The column lookups ignore case, so
            ' "CodAPLICACION" reaches the CodAplicacion column, and the table's CodNumcuota and
            ' ImpMonCobro columns fill Numcuota and ImporteMonedaCobro.
            Do While dr.Read
                ' i1 - 1 is the index the new row gets when it is added. For the first row, Count
                ' is 0, so i1 is 1 and the row is written at index 0.
                i1 = DetAplicada.Rows.Count + 1
                Dim Row As DataRow = DetAplicada.NewRow
                DetAplicada.Rows.Add(Row)
                DetAplicada.Rows(i1 - 1)("CodAPLICACION") = dr("CODAPLICACION")
                DetAplicada.Rows(i1 - 1)("CodAfectada") = dr("Codafectada")
                DetAplicada.Rows(i1 - 1)("Codcobranza") = dr("Codcobranza")
                DetAplicada.Rows(i1 - 1)("CodMoneda") = dr("CodMoneda")
                DetAplicada.Rows(i1 - 1)("CodforCobro") = dr("CodForCobro")
                DetAplicada.Rows(i1 - 1)("TipoAfectado") = dr("TipoAfectado")
                DetAplicada.Rows(i1 - 1)("Codventa") = dr("Codventa")
                DetAplicada.Rows(i1 - 1)("Numcuota") = dr("CodNumcuota")
                DetAplicada.Rows(i1 - 1)("ImporteMonedaCobro") = dr("ImpMonCobro")
            Loop

            ' The reader has to be closed before cmd runs more statements on the same connection.
            dr.Close()
            Dim ImporteL As Decimal
            Dim CodAplicado As Integer
            Dim importes As String

            If DetFactura.Rows.Count > 0 Then
                For i2 = 0 To DetFactura.Rows.Count - 1
                    CodAplicado = DetFactura.Rows(i2)("CodAplicada")
                    ImporteL = DetFactura.Rows(i2)("Importe")
                    ' The amount is turned into text for the SQL literal. Dots are removed first
                    ' and then a comma becomes a dot, so "1234,5" becomes "1234.5".
                    importes = CStr(ImporteL)
                    importes = importes.Replace(".", "")
                    importes = importes.Replace(",", ".")
                    ' Only rows that belong to the application taken from row 0 give their amount
                    ' back. Rows with any other CodAplicada are skipped.
                    If CodAplicado = codaplicada Then
                        ' A CodPagare of 0 means the amount goes back to an invoice installment in
                        ' FACTURACOBRAR. Any other value puts it back on both the note installment
                        ' and the note's overall balance.
                        If DetFactura.Rows(i2)("CodPagare") = 0 Then
                            sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = " & _
                                "SALDOCUOTA+ " & importes & _
                                " WHERE CODVENTA = " & DetFactura.Rows(i2)("Codventa") & _
                                " AND CODNUMEROCUOTA = " & DetFactura.Rows(i2)("Cuota") & _
                                ""
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        Else
                            sql = ""
                            ' The note installment and the note total each receive the same
                            ' amount. Skipping either update would leave the note's total out of
                            ' step with its installments.
                            sql = "UPDATE PAGARECUOTAS SET SALDO = " & _
                                "SALDO+ " & importes & _
                               " WHERE CODPAGARE = " & DetFactura.Rows(i2)("CodPagare") & _
                               " AND NUMEROCUOTA = " & DetFactura.Rows(i2)("Cuota") & _
                               ""
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()

                            sql = ""
                            sql = "UPDATE PAGARE SET SALDOPAGARE = " & _
                                "SALDOPAGARE+ " & importes & _
                               " WHERE CODPAGARE = " & DetFactura.Rows(i2)("CodPagare") & _
                               ""
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Next
            End If
            ' The application is deleted only after the balances are restored. Its details are
            ' still needed afterwards, and they survive only in DetAplicada.
            sql = ""
            sql = "DELETE FROM APLICACIONRECIBO WHERE CODAPLICACION = " & CStr(codaplicada) & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Each saved application row undoes one affected record and gives its amount back to
            ' its receipt. When there are no rows, the commit happens with only the balance
            ' updates and the delete.
            If DetAplicada.Rows.Count > 0 Then
                For i1 = 0 To DetAplicada.Rows.Count - 1
                    Dim CodAfectada As Int64 = DetAplicada.Rows(i1)("Codafectada")
                    Dim TipoAfectado As Int64 = DetAplicada.Rows(i1)("TipoAfectado")
                    ' This uses the same comma-to-dot conversion as above, applied to the amount
                    ' in the collection currency.
                    Dim importe As String = CStr(DetAplicada.Rows(i1)("ImporteMonedaCobro"))
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")

                    ' TipoAfectado selects the table. A value of 0 means FACTURAAFECTADA, keyed by
                    ' CODAFECTADA, and any other value means FACTURAAFECTADA2, keyed by
                    ' CODAFECTADA2.
                    If TipoAfectado = 0 Then
                        'Eliminar Facturaafectada
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA WHERE CODAFECTADA = " & CStr(CodAfectada) & ""
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    Else
                        'Eliminar facturaafectada2
                        sql = ""
                        sql = "DELETE FROM FACTURAAFECTADA2 WHERE CODAFECTADA2 = " & CStr(CodAfectada) & ""
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    End If

                    'Actualizo Cobranza
                    sql = ""
                    ' One update runs per application row, so a receipt that appears in two rows
                    ' gets both amounts added. The update is limited to the company given by
                    ' CodEmpresa.
                    sql = "UPDATE COBRANZAS SET SALDORECIBO = SALDORECIBO + " & importe & " " & vbCrLf &
                        "WHERE CODCOBRANZA = " & DetAplicada.Rows(i1)("CodCobranza") & _
                           " AND CODEMPRESA = " & CodEmpresa & ""
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                Next

            End If

            ' Commit comes last, so if any earlier statement fails, none of the changes made by
            ' this method are kept.
            myTrans.Commit()
            Return True

        Catch ex As Exception
            ' The rollback uses the name given at BeginTransaction. If the rollback itself throws
            ' while the transaction still has a connection, that error is shown instead of the
            ' original one. If it has no connection, execution falls through to show the original
            ' error.
            Try
                'se vuelve a la transaccion del commit del proceso de eliminacion que fallo 
                myTrans.Rollback("CobranzasEliminar")
            Catch er1 As SqlClient.SqlException
                'se produce una excepcion si la conexion o la transaccion estan cerradas
                If Not (myTrans.Connection Is Nothing) Then
                    MsgBox("Error" & vbCrLf & er1.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False

        Finally
            ' Finally also runs after each Return, so the connection is released on success and on
            ' failure alike.
            cnn.Close()
            oConexion.Cerrar(cnn)
        End Try

    End Function
#End Region
#Region "Cobranzas -> Recorrer por Código"
    ''' <summary>
    ''' Returns one column, CODCOBRANZA, for the company's receipts whose TIPCOBRO lies between the
    ''' two bounds. Only receipts that have at least one CAJAFACTURASCREDITO row are included, and
    ''' the results are ordered by collection date.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal empcodigo As Int64, _
        ByVal TIPOCOBRO1 As String, ByVal TIPOCOBRO2 As String) As DataSet
        Dim oConexion As New BD.ABD
        cnn = New SqlConnection
        cnn = oConexion.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' The join can repeat a receipt once per cash-register row, and GROUP BY collapses those
        ' repeats. NUMCOMPROBANTE and FECHACOBRO are grouped as well so that ORDER BY FECHACOBRO
        ' is allowed on the grouped result.
        sql = "SELECT C.CODCOBRANZA FROM CAJAFACTURASCREDITO CF, COBRANZAS C " & vbCrLf & _
              "WHERE CF.CODCOBRANZA = C.CODCOBRANZA " & vbCrLf & _
              "AND C.CODEMPRESA = " & empcodigo & " " & vbCrLf & _
              "AND C.TIPCOBRO BETWEEN @TIPOCOBRO1 AND @TIPOCOBRO2 " & vbCrLf & _
              "GROUP BY C.CODCOBRANZA, C.NUMCOMPROBANTE, C.FECHACOBRO  " & vbCrLf & _
              "ORDER BY C.FECHACOBRO  "
        da = New SqlDataAdapter(sql, cnn)
        ' A Nothing bound is sent as an empty string, so the parameter always has a value.
        da.SelectCommand.Parameters.AddWithValue("@TIPOCOBRO1", If(TIPOCOBRO1, ""))
        da.SelectCommand.Parameters.AddWithValue("@TIPOCOBRO2", If(TIPOCOBRO2, ""))
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            ' The connection is handed back even when Fill throws. The exception still reaches the
            ' caller.
            oConexion.Cerrar(cnn)
        End Try
        Return ds
    End Function
#End Region
#Region "Cobranzas -> Recorrer por Descripcion"
    ''' <summary>
    ''' Returns a DataSet whose first table holds at most one row for the receipt Codigo_de_Busqueda
    ''' in company EmpCodigo. That table has no rows when there is no match.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal Codigo_de_Busqueda As Int64, ByVal EmpCodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim oConexion As New BD.ABD
        cnn = oConexion.Abrir
        sql = " "
        ' @EMPRE holds the company once, and every lookup subquery reuses it. GROUP BY CODCOBRANZA
        ' is the reason every plain column is wrapped in MAX.
        sql = "DECLARE @EMPRE NUMERIC(9) " & vbCrLf & _
              "SET @EMPRE = " & EmpCodigo & vbCrLf & _
              " " & vbCrLf & _
              "SELECT max(CO.CODCOBRANZA) as CODCOBRANZA, MAX(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, SUM(CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, " & vbCrLf & _
              "MAX(CO.TOTALDESCUENTO) AS TOTALDESCUENTO,  MAX(CONVERT(VARCHAR(10),CO.FECHACOBRO,103)) AS FECHACOBRO, MAX(CO.CODSUCURSAL) AS CODSUCURSAL," & vbCrLf & _
              "MAX(CO.CODMONEDA) AS CODMONEDA, MAX(CO.CODCLIENTE) AS CODCLIENTE, " & vbCrLf & _
              "MAX(CO.CODCOMPROBANTE) AS CODCOMPROBANTE, MAX(CO.CODFORCOBRO) AS CODFORCOBRO, " & vbCrLf & _
              "ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTEMONEDARECIBO,ISNULL(MAX(CO.IMPORTERECIBO),0) AS IMPORTERECIBONETO, ISNULL(MAX(CO.SALDORECIBO),0) AS SALDOMONEDARECIBO, " & vbCrLf & _
              "MAX(CO.CODCOBRADOR) AS CODCOBRADOR, MAX(CO.CODUSUARIO)AS CODUSUARIO, MAX(CO.CODEMPRESA) AS CODEMPRESA, SUM(CO.SALDOCOBRO) AS SALDOCOBRO, " & vbCrLf & _
              "MAX(CO.TIPCOBRO) AS TIPCOBRO, MAX(CO.COTIZACION1) AS COTIZACION1, MAX(CO.COTIZACION2) AS COTIZACION2, MAX(CO.COTIZACION1MR) AS COTIZACION1MR, MAX(CO.COTIZACION2MR) AS COTIZACION2MR, " & vbCrLf & _
              "MAX(CO.MONEDARECIBO) AS MONEDARECIBO, SUM(CO.SALDOCOBRO*CO.COTIZACION1) AS SALDOMONEDAPRINCIPAL, " & vbCrLf & _
              "ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS SALDORECIBOMR, " & vbCrLf & _
              "ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0) AS IMPORTEMONEDARECIBO1, " & vbCrLf & _
              "ISNULL(MAX(CO.VUELTOMR),0) AS VUELTOMONEDARECIBO, ISNULL(MAX(CONVERT(VARCHAR(10),CO.FECHAPROCESO,103)),'') AS FECHAPROCESO, " & vbCrLf & _
              "(ISNULL(SUM(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)- ISNULL(MAX(CO.VUELTOMR),0)) AS IMPORTERECIBONETO1, " & vbCrLf & _
              "(ISNULL(SUM(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR),0)-ISNULL(MAX(CO.VUELTOMR),0)) AS SALDOMONEDARECIBO1, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDARECIBO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE MAX(CO.MONEDARECIBO) = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDARECIBO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE MAX(CO.CODCLIENTE) = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE," & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL FROM SUCURSAL S WHERE MAX(CO.CODSUCURSAL) = S.CODSUCURSAL AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE MAX(CO.CODCOMPROBANTE) = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR FROM COBRADOR COB WHERE MAX(CO.CODCOBRADOR) = COB.CODCOBRADOR AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR " & vbCrLf & _
              "FROM COBRANZAS CO " & vbCrLf & _
              "WHERE CO.CODCOBRANZA = " & Codigo_de_Busqueda & " AND CO.CODEMPRESA = @EMPRE " & vbCrLf & _
              "GROUP BY CO.CODCOBRANZA"
        da = New SqlDataAdapter
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        Try
            ' The connection is closed and handed back whether Fill succeeds or throws.
            da.Fill(ds)
        Finally
            cnn.Close()
            oConexion.Cerrar(cnn)
        End Try
        Return ds

    End Function
#End Region
    ''' <summary>
    ''' Returns an open reader. The connection stays open in the field cnn because the reader still
    ''' needs it, so the caller must close the reader when done, which closes the connection too.
    ''' </summary>
    Public Function Cobranzas_FormaCobro(ByVal CodCobranza As Int64, ByVal CodEmpresa As Int64) As SqlDataReader
        cnn = New SqlConnection
        ' This opens the connection through the ser field, not through a new BD.ABD object like
        ' the other methods do.
        cnn = ser.Abrir
        sql = " "
        ' There is no GROUP BY here, so one row comes back for each COBRANZAS row with this code
        ' and company. The currency is looked up twice: once through CODMONEDA for the payment
        ' currency, and once through MONEDARECIBO for the receipt currency.
        sql = "DECLARE @EMPRE NUMERIC(9) " & vbCrLf & _
              "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
              " " & vbCrLf & _
              "SELECT CO.CODCOBRANZA,  RTRIM(CO.NUMCOMPROBANTE) AS NUMCOMPROBANTE, " & vbCrLf & _
              "(CO.IMPORTECOBRO*CO.COTIZACION1) AS IMPORTECOBROMONEDAPRINCIPAL, " & vbCrLf & _
              "ISNULL(CO.TOTALDESCUENTO,0) AS TOTALDESCUENTO, CONVERT(VARCHAR(10),CO.FECHACOBRO,103) AS FECHACOBRO, " & vbCrLf & _
              "CO.CODSUCURSAL, ISNULL(CO.CODMONEDA,0) AS CODMONEDA, ISNULL(CO.CODCLIENTE,0) AS CODCLIENTE,  " & vbCrLf & _
              "ISNULL(IMPORTECOBRO,0) AS IMPORTECOBRO, ISNULL(CO.CODCOMPROBANTE,0) AS CODCOMPROBANTE, " & vbCrLf & _
              "ISNULL(CO.CODFORCOBRO,0) AS CODFORCOBRO, " & vbCrLf & _
              "ISNULL(CO.CODCOBRADOR,0) AS CODCOBRADOR, ISNULL(CO.CODUSUARIO,0)AS CODUSUARIO, " & vbCrLf & _
              "ISNULL(CO.CODEMPRESA,0) AS CODEMPRESA, ISNULL(CO.SALDOCOBRO,0) AS SALDOCOBRO," & vbCrLf & _
              "ISNULL(CO.TIPCOBRO,0) AS TIPCOBRO, ISNULL(CO.COTIZACION1,0) AS COTIZACION1, " & vbCrLf & _
              "ISNULL(CO.COTIZACION2,0) AS COTIZACION2, ISNULL(CO.COTIZACION1MR,0) AS COTIZACION1MR, " & vbCrLf & _
              "ISNULL(CO.COTIZACION2MR,0) AS COTIZACION2MR, ISNULL(CO.MONEDARECIBO,0) AS MONEDARECIBO, " & vbCrLf & _
              "ISNULL(CO.SALDOCOBRO*CO.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & vbCrLf & _
              "ISNULL(CO.SALDOCOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS SALDOMONEDARECIBO," & vbCrLf & _
              "ISNULL(CO.IMPORTECOBRO*CO.COTIZACION1/CO.COTIZACION1MR,0) AS IMPORTEMONEDARECIBO," & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA " & vbCrLf & _
              "FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA " & vbCrLf & _
              " FROM MONEDA M WHERE CO.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL " & vbCrLf & _
              " FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMSUCURSAL, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(S.DESSUCURSAL) AS DESSUCURSAL " & vbCrLf & _
              " FROM SUCURSAL S WHERE CO.CODSUCURSAL = S.CODSUCURSAL " & vbCrLf & _
              " AND S.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESSUCURSAL, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO " & vbCrLf & _
              " FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE " & vbCrLf & _
              " FROM TIPOCOMPROBANTE T WHERE CO.CODCOMPROBANTE = T.CODCOMPROBANTE " & vbCrLf & _
              " AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(COB.NUMCOBRADOR) AS NUMCOBRADOR " & vbCrLf & _
              " FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
              " AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCOBRADOR, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(COB.DESCOBRADOR) AS DESCOBRADOR " & vbCrLf & _
              " FROM COBRADOR COB WHERE CO.CODCOBRADOR = COB.CODCOBRADOR " & vbCrLf & _
              " AND COB.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOBRADOR, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDAREC " & vbCrLf & _
              " FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDAREC, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDAREC " & vbCrLf & _
              " FROM MONEDA M WHERE CO.MONEDARECIBO = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDAREC,  " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO " & vbCrLf & _
              " FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMFORCOBRO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(TF.DESFORCOBRO) AS DESFORCOBRO " & vbCrLf & _
              " FROM TIPOFORMACOBRO TF WHERE CO.CODFORCOBRO = TF.CODFORCOBRO " & vbCrLf & _
              " AND TF.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESFORCOBRO  " & vbCrLf & _
              "FROM COBRANZAS CO " & vbCrLf & _
              "WHERE CO.CODCOBRANZA = " & CodCobranza & " AND CO.CODEMPRESA = @EMPRE "
        cmd = New SqlCommand(sql, cnn)
        ' CloseConnection ties the connection's lifetime to the reader. That is why there is no
        ' Finally here: closing the connection earlier would make the returned reader unusable.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Return dr
    End Function
End Class
