' Records a customer receipt and everything it settles in one SQL Server transaction, and returns
' the new receipt number, or 0 on failure. Insertar first numbers the receipt. For each payment
' row it then inserts a COBRANZAS row for that currency and payment type, or adds to the existing
' one, and spends the payment's main-currency amount across the DetFactura installments in row
' order. The position reached and the in-memory remaining amounts carry over from one payment row
' to the next. After the payment loop it stores the check, card, credit-note and DetDefinido rows
' under the same receipt number, using one SqlCommand bound to the transaction, so each reader is
' closed before the next statement runs.
Imports System.Data.SqlClient

Partial Public Class Cobranzas

    ''' <summary>
    ''' Returns the committed CODCOBRANZA, or 0 after a failure. DataTables are reference objects,
    ''' so the reductions written into DetFactura's Importe column during allocation stay visible to
    ''' the caller. If detFormaCobro has no rows, only the numbering query runs, and the empty
    ''' transaction is still committed and the number returned.
    ''' </summary>
    Public Function Insertar(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, _
                    ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, _
                    ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, _
                    ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, _
                    ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal, ByVal FechaProceso As String) As Long
        cnn = New SqlConnection
        ' Every later command runs on this connection. It must already be open when returned,
        ' because BeginTransaction is called on it next without opening it.
        cnn = ser.Abrir
        ' MaxCodigo becomes the key that ties every row written below to this receipt.
        ' MaxCodAfectada holds the id computed for FACTURAAFECTADA and FACTURAAFECTADA2 rows, and
        ' MaxCodigoDefinido the id for DEFINIDOS rows.
        Dim MaxCodigo, MaxCodAfectada, MaxCodigoDefinido As Long
        Dim importe As String
        Dim estado As Integer
        Dim transaccion As SqlTransaction
        Dim cmd As SqlCommand
        cmd = cnn.CreateCommand
        ' The transaction is given a name so the rollback in the Catch can refer to it by the same
        ' name.
        transaccion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        cmd.Connection = cnn
        ' SqlClient will not run a command on a connection with a pending local transaction unless
        ' the command is enlisted in it. The single cmd object is reused for every statement
        ' below, so it is bound once here.
        cmd.Transaction = transaccion
        Try
            ' The next receipt number is read inside the transaction, and the lock it takes on
            ' COBRANZAS is held until the transaction ends, so two receipts saved at the same time
            ' get two numbers. Receipt numbers start at 1.
            cmd.CommandText = "SELECT ISNULL(MAX(CODCOBRANZA), 0) + 1 FROM COBRANZAS WITH (UPDLOCK, HOLDLOCK)"
            ' ExecuteScalar returns an Object, which is converted implicitly to Long.
            MaxCodigo = cmd.ExecuteScalar
            Dim ImporteMonFact, SaldoMonFactAfect, SaldoMonFact, ImporteMonFactMonedaPrincipal, cotizacionSaldo, CotizacionFactDia As Decimal
            Dim CodMonFact As Long
            Dim ImporteMon2Mr As Decimal
            Dim CantDecimales As Integer
            ' Set to 1 once an installment's converted value fits within what is left of a
            ' payment. It enables the cap applied after converting back to the installment's
            ' currency.
            Dim vueltoRecuperado As Integer
            Dim I, SalirForFact, existePagMonExtCob As Integer
            ' vuelto2 and indicedescan are declared outside the payment loop so they persist
            ' between payment rows. indicedescan is the DetFactura row where the last allocation
            ' loop stopped. vuelto2 is 1 when that loop left early because the payment was used
            ' up.
            Dim vuelto2 As Integer = 0
            Dim indicedescan As Integer = 0

            estado = 0
            SalirForFact = 0


            ' All detail writing sits inside this test, including checks, cards, credit notes and
            ' DetDefinido rows, so none of them is stored when there are no payment rows.
            If detFormaCobro.Rows.Count > 0 Then
                For I = 0 To detFormaCobro.Rows.Count - 1

                    importe = detFormaCobro.Rows(I).Item("importe")
                    '////////////////////////SI SE INGRESA UNA FORMA DE COBRO EN MONEDAS D AL ENCABEZADO DEL DOCUMENTO//////////
                    sql = "select isnull(CODCOBRANZA,0) as existe from COBRANZAS where CODCOBRANZA = " & MaxCodigo & " and MON_CODMONEDA = @CodMoneda and CODFORCOBRO = @CodTipoCobro AND CODEMPRESA = " & CodEmpresa & ""
                    ' MaxCodigo was just allocated, so a match can only be a COBRANZAS row written
                    ' by an earlier payment row of this same call with the same currency and
                    ' payment type.
                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(I).Item("CodMoneda"))
                    cmd.Parameters.AddWithValue("@CodTipoCobro", detFormaCobro.Rows(I).Item("CodTipoCobro"))
                    dr = cmd.ExecuteReader
                    existePagMonExtCob = 0
                    ' When nothing matches, Read returns False and reading the column throws. The
                    ' empty Catch then leaves existePagMonExtCob at 0, which selects the INSERT.
                    ' The Finally closes the reader, which has to happen before cmd can execute
                    ' its next statement.
                    Try
                        dr.Read()
                        If dr("existe") = 0 Then
                            existePagMonExtCob = 0
                        Else
                            existePagMonExtCob = 1
                        End If
                    Catch ex As Exception
                    Finally
                        dr.Close()
                    End Try
                    ' Example: "1.234,56" loses its dots to give "1234,56" and then becomes
                    ' "1234.56", the form sent to SQL Server as a string parameter. Both rates get
                    ' the same two replacements.
                    importe = importe.Replace(".", "")
                    importe = importe.Replace(",", ".")
                    Dim cotizacion1 As String = detFormaCobro.Rows(I).Item("cotizacion1")
                    Dim cotizacion2 As String = detFormaCobro.Rows(I).Item("cotizacion2")
                    cotizacion1 = cotizacion1.Replace(".", "")
                    cotizacion1 = cotizacion1.Replace(",", ".")
                    cotizacion2 = cotizacion2.Replace(".", "")
                    cotizacion2 = cotizacion2.Replace(",", ".")
                    '//////////////////////////////inserta o actualiza el detalle de forma el la tabla cabecera COBRANZAS/////////
                    If existePagMonExtCob = 0 Then                       'inserta la forma de cobro del primer registro
                        sql = ""
                        ' IMPORTECOBRO and SALDOCOBRO both start from the same @Importe value, and
                        ' @CodMoneda fills both MON_CODMONEDA and CODMONEDA. Header values such as
                        ' the date, discount, change and MR rates are repeated on every currency
                        ' and payment-type row of the receipt.
                        sql = "INSERT INTO COBRANZAS(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODCOMPROBANTE, NUMCOMPROBANTE, TIPCOBRO, " & vbCrLf & _
                                " IMPORTECOBRO, SALDOCOBRO,FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR, " & vbCrLf & _
                                "CODCLIENTE, CODCOBRADOR, MONEDARECIBO, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODMONEDA, FECGRA, VUELTOMR, FECHAPROCESO)" & vbCrLf & _
                                "VALUES(" & MaxCodigo & ", @CodMoneda, @CodTipoCobro, " & vbCrLf & _
                                " " & CodComprobante & ", @NumComprobante, @TipoCobro, @Importe, @Importe, @FechaCobro, " & vbCrLf & _
                                " @TotalDescuento, @Cotizacion1, @Cotizacion2, @Cotizacion1MR , @Cotizacion2MR , " & vbCrLf & _
                                " " & CodCliente & ", " & CodCobrador & ", " & CodMonedaCobro & ", " & CodUsuario & ", " & CodEmpresa & ", " & CodSucursal & ", " & vbCrLf & _
                                " @CodMoneda, GETDATE(), @Vuelto, @FechaProceso)"

                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        ' Column lookups by name in a DataTable ignore case, so CODMONEDA here and
                        ' CodMoneda above read the same column.
                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(I).Item("CODMONEDA"))
                        cmd.Parameters.AddWithValue("@CodTipoCobro", detFormaCobro.Rows(I).Item("CODTIPOCOBRO"))
                        cmd.Parameters.AddWithValue("@NumComprobante", NumComprobante & "")
                        cmd.Parameters.AddWithValue("@Importe", importe & "")
                        cmd.Parameters.AddWithValue("@Cotizacion1", cotizacion1 & "")
                        cmd.Parameters.AddWithValue("@Cotizacion2", cotizacion2 & "")
                        cmd.Parameters.AddWithValue("@TipoCobro", TipoCobro & "")
                        cmd.Parameters.AddWithValue("@FechaCobro", FechaCobro & "")
                        cmd.Parameters.AddWithValue("@Cotizacion1MR", Cotizacion1MR & "")
                        cmd.Parameters.AddWithValue("@Cotizacion2MR", Cotizacion2MR & "")
                        cmd.Parameters.AddWithValue("@FechaProceso", FechaProceso & "")
                        cmd.Parameters.AddWithValue("@TotalDescuento", TotalDescuento)
                        cmd.Parameters.AddWithValue("@Vuelto", Vuelto)
                        cmd.ExecuteNonQuery()
                    Else
                        'actualiza la forma de cobro que ya existe
                        sql = ""
                        ' A repeated currency and payment type adds its amount to both
                        ' IMPORTECOBRO and SALDOCOBRO of the row inserted earlier, so within this
                        ' call the two columns stay equal.
                        sql = "UPDATE COBRANZAS SET IMPORTECOBRO = IMPORTECOBRO + @Importe, SALDOCOBRO = SALDOCOBRO + @Importe " & vbCrLf & _
                        "WHERE CODCOBRANZA = " & MaxCodigo & " and MON_CODMONEDA = @CodMoneda and CODFORCOBRO = @CodTipoCobro AND CODEMPRESA = " & CodEmpresa & ""
                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@Importe", importe & "")
                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(I).Item("CodMoneda"))
                        cmd.Parameters.AddWithValue("@CodTipoCobro", detFormaCobro.Rows(I).Item("CodTipoCobro"))
                        cmd.ExecuteNonQuery()
                    End If
                    ' Allocation step: the payment's main-currency amount is spent on DetFactura
                    ' installments in row order, starting where the previous payment row stopped.
                    If DetFactura.Rows.Count > 0 Then
                        Dim AFECTFACTPROV, CantidadDecimales As Integer
                        Dim CodCuota As Long
                        ' The amount still left to spend for this payment row. It shrinks as each
                        ' installment takes its share, and the loop stops once it reaches zero.
                        ImporteMonFactMonedaPrincipal = detFormaCobro.Rows(I).Item("importeMonedaPrincipal")
                        CantDecimales = detFormaCobro.Rows(I).Item("DecimalMonedaPrincipal") 'obtiene la cantidad de decimales de la moneda principal
                        ' When the previous payment used up its amount early, indicedescan points
                        ' one row past the last installment it touched. Stepping back one lets
                        ' this payment continue on that installment, which may be only partly
                        ' paid.
                        If vuelto2 <> 0 Then
                            If indicedescan > 0 Then indicedescan = indicedescan - 1
                        End If
                        For AFECTFACTPROV = indicedescan To DetFactura.Rows.Count - 1
                            ' Recorded on every pass so the next payment row knows where to
                            ' resume.
                            indicedescan = AFECTFACTPROV
                            If ImporteMonFactMonedaPrincipal > 0 Then      '0 kuanto sobre el saldo en moneda principal
                                vuelto2 = 0
                                CodMonFact = DetFactura.Rows(AFECTFACTPROV).Item("CODMONEDA")
                                cotizacionSaldo = DetFactura.Rows(AFECTFACTPROV).Item("COTIZACIONDEBITO")
                                ' Importe is the installment's still-open amount in its own
                                ' currency. It is reduced in memory after each allocation below,
                                ' so a later payment sees only what remains.
                                ImporteMon2Mr = DetFactura.Rows(AFECTFACTPROV).Item("Importe") 'importe de la cancelacion
                                SaldoMonFact = DetFactura.Rows(AFECTFACTPROV).Item("SALDOMONEDAPRINCIPAL")
                                CodCuota = DetFactura.Rows(AFECTFACTPROV).Item("CUOTA")
                                CotizacionFactDia = DetFactura.Rows(AFECTFACTPROV).Item("CotizacionDia")
                                ' CantidadDecimales is the installment currency's decimal count,
                                ' used when converting back. CantDecimales, the main currency's
                                ' count, is used when converting forward.
                                CantidadDecimales = DetFactura.Rows(AFECTFACTPROV).Item("CantidadDecimales")
                                ' Installments whose open amount is 0 or less are passed over
                                ' without writing anything.
                                If ImporteMon2Mr > 0 Then
                                    ImporteMonFact = ImporteMon2Mr
                                    ' Converts the installment's open amount to the main currency,
                                    ' rounded to the main currency's decimals. For example, 100 at
                                    ' a rate of 7000 with 0 decimals gives 700000.
                                    ImporteMonFact = Math.Round(ImporteMonFact * cotizacionSaldo, CantDecimales)
                                    ' If the installment is worth more than what is left of the
                                    ' payment, only the remainder is applied and the payment is
                                    ' used up. Otherwise its full converted value is subtracted
                                    ' from the payment and vueltoRecuperado is set. Example: with
                                    ' 500000 left and an installment worth 700000, 500000 is
                                    ' applied and 0 remains.
                                    If ImporteMonFact > ImporteMonFactMonedaPrincipal Then
                                        ImporteMonFact = ImporteMonFactMonedaPrincipal
                                        ImporteMonFactMonedaPrincipal = 0
                                    Else
                                        If ImporteMonFact = ImporteMonFactMonedaPrincipal Then
                                            ImporteMonFactMonedaPrincipal = ImporteMonFactMonedaPrincipal - ImporteMonFact
                                            vueltoRecuperado = 1
                                        Else
                                            If ImporteMonFact < ImporteMonFactMonedaPrincipal Then

                                                ImporteMonFactMonedaPrincipal = ImporteMonFactMonedaPrincipal - ImporteMonFact
                                                vueltoRecuperado = 1
                                            End If

                                        End If
                                    End If

                                    ' The applied main-currency amount goes back into the
                                    ' installment's currency, rounded to that currency's decimals,
                                    ' and both variables get the same value. Example: 500000 at
                                    ' rate 7000 with 2 decimals gives 71.43. Math.Round without a
                                    ' mode rounds halves to the even digit.
                                    SaldoMonFactAfect = Math.Round(ImporteMonFact / cotizacionSaldo, CantidadDecimales)
                                    ImporteMonFact = Math.Round(ImporteMonFact / cotizacionSaldo, CantidadDecimales)
                                    '///////////se almacena si el vuelto fue para para el tope del documento////////////////////////
                                    If vueltoRecuperado = 1 Then
                                        ' The round trip through the main currency can exceed the
                                        ' open amount. For example, 0.32 at rate 3 with 0 main
                                        ' decimals becomes 1, and 1 / 3 rounds back to 0.33. The
                                        ' amount is therefore capped at 0.32, so the balance is
                                        ' not reduced by more than is open.
                                        If ImporteMon2Mr < SaldoMonFactAfect Then
                                            SaldoMonFactAfect = ImporteMon2Mr
                                            ImporteMonFact = ImporteMon2Mr
                                        End If
                                    End If

                                    ' Converting Decimal to String uses the current culture. Where
                                    ' that culture writes 71,43, the replacements below turn it
                                    ' into 71.43 for the SQL parameter.
                                    Dim impCot As String = ImporteMonFact
                                    Dim impMon As String = SaldoMonFactAfect
                                    impCot = impCot.Replace(".", "")
                                    impCot = impCot.Replace(",", ".")
                                    impMon = impMon.Replace(".", "")
                                    impMon = impMon.Replace(",", ".")
                                    ' A CodPagare of 0 sends the allocation to FACTURAAFECTADA and
                                    ' FACTURACOBRAR. Any other value sends it to FACTURAAFECTADA2,
                                    ' PAGARECUOTAS and PAGARE, keyed by that CodPagare.
                                    If DetFactura.Rows(AFECTFACTPROV).Item("CodPagare") = 0 Then
                                        '////////////////////////////kuanto no uso el sp_afectar porky el vuelto se presenta en diferente moneda///////////////////////////////////
                                        sql = ""
                                        ' The next id is MAX + 1, read on this transaction's
                                        ' command. Rows inserted earlier in the same loop are
                                        ' therefore counted, and the lock held to the end of the
                                        ' transaction keeps another receipt from taking the same id.
                                        sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA WITH (UPDLOCK, HOLDLOCK)"
                                        cmd.CommandText = sql
                                        dr = cmd.ExecuteReader
                                        ' The Finally closes the reader before the INSERT that
                                        ' follows, and turns an id still at 0 into 1.
                                        Try
                                            dr.Read()
                                            MaxCodAfectada = dr("MAXAFECTADA") + 1
                                        Catch ex As Exception
                                        Finally
                                            dr.Close()
                                            If MaxCodAfectada = 0 Then MaxCodAfectada = 1
                                        End Try
                                        sql = ""
                                        ' IMPORTE stores the amount in the installment's currency.
                                        ' Currency and payment type come from the payment row,
                                        ' which links this allocation to the COBRANZAS row for
                                        ' that pair.
                                        sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                        "VALUES(" & MaxCodAfectada & ", " & MaxCodigo & ", @Codventa, @Cuota, @CodMoneda, " & vbCrLf & _
                                                    "@CodTipoCobro, @ImpCot, " & CodUsuario & ", " & CodEmpresa & ", Getdate())"

                                        cmd.CommandText = sql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@Codventa", DetFactura.Rows(AFECTFACTPROV).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@Cuota", DetFactura.Rows(AFECTFACTPROV).Item("Cuota"))
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(I).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodTipoCobro", detFormaCobro.Rows(I).Item("CodTipoCobro"))
                                        cmd.Parameters.AddWithValue("@ImpCot", impCot & "")
                                        cmd.ExecuteNonQuery()
                                        sql = ""
                                        ' The installment balance drops by the same value stored
                                        ' in FACTURAAFECTADA, since impCot and impMon come from
                                        ' equal numbers.
                                        sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- @ImpMon WHERE CODVENTA = @Codventa AND CODNUMEROCUOTA = @Cuota"
                                        cmd.CommandText = sql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@ImpMon", impMon & "")
                                        cmd.Parameters.AddWithValue("@Codventa", DetFactura.Rows(AFECTFACTPROV).Item("Codventa"))
                                        cmd.Parameters.AddWithValue("@Cuota", DetFactura.Rows(AFECTFACTPROV).Item("Cuota"))
                                        cmd.ExecuteNonQuery()

                                        ' Subtracts the applied amount, in the installment's
                                        ' currency, so the next payment row resumes with only the
                                        ' remainder.
                                        DetFactura.Rows(AFECTFACTPROV).Item("Importe") = DetFactura.Rows(AFECTFACTPROV).Item("Importe") - SaldoMonFactAfect

                                    Else
                                        '////////////////////////////kuanto no uso el sp_afectar porky el vuelto se presenta en diferente moneda///////////////////////////////////
                                        sql = ""
                                        ' FACTURAAFECTADA2 ids are counted on their own table,
                                        ' under the same lock scheme, but reuse the MaxCodAfectada
                                        ' variable.
                                        sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2 WITH (UPDLOCK, HOLDLOCK)"
                                        cmd.CommandText = sql
                                        dr = cmd.ExecuteReader
                                        Try
                                            dr.Read()
                                            MaxCodAfectada = dr("MAXAFECTADA") + 1
                                        Catch ex As Exception
                                        Finally
                                            dr.Close()
                                            If MaxCodAfectada = 0 Then MaxCodAfectada = 1
                                        End Try

                                        sql = ""
                                        ' Same shape as the FACTURAAFECTADA insert, with the
                                        ' note's CodPagare and installment number in place of the
                                        ' sale and installment.
                                        sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                        "VALUES(" & MaxCodAfectada & ", " & MaxCodigo & ", @CodPagare, @Cuota, @CodMoneda, " & vbCrLf & _
                                                    "@CodTipoCobro, @ImpCot, " & CodUsuario & ", " & CodEmpresa & ", Getdate())"

                                        cmd.CommandText = sql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(AFECTFACTPROV).Item("CodPagare"))
                                        cmd.Parameters.AddWithValue("@Cuota", DetFactura.Rows(AFECTFACTPROV).Item("Cuota"))
                                        cmd.Parameters.AddWithValue("@CodMoneda", detFormaCobro.Rows(I).Item("CodMoneda"))
                                        cmd.Parameters.AddWithValue("@CodTipoCobro", detFormaCobro.Rows(I).Item("CodTipoCobro"))
                                        cmd.Parameters.AddWithValue("@ImpCot", impCot & "")
                                        cmd.ExecuteNonQuery()
                                        sql = ""
                                        ' The note's installment balance and then the note's total
                                        ' balance are both reduced by the same amount.
                                        sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- @ImpMon WHERE CODPAGARE = @CodPagare AND NUMEROCUOTA = @Cuota"
                                        cmd.CommandText = sql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@ImpMon", impMon & "")
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(AFECTFACTPROV).Item("CodPagare"))
                                        cmd.Parameters.AddWithValue("@Cuota", DetFactura.Rows(AFECTFACTPROV).Item("Cuota"))
                                        cmd.ExecuteNonQuery()

                                        sql = ""
                                        sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- @ImpMon WHERE CODPAGARE = @CodPagare"
                                        cmd.CommandText = sql
                                        cmd.Parameters.Clear()
                                        cmd.Parameters.AddWithValue("@ImpMon", impMon & "")
                                        cmd.Parameters.AddWithValue("@CodPagare", DetFactura.Rows(AFECTFACTPROV).Item("CodPagare"))
                                        cmd.ExecuteNonQuery()
                                        ' Same in-memory reduction as in the invoice branch, so
                                        ' the next payment sees what is left on this installment.
                                        DetFactura.Rows(AFECTFACTPROV).Item("Importe") = DetFactura.Rows(AFECTFACTPROV).Item("Importe") - SaldoMonFactAfect

                                    End If

                                End If
                            Else
                                ' Reached when this payment has nothing left, or never had a
                                ' positive amount. The flag makes the next payment row step back
                                ' to the installment just before indicedescan.
                                vuelto2 = 1
                                Exit For
                            End If
                        Next
                    End If

                Next
                '///////////////////////INSERTA EL DETALLE DE CHQUE RECIBIDO//////////////////////
                If DetCheque.Rows.Count > 0 Then
                    Dim codEstado As Long
                    ' Looked up once for the whole receipt. The returned value is written as
                    ' CODESTADO on every check row below.
                    codEstado = sentfuncion.Validar_Tabla("CODESTADO", "ESTADOCHEQUE", "NUMESTADO", "0", CodEmpresa)
                    For I = 0 To DetCheque.Rows.Count - 1
                        importe = DetCheque.Rows(I).Item("importe")
                        importe = importe.Replace(".", "")
                        importe = importe.Replace(",", ".")
                        Dim cotizacion1 As String = DetCheque.Rows(I).Item("cotizacion1")
                        Dim cotizacion2 As String = DetCheque.Rows(I).Item("cotizacion2")

                        sql = ""
                        ' One CHEQUERECIBIDO row per check, keyed by the receipt number.
                        ' @codmoneda fills both COB_CODMONEDA and CODMONEDA.
                        sql = "INSERT INTO CHEQUERECIBIDO(CODCOBRANZA, CODSUCURSAL, CODESTADO, CODUSUARIO, " & vbCrLf & _
                        "CODEMPRESA, COB_CODMONEDA, CODFORCOBRO, NUMCHEQUE, CODMONEDA, CODBANCO, " & vbCrLf & _
                        "FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, LIBRADOR, FECGRA) " & vbCrLf & _
                        "VALUES (" & MaxCodigo & "," & CodSucursal & "," & codEstado & ", " & vbCrLf & _
                        "'" & CodUsuario & "'," & CodEmpresa & ", " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@codTipoFP, " & vbCrLf & _
                        "@numcheque, " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@codbanco, " & vbCrLf & _
                        "@vencimiento, " & vbCrLf & _
                        "@importe, " & vbCrLf & _
                        "@cotizacion1, " & vbCrLf & _
                        "@cotizacion2, " & vbCrLf & _
                        "@librador, " & vbCrLf & _
                        " Getdate() )"

                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@codmoneda", DetCheque.Rows(I).Item("codmoneda"))
                        cmd.Parameters.AddWithValue("@codTipoFP", DetCheque.Rows(I).Item("codTipoFP"))
                        cmd.Parameters.AddWithValue("@codbanco", DetCheque.Rows(I).Item("codbanco"))
                        cmd.Parameters.AddWithValue("@importe", importe & "")
                        cmd.Parameters.AddWithValue("@numcheque", DetCheque.Rows(I).Item("numerocheque") & "")
                        cmd.Parameters.AddWithValue("@vencimiento", DetCheque.Rows(I).Item("Vencimiento") & "")
                        ' The rates come as the payment rows' do: dots group thousands and
                        ' the comma is the decimal mark.
                        cotizacion1 = cotizacion1.Replace(".", "")
                        cotizacion2 = cotizacion2.Replace(".", "")
                        ' Completes the rate conversion begun above by turning the comma into a
                        ' dot, through Funcion.Cadenas.Reemplazar rather than String.Replace.
                        cmd.Parameters.AddWithValue("@cotizacion1", Funcion.Cadenas.Reemplazar(cotizacion1, ",", "."))
                        cmd.Parameters.AddWithValue("@cotizacion2", Funcion.Cadenas.Reemplazar(cotizacion2, ",", "."))
                        cmd.Parameters.AddWithValue("@librador", DetCheque.Rows(I).Item("librador") & "")
                        cmd.ExecuteNonQuery()

                    Next
                End If
                '/////////////////////////////INSERTA EL DETALLE DE TARJETA///////////////////////////
                If DetTarjeta.Rows.Count > 0 Then
                    ' Every card row is written with ESTADO 0.
                    Dim codestadoTarjeta As Long = 0
                    For I = 0 To DetTarjeta.Rows.Count - 1
                        importe = DetTarjeta.Rows(I).Item("importe")
                        importe = importe.Replace(".", "")
                        importe = importe.Replace(",", ".")
                        Dim cotizacion1 As String = DetTarjeta.Rows(I).Item("cotizacion1")
                        Dim cotizacion2 As String = DetTarjeta.Rows(I).Item("cotizacion2")
                        cotizacion1 = cotizacion1.Replace(".", "")
                        cotizacion2 = cotizacion2.Replace(".", "")
                        sql = ""
                        ' @codmoneda fills both CODMONEDA and CODMONEDATAR, and the receipt number
                        ' links each card payment to COBRANZAS.
                        sql = "INSERT INTO TARJETA(CODCOBRANZA, ESTADO, " & vbCrLf & _
                        "CODMONEDA, CODFORCOBRO,CODTARJETA, NUMTARJETA, CODMONEDATAR, " & vbCrLf & _
                        "IMPORTE, COTIZACION1, COTIZACION2) " & vbCrLf & _
                        "VALUES (" & MaxCodigo & "," & codestadoTarjeta & ", " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@codTipoFP, " & vbCrLf & _
                        "@codTarjeta, " & vbCrLf & _
                        "@numtarjeta, " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@importe, " & vbCrLf & _
                        "@cotizacion1, " & vbCrLf & _
                        "@cotizacion2)"

                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@codmoneda", DetTarjeta.Rows(I).Item("codmoneda"))
                        cmd.Parameters.AddWithValue("@codTipoFP", DetTarjeta.Rows(I).Item("codTipoFP"))
                        cmd.Parameters.AddWithValue("@codTarjeta", DetTarjeta.Rows(I).Item("codTarjeta"))
                        cmd.Parameters.AddWithValue("@importe", importe & "")
                        cmd.Parameters.AddWithValue("@numtarjeta", DetTarjeta.Rows(I).Item("numeroTarjeta") & "")
                        cmd.Parameters.AddWithValue("@cotizacion1", Funcion.Cadenas.Reemplazar(cotizacion1, ",", "."))
                        cmd.Parameters.AddWithValue("@cotizacion2", Funcion.Cadenas.Reemplazar(cotizacion2, ",", "."))
                        cmd.ExecuteNonQuery()
                    Next
                End If
                '/////////////////////////////////////////////////////////////
                If DetNCredito.Rows.Count > 0 Then
                    ' Credit-note rows are also written with ESTADO 0, through a variable of the
                    ' same name.
                    Dim codestadoTarjeta As Long = 0
                    For I = 0 To DetNCredito.Rows.Count - 1
                        importe = DetNCredito.Rows(I).Item("importe")
                        importe = importe.Replace(".", "")
                        importe = importe.Replace(",", ".")
                        Dim cotizacion1 As String = DetNCredito.Rows(I).Item("cotizacion1")
                        Dim cotizacion2 As String = DetNCredito.Rows(I).Item("cotizacion2")
                        cotizacion1 = cotizacion1.Replace(".", "")
                        cotizacion2 = cotizacion2.Replace(".", "")
                        sql = ""
                        ' @codmoneda again fills both currency columns, CODMONEDA and CODMONEDANC,
                        ' and NUMNOTACREDITO takes the row's NroCredito text.
                        sql = "INSERT INTO NOTACREDITO(CODCOBRANZA, ESTADO, " & vbCrLf & _
                        "CODMONEDA, CODFORCOBRO,CODCOMPROBANTE, NUMNOTACREDITO, CODMONEDANC, " & vbCrLf & _
                        "IMPORTE, COTIZACION1, COTIZACION2) " & vbCrLf & _
                        "VALUES (" & MaxCodigo & "," & codestadoTarjeta & ", " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@codTipoFP, " & vbCrLf & _
                        "@codTipCom, " & vbCrLf & _
                        "@nrocredito, " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@importe, " & vbCrLf & _
                        "@cotizacion1, " & vbCrLf & _
                        "@cotizacion2)"

                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@codmoneda", DetNCredito.Rows(I).Item("codmoneda"))
                        cmd.Parameters.AddWithValue("@codTipoFP", DetNCredito.Rows(I).Item("codTipoFP"))
                        cmd.Parameters.AddWithValue("@codTipCom", DetNCredito.Rows(I).Item("codTipCom"))
                        cmd.Parameters.AddWithValue("@importe", importe & "")
                        cmd.Parameters.AddWithValue("@nrocredito", DetNCredito.Rows(I).Item("NroCredito") & "")
                        cmd.Parameters.AddWithValue("@cotizacion1", Funcion.Cadenas.Reemplazar(cotizacion1, ",", "."))
                        cmd.Parameters.AddWithValue("@cotizacion2", Funcion.Cadenas.Reemplazar(cotizacion2, ",", "."))
                        cmd.ExecuteNonQuery()
                    Next
                End If

                If DetDefinido.Rows.Count > 0 Then
                    For I = 0 To DetDefinido.Rows.Count - 1
                        importe = DetDefinido.Rows(I).Item("importe")
                        importe = importe.Replace(".", "")
                        importe = importe.Replace(",", ".")
                        Dim cotizacion1 As String = DetDefinido.Rows(I).Item("cotizacion1")
                        Dim cotizacion2 As String = DetDefinido.Rows(I).Item("cotizacion2")

                        sql = ""
                        ' The lock is held to the end of the transaction, so each later
                        ' DetDefinido row's MAX includes rows inserted by earlier passes of this
                        ' loop.
                        sql = "SELECT MAX(CODDEFINIDO)AS MAXDEFINIDO FROM DEFINIDOS WITH (UPDLOCK, HOLDLOCK)"
                        cmd.CommandText = sql
                        dr = cmd.ExecuteReader
                        Try
                            dr.Read()
                            MaxCodigoDefinido = dr("MAXDEFINIDO") + 1
                        Catch ex As Exception

                        Finally
                            ' Closes the reader before the INSERT, and sets the id to 1 when it is
                            ' still 0.
                            dr.Close()
                            If MaxCodigoDefinido = 0 Then
                                MaxCodigoDefinido = 1
                            End If
                        End Try

                        sql = ""
                        ' Currency and payment type come from the DetDefinido row, and the receipt
                        ' number comes from MaxCodigo.
                        sql = "INSERT INTO DEFINIDOS(CODDEFINIDO , CODCOBRANZA, " & vbCrLf & _
                        "CODMONEDA, CODFORCOBRO, DESDEFINIDO) " & vbCrLf & _
                        "VALUES (" & MaxCodigoDefinido & ", " & MaxCodigo & ", " & vbCrLf & _
                        "@codmoneda, " & vbCrLf & _
                        "@codTipoFP, " & vbCrLf & _
                        "@desdefinido)"

                        cmd.CommandText = sql
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("@codmoneda", DetDefinido.Rows(I).Item("codmoneda"))
                        cmd.Parameters.AddWithValue("@codTipoFP", DetDefinido.Rows(I).Item("codTipoFP"))
                        cmd.Parameters.AddWithValue("@desdefinido", DetDefinido.Rows(I).Item("DesDefinido") & "")
                        cmd.ExecuteNonQuery()

                    Next
                End If
            End If


            '///////////////////////////////////////////////
            transaccion.Commit()
            ' The caller receives the receipt number only after the commit has succeeded.
            Insertar = MaxCodigo

        Catch ex As Exception
            ' The rollback names the same transaction started with BeginTransaction.
            Try
                ' If the rollback itself fails while the transaction still has a connection, only
                ' that error is shown and the function returns 0. Otherwise, as when the server has
                ' already ended the transaction, the original error is shown below.
                transaccion.Rollback("GeneraCobro")
            Catch ex2 As Exception
                If transaccion.Connection IsNot Nothing Then
                    MsgBox("Error" & vbCrLf & ex2.Message)
                    Insertar = 0
                    Exit Function

                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            ' Numbering starts at 1, so 0 is never a real receipt number and callers can test for
            ' it.
            Insertar = 0
        Finally
            ' The Finally also runs after the Exit Function in the rollback handler, so the
            ' connection is closed on every path out of the Try.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try

    End Function


End Class
