Imports System.Data.SqlClient

Partial Public Class Cobranzas

#Region "Modificar"

    ''' <summary>
    ''' Applies a receipt's payment lines to pending invoice or promissory-note installments inside
    ''' one transaction. It walks each detFormaCobro row and spends its SaldoFC across the
    ''' DetFactura rows in order. For each piece applied, it reduces the receipt balance, writes an
    ''' affected-document row, lowers the installment balance and records an APLICACIONRECIBO row.
    ''' It returns True after commit, or False after rollback and a message box. DetFactura is
    ''' changed in place: its Importe column is reduced by what was applied, and the caller holding
    ''' the same DataTable sees this.
    ''' </summary>
    Public Function Modificar(ByVal CodCobranza As Long, ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, _
                        ByVal CodComprobante As Long, ByVal NumComprobante As String, ByVal TipoCobro As String, ByVal FechaCobro As String, _
                        ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, ByVal Cotizacion1MR As String, _
                        ByVal Cotizacion2MR As String, ByVal CodCliente As Long, ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal DetFactura As DataTable, ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal) As Boolean


#Region "Variables"
        Dim i As Long
        Dim Total As Decimal
        Dim k As Decimal
        Dim saldo As Decimal
        Dim ImpFacturaEf As Decimal
        Dim CanDecimalMoneda As Integer
        Dim CodFacturaAfec As Long
        Dim CodAplicacion As Long
        Dim sw As Integer
        Dim ImporteML As Decimal
        Dim ImporteMME As Decimal
        Dim saldoMME As Decimal
        Dim CodCuota As Long
        Dim pos_in As Integer
        Dim ImpFacturaEfTotalML As Decimal
        Dim ImporteMLP As Decimal
#End Region

        cnn = New SqlConnection

        'Abrimos conexion y transaccion
        cnn = ser.Abrir
        Dim comando As SqlCommand = cnn.CreateCommand
        ' The transaction is named so that the rollback in the error handler can refer to it by
        ' name. Every statement below runs inside it, so a failure at any point undoes all the
        ' updates and inserts made by this call.
        Dim Tx As SqlTransaction = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")

        ' SqlClient rejects a command on a connection with a pending local transaction unless the
        ' command carries that transaction, so both are set before any ExecuteScalar or
        ' ExecuteNonQuery.
        comando.Connection = cnn
        comando.Transaction = Tx
        ' The parameters are created once and reused by every SQL statement below; only their
        ' values change per payment line. A Nothing date is sent as an empty string rather than
        ' left unset.
        comando.Parameters.AddWithValue("@FechaCobro", If(FechaCobro, ""))
        comando.Parameters.AddWithValue("@Cotizacion1Hoy", "")
        comando.Parameters.AddWithValue("@Cotizacion2Hoy", "")
        comando.Parameters.AddWithValue("@Cotizacion1Rec", "")
        comando.Parameters.AddWithValue("@Cotizacion2Rec", "")

        Try
            'Bloque para la numeracion 
            ' Read on this transaction, under a lock held until it ends, so two applications saved
            ' at the same time get two codes.
            comando.CommandText = "SELECT ISNULL(MAX(CODAPLICACION), 0) + 1 FROM APLICACIONRECIBO WITH (UPDLOCK, HOLDLOCK)"
            ' This single code is shared by every APLICACIONRECIBO row inserted in this call, so
            ' all the applications of one save are grouped under it.
            CodAplicacion = comando.ExecuteScalar

#Region "Cuota Recibo"

            Dim sw1 As Integer = 0
            Dim sw2 As Integer = 0
            Dim sw3 As Integer = 0
            ' POSCUOTA is the DetFactura index where application resumes. It survives from one
            ' payment line to the next, so the next line continues at the installment where the
            ' previous one ran out of money.
            Dim POSCUOTA As Integer = 0

            If detFormaCobro.Rows.Count > 0 Then

                ' Each row is one payment line of the receipt, with its own currency, payment
                ' type, exchange rates and amount still available to apply.
                For i1 = 0 To detFormaCobro.Rows.Count - 1
                    Dim importe_aux As String = detFormaCobro.Rows(i1)("importe") 'table el importe original
                    ' Converts text such as 1.234,56 into 1234.56: the thousands dots are dropped
                    ' and the decimal comma becomes a dot, the form SQL expects. The exchange-rate
                    ' strings below get the same treatment.
                    importe_aux = importe_aux.Replace(".", "")
                    importe_aux = importe_aux.Replace(",", ".")
                    Dim CotizacionFC As Decimal = detFormaCobro.Rows(i1)("cotizacion1")
                    Dim CotizacionFC2 As Decimal = detFormaCobro.Rows(i1)("cotizacion2")
                    Dim Cotizacion1Hoy As String = detFormaCobro.Rows(i1)("cotizacion1hoy")
                    Dim Cotizacion2Hoy As String = detFormaCobro.Rows(i1)("cotizacion2hoy")
                    Dim Cotizacion1 As String = detFormaCobro.Rows(i1)("cotizacion1recibohoy")
                    Dim Cotizacion2 As String = detFormaCobro.Rows(i1)("cotizacion2recibohoy")
                    Dim CanDecimalFC As Integer = detFormaCobro.Rows(i1)("CantidadDecimales")
                    Cotizacion1Hoy = Cotizacion1Hoy.Replace(".", "")
                    Cotizacion1Hoy = Cotizacion1Hoy.Replace(",", ".")
                    Cotizacion2Hoy = Cotizacion2Hoy.Replace(".", "")
                    Cotizacion2Hoy = Cotizacion2Hoy.Replace(",", ".")
                    Cotizacion1 = Cotizacion1.Replace(".", "")
                    Cotizacion1 = Cotizacion1.Replace(",", ".")
                    Cotizacion2 = Cotizacion2.Replace(".", "")
                    Cotizacion2 = Cotizacion2.Replace(",", ".")
                    ' The rates of the current payment line replace the previous line's values, so
                    ' the APLICACIONRECIBO inserts for this line store this line's rates.
                    comando.Parameters("@Cotizacion1Hoy").Value = Cotizacion1Hoy
                    comando.Parameters("@Cotizacion2Hoy").Value = Cotizacion2Hoy
                    comando.Parameters("@Cotizacion1Rec").Value = Cotizacion1
                    comando.Parameters("@Cotizacion2Rec").Value = Cotizacion2

                    '**************************Actualizar la tabla cobranza.
                    sql = ""
                    If DetFactura.Rows.Count > 0 Then


                        ' SaldoFC is the amount this payment line can still spend. It is compared
                        ' with Importe times COTIZACIONDEBITO, so both are in the same
                        ' main-currency units.
                        ImpFacturaEf = detFormaCobro.Rows(i1)("SaldoFC")

                        CanDecimalMoneda = detFormaCobro.Rows(i1)("DecimalMonedaPrincipal")

                        'SI ND la primera vez y cuota parcial
                        '***********************************
                        If sw2 <> 0 Then
                            If POSCUOTA > 0 Then

                                ' sw2 is 1 when the previous payment line stopped because its
                                ' money ran out. Stepping back one row revisits the installment it
                                ' was paying, which may be only partly covered. If that
                                ' installment was covered exactly, its Importe is now 0 and the
                                ' Importe_Det > 0 test skips it.
                                POSCUOTA = POSCUOTA - 1

                            End If

                        End If

                        '*********************************

                        If POSCUOTA = DetFactura.Rows.Count Then
                            ' Ends the processing of all remaining payment lines, not just the
                            ' current one.
                            Exit For
                        End If

                        For p = POSCUOTA To DetFactura.Rows.Count - 1
                            POSCUOTA = p
                            ' Once this payment line's amount is spent, the next installment is
                            ' not touched. POSCUOTA stays on it, and sw2 is set so the next line
                            ' backs up one row.
                            If ImpFacturaEf > 0 Then


                                sw2 = 0 'inicializamos en cero, para iniciar primero.


                                Dim CodMoneda_Det As Long
                                Dim CotizacionDebito_det As Decimal
                                Dim Importe_Det As Decimal
                                Dim SaldoML_det As Decimal
                                Dim CodCuota_Det As Long
                                Dim CotizacionDia_det As Decimal
                                Dim CanDecimal_Det As Integer
                                ' Each DetFactura row is one installment: of an invoice when
                                ' CodPagare is 0, otherwise of a promissory note. Importe holds
                                ' the part still unpaid in the installment's own currency.
                                CodMoneda_Det = DetFactura.Rows(p)("CODMONEDA")
                                CotizacionDebito_det = DetFactura.Rows(p)("COTIZACIONDEBITO")
                                Importe_Det = DetFactura.Rows(p)("Importe")
                                SaldoML_det = DetFactura.Rows(p)("SALDOMONEDAPRINCIPAL")
                                CodCuota_Det = DetFactura.Rows(p)("CUOTA")
                                CotizacionDia_det = DetFactura.Rows(p)("CotizacionDia")
                                CanDecimal_Det = DetFactura.Rows(p)("CantidadDecimales")


                                If Importe_Det > 0 Then

                                    ImporteMLP = Importe_Det
                                    ' Converts the installment into main currency. For example,
                                    ' Importe 100 at COTIZACIONDEBITO 3 gives 300.
                                    ImporteMLP = Math.Round(ImporteMLP * CotizacionDebito_det, CanDecimal_Det)

                                    ' Partial case: with 120 available against 300, only 120 is
                                    ' applied and the line's money drops to 0. Full case: with 500
                                    ' available, 300 is applied, 200 remains, and sw is set.
                                    If ImporteMLP > ImpFacturaEf Then
                                        ImporteMLP = ImpFacturaEf
                                        ImpFacturaEf = 0
                                    ElseIf ImporteMLP <= ImpFacturaEf Then

                                        ImpFacturaEf = ImpFacturaEf - ImporteMLP
                                        sw = 1

                                    End If


                                    saldo = ImporteMLP

                                    ' The applied amount in the payment line's currency, used for
                                    ' the receipt balance and IMPMONCOBRO. For example, 300 at
                                    ' CotizacionFC 6 gives 50.
                                    ImporteMME = Math.Round(ImporteMLP / CotizacionFC, CanDecimalFC)

                                    ImporteML = Math.Round(ImporteMLP / CotizacionDebito_det, CanDecimal_Det)

                                    ImporteMLP = Math.Round(ImporteMLP / CotizacionDebito_det, CanDecimal_Det)

                                    ' Multiplying, rounding, then dividing can come back slightly
                                    ' above the original Importe. When sw is 1 the result is
                                    ' clamped so an installment is never reduced by more than it
                                    ' owed.
                                    If sw = 1 Then
                                        If Importe_Det < ImporteML Then
                                            ImporteML = Importe_Det
                                            ImporteMLP = Importe_Det
                                        End If
                                    End If

                                    Dim saldoMLP As String = CStr(ImporteMLP)
                                    Dim saldoML As String = CStr(ImporteML)
                                    Dim saldoMe As String = CStr(ImporteMME)

                                    ' CStr formats with the current culture. The same dot and
                                    ' comma swap turns each decimal into SQL literal form before
                                    ' it is concatenated into the statements below.
                                    saldoMLP = saldoMLP.Replace(".", "")
                                    saldoMLP = saldoMLP.Replace(",", ".")
                                    saldoML = saldoML.Replace(".", "")
                                    saldoML = saldoML.Replace(",", ".")
                                    saldoMe = saldoMe.Replace(".", "")
                                    saldoMe = saldoMe.Replace(",", ".")

                                    sql = ""
                                    ' Lowers the receipt's outstanding balance for this payment
                                    ' line, matched by currency and payment type, by the amount in
                                    ' payment currency.
                                    sql = "UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO - " & saldoMe & " " & vbCrLf & _
                                          "WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = " & detFormaCobro.Rows(i1)("CodMoneda") & " and CODFORCOBRO = " & detFormaCobro.Rows(i1)("CodTipoCobro") & " AND CODEMPRESA = " & CodEmpresa & ""

                                    With comando
                                        .CommandText = sql
                                        .ExecuteNonQuery()
                                    End With

                                    '*************************************
                                    If DetFactura.Rows(p)("CodPagare") = 0 Then
                                        ' Next FACTURAAFECTADA code by MAX + 1. Reading a NULL MAX
                                        ' from an empty table makes the addition throw. The
                                        ' exception is swallowed, and i becomes 1 only if it is
                                        ' still 0.
                                        sql = ""
                                        sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA"
                                        With comando

                                            .CommandText = sql

                                            dr = .ExecuteReader

                                            Try
                                                dr.Read()
                                                i = dr!MAXAFECTADA + 1

                                            Catch ex As Exception

                                            Finally
                                                dr.Close()
                                                If i = 0 Then
                                                    i = 1
                                                End If

                                            End Try
                                        End With

                                        sql = ""
                                        ' Records which invoice installment this payment line
                                        ' covered, and how much in installment currency.
                                        sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                              "VALUES(" & i & ", " & CodCobranza & ", " & DetFactura.Rows(p)("Codventa") & ", " & DetFactura.Rows(p)("Cuota") & ", " & detFormaCobro.Rows(i1)("CodMoneda") & ", " & vbCrLf & _
                                               detFormaCobro.Rows(i1)("CodTipoCobro") & ", " & saldoMLP & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"

                                        With comando
                                            .CommandText = sql
                                            .ExecuteNonQuery()
                                        End With

                                        sql = ""
                                        ' Reduces the invoice installment's pending balance by the
                                        ' same installment-currency amount.
                                        sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA" & "- " & saldoML & " WHERE CODVENTA = " & DetFactura.Rows(p)("Codventa") & " AND CODNUMEROCUOTA = " & DetFactura.Rows(p)("Cuota") & ""


                                        With comando
                                            .CommandText = sql
                                            .ExecuteNonQuery()
                                        End With

                                        sql = ""
                                        ' TIPOAFECTADO receives CodPagare, which is 0 on this
                                        ' branch. CODAFECTADA links the row to the FACTURAAFECTADA
                                        ' code i just used.
                                        sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) " & vbCrLf & _
                                              "VALUES(" & CodAplicacion & ", " & i & "," & CodCobranza & ", " & detFormaCobro.Rows(i1)("CodMoneda") & ", " & detFormaCobro.Rows(i1)("CodTipoCobro") & ", @FechaCobro, " & DetFactura.Rows(p)("CodPagare") & ", " & vbCrLf & _
                                               "@Cotizacion1Hoy, @Cotizacion2Hoy, " & CodUsuario & ", " & CodEmpresa & ",  " & _
                                               "@Cotizacion1Rec, @Cotizacion2Rec, " & DetFactura.Rows(p)("Codventa") & ", " & DetFactura.Rows(p)("Cuota") & ", " & saldoMe & ")"
                                        With comando

                                            .CommandText = sql
                                            .ExecuteNonQuery()

                                        End With


                                        'Modificamos el detalle del monto en la factura.
                                        DetFactura.Rows(p)("Importe") = DetFactura.Rows(p)("Importe") - ImporteML

                                    Else

                                        sql = ""
                                        ' Promissory-note branch. It numbers FACTURAAFECTADA2 with
                                        ' the same MAX + 1 read and the same fallback as the
                                        ' invoice branch.
                                        sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2"
                                        With comando

                                            .CommandText = sql

                                            dr = .ExecuteReader

                                            Try
                                                dr.Read()
                                                i = dr!MAXAFECTADA + 1

                                            Catch ex As Exception

                                            Finally
                                                dr.Close()
                                                If i = 0 Then
                                                    i = 1
                                                End If

                                            End Try
                                        End With

                                        sql = ""
                                        ' CODPAGARE and NUMEROCUOTA identify the installment of
                                        ' the note that was paid.
                                        sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                         "VALUES(" & i & ", " & CodCobranza & ", " & DetFactura.Rows(p)("CodPagare") & ", " & DetFactura.Rows(p)("Cuota") & ", " & detFormaCobro.Rows(i1)("CodMoneda") & ", " & vbCrLf & _
                                          detFormaCobro.Rows(i1)("CodTipoCobro") & ", " & saldoMLP & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"

                                        With comando
                                            .CommandText = sql
                                            .ExecuteNonQuery()
                                        End With


                                        sql = ""
                                        ' Both the note's installment balance and the note's total
                                        ' balance drop by the applied amount, keeping the two
                                        ' consistent.
                                        sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO" & _
                                            "- " & saldoML & " WHERE CODPAGARE = " & DetFactura.Rows(p)("CodPagare") & " AND NUMEROCUOTA = " & DetFactura.Rows(p)("Cuota") & ""
                                        With comando
                                            .CommandText = sql
                                            .ExecuteNonQuery()
                                        End With

                                        sql = ""
                                        sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE" & _
                                            "- " & saldoML & " WHERE CODPAGARE = " & DetFactura.Rows(p)("CodPagare") & ""
                                        With comando
                                            .CommandText = sql
                                            .ExecuteNonQuery()
                                        End With



                                        sql = ""
                                        ' TIPOAFECTADO here carries the nonzero CodPagare, which
                                        ' tells these application rows apart from invoice ones.
                                        sql = "INSERT INTO APLICACIONRECIBO(CODAPLICACION, CODAFECTADA, CODCOBRANZA, CODMONEDA, CODFORCOBRO, FECHAAPLICACION, TIPOAFECTADO, COTIZACION1, COTIZACION2, CODUSUARIO, CODEMPRESA, COTIZACION1REC, COTIZACION2REC, CODVENTA, CODNUMCUOTA, IMPMONCOBRO) " & vbCrLf & _
                                              "VALUES(" & CodAplicacion & ", " & i & ", " & CodCobranza & ",  " & detFormaCobro.Rows(i1)("CodMoneda") & ", " & detFormaCobro.Rows(i1)("CodTipoCobro") & ", @FechaCobro, " & DetFactura.Rows(p)("CodPagare") & ", " & vbCrLf & _
                                               "@Cotizacion1Hoy, @Cotizacion2Hoy, " & CodUsuario & ", " & CodEmpresa & ",  " & _
                                               "@Cotizacion1Rec, @Cotizacion2Rec," & DetFactura.Rows(p)("Codventa") & ", " & DetFactura.Rows(p)("Cuota") & ", " & saldoMe & ")"
                                        With comando

                                            .CommandText = sql
                                            .ExecuteNonQuery()

                                        End With


                                        'Modificamos el detalle del monto en la factura.
                                        DetFactura.Rows(p)("Importe") = DetFactura.Rows(p)("Importe") - ImporteML


                                    End If 'End pagarecuotas
                                End If
                            Else
                                ' Leaving with POSCUOTA = p means the next payment line will start
                                ' one row earlier, at the installment this line may have left
                                ' partly paid.
                                sw2 = 1
                                Exit For
                            End If
                        Next

                    End If
                Next
            End If
#End Region

            ' Committing only after every payment line has been applied makes the whole receipt
            ' change succeed or fail together.
            Tx.Commit()
            Modificar = True

        Catch ex As Exception
            Try
                ' If the rollback itself fails with a SqlException while the transaction still has
                ' a connection, that error is shown instead of the original one.
                Tx.Rollback("GeneraCobro")
            Catch exsql As SqlClient.SqlException
                If Not Tx.Connection Is Nothing Then

                    MsgBox("Error" & vbCrLf & exsql.Message)
                    Return False
                End If
            End Try

            ' Reached after a successful rollback, or when the failed rollback left the
            ' transaction without a connection. The original exception's message is shown.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False

        Finally
            ' Runs on success and on every failure path, so the connection is closed and handed to
            ' ser.Cerrar whether the transaction committed or rolled back.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region


End Class
