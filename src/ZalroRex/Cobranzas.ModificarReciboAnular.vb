' Records how a receipt's payment forms are applied to instalments, and cancels a sale, each
' inside one SQL Server transaction that is committed on success and rolled back on any error.
' Modificar_Recibo makes two passes over the instalment rows in DetFactura. The first spreads each
' payment form's remaining balance over what is owed and lowers that form's SALDOCOBRO. The second
' applies each row's receipt amount to the receipt's SALDORECIBO and to either a FACTURACOBRAR or
' a PAGARE instalment, and logs it in the affected-item tables and APLICACIONRECIBO. anular
' returns sold quantities to branch stock, deletes the sale's receivables and marks the sale; both
' methods open through ser.Abrir, release through ser.Cerrar and report failure by returning
' False.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.SqlClient.SqlConnection
Imports System.Globalization
Imports BD.ABD
Partial Public Class Cobranzas

    ''' <summary>
    ''' Each method reuses one SqlCommand for many statements, so a name already in its Parameters
    ''' collection has its value replaced instead of a second parameter with that name being added
    ''' on the next loop iteration.
    ''' </summary>
    Private Shared Sub FijarParametro(ByVal cmd As SqlCommand, ByVal nombre As String, ByVal valor As Object)
        If cmd.Parameters.Contains(nombre) Then
            cmd.Parameters(nombre).Value = valor
        Else
            cmd.Parameters.AddWithValue(nombre, valor)
        End If
    End Sub

    ''' <summary>
    ''' Expects text already in invariant form. Callers get there by deleting dots and turning
    ''' commas into dots, so "1.234,56" becomes "1234.56" and parses to 1234.56. Text that is empty
    ''' or not a number makes Parse throw, which in the methods below ends in their Catch and a
    ''' rollback.
    ''' </summary>
    Private Shared Function ADecimal(ByVal valor As String) As Decimal
        Return Decimal.Parse(valor, NumberStyles.Number, CultureInfo.InvariantCulture)
    End Function

    Public Function Modificar_Recibo(ByVal CodCobranza As Long, ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal) As Boolean

        ' The new SqlConnection is replaced at once by what ser.Abrir returns, and
        ' BeginTransaction needs that connection open. These steps run before the Try, so a
        ' failure here reaches the caller instead of the Catch below.
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim transaccion As SqlTransaction
        ' The Catch rolls back by this same name, which undoes every statement the call has run.
        transaccion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")

        cmd.Connection = cnn
        cmd.Transaction = transaccion
        ' Added once because every APLICACIONRECIBO row of this call uses the same date; a null
        ' date is sent as an empty string.
        cmd.Parameters.AddWithValue("@FechaCobro", If(FechaCobro, ""))
        ' One CODAPLICACION is used for every APLICACIONRECIBO row this call inserts. It is read
        ' inside the Try, on this transaction, under a lock held until the transaction ends.
        Dim CodAfectada As Long
        Dim CodAfectada2 As Long
        Dim Saldo As Decimal
        Dim ImporteCuota As Decimal
        Dim ImporteCuotaMonCobro As Decimal
        Dim CodMoneda As Integer
        Dim CantDecimales As Integer
        Dim Cotizacion As Decimal
        Dim CodTipoCobro As Long
        Dim Cotizacion1 As Decimal
        Dim Cotizacion2 As Decimal
        Dim cotizacion1hoy As String
        Dim cotizacion2hoy As String
        Dim cotizacion1recibohoy As String
        Dim cotizacion2recibohoy As String
        Dim CantidadDecimales As Integer
        Dim Filacobro As Integer
        Dim FilacobroFC As Integer
        Dim FilacobroVenta As Integer
        Dim Filafactura As Integer
        Dim actualizar As Integer
        Dim AcumuladorCobro As Integer
        Dim AcumuladorFactura As Integer
        Dim Nrofilas As Integer
        Dim y As Integer
        Dim cfila As Integer
        Dim ffila As Integer
        Dim ImportefacturaMC As Decimal
        Dim _cotiz1MR As String
        Dim _cotiz2MR As String
        Dim _cotiz1RH As String
        Dim _cotiz2RH As String
        Dim canDecimales As Integer

        Dim ImporteCuota_aux, Cotizacion_aux As Decimal

        Try
            ' ISNULL makes the first key 1 when APLICACIONRECIBO is empty.
            cmd.CommandText = "SELECT ISNULL(MAX(CODAPLICACION), 0) + 1 FROM APLICACIONRECIBO WITH (UPDLOCK, HOLDLOCK)"
            CodAfectada = cmd.ExecuteScalar
            Filafactura = 0
            AcumuladorFactura = 0
            AcumuladorCobro = 0
            Filacobro = 0

            ' First pass: each payment form spends its remaining main-currency balance (SaldoFC)
            ' over what is still owed on the instalments, in row order. Each application is taken
            ' off that form's SALDOCOBRO and off what the instalment still owes (Pendiente).
            Dim Pendiente(DetFactura.Rows.Count - 1) As Decimal
            For f = 0 To DetFactura.Rows.Count - 1
                Pendiente(f) = DetFactura.Rows(f)("Importe")
            Next
            If detFormaCobro.Rows.Count > 0 Then

                For y = 0 To detFormaCobro.Rows.Count - 1
                    Dim ImportexFormaCobro As String
                    ImportexFormaCobro = detFormaCobro.Rows(y)("importe")
                    CodMoneda = detFormaCobro.Rows(y)("CodMoneda")
                    ImportexFormaCobro = ImportexFormaCobro.Replace(".", "")
                    ImportexFormaCobro = ImportexFormaCobro.Replace(",", ".")
                    CodTipoCobro = detFormaCobro.Rows(y)("CodTipoCobro")
                    ' Cotizacion1 converts main-currency amounts into this form's own currency
                    ' further down.
                    Cotizacion1 = detFormaCobro.Rows(y)("cotizacion1")
                    Cotizacion2 = detFormaCobro.Rows(y)("cotizacion2")
                    cotizacion1hoy = detFormaCobro.Rows(y)("cotizacion1hoy")
                    cotizacion2hoy = detFormaCobro.Rows(y)("cotizacion2hoy")
                    cotizacion1recibohoy = detFormaCobro.Rows(y)("cotizacion1recibohoy")
                    cotizacion2recibohoy = detFormaCobro.Rows(y)("cotizacion2recibohoy")
                    canDecimales = detFormaCobro.Rows(y)("CantidadDecimales")

                    ' The four rates are normalised for ADecimal. They, CodMoneda and CodTipoCobro
                    ' are read again by the second pass, which sees the values left by the last
                    ' payment form this loop reached.
                    cotizacion1hoy = cotizacion1hoy.Replace(".", "")
                    cotizacion1hoy = cotizacion1hoy.Replace(",", ".")
                    cotizacion2hoy = cotizacion2hoy.Replace(".", "")
                    cotizacion2hoy = cotizacion2hoy.Replace(",", ".")
                    cotizacion1recibohoy = cotizacion1recibohoy.Replace(".", "")
                    cotizacion1recibohoy = cotizacion1recibohoy.Replace(",", ".")
                    cotizacion2recibohoy = cotizacion2recibohoy.Replace(".", "")
                    cotizacion2recibohoy = cotizacion2recibohoy.Replace(",", ".")


                    sql = ""
                    'SE ACTUALIZA EL SALDO AL DISMINUIR EL TOTAL IMPORTE 
                    If DetFactura.Rows.Count > 0 Then
                        ' Saldo is this form's balance in the main currency; it shrinks as
                        ' instalments are paid, and reaching 0 ends this form's turn at the
                        ' current row.
                        Saldo = detFormaCobro.Rows(y)("SaldoFC")
                        CantDecimales = detFormaCobro.Rows(y)("DecimalMonedaPrincipal")
                        ' The previous form ran out of balance at row Filafactura. Stepping back
                        ' one row lets this form continue with what is still owed on the last
                        ' instalment the previous form paid.
                        If AcumuladorFactura <> 0 Then
                            If Filafactura > 0 Then
                                Filafactura = Filafactura - 1
                            End If
                        End If
                        'ARREGLO PARA QUE NO SE REPITA LA FILA SI EL COBRO TIENE 2 MONEDAS
                        If y > 0 And AcumuladorFactura = 0 And Filafactura = DetFactura.Rows.Count - 1 And Pendiente(Filafactura) = 0 Then
                            Exit For
                        End If
                        ' Filafactura tracks the row being paid so the next form can resume from
                        ' it.
                        For f = Filafactura To DetFactura.Rows.Count - 1
                            Filafactura = f
                            ' Trace with Pendiente 100, COTIZACIONDEBITO 7000, two decimals and
                            ' Saldo 500000: 700000 is capped to 500000 and Saldo becomes 0, the
                            ' instalment is credited with 500000 / 7000 = 71.43, Pendiente drops
                            ' to 28.57, and the next row finds Saldo 0, sets AcumuladorFactura and
                            ' leaves the loop.
                            If Saldo > 0 Then
                                AcumuladorFactura = 0
                                Dim codVenta As Long = DetFactura.Rows(f)("CODMONEDA")
                                Cotizacion_aux = DetFactura.Rows(f)("COTIZACIONDEBITO")
                                ImporteCuota_aux = Pendiente(f)
                                ImporteCuota = DetFactura.Rows(f)("SALDOMONEDAPRINCIPAL")
                                Dim Cuota As Long = DetFactura.Rows(f)("CUOTA")
                                Cotizacion = DetFactura.Rows(f)("CotizacionDia")
                                Dim CantidadDecimales_aux As Integer = DetFactura.Rows(f)("CantidadDecimales")
                                If ImporteCuota_aux > 0 Then
                                    ImportefacturaMC = ImporteCuota_aux
                                    ' Converts what the instalment still owes to the main
                                    ' currency, e.g. 100 × 7000 = 700000. It is capped by what is
                                    ' left of this form's balance.
                                    ImportefacturaMC = Math.Round(ImportefacturaMC * Cotizacion_aux, CantidadDecimales_aux)
                                    ' When the instalment costs more than what is left, the whole
                                    ' remainder goes to it; otherwise it is paid in full and the
                                    ' rest of Saldo moves on to the next row.
                                    If ImportefacturaMC > Saldo Then
                                        ImportefacturaMC = Saldo
                                        Saldo = 0
                                    ElseIf ImportefacturaMC <= Saldo Then
                                        Saldo = Saldo - ImportefacturaMC
                                        FilacobroFC = 1
                                    End If
                                    Dim impMC_AUX As Decimal = ImportefacturaMC
                                    ' AUXA is the applied amount in this payment form's currency,
                                    ' rounded to its decimals, and is what SALDOCOBRO is lowered
                                    ' by. ImporteCuota is the same amount back in the instalment's
                                    ' currency, and is what Pendiente is lowered by.
                                    Dim AUXA = Math.Round(ImportefacturaMC / Cotizacion1, canDecimales)
                                    ImporteCuota = Math.Round(ImportefacturaMC / Cotizacion_aux, CantidadDecimales_aux)
                                    ImportefacturaMC = Math.Round(ImportefacturaMC / Cotizacion_aux, CantidadDecimales_aux)
                                    ' Converting the amount there and back can round above what
                                    ' the instalment still owes, so it is clamped to that.
                                    If FilacobroFC = 1 Then
                                        If ImporteCuota_aux < ImporteCuota Then
                                            ImporteCuota = ImporteCuota_aux
                                            ImportefacturaMC = ImporteCuota_aux
                                        End If
                                    End If
                                    Pendiente(f) = Pendiente(f) - ImporteCuota
                                    Dim impMC_AUX2 As String = ImportefacturaMC
                                    Dim ImporteCuota_AUX3 As String = ImporteCuota
                                    Dim AUXA_AUX As String = AUXA
                                    impMC_AUX2 = impMC_AUX2.Replace(".", "")
                                    impMC_AUX2 = impMC_AUX2.Replace(",", ".")
                                    ImporteCuota_AUX3 = ImporteCuota_AUX3.Replace(".", "")
                                    ImporteCuota_AUX3 = ImporteCuota_AUX3.Replace(",", ".")
                                    ' The decimal is turned into text and normalised the same way
                                    ' as the input strings before ADecimal reads it.
                                    AUXA_AUX = AUXA_AUX.Replace(".", "")
                                    AUXA_AUX = AUXA_AUX.Replace(",", ".")

                                    sql = ""
                                    ' Only the COBRANZAS row of this receipt whose currency and
                                    ' payment-form code match this form is lowered.
                                    sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO - @SaldoCobro " + vbCrLf + "WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = @MonCodMoneda and CODFORCOBRO = @CodForCobro AND CODEMPRESA = " & CodEmpresa & ""
                                    FijarParametro(cmd, "@SaldoCobro", ADecimal(AUXA_AUX))
                                    FijarParametro(cmd, "@MonCodMoneda", detFormaCobro.Rows(y)("CodMoneda"))
                                    FijarParametro(cmd, "@CodForCobro", detFormaCobro.Rows(y)("CodTipoCobro"))
                                    cmd.CommandText = sql
                                    cmd.ExecuteNonQuery()
                                End If
                            Else
                                AcumuladorFactura = 1
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
            ' ******************************
            '   Actualizar VENTAS & COBRANZAS
            ' ******************************
            'actualizo venta
            If DetFactura.Rows.Count > 0 Then
                If AcumuladorFactura <> 0 Then
                    If Filafactura > 0 Then
                        Filafactura = Filafactura - 1
                    End If
                End If

                ' Second pass: each row's impRecibo is what the receipt pays on that instalment.
                ' The loop stops at the first row whose impRecibo is not above 0, so rows after it
                ' are not applied.
                For i = 0 To DetFactura.Rows.Count - 1
                    Saldo = DetFactura.Rows(i)("impRecibo")
                    Filafactura = i
                    If Saldo > 0 Then

                        AcumuladorFactura = 0
                        Dim codVenta As Long = DetFactura.Rows(i)("CODMONEDA")
                        Cotizacion_aux = DetFactura.Rows(i)("COTIZACIONDEBITO")
                        ' Uses the row's Importe rather than Pendiente, since the first pass never
                        ' wrote back to DetFactura.
                        ImporteCuota_aux = DetFactura.Rows(i)("Importe")
                        ImporteCuota = DetFactura.Rows(i)("SALDOMONEDAPRINCIPAL")
                        Dim Cuota As Long = DetFactura.Rows(i)("CUOTA")
                        Cotizacion = DetFactura.Rows(i)("CotizacionDia")
                        Dim CantidadDecimales_aux As Integer = DetFactura.Rows(i)("CantidadDecimales")
                        If ImporteCuota_aux > 0 Then
                            ImportefacturaMC = ImporteCuota_aux
                            ' The applied amount is the smaller of Importe and impRecibo: Importe
                            ' 100 with impRecibo 60 applies 60, with impRecibo 150 applies 100.
                            ' ImporteCuota and ImportefacturaMC both end up holding that amount.
                            If ImportefacturaMC > Saldo Then
                                ImportefacturaMC = Saldo
                                Saldo = 0
                            ElseIf ImportefacturaMC <= Saldo Then
                                Saldo = Saldo - ImportefacturaMC
                                FilacobroVenta = 1
                            End If
                            ImporteCuota = ImportefacturaMC
                            If FilacobroVenta = 1 Then
                                If ImporteCuota_aux < ImporteCuota Then
                                    ImporteCuota = ImporteCuota_aux
                                    ImportefacturaMC = ImporteCuota_aux
                                End If
                            End If
                            Dim CodMonedaFactura As String = DetFactura.Rows(i)("CodMoneda")
                            Dim ImpFacturaMC As String = ImportefacturaMC
                            Dim AUXA_2 As String = ImporteCuota
                            ImpFacturaMC = ImpFacturaMC.Replace(".", "")
                            ImpFacturaMC = ImpFacturaMC.Replace(",", ".")
                            AUXA_2 = AUXA_2.Replace(".", "")
                            AUXA_2 = AUXA_2.Replace(",", ".")

                            sql = ""
                            ' @ImporteAplicado and @ImpFacturaMC carry the same value here. The
                            ' parameters are set before any SQL text because every statement that
                            ' follows for this row reads them.
                            FijarParametro(cmd, "@ImporteAplicado", ADecimal(AUXA_2))
                            FijarParametro(cmd, "@ImpFacturaMC", ADecimal(ImpFacturaMC))
                            FijarParametro(cmd, "@CodVenta", DetFactura.Rows(i)("Codventa"))
                            FijarParametro(cmd, "@Cuota", DetFactura.Rows(i)("Cuota"))
                            FijarParametro(cmd, "@CodPagare", DetFactura.Rows(i)("CodPagare"))
                            FijarParametro(cmd, "@Cotizacion1Hoy", ADecimal(cotizacion1hoy))
                            FijarParametro(cmd, "@Cotizacion2Hoy", ADecimal(cotizacion2hoy))
                            FijarParametro(cmd, "@Cotizacion1ReciboHoy", ADecimal(cotizacion1recibohoy))
                            FijarParametro(cmd, "@Cotizacion2ReciboHoy", ADecimal(cotizacion2recibohoy))
                            ' Every applied row lowers the receipt's SALDORECIBO, whichever branch
                            ' follows.
                            sql = "UPDATE COBRANZAS SET SALDORECIBO = SALDORECIBO - @ImporteAplicado " + vbCrLf + "WHERE CODCOBRANZA = " & CodCobranza & " AND CODEMPRESA = " & CodEmpresa & ""
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()

                            ' SI ES IGUAL A 0 INSERTA EN LA tabla FACTURA AFECTADA QUE REGISTRA LAS CANCELACIONES DE VENTA
                            If DetFactura.Rows(i)("CodPagare") = 0 Then

                                'Obtener sig numero para tabla lineas
                                sql = ""
                                ' The next CODAFECTADA is read as MAX + 1 on this transaction.
                                sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                cmd.CommandText = sql
                                dr = cmd.ExecuteReader
                                ' Any error while reading is swallowed; CodAfectada2 then keeps
                                ' its previous value, and if that is still 0 Finally turns it into
                                ' 1, so the key never goes out as 0.
                                Try
                                    dr.Read()
                                    CodAfectada2 = dr!MAXAFECTADA + 1
                                Catch
                                Finally
                                    dr.Close()
                                    If CodAfectada2 = 0 Then
                                        CodAfectada2 = 1
                                    End If
                                End Try


                                sql = ""
                                ' Records the payment against the invoice instalment under the key
                                ' just read; CodMoneda and CodTipoCobro are the values left by the
                                ' first pass.
                                sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " + vbCrLf + "VALUES(" & CodAfectada2 & ", " & CodCobranza & ", @CodVenta, @Cuota, " & CodMoneda & ", " & vbCrLf & "" & CodTipoCobro & ", @ImpFacturaMC, " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()
                                sql = ""
                                ' Lowers that instalment's own balance by the same applied amount.
                                sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- @ImporteAplicado WHERE CODVENTA = @CodVenta AND CODNUMEROCUOTA = @Cuota"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()
                                sql = ""

                                ' Links the shared CODAPLICACION to the FACTURAAFECTADA row
                                ' through CodAfectada2; TIPOAFECTADO receives CodPagare, which is
                                ' 0 on this branch.
                                sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) " + vbCrLf + "VALUES(" & CodAfectada & ", " & CodAfectada2 & ", " & CodCobranza & ",  " & CodMoneda & ", " & CodTipoCobro & ", @FechaCobro, @CodPagare, " & vbCrLf & "@Cotizacion1Hoy, @Cotizacion2Hoy, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1ReciboHoy, @Cotizacion2ReciboHoy,@CodVenta, @Cuota, @ImpFacturaMC)"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()
                                ' Writes the applied amount back to the caller's DataTable, so its
                                ' Importe afterwards holds what the instalment still owes; this
                                ' in-memory change is separate from the transaction.
                                DetFactura.Rows(i)("Importe") = DetFactura.Rows(i)("Importe") - ImporteCuota
                            Else
                                sql = ""
                                ' Same MAX + 1 scheme and fallback to 1 as above, on
                                ' FACTURAAFECTADA2.
                                sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                cmd.CommandText = sql
                                dr = cmd.ExecuteReader
                                Try
                                    dr.Read()
                                    CodAfectada2 = dr!MAXAFECTADA + 1
                                Catch
                                Finally
                                    dr.Close()
                                    If CodAfectada2 = 0 Then
                                        CodAfectada2 = 1
                                    End If
                                End Try

                                sql = ""
                                sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " + vbCrLf + "VALUES(" & CodAfectada2 & ", " & CodCobranza & ", @CodPagare, @Cuota, " & CodMoneda & ", " & vbCrLf & "" & CodTipoCobro & ", @ImpFacturaMC, " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()


                                sql = ""
                                ' This branch lowers both the instalment balance in PAGARECUOTAS
                                ' and the total in PAGARE by the same amount.
                                sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- @ImporteAplicado WHERE CODPAGARE = @CodPagare AND NUMEROCUOTA = @Cuota"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()

                                sql = ""
                                sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- @ImporteAplicado WHERE CODPAGARE = @CodPagare"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()


                                ' Same APLICACIONRECIBO row as the invoice branch, but
                                ' CodAfectada2 now points at FACTURAAFECTADA2 and TIPOAFECTADO
                                ' holds the non-zero CodPagare.
                                sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) " + vbCrLf + "VALUES(" & CodAfectada & ", " & CodAfectada2 & ", " & CodCobranza & ",  " & CodMoneda & ", " & CodTipoCobro & ", @FechaCobro, @CodPagare, " & vbCrLf & "@Cotizacion1Hoy, @Cotizacion2Hoy, " & CodUsuario & ", " & CodEmpresa & ",  @Cotizacion1ReciboHoy, @Cotizacion2ReciboHoy,@CodVenta, @Cuota, @ImpFacturaMC)"
                                cmd.CommandText = sql
                                cmd.ExecuteNonQuery()
                                DetFactura.Rows(i)("Importe") = DetFactura.Rows(i)("Importe") - ImporteCuota

                            End If

                        End If
                    Else
                        AcumuladorFactura = 1
                        Exit For
                    End If
                Next
            End If
            ' Commit happens only after both passes; an exception anywhere before it goes to the
            ' Catch and the whole call is rolled back.
            transaccion.Commit()
            Return True
        Catch ex As Exception
            Try
                ' If the rollback itself throws while the transaction still has a connection, only
                ' the rollback error is shown; otherwise the original error is shown. Either way
                ' the method returns False and does not rethrow.
                transaccion.Rollback("GeneraCobro")
            Catch ex2 As Exception
                If Not transaccion.Connection Is Nothing Then
                    MsgBox("Error" + vbCrLf + ex2.Message)
                    Return False
                End If
            End Try
            MsgBox("Error" + vbCrLf + ex.Message)
            Return False
        Finally
            ' Runs after each Return above as well, closing the connection and handing it to
            ' ser.Cerrar.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Cancels sale cod_venta in one transaction: returns each detail's quantity to the branch
    ''' stock, deletes its receivable instalments when detcobranza has rows, and sets ESTADO to 1.
    ''' detcobranza is only checked for being non-empty; its rows are never read. On an error it
    ''' rolls back and returns False without showing a message.
    ''' </summary>
    Public Function anular(ByVal cod_venta As Long, ByVal codigo_sucursal As Long, ByVal detalles As DataTable, ByVal detcobranza As DataTable) As Boolean
        cnn = New SqlConnection
        cnn = ser.Abrir()
        Dim cmd As SqlCommand = cnn.CreateCommand
        Dim transaccion As SqlTransaction
        transaccion = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Comprobanteventas")

        cmd.Connection = cnn
        cmd.Transaction = transaccion

        Try

            For i = 0 To detalles.Rows.Count - 1
                Dim cantidad As String
                ' Quantities arrive as comma-decimal text, so "1.500,25" becomes "1500.25" and
                ' 1500.25 is added back.
                cantidad = detalles.Rows(i)("cantidad")
                cantidad = cantidad.Replace(".", "")
                cantidad = cantidad.Replace(",", ".")
                'actualizo productosucursal
                sql = ""
                ' Adds rather than sets, so stock rises by what the sale had taken; a product with
                ' no row for this branch changes nothing and raises no error.
                sql = "UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @Cantidad " + vbCrLf + "WHERE CODSUCURSAL = " & codigo_sucursal & " AND CODPRODUCTO = @CodProducto"
                FijarParametro(cmd, "@Cantidad", ADecimal(cantidad))
                FijarParametro(cmd, "@CodProducto", detalles.Rows(i)("Codproducto"))
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next

            'ELIMINA EL CREDITO SI ES QUE EXISTE COMO COBRAR
            If detcobranza.Rows.Count > 0 Then
                sql = ""
                ' Removes every FACTURACOBRAR instalment of the sale, not only those listed in
                ' detcobranza.
                sql = "DELETE FROM FACTURACOBRAR WHERE CODVENTA = " & cod_venta & ""
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End If

            'actualizo venta
            sql = ""
            ' Runs whether or not instalments were deleted.
            sql = "UPDATE VENTAS SET ESTADO = 1 " + vbCrLf + "WHERE CODVENTA = " & cod_venta & ""
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            transaccion.Commit()
            Return True
        Catch ex As Exception
            Try
                ' Rolls back by the transaction's name; a rollback that throws still ends in
                ' False.
                transaccion.Rollback("Comprobanteventas")
            Catch ex2 As Exception
                If Not transaccion.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ' Only ser.Cerrar is called here, while Modificar_Recibo calls cnn.Close before it.
            ser.Cerrar(cnn)

        End Try
    End Function

End Class
