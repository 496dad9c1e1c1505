Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports Funcion
Imports System.Security.Cryptography


Partial Public Class Cobranzas
    ''' <summary>
    ''' Records one receipt inside a single transaction and returns its collection code, or 0 on
    ''' failure. It may first advance the receipt counter. Each payment-form row then either creates
    ''' or adds to a COBRANZAS row that shares one CodCobranza. Positive amounts are applied to
    ''' invoice or promissory-note installments. Cheque, card, credit-note and DEFINIDOS detail rows
    ''' are written last. Amounts arrive as text with "." thousands separators and "," decimals, and
    ''' are rewritten with "." decimals before they reach SQL.
    ''' </summary>
    Public Function Insertar_Recibo(ByVal CodUsuario As Long, ByVal CodSucursal As Long, ByVal CodEmpresa As Long, ByVal CodComprobante As Long, ByVal NumComprobante As String, _
                                    ByVal ultimonumero As String, ByVal TipoCobro As String, _
                                    ByVal FechaCobro As String, ByVal TotalDescuento As Decimal, ByVal CodMonedaCobro As Long, _
                                    ByVal Cotizacion1MR As String, ByVal Cotizacion2MR As String, ByVal CodCliente As Long, _
                                    ByVal CodCobrador As Long, ByVal detFormaCobro As DataTable, ByVal detFacturaCRM As DataTable, ByVal DetFactura As DataTable, _
                                    ByVal DetCheque As DataTable, ByVal DetTarjeta As DataTable, _
                                    ByVal DetNCredito As DataTable, ByVal DetDefinido As DataTable, ByVal canDecimalRecibo As Integer, ByVal Vuelto As Decimal, ByVal FechaProceso As String, ByVal ImporteRecibo As String, ByVal vueltoche As Long, ByVal CodCobranzaRef As Long) As Long
        cnn = New SqlConnection
        ' The connection from ser.Abrir replaces the one created above, and it must already be
        ' open because BeginTransaction is called on it next.
        cnn = ser.Abrir
        Dim cmm As SqlCommand = cnn.CreateCommand()
        Dim sTran As SqlTransaction

        ' The transaction is named "GeneraCobro", and the rollback in the Catch block uses the
        ' same name. Every statement below runs through cmm on this transaction, so all the writes
        ' commit or roll back together.
        sTran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "GeneraCobro")
        cmm.Connection = cnn
        cmm.Transaction = sTran
        ' CodCobranza stays 0 until the first COBRANZAS insert allocates a code. Every later
        ' COBRANZAS, detail and installment row then reuses that code, and it is the function's
        ' return value.
        Dim CodCobranza As Long = 0
        Try
            ' Option Strict Off lets the numeric Val result be compared with the string
            ' NumComprobante. The counter is updated only when they match. For example, "105" and
            ' "105" set ULTIMO = 105, while "104" and "105" leave NUMERORECIBO untouched.
            If Val(ultimonumero) = NumComprobante Then
                sql = "UPDATE NUMERORECIBO SET ULTIMO = " & NumComprobante & " " & vbCrLf & _
                "WHERE CODCOMPROBANTE = " & CodComprobante & " " & vbCrLf & _
                "AND CODCOBRADOR = " & CodCobrador & " AND CODEMPRESA = " & CodEmpresa & ""
                cmm.CommandText = sql
                cmm.ExecuteNonQuery()
            End If
            Dim SaldoCuota As Decimal
            Dim codMonedaCuota As Long
            Dim CodmonedaCob As Integer
            Dim CodTipCobro As Long
            Dim CobroFactura As Decimal
            Dim ImporteRecibo1 As Decimal = CDec(ImporteRecibo)
            ' Rewrites the receipt amount from "." thousands and "," decimals to a plain
            ' dot-decimal string. For example, "1.234,50" becomes "1234.50". It is passed as a
            ' string parameter, and SQL Server converts it.
            ImporteRecibo = ImporteRecibo.Replace(".", "")
            ImporteRecibo = ImporteRecibo.Replace(",", ".")
            Dim SaldoRecibo As String
            ' TipoCobro is a string compared with 0 under Option Strict Off. When it is 0, the
            ' receipt balance starts at the full normalized receipt amount. Any other value stores
            ' a balance of 0.
            If TipoCobro = 0 Then
                SaldoRecibo = ImporteRecibo
            Else
                SaldoRecibo = 0
            End If

            Dim CodAfectada As Long
            Dim ultimafila As Integer
            Dim auxultimafila As Integer
            Dim entro As Integer
            Dim Auxcontfila As Integer
            Dim ImporteFACTURA As Decimal
            Dim canDecimal As Integer

            ' These counters steer the invoice loop below. ultimafila records the last row
            ' visited, entro marks an early exit, and auxultimafila flags that an amount fitted
            ' inside an installment.
            ultimafila = 0
            entro = 0
            auxultimafila = 0
            Auxcontfila = 0

            ' Invoice application sits inside this block, so installments are touched only when at
            ' least one payment-form row exists.
            If detFormaCobro.Rows.Count > 0 Then
                For x = 0 To detFormaCobro.Rows.Count - 1
                    ' Each payment-form amount gets the same separator rewrite as the receipt
                    ' amount, e.g. "2.000,00" becomes "2000.00".
                    Dim ImporteCobroGen As String = detFormaCobro.Rows(x)("importe")
                    ImporteCobroGen = ImporteCobroGen.Replace(".", "")
                    ImporteCobroGen = ImporteCobroGen.Replace(",", ".")
                    ' CodmonedaCob and CodTipCobro (set below) outlive this loop. The
                    ' FACTURAAFECTADA rows written later therefore carry the currency and payment
                    ' type of the last payment-form row.
                    CodmonedaCob = CType(detFormaCobro.Rows(x)("CodMoneda"), Integer)
                    ' Looks for a COBRANZAS row with the current code, currency and payment type
                    ' for this company. On the first row, CodCobranza is still 0, so only a row
                    ' already stored with code 0 would match.
                    sql = "SELECT ISNULL(CODCOBRANZA,0) AS EXISTE FROM COBRANZAS " & vbCrLf & _
                    "WHERE CODCOBRANZA = " & CodCobranza & " " & vbCrLf & _
                    "AND MON_CODMONEDA = " & detFormaCobro.Rows(x)("CODMONEDA") & " " & vbCrLf & _
                    "AND CODFORCOBRO = " & detFormaCobro.Rows(x)("CODTIPOCOBRO") & " " & vbCrLf & _
                    "AND CODEMPRESA = " & CodEmpresa & ""
                    cmm.CommandText = sql
                    dr = cmm.ExecuteReader()
                    Dim Existe_Cobro As Integer = 0
                    Try
                        ' When no row comes back, Read returns False and reading "existe" throws.
                        ' The empty Catch absorbs that, so Existe_Cobro stays 0 and the insert
                        ' branch runs.
                        dr.Read()
                        If dr("existe") = 0 Then
                            Existe_Cobro = 0
                        Else
                            Existe_Cobro = 1
                        End If
                    Catch ex As Exception

                    Finally
                        ' The reader has to be closed here because cmm is executed again on the
                        ' same connection below.
                        dr.Close()
                    End Try
                    CodTipCobro = detFormaCobro.Rows(x)("CodTipoCobro")
                    Dim Auxcotizacion1 As String
                    Dim Auxcotizacion2 As String
                    Auxcotizacion1 = detFormaCobro.Rows(x)("cotizacion1")
                    Auxcotizacion2 = detFormaCobro.Rows(x)("cotizacion2")
                    ' Exchange rates are normalized the same way as amounts before they are bound
                    ' as string parameters.
                    Auxcotizacion1 = Auxcotizacion1.Replace(".", "")
                    Auxcotizacion1 = Auxcotizacion1.Replace(",", ".")
                    Auxcotizacion2 = Auxcotizacion2.Replace(".", "")
                    Auxcotizacion2 = Auxcotizacion2.Replace(",", ".")
                    If Existe_Cobro = 0 Then
                        sql = ""
                        ' The batch reuses CodCobranza when it is nonzero. Otherwise it takes
                        ' MAX+1 under UPDLOCK and HOLDLOCK, so the range stays locked until the
                        ' transaction ends. For example, if MAX is 41, the receipt becomes 42, and
                        ' later currency or type combinations insert further rows with 42.
                        ' IMPORTECOBRO and SALDOCOBRO both start at this row's amount, and the
                        ' final SELECT hands the code back.
                        sql = "DECLARE @CODIGO AS NUMERIC(18) " & vbCrLf & _
                        "SET @CODIGO = " & CodCobranza & " " & vbCrLf & _
                        "IF @CODIGO = 0 " & vbCrLf & _
                        "   BEGIN " & vbCrLf & _
                        "       SET @CODIGO = (SELECT ISNULL(MAX(CODCOBRANZA), 0) + 1 FROM COBRANZAS WITH (UPDLOCK, HOLDLOCK)) " & vbCrLf & _
                        "   END " & vbCrLf & _
                        "INSERT INTO COBRANZAS(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODCOMPROBANTE, NUMCOMPROBANTE, TIPCOBRO, " & vbCrLf & _
                        "IMPORTECOBRO, SALDOCOBRO,FECHACOBRO, TOTALDESCUENTO, COTIZACION1, COTIZACION2, COTIZACION1MR, COTIZACION2MR, " & vbCrLf & _
                        "CODCLIENTE, CODCOBRADOR, MONEDARECIBO, CODUSUARIO, CODEMPRESA, CODSUCURSAL, CODMONEDA, FECGRA, VUELTOMR, FECHAPROCESO, IMPORTERECIBO, SALDORECIBO,VUELTOCHE,CODCOBRANZA_REF)" & vbCrLf & _
                        "VALUES(@CODIGO, " & detFormaCobro.Rows(x)("CODMONEDA") & "," & detFormaCobro.Rows(x)("CODTIPOCOBRO") & ", " & vbCrLf & _
                        " " & CodComprobante & ", " & NumComprobante & ", @TIPCOBRO, " & _
                        "@IMPORTECOBRO, @IMPORTECOBRO, @FECHACOBRO, " & vbCrLf & _
                        " @TOTALDESCUENTO, @COTIZACION1, @COTIZACION2, @COTIZACION1MR , @COTIZACION2MR , " & vbCrLf & _
                        " " & CodCliente & ", " & CodCobrador & ", " & CodMonedaCobro & ", " & CodUsuario & ", " & CodEmpresa & ", " & CodSucursal & ", " & vbCrLf & _
                        " " & detFormaCobro.Rows(x)("CODMONEDA") & ", GETDATE(), @VUELTO, @FECHAPROCESO, @IMPORTERECIBO, @SALDORECIBO," & vueltoche & "," & CodCobranzaRef & ") " & vbCrLf & _
                        " SELECT @CODIGO AS CODIGO "
                        cmm.CommandText = sql
                        ' Parameters are cleared first because cmm is shared by every statement,
                        ' and leftover names from an earlier command would collide.
                        cmm.Parameters.Clear()
                        cmm.Parameters.AddWithValue("@TIPCOBRO", Convert.ToString(TipoCobro))
                        cmm.Parameters.AddWithValue("@IMPORTECOBRO", Convert.ToString(ImporteCobroGen))
                        cmm.Parameters.AddWithValue("@FECHACOBRO", Convert.ToString(FechaCobro))
                        cmm.Parameters.AddWithValue("@COTIZACION1", Convert.ToString(Auxcotizacion1))
                        cmm.Parameters.AddWithValue("@COTIZACION2", Convert.ToString(Auxcotizacion2))
                        cmm.Parameters.AddWithValue("@COTIZACION1MR", Convert.ToString(Cotizacion1MR))
                        cmm.Parameters.AddWithValue("@COTIZACION2MR", Convert.ToString(Cotizacion2MR))
                        cmm.Parameters.AddWithValue("@FECHAPROCESO", Convert.ToString(FechaProceso))
                        cmm.Parameters.AddWithValue("@IMPORTERECIBO", Convert.ToString(ImporteRecibo))
                        cmm.Parameters.AddWithValue("@SALDORECIBO", Convert.ToString(SaldoRecibo))
                        cmm.Parameters.AddWithValue("@TOTALDESCUENTO", TotalDescuento)
                        cmm.Parameters.AddWithValue("@VUELTO", Vuelto)

                        ' The code is read only if the batch returned a row. The reader is closed
                        ' inside that branch before the next command is issued.
                        dr = cmm.ExecuteReader
                        If dr.HasRows Then
                            dr.Read()
                            CodCobranza = dr("CODIGO")
                            dr.Close()
                        End If
                        cmm.Parameters.Clear()


                        ' Each newly created COBRANZAS row gets a matching CAJAFACTURASCREDITO row
                        ' keyed by the same code, currency and payment type.
                        sql = "INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) " & vbCrLf & _
                        "VALUES(" & CodCobranza & ", " & detFormaCobro.Rows(x)("CODMONEDA") & ", " & vbCrLf & _
                        "" & detFormaCobro.Rows(x)("CODTIPOCOBRO") & ") " & vbCrLf
                        cmm.CommandText = sql
                        cmm.ExecuteNonQuery()

                        ' A positive CodCobranzaRef marks the referenced collection with VUELTOCHE
                        ' = 1. This runs once for every new currency and type combination, and
                        ' repeating it leaves the same value.
                        If CodCobranzaRef > 0 Then
                            sql = ""
                            sql = "UPDATE COBRANZAS SET VUELTOCHE = 1 " & vbCrLf & _
                                   "WHERE CODCOBRANZA = " & CodCobranzaRef & " AND CODEMPRESA = " & CodEmpresa & ""
                            cmm.CommandText = sql
                            cmm.ExecuteNonQuery()
                        End If
                    Else
                        sql = ""
                        ' If the code, currency and type combination already exists, the amount is
                        ' added to both the collected amount and the balance. For example, two
                        ' cash rows in the same currency of 100 and 50 end as one row holding 150.
                        sql = "UPDATE COBRANZAS SET IMPORTECOBRO = IMPORTECOBRO + @IMPORTECOBRO, SALDOCOBRO = SALDOCOBRO + @IMPORTECOBRO " & vbCrLf & _
                        "WHERE CODCOBRANZA = " & CodCobranza & " and MON_CODMONEDA = " & detFormaCobro.Rows(x)("CodMoneda") & " and CODFORCOBRO = " & detFormaCobro.Rows(x)("CodTipoCobro") & " AND CODEMPRESA = " & CodEmpresa & ""
                        cmm.CommandText = sql
                        cmm.Parameters.Clear()
                        cmm.Parameters.AddWithValue("@IMPORTECOBRO", Convert.ToString(ImporteCobroGen))
                        cmm.ExecuteNonQuery()
                        cmm.Parameters.Clear()
                    End If
                    ' After the loop, canDecimal holds the value from the last payment-form row.
                    canDecimal = detFormaCobro.Rows(x)("DecimalMonedaPrincipal")
                Next

                ' Each DetFactura row is an installment that may receive part of the payment. Its
                ' impRecibo column is the amount assigned on the receipt, and its Importe column
                ' is the amount still available to apply.
                If DetFactura.Rows.Count > 0 Then

                    If entro <> 0 Then
                        If ultimafila > 0 Then
                            ultimafila = ultimafila - 1
                        End If
                    End If
                    ' The loop stops at the first row whose impRecibo is not positive. Rows after
                    ' that one are never applied, so the caller's row order matters.
                    For contF = 0 To DetFactura.Rows.Count - 1
                        SaldoCuota = DetFactura.Rows(contF)("impRecibo")
                        ultimafila = contF
                        If SaldoCuota > 0 Then
                            entro = 0
                            codMonedaCuota = DetFactura.Rows(contF)("CODMONEDA")
                            Dim CotizacionVenta As Decimal
                            Dim SaldoMonedaPrincipal As Decimal
                            Dim ImporteEntrada As Decimal
                            CotizacionVenta = DetFactura.Rows(contF)("COTIZACIONDEBITO")
                            ImporteEntrada = DetFactura.Rows(contF)("Importe")
                            SaldoMonedaPrincipal = DetFactura.Rows(contF)("SALDOMONEDAPRINCIPAL")
                            Dim CuotaCuota As Long
                            Dim CotizacionDia As Decimal
                            Dim CantidadDecimales As Integer
                            CuotaCuota = DetFactura.Rows(contF)("CUOTA")
                            CotizacionDia = DetFactura.Rows(contF)("CotizacionDia")
                            CantidadDecimales = DetFactura.Rows(contF)("CantidadDecimales")
                            ' Rows with a positive impRecibo but an Importe of zero or less are
                            ' passed over without any write.
                            If ImporteEntrada > 0 Then
                                ImporteFACTURA = ImporteEntrada

                                ' The applied amount is the smaller of Importe and impRecibo. With
                                ' Importe 500 and impRecibo 300, 300 is applied and SaldoCuota
                                ' drops to 0. With Importe 200 and impRecibo 300, 200 is applied
                                ' and SaldoCuota is left at 100.
                                If CDec(ImporteFACTURA) > CDec(SaldoCuota) Then
                                    ImporteFACTURA = SaldoCuota

                                    SaldoCuota = 0
                                Else
                                    If CDec(ImporteFACTURA) <= CDec(SaldoCuota) Then
                                        SaldoCuota = SaldoCuota - ImporteFACTURA

                                        ' auxultimafila is never reset inside the loop, so once
                                        ' set it stays 1 for every later row.
                                        auxultimafila = 1

                                    End If
                                End If

                                CobroFactura = ImporteFACTURA
                                If auxultimafila = 1 Then
                                    If ImporteEntrada < CobroFactura Then
                                        CobroFactura = ImporteEntrada
                                        ImporteFACTURA = ImporteEntrada
                                    End If
                                End If

                                Dim MonedaCobro As String
                                MonedaCobro = DetFactura.Rows(contF)("CodMoneda")
                                Dim vieneMonCobro As String
                                Dim vieneMonCobro2 As String
                                Dim vieneMonCobro1 As String
                                Dim vieneMonCobro3 As String

                                ' Decimals become strings through the current culture, and the
                                ' replacements expect that culture to use "," for decimals. For
                                ' example, 1234,5 becomes "1234.5" before it is placed directly
                                ' into the SQL text.
                                vieneMonCobro = ImporteFACTURA
                                vieneMonCobro1 = CobroFactura
                                vieneMonCobro2 = ImporteFACTURA

                                vieneMonCobro3 = CobroFactura
                                vieneMonCobro = vieneMonCobro.Replace(".", "")
                                vieneMonCobro = vieneMonCobro.Replace(",", ".")
                                vieneMonCobro1 = vieneMonCobro1.Replace(".", "")
                                vieneMonCobro1 = vieneMonCobro1.Replace(",", ".")

                                ' A CodPagare of 0 sends the amount to an invoice installment
                                ' (FACTURAAFECTADA and FACTURACOBRAR). Any other value sends it to
                                ' a promissory-note installment (FACTURAAFECTADA2, PAGARECUOTAS
                                ' and PAGARE).
                                If DetFactura.Rows(contF)("CodPagare") = 0 Then
                                    sql = ""
                                    ' The next CODAFECTADA is MAX+1, read under UPDLOCK and
                                    ' HOLDLOCK so the lock lasts until commit. If the read or the
                                    ' addition fails, for example because the table is empty,
                                    ' CodAfectada keeps its earlier value, and the Finally turns a
                                    ' 0 into 1.
                                    sql = "SELECT MAX(CODAFECTADA)AS MAXAFECTADA FROM FACTURAAFECTADA WITH (UPDLOCK, HOLDLOCK)"
                                    cmm.CommandText = sql
                                    dr = cmm.ExecuteReader()
                                    Try
                                        dr.Read()
                                        CodAfectada = dr("MAXAFECTADA") + 1
                                    Catch
                                    Finally
                                        dr.Close()
                                        If CodAfectada = 0 Then
                                            CodAfectada = 1
                                        End If
                                    End Try
                                    sql = ""
                                    ' The affected-invoice row records the amount applied to this
                                    ' sale and installment under the receipt's code.
                                    sql = "INSERT INTO FACTURAAFECTADA(CODAFECTADA, CODCOBRANZA, CODVENTA, CODNUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                    "VALUES(" & CodAfectada & ", " & CodCobranza & ", " & DetFactura.Rows(contF)("Codventa") & ", " & DetFactura.Rows(contF)("Cuota") & ", " & CodmonedaCob & ", " & vbCrLf & _
                                    "" & CodTipCobro & ", " & vieneMonCobro & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                    cmm.CommandText = sql
                                    cmm.ExecuteNonQuery()

                                    sql = ""
                                    ' The installment balance goes down by the applied amount, in
                                    ' the same transaction as the FACTURAAFECTADA insert.
                                    sql = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA- " & vieneMonCobro1 & " WHERE CODVENTA = " & DetFactura.Rows(contF)("Codventa") & " AND CODNUMEROCUOTA = " & DetFactura.Rows(contF)("Cuota") & ""
                                    cmm.CommandText = sql
                                    cmm.ExecuteNonQuery()
                                    ' The caller's DataTable is modified in place. Importe shrinks
                                    ' by the applied amount, so the caller can see how much of
                                    ' each row is still unapplied.
                                    DetFactura.Rows(contF)("Importe") = DetFactura.Rows(contF)("Importe") - CobroFactura
                                Else
                                    sql = ""
                                    ' Uses the same MAX+1 allocation as above, against
                                    ' FACTURAAFECTADA2. An empty table or a failed read again
                                    ' falls back to 1 only while CodAfectada is 0.
                                    sql = "SELECT MAX(CODAFECTADA2)AS MAXAFECTADA FROM FACTURAAFECTADA2 WITH (UPDLOCK, HOLDLOCK)"
                                    cmm.CommandText = sql
                                    dr = cmm.ExecuteReader()
                                    Try
                                        dr.Read()
                                        CodAfectada = dr("MAXAFECTADA") + 1
                                    Catch
                                    Finally
                                        dr.Close()
                                        If CodAfectada = 0 Then
                                            CodAfectada = 1
                                        End If
                                    End Try
                                    sql = ""
                                    sql = "INSERT INTO FACTURAAFECTADA2(CODAFECTADA2, CODCOBRANZA, CODPAGARE, NUMEROCUOTA, CODMONEDA, CODFORCOBRO, IMPORTE, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                    "VALUES(" & CodAfectada & ", " & CodCobranza & ", " & DetFactura.Rows(contF)("CodPagare") & ", " & DetFactura.Rows(contF)("Cuota") & ", " & CodmonedaCob & ", " & vbCrLf & _
                                    "" & CodTipCobro & ", " & vieneMonCobro & ", " & CodUsuario & ", " & CodEmpresa & ", Getdate())"
                                    cmm.CommandText = sql
                                    cmm.ExecuteNonQuery()

                                    sql = ""
                                    ' Both the note installment and the promissory-note total are
                                    ' reduced by the same amount. The two updates keep SALDO and
                                    ' SALDOPAGARE consistent with each other.
                                    sql = "UPDATE PAGARECUOTAS SET SALDO = SALDO- " & vieneMonCobro1 & " WHERE CODPAGARE = " & DetFactura.Rows(contF)("CodPagare") & " AND NUMEROCUOTA = " & DetFactura.Rows(contF)("Cuota") & ""
                                    cmm.CommandText = sql
                                    cmm.ExecuteNonQuery()

                                    sql = ""
                                    sql = "UPDATE PAGARE SET SALDOPAGARE = SALDOPAGARE- " & vieneMonCobro1 & " WHERE CODPAGARE = " & DetFactura.Rows(contF)("CodPagare") & ""
                                    cmm.CommandText = sql
                                    cmm.ExecuteNonQuery()
                                    DetFactura.Rows(contF)("Importe") = DetFactura.Rows(contF)("Importe") - CobroFactura
                                End If


                            End If
                        Else
                            entro = 1
                            Exit For
                        End If

                    Next
                End If

            End If

            ' The cheque section runs even when detFormaCobro was empty. In that case CodCobranza
            ' is still 0 when these rows are written.
            If DetCheque.Rows.Count > 0 Then
                Dim librador As String
                Dim CodEstadoCheque As Long
                ' The cheque state code is looked up once, using the "0" value and the company,
                ' and every cheque row in this receipt shares it.
                CodEstadoCheque = sentfuncion.Validar_Tabla("CODESTADO", "ESTADOCHEQUE", "NUMESTADO", "0", CodEmpresa)
                For contC = 0 To DetCheque.Rows.Count - 1
                    Dim ImporteCheque2 As String = DetCheque.Rows(contC)("importe")
                    ImporteCheque2 = ImporteCheque2.Replace(".", "")
                    ImporteCheque2 = ImporteCheque2.Replace(",", ".")
                    Dim Auxcotizacion1 As String
                    Dim Auxcotizacion2 As String
                    Auxcotizacion1 = DetCheque.Rows(contC)("cotizacion1")
                    Auxcotizacion2 = DetCheque.Rows(contC)("cotizacion2")
                    ' Only the thousands dots are stripped here. The rate is then passed to
                    ' Funcion.Cadenas.Reemplazar with "," and "." when the parameter is built,
                    ' while the amount above uses String.Replace for both steps.
                    Auxcotizacion1 = Auxcotizacion1.Replace(".", "")
                    Auxcotizacion2 = Auxcotizacion2.Replace(".", "")
                    ' A DBNull or 0 CodLibrador is written as the SQL literal NULL. Any other
                    ' value is concatenated as the code. The separate "librador" column supplies
                    ' the @LIBRADOR text.
                    If IsDBNull(DetCheque.Rows(contC)("CodLibrador")) Then
                        librador = "NULL"
                    Else
                        If DetCheque.Rows(contC)("CodLibrador") = 0 Then
                            librador = "NULL"
                        Else
                            librador = DetCheque.Rows(contC)("CodLibrador")
                        End If

                    End If
                    sql = ""
                    ' CODMONEDA and COB_CODMONEDA both take the row's codmoneda. The trailing
                    ' NUMCAJA and CONFIRMADO values are fixed literals for every cheque.
                    sql = "INSERT INTO CHEQUERECIBIDO(CODCOBRANZA, CODSUCURSAL, CODESTADO, CODUSUARIO, " & vbCrLf & _
                    "CODEMPRESA, COB_CODMONEDA, CODFORCOBRO, NUMCHEQUE, CODMONEDA, CODBANCO, " & vbCrLf & _
                    "FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, LIBRADOR, " & vbCrLf & _
                    "FECGRA, NUMCAJA, CONFIRMADO, CODLIBRADOR) " & vbCrLf & _
                    "VALUES (" & CodCobranza & "," & CodSucursal & "," & CodEstadoCheque & ", " & vbCrLf & _
                    "'" & CodUsuario & "'," & CodEmpresa & ", " & vbCrLf & _
                    "" & DetCheque.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "" & DetCheque.Rows(contC)("codTipoFP") & ", " & vbCrLf & _
                    "@NUMCHEQUE, " & vbCrLf & _
                    "" & DetCheque.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "" & DetCheque.Rows(contC)("codbanco") & ", " & vbCrLf & _
                    "@FECHAVCTO, " & vbCrLf & _
                    "@IMPORTE, " & vbCrLf & _
                    "@COTIZACION1, " & vbCrLf & _
                    "@COTIZACION2, " & vbCrLf & _
                    "@LIBRADOR, " & vbCrLf & _
                    " Getdate(),4,1, " & librador & ")"
                    cmm.CommandText = sql
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("@FECHAVCTO", Convert.ToString(DetCheque.Rows(contC)("Vencimiento")))
                    cmm.Parameters.AddWithValue("@IMPORTE", Convert.ToString(ImporteCheque2))
                    cmm.Parameters.AddWithValue("@COTIZACION1", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion1, ",", ".")))
                    cmm.Parameters.AddWithValue("@COTIZACION2", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion2, ",", ".")))
                    cmm.Parameters.AddWithValue("@NUMCHEQUE", Convert.ToString(DetCheque.Rows(contC)("numerocheque")))
                    cmm.Parameters.AddWithValue("@LIBRADOR", Convert.ToString(DetCheque.Rows(contC)("librador")))
                    cmm.ExecuteNonQuery()
                    cmm.Parameters.Clear()
                Next
            End If

            If DetTarjeta.Rows.Count > 0 Then
                ' CodTarjeta is never changed, so ESTADO is always written as 0. The card's own
                ' code comes from the row's codTarjeta column.
                Dim CodTarjeta As Long = 0

                For contC = 0 To DetTarjeta.Rows.Count - 1
                    Dim ImporteTarjeta As String = DetTarjeta.Rows(contC)("importe")
                    ImporteTarjeta = ImporteTarjeta.Replace(".", "")
                    ImporteTarjeta = ImporteTarjeta.Replace(",", ".")
                    Dim Auxcotizacion1 As String
                    Dim Auxcotizacion2 As String
                    Auxcotizacion1 = DetTarjeta.Rows(contC)("cotizacion1")
                    Auxcotizacion2 = DetTarjeta.Rows(contC)("cotizacion2")
                    Auxcotizacion1 = Auxcotizacion1.Replace(".", "")
                    Auxcotizacion2 = Auxcotizacion2.Replace(".", "")
                    sql = ""
                    ' As with cheques, the row's currency fills both CODMONEDA and CODMONEDATAR,
                    ' and the card number is bound as a parameter.
                    sql = "INSERT INTO TARJETA(CODCOBRANZA, ESTADO, " & vbCrLf & _
                    "CODMONEDA, CODFORCOBRO,CODTARJETA, NUMTARJETA, CODMONEDATAR, " & vbCrLf & _
                    "IMPORTE, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    "VALUES (" & CodCobranza & "," & CodTarjeta & ", " & vbCrLf & _
                    "" & DetTarjeta.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "" & DetTarjeta.Rows(contC)("codTipoFP") & ", " & vbCrLf & _
                    "" & DetTarjeta.Rows(contC)("codTarjeta") & ", " & vbCrLf & _
                    "@NUMTARJETA, " & vbCrLf & _
                    "" & DetTarjeta.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "@IMPORTE, " & vbCrLf & _
                    "@COTIZACION1, " & vbCrLf & _
                    "@COTIZACION2)"
                    cmm.CommandText = sql
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("@IMPORTE", Convert.ToString(ImporteTarjeta))
                    cmm.Parameters.AddWithValue("@COTIZACION1", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion1, ",", ".")))
                    cmm.Parameters.AddWithValue("@COTIZACION2", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion2, ",", ".")))
                    cmm.Parameters.AddWithValue("@NUMTARJETA", Convert.ToString(DetTarjeta.Rows(contC)("numeroTarjeta")))
                    cmm.ExecuteNonQuery()
                    cmm.Parameters.Clear()
                Next
            End If

            If DetNCredito.Rows.Count > 0 Then
                ' CodNC is never changed, so every credit-note row is inserted with ESTADO 0.
                Dim CodNC As Long = 0
                For contC = 0 To DetNCredito.Rows.Count - 1
                    Dim ImporteNCtia As String = DetNCredito.Rows(contC)("importe")
                    ImporteNCtia = ImporteNCtia.Replace(".", "")
                    ImporteNCtia = ImporteNCtia.Replace(",", ".")
                    Dim Auxcotizacion1 As String
                    Dim Auxcotizacion2 As String
                    Auxcotizacion1 = DetNCredito.Rows(contC)("cotizacion1")
                    Auxcotizacion2 = DetNCredito.Rows(contC)("cotizacion2")
                    Auxcotizacion1 = Auxcotizacion1.Replace(".", "")
                    Auxcotizacion2 = Auxcotizacion2.Replace(".", "")
                    sql = ""
                    ' The credit note's comprobante code comes from codTipCom, and its number from
                    ' NroCredito.
                    sql = "INSERT INTO NOTACREDITO(CODCOBRANZA, ESTADO, " & vbCrLf & _
                    "CODMONEDA, CODFORCOBRO,CODCOMPROBANTE, NUMNOTACREDITO, CODMONEDANC, " & vbCrLf & _
                    "IMPORTE, COTIZACION1, COTIZACION2) " & vbCrLf & _
                    "VALUES (" & CodCobranza & "," & CodNC & ", " & vbCrLf & _
                    "" & DetNCredito.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "" & DetNCredito.Rows(contC)("codTipoFP") & ", " & vbCrLf & _
                    "" & DetNCredito.Rows(contC)("codTipCom") & ", " & vbCrLf & _
                    "@NUMNOTACREDITO, " & vbCrLf & _
                    "" & DetNCredito.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "@IMPORTE, " & vbCrLf & _
                    "@COTIZACION1, " & vbCrLf & _
                    "@COTIZACION2)"
                    cmm.CommandText = sql
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("@IMPORTE", Convert.ToString(ImporteNCtia))
                    cmm.Parameters.AddWithValue("@COTIZACION1", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion1, ",", ".")))
                    cmm.Parameters.AddWithValue("@COTIZACION2", Convert.ToString(Funcion.Cadenas.Reemplazar(Auxcotizacion2, ",", ".")))
                    cmm.Parameters.AddWithValue("@NUMNOTACREDITO", Convert.ToString(DetNCredito.Rows(contC)("NroCredito")))
                    cmm.ExecuteNonQuery()
                    cmm.Parameters.Clear()
                Next
            End If

            If DetDefinido.Rows.Count > 0 Then
                For contC = 0 To DetDefinido.Rows.Count - 1
                    Dim ImporteDef As String = DetDefinido.Rows(contC)("importe")
                    ImporteDef = ImporteDef.Replace(".", "")
                    ImporteDef = ImporteDef.Replace(",", ".")
                    Dim Auxcotizacion1 As String
                    Dim Auxcotizacion2 As String
                    Auxcotizacion1 = DetDefinido.Rows(contC)("cotizacion1")
                    Auxcotizacion2 = DetDefinido.Rows(contC)("cotizacion2")

                    Dim CodDefinido As Long

                    sql = ""
                    ' CODDEFINIDO uses the same MAX+1 under UPDLOCK and HOLDLOCK. CodDefinido is
                    ' declared inside the loop without an initializer, so VB keeps its value
                    ' between iterations. Only a 0 left by a failed first read is replaced with 1.
                    sql = "SELECT MAX(CODDEFINIDO)AS MAXDEFINIDO FROM DEFINIDOS WITH (UPDLOCK, HOLDLOCK)"
                    cmm.CommandText = sql
                    dr = cmm.ExecuteReader()
                    Try
                        dr.Read()
                        CodDefinido = dr("MAXDEFINIDO") + 1
                    Catch
                    Finally
                        dr.Close()
                        If CodDefinido = 0 Then
                            CodDefinido = 1
                        End If

                    End Try
                    sql = ""
                    ' Only the code, collection, currency, payment type and description are stored
                    ' for these rows.
                    sql = "INSERT INTO DEFINIDOS(CODDEFINIDO , CODCOBRANZA, " & vbCrLf & _
                    "CODMONEDA, CODFORCOBRO, DESDEFINIDO) " & vbCrLf & _
                    "VALUES (" & CodDefinido & ", " & CodCobranza & ", " & vbCrLf & _
                    "" & DetDefinido.Rows(contC)("codmoneda") & ", " & vbCrLf & _
                    "" & DetDefinido.Rows(contC)("codTipoFP") & ", " & vbCrLf & _
                    "@DESDEFINIDO)"
                    cmm.CommandText = sql
                    cmm.Parameters.Clear()
                    cmm.Parameters.AddWithValue("@DESDEFINIDO", Convert.ToString(DetDefinido.Rows(contC)("DesDefinido")))
                    cmm.ExecuteNonQuery()
                    cmm.Parameters.Clear()
                Next
            End If


            ' The commit is reached only after every section succeeds. Any exception before it
            ' skips the commit and goes to the rollback below.
            sTran.Commit()
            Insertar_Recibo = CodCobranza

        Catch ex As Exception
            Try
                ' The rollback uses the name given at BeginTransaction. If the rollback itself
                ' fails while the transaction still has a connection, its message is shown and 0
                ' is returned, and the Finally still closes the connection.
                sTran.Rollback("GeneraCobro")
            Catch excpRoll As Exception
                If (sTran.Connection IsNot Nothing) Then
                    MsgBox("Error" + ControlChars.CrLf + excpRoll.Message)
                    Insertar_Recibo = 0
                    Exit Function

                End If
            End Try

            ' The original error is shown to the user, and 0 is returned so callers can tell
            ' failure apart from a real collection code.
            MsgBox("Error" + ControlChars.CrLf + ex.Message)
            Insertar_Recibo = 0
        Finally
            ' This runs on success, on failure and on the early Exit Function, so the connection
            ' is always closed and then handed to ser.Cerrar.
            cnn.Close()
            ser.Cerrar(cnn)
        End Try

    End Function

End Class
