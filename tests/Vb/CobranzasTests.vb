Imports ZalroRex

''' <summary>
''' Tests Cobranzas against a database seeded with sale 10 of customer 4, whose two instalments owe
''' 100.000 and 50.000, and measures payments through Saldos. Insertar records receipts from
''' payment-form, instalment and cheque tables built by the helpers. Modificar and Modificar_Recibo
''' apply an advance receipt made by Anticipo. Eliminar, EliminarAplicacionRecibo and
''' AnularComprobante undo or void receipts. MientrasOtro and the deadlock test hold rows in a
''' second transaction, released from another thread, to check numbering and failure under
''' contention. The remaining tests read receipts, retentions and customer debts back through the
''' query methods.
''' </summary>
Public Class CobranzasTests
    Inherits Db

    Public Sub New()
        ' The tables these tests read or write are handed to the base constructor; the seeds below
        ' give sale 10 in currency 1 at rates 1.
        MyBase.New("COBRANZAS", "FACTURAAFECTADA", "FACTURAAFECTADA2", "FACTURACOBRAR", "VENTAS", "PAGARE", "PAGARECUOTAS", "CHEQUERECIBIDO",
                   "TARJETA", "NOTACREDITO", "DEFINIDOS", "CAJAFACTURASCREDITO", "APLICACIONRECIBO", "MONEDA", "ESTADOCHEQUE", "BANCO",
                   "CLIENTES", "COBRADOR", "SUCURSAL", "TIPOCOMPROBANTE", "TIPOFORMACOBRO", "TIPOTARJETA", "COBROSANULADOS", "AUDITORIA",
                   "COBRORETENCION", "COBROTIPORETEN", "LIBRADOR", "PRODUCTOSUCURSAL", "VENTASDETALLE")
        Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (1, 1, 'GS', 'Guaraníes')")
        Exec("INSERT INTO ESTADOCHEQUE (CODESTADO, CODEMPRESA, NUMESTADO, DESESTADO) VALUES (3, 1, '0', 'En cartera')")
        Exec("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (5, 'B5', 'Banco Uno')")
        Exec("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE) VALUES (4, 1, 'C4', 'Gómez', 'Luis')")
        Exec("INSERT INTO COBRADOR (CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR) VALUES (7, 1, '07', 'Carlos')")
        Exec("INSERT INTO SUCURSAL (CODSUCURSAL, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL) VALUES (1, 1, '01', 'Central')")
        Exec("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (2, 1, 'RC', 'Recibo'), (1, 1, 'FC', 'Factura')")
        Exec("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (1, 1, 'EF', 'Efectivo'), (2, 1, 'CH', 'Cheque')")
        Exec("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMVENTA, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, FECHAVENTA) " &
             "VALUES (10, 1, 1, 1, '001-10', 4, 1, 1, 1, '01/12/2026')")
        ' Sale 10 has two instalments, of 100.000 and 50.000, each with its whole amount still
        ' owed.
        Exec("INSERT INTO FACTURACOBRAR (CODVENTA, CODEMPRESA, CODNUMEROCUOTA, IMPORTECUOTA, SALDOCUOTA, FECHAVCTO) VALUES " &
             "(10, 1, 1, 100000, 100000, '15/12/2026'), (10, 1, 2, 50000, 50000, '15/01/2027')")
    End Sub

    ''' <summary>
    ''' Two payment lines total 150.000: 60.000 of type 1 and 90.000 of type 2, which is exactly
    ''' both instalments. importe is dotted-thousands text, while importeMonedaPrincipal is numeric.
    ''' </summary>
    Private Shared Function Formas() As DataTable
        Return Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal",
                     {"60.000", 1, 1, "1", "1", 60000, 0}, {"90.000", 1, 2, "1", "1", 90000, 0})
    End Function

    ''' <summary>
    ''' Instalments 1 and 2 of sale 10, at rate 1 with no decimals, each paid in full (impRecibo
    ''' equals Importe).
    ''' </summary>
    Private Shared Function Cuotas() As DataTable
        Return Tabla("CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CUOTA,CotizacionDia,CantidadDecimales,Codventa,CodPagare,impRecibo",
                     {1, 1, 100000, 100000, 1, 1, 0, 10, 0, 100000}, {1, 1, 50000, 50000, 2, 1, 0, 10, 0, 50000})
    End Function

    ''' <summary>
    ''' One cheque, CH-1, for 90.000 on bank 5; the first test expects its cotizacion1 text "7.000"
    ''' to be stored as 7000.
    ''' </summary>
    Private Shared Function Cheques() As DataTable
        Return Tabla("codmoneda,codTipoFP,codbanco,importe,numerocheque,Vencimiento,cotizacion1,cotizacion2,librador,CodLibrador",
                     {1, 2, 5, "90.000", "CH-1", "30/12/2026", "7.000", "1", "Ana Díaz", 0})
    End Function

    Private Shared Function Vacia() As DataTable
        Return New DataTable
    End Function

    ''' <summary>
    ''' Instalment balances ordered by instalment number, so index 0 is instalment 1.
    ''' </summary>
    Private Shared Function Saldos() As Decimal()
        Return Rows("SELECT SALDOCUOTA FROM FACTURACOBRAR ORDER BY CODNUMEROCUOTA").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray()
    End Function

    ''' <summary>
    ''' Defaults to the Formas, Cuotas and Cheques tables, with empty card, note and other-method
    ''' tables. The Long returned is the new receipt code, or 0 when Insertar rolls back.
    ''' </summary>
    Private Shared Function Insertar(Optional formas As DataTable = Nothing, Optional cuotas As DataTable = Nothing, Optional descuento As Decimal = 0,
                                     Optional vuelto As Decimal = 0) As Long
        Return New Cobranzas().Insertar(3, 1, 1, 2, "001-1", "1", "16/12/2026", descuento, 1, "1", "1", 4, 7, If(formas, CobranzasTests.Formas()),
                                         If(cuotas, CobranzasTests.Cuotas()), Cheques(), Vacia(), Vacia(), Vacia(), 0, vuelto, "16/12/2026")
    End Function

    ''' <summary>
    ''' Runs the part while another user's transaction holds the row that sql writes; that user commits a moment later.
    ''' </summary>
    Private Shared Function MientrasOtro(sql As String, parte As Func(Of Long)) As Long
        ' The blocking transaction runs on its own connection, separate from whatever parte opens.
        Using cnn = New BD.ABD().Abrir(), tx = cnn.BeginTransaction()
            ' Writes the row named by sql and holds it uncommitted, so the code under test meets a
            ' locked row.
            Call New SqlCommand(sql, cnn, tx).ExecuteNonQuery()
            Dim otro As New Threading.Thread(Sub()
                                                 ' After about 700 ms the other thread commits,
                                                 ' releasing the lock while parte is still running.
                                                 Threading.Thread.Sleep(700)
                                                 tx.Commit()
                                             End Sub)
            otro.Start()
            Dim resultado = parte()
            ' Join ensures the commit has happened before the Using block disposes the transaction
            ' and connection.
            otro.Join()
            Return resultado
        End Using
    End Function

    <Fact>
    Public Sub a_receipt_with_two_payment_lines_pays_two_instalments()
        ' The first receipt gets code 1 and pays both instalments down to 0.
        Assert.Equal(1L, Insertar())
        Assert.Equal({0D, 0D}, Saldos())
        Dim lineas = Rows("SELECT CODFORCOBRO, IMPORTECOBRO FROM COBRANZAS WHERE CODCOBRANZA = 1 ORDER BY CODFORCOBRO")
        Assert.Equal({60000D, 90000D}, lineas.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))).ToArray())
        ' Three affected-invoice rows for two instalments: 60.000 cash pays part of instalment 1,
        ' then the 90.000 cheque pays its remaining 40.000 plus all 50.000 of instalment 2.
        Assert.Equal(3, Rows("SELECT CODAFECTADA FROM FACTURAAFECTADA WHERE CODCOBRANZA = 1").Rows.Count)
        Dim cheque = Rows("SELECT CODESTADO, IMPORTE, FECHAVCTO, COTIZACION1 FROM CHEQUERECIBIDO WHERE CODCOBRANZA = 1").Rows(0)
        ' The cheque is stored in state 3 with its text amount and due date parsed; cotizacion1
        ' "7.000" becomes 7000.
        Assert.Equal({3D, 90000D, New Date(2026, 12, 30), 7000D}, cheque.ItemArray)
        ' An empty payment-form table still produces a receipt, numbered 2.
        Assert.Equal(2L, Insertar(Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal")))
    End Sub

    <Fact>
    Public Sub a_discount_and_change_with_cents_are_saved()
        ' Discount and change carry cents that must reach TOTALDESCUENTO and VUELTOMR unrounded.
        Assert.Equal(1L, Insertar(descuento:=1500.5D, vuelto:=0.25D))
        Dim recibo = Rows("SELECT TOTALDESCUENTO, VUELTOMR FROM COBRANZAS WHERE CODCOBRANZA = 1").Rows(0)
        Assert.Equal({1500.5D, 0.25D}, recibo.ItemArray.Select(Function(v) CDec(v)).ToArray())
    End Sub

    <Fact>
    Public Sub an_instalment_is_converted_to_the_main_currency_with_the_main_currencys_decimals()
        ' 10 + 10 in a currency of no decimals at 1,05: the first takes 10,50 of the 20,00 paid, so 9,50 pays 9 of the second.
        Dim formas = Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal", {"20", 1, 1, "1", "1", 20D, 2})
        ' Both instalments become 10 at debit rate 1.05 in currency 1 with no decimals, while the
        ' payment form asks for 2 main-currency decimals.
        Dim detalle = Cuotas()
        detalle.Clear()
        detalle.Rows.Add(1, 1.05D, 10, 10, 1, 1, 0, 10, 0, 10)
        detalle.Rows.Add(1, 1.05D, 10, 10, 2, 1, 0, 10, 0, 10)
        Assert.Equal(1L, Insertar(formas, detalle))
        ' Balances started at 100.000 and 50.000, so the expected values are those less 10 and
        ' less 9.
        Assert.Equal({99990D, 49991D}, Saldos())
    End Sub

    <Fact>
    Public Sub receipts_saved_at_the_same_time_get_their_own_numbers()
        ' Another user holds FACTURAAFECTADA code 1, so the final set 1 to 4 means the receipt's
        ' three rows took 2, 3 and 4 instead of colliding.
        MientrasOtro("INSERT INTO FACTURAAFECTADA (CODAFECTADA, CODCOBRANZA) VALUES (1, 99)", Function() Insertar())
        Dim afectadas = Rows("SELECT CODAFECTADA FROM FACTURAAFECTADA").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray()
        Assert.Equal({1D, 2D, 3D, 4D}, afectadas.OrderBy(Function(a) a).ToArray())
        ' With COBRANZAS code 2 held by the other user, the new receipt must take 3 rather than
        ' reuse 2.
        Dim codigo = MientrasOtro("INSERT INTO COBRANZAS (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODEMPRESA) VALUES (2, 1, 9, 1)", Function() Insertar())
        Assert.Equal(3L, codigo)
    End Sub

    <Fact>
    Public Sub an_error_rolls_back_and_returns_zero()
        Dim formas = CobranzasTests.Formas()
        ' The unreadable amount on the second line makes Insertar return 0 and roll back, leaving
        ' balances and COBRANZAS untouched.
        formas.Rows(1)("importe") = "noventa mil"
        Assert.Equal(0L, Insertar(formas))
        Assert.Equal({100000D, 50000D}, Saldos())
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM COBRANZAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub Eliminar_gives_the_amounts_back()
        Insertar()
        ' Each row gives back the full amount of one instalment of sale 10, with no note.
        Dim pagadas = Tabla("Importe,CodPagare,Codventa,Cuota", {"100000", 0, 10, 1}, {"50000", 0, 10, 2})
        Assert.True(New Cobranzas().Eliminar("1", pagadas))
        Assert.Equal({100000D, 50000D}, Saldos())
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM COBRANZAS").Rows.Count)
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM CHEQUERECIBIDO").Rows.Count)
    End Sub

    <Fact>
    Public Sub Eliminar_chosen_as_a_deadlock_victim_returns_false()
        Insertar()
        Dim pagadas = Tabla("Importe,CodPagare,Codventa,Cuota", {"100000", 0, 10, 1}, {"50000", 0, 10, 2})
        Using cnn = New BD.ABD().Abrir(), tx = cnn.BeginTransaction()
            ' This transaction locks receipt 1's payment lines before Eliminar starts.
            Dim cmd As New SqlCommand("UPDATE COBRANZAS SET SALDOCOBRO = SALDOCOBRO WHERE CODCOBRANZA = 1", cnn, tx)
            cmd.ExecuteNonQuery()
            ' Eliminar holds the instalments and waits for the receipt; this user then waits for the instalments.
            Dim otro As New Threading.Thread(Sub()
                                                 Threading.Thread.Sleep(800)
                                                 ' Asks for sale 10's instalments, which Eliminar
                                                 ' already holds, so each transaction waits on the
                                                 ' other.
                                                 cmd.CommandText = "UPDATE FACTURACOBRAR SET SALDOCUOTA = SALDOCUOTA WHERE CODVENTA = 10"
                                                 cmd.ExecuteNonQuery()
                                                 tx.Rollback()
                                             End Sub)
            otro.Start()
            ' Eliminar, as the deadlock victim, returns False and keeps nothing: balances stay 0
            ' and both payment lines remain.
            Assert.False(New Cobranzas().Eliminar("1", pagadas))
            otro.Join()
        End Using
        Assert.Equal({0D, 0D}, Saldos())
        Assert.Equal(2, Rows("SELECT CODCOBRANZA FROM COBRANZAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub receipts_are_stepped_through_with_what_they_paid()
        Insertar()
        Exec("INSERT INTO CAJAFACTURASCREDITO (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (1, 1, 1)")
        Dim c As New Cobranzas
        Assert.Equal(1D, c.DsRecorrerCodigo(1, "0", "9").Tables(0).Rows(0)("CODCOBRANZA"))
        Dim recibo = c.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)
        ' The customer name is returned as surname, comma, first name.
        Assert.Equal("Gómez, Luis", recibo("NOMBRECLIENTE"))
        Dim formas As New DataTable
        ' Cobranzas_FormaCobro returns a reader, loaded into a table to count receipt 1's two
        ' payment lines.
        formas.Load(c.Cobranzas_FormaCobro(1, 1))
        Assert.Equal(2, formas.Rows.Count)
        Dim facturas As New DataTable
        facturas.Load(c.Cobranzas_FacturaAfectada(1, 1))
        Assert.Equal(2, facturas.Rows.Count)
        ' DsCargarCheque returns the CH-1 cheque that Insertar recorded.
        Dim cheques = c.DsCargarCheque(1, 1, 2, 1).Tables(0)
        Assert.Equal("CH-1", cheques.Rows(0)("NUMCHEQUE"))
    End Sub

    ''' <summary>
    ''' An application payment form with one 150.000 cash line, every rate 1, no decimals and
    ''' SaldoFC equal to the amount.
    ''' </summary>
    Private Shared Function Aplicar() As DataTable
        Return Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,cotizacion1hoy,cotizacion2hoy,cotizacion1recibohoy,cotizacion2recibohoy," &
                     "CantidadDecimales,SaldoFC,DecimalMonedaPrincipal", {"150.000", 1, 1, "1", "1", "1", "1", "1", "1", 0, 150000, 0})
    End Function

    ''' <summary>An advance receipt of 150.000 without instalments, as Insertar leaves it.</summary>
    Private Shared Function Anticipo() As Long
        ' Passing no instalments leaves the 150.000 unapplied; paying an 80.000 note later leaves
        ' SALDOCOBRO at 70.000.
        Return New Cobranzas().Insertar(3, 1, 1, 2, "001-2", "1", "16/12/2026", 0, 1, "1", "1", 4, 7,
            Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal", {"150.000", 1, 1, "1", "1", 150000, 0}),
            Vacia(), Vacia(), Vacia(), Vacia(), Vacia(), 0, 0, "16/12/2026")
    End Function

    Private Shared Function Modificar(codigo As Long, cuotas As DataTable) As Boolean
        ' Applies receipt codigo to the given instalments with the Aplicar form and empty cheque,
        ' card, note and other tables.
        Return New Cobranzas().Modificar(codigo, 3, 1, 1, 2, "001-2", "1", "16/12/2026", 0, 1, "1", "1", 4, 7, Aplicar(), cuotas, Vacia(), Vacia(), Vacia(), Vacia(), 0, 0)
    End Function

    Private Shared Function ModificarRecibo(codigo As Long, formas As DataTable, Optional cuotas As DataTable = Nothing) As Boolean
        ' Takes the same arguments as Modificar but calls Modificar_Recibo, defaulting to both
        ' instalments of sale 10.
        Return New Cobranzas().Modificar_Recibo(codigo, 3, 1, 1, 2, "001-2", "1", "16/12/2026", 0, 1, "1", "1", 4, 7, formas, If(cuotas, CobranzasTests.Cuotas()),
                                                Vacia(), Vacia(), Vacia(), Vacia(), 0, 0)
    End Function

    ''' <summary>Promissory note 245 of customer 4: one instalment of 80.000.</summary>
    Private Shared Sub InsertarPagare()
        ' Note 245 and its single instalment each owe 80.000.
        Exec("INSERT INTO PAGARE (CODPAGARE, CODEMPRESA, NUMPAGARE, CODCLIENTE, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, SALDOPAGARE, FECHAEMISION) " &
             "VALUES (245, 1, 'P-245', 4, 1, 1, 1, 80000, 80000, '01/12/2026')")
        Exec("INSERT INTO PAGARECUOTAS (CODPAGARE, NUMEROCUOTA, IMPORTE, SALDO, FECVENCIMIENTO) VALUES (245, 1, 80000, 80000, '20/12/2026')")
    End Sub

    ''' <summary>The instalment of note 245, as the callers list what is to be paid.</summary>
    Private Shared Function CuotaPagare() As DataTable
        ' Codventa 0 with CodPagare 245 points the row at the note instead of a sale; unlike
        ' Cuotas, it has no impRecibo column.
        Return Tabla("CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CUOTA,CotizacionDia,CantidadDecimales,Codventa,CodPagare",
                     {1, 1, 80000, 80000, 1, 1, 0, 0, 245})
    End Function

    ''' <summary>
    ''' Receipt 1 paid in cash and by cheque, applied with Modificar_Recibo to instalments of invoice 10 and, where a note
    ''' code is given, to that note's instalment for the last amount; the SALDOCOBRO of the cash and cheque lines after it.
    ''' </summary>
    Private Shared Function SaldosCobro(efectivo As Decimal, cheque As Decimal, pagare As Long, ParamArray importes() As Decimal) As Decimal()
        ' Seeds receipt 1 with a cash line (type 1) and a cheque line (type 2), each with
        ' SALDOCOBRO equal to its amount.
        Exec("INSERT INTO COBRANZAS (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODEMPRESA, IMPORTECOBRO, SALDOCOBRO) VALUES (1, 1, 1, 1, @p0, @p0), (1, 1, 2, 1, @p1, @p1)",
             efectivo, cheque)
        Dim formas = Aplicar()
        ' SaldoFC of each form matches its line's SALDOCOBRO, with cash first and cheque second.
        formas.Rows(0)("SaldoFC") = efectivo
        formas.Rows.Add(CStr(cheque), 1, 2, "1", "1", "1", "1", "1", "1", 0, cheque, 0)
        Dim detalle = Cuotas()
        detalle.Clear()
        For i = 0 To importes.Length - 1
            ' Only the last amount goes to the note, and only when a note code is given; the
            ' others become instalments 1, 2, 3 of sale 10.
            Dim nota = pagare <> 0 And i = importes.Length - 1
            detalle.Rows.Add(1, 1, importes(i), importes(i), If(nota, 1, i + 1), 1, 0, If(nota, 0, 10), If(nota, pagare, 0), importes(i))
        Next
        Assert.True(ModificarRecibo(1, formas, detalle))
        ' Remaining SALDOCOBRO ordered by payment type: cash, then cheque.
        Return Rows("SELECT SALDOCOBRO FROM COBRANZAS ORDER BY CODFORCOBRO").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray()
    End Function

    <Fact>
    Public Sub Insertar_Recibo_records_a_numbered_receipt_and_moves_the_range()
        ' NUMERORECIBO is not in the constructor's list, so it is emptied before its row goes in.
        Exec("DELETE FROM NUMERORECIBO")
        ' Collector 7's range for voucher type 2 runs from 1 to 500 with 14 last used, so receipt
        ' 15 is the next number.
        Exec("INSERT INTO NUMERORECIBO (CODCOBRADOR, CODEMPRESA, CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO) VALUES (7, 1, 2, 1, 500, 14)")
        Dim codigo = New Cobranzas().Insertar_Recibo(3, 1, 1, 2, "15", "15", "0", "16/12/2026", 0, 1, "1", "1", 4, 7,
            Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,DecimalMonedaPrincipal", {"150.000", 1, 1, "1", "1", 0}),
            Vacia(), Cuotas(), Cheques(), Vacia(), Vacia(), Vacia(), 0, 0, "16/12/2026", "150000", 0, 0)
        Assert.Equal(1L, codigo)
        ' Recording receipt 15 moves ULTIMO from 14 to 15.
        Assert.Equal(15D, CDec(Rows("SELECT ULTIMO FROM NUMERORECIBO").Rows(0)(0)))
        Assert.Equal({0D, 0D}, Saldos())
        ' SALDORECIBO holds the 150000 passed as text, even though both instalments are paid.
        Assert.Equal(150000D, CDec(Rows("SELECT SALDORECIBO FROM COBRANZAS WHERE CODCOBRANZA = 1").Rows(0)(0)))
        Assert.Equal(1, Rows("SELECT CODCOBRANZA FROM CAJAFACTURASCREDITO").Rows.Count)
        Assert.Equal(1, Rows("SELECT CODCOBRANZA FROM CHEQUERECIBIDO").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_applies_an_advance_and_EliminarAplicacionRecibo_undoes_it()
        Dim codigo = Anticipo()
        Dim c As New Cobranzas
        ' The advance is applied to both instalments, paying them off and taking the receipt's
        ' SALDOCOBRO from 150.000 to 0.
        Assert.True(Modificar(codigo, Cuotas()))
        Assert.Equal({0D, 0D}, Saldos())
        Assert.Equal(0D, CDec(Rows("SELECT SALDOCOBRO FROM COBRANZAS").Rows(0)(0)))
        Dim aplicada = Rows("SELECT CODAPLICACION, IMPMONCOBRO FROM APLICACIONRECIBO ORDER BY CODVENTA, CODNUMCUOTA")
        Assert.Equal({100000D, 50000D}, aplicada.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))).ToArray())
        Dim aplicados As New DataTable
        aplicados.Load(c.ReciboAplicado_Facturas(codigo, 1))
        Assert.Equal(2, aplicados.Rows.Count)
        ' Both rows carry the code of the first application row; EliminarAplicacionRecibo is
        ' expected to restore both balances and remove every application.
        Dim devolver = Tabla("CodAplicada,Importe,CodPagare,Codventa,Cuota", {aplicada.Rows(0)(0), "100000", 0, 10, 1}, {aplicada.Rows(0)(0), "50000", 0, 10, 2})
        Assert.True(New Cobranzas().EliminarAplicacionRecibo("1", devolver, 1))
        Assert.Equal({100000D, 50000D}, Saldos())
        Assert.Equal(0, Rows("SELECT CODAPLICACION FROM APLICACIONRECIBO").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_Recibo_applies_a_numbered_receipt()
        Dim codigo = Anticipo()
        ' Modificar_Recibo applies the advance to both default instalments, writing one
        ' application row per instalment.
        Assert.True(ModificarRecibo(codigo, Aplicar()))
        Assert.Equal({0D, 0D}, Saldos())
        Assert.Equal(2, Rows("SELECT CODAPLICACION FROM APLICACIONRECIBO").Rows.Count)
    End Sub

    <Fact>
    Public Sub Modificar_applies_an_advance_to_a_note_with_a_code_of_100_or_more()
        Dim codigo = Anticipo()
        InsertarPagare()
        ' Note 245's code goes into TIPOAFECTADO, its instalment drops to 0, and 70.000 of the
        ' 150.000 advance remains.
        Assert.True(Modificar(codigo, CuotaPagare()))
        Assert.Equal(245D, CDec(Rows("SELECT TIPOAFECTADO FROM APLICACIONRECIBO").Rows(0)(0)))
        Assert.Equal(0D, CDec(Rows("SELECT SALDO FROM PAGARECUOTAS").Rows(0)(0)))
        Assert.Equal(70000D, CDec(Rows("SELECT SALDOCOBRO FROM COBRANZAS").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub a_second_payment_form_pays_what_the_first_left_of_the_last_instalment()
        ' 350.000 cash pays 300.000 of instalment 1 and 50.000 of the note; the 250.000 cheque
        ' then pays the note's remaining 250.000.
        Assert.Equal({0D, 0D}, SaldosCobro(350000, 250000, 245, 300000, 300000))
    End Sub

    <Fact>
    Public Sub a_resuming_payment_form_is_charged_only_what_the_instalment_still_owes()
        ' Cash pays 300.000 plus 50.000 of instalment 2; the 400.000 cheque pays that instalment's
        ' remaining 250.000 and instalment 3's 100.000, keeping 50.000.
        Assert.Equal({0D, 50000D}, SaldosCobro(350000, 400000, 0, 300000, 300000, 100000))
    End Sub

    <Fact>
    Public Sub a_second_payment_form_does_not_pay_the_last_instalment_again()
        ' 160.000 cash pays both instalments, keeping 10.000, so the 90.000 cheque pays nothing.
        Assert.Equal({10000D, 90000D}, SaldosCobro(160000, 90000, 0, 100000, 50000))
    End Sub

    <Fact>
    Public Sub a_receipt_is_voided_and_linked_with_its_audit_row()
        Dim codigo = Insertar()
        Dim c As New Cobranzas
        ' dtCobranzasAnular supplies the receipt number that is passed to AnularComprobante.
        Dim recibo = c.dtCobranzasAnular(codigo).Rows(0)
        Assert.True(c.AnularComprobante(1, 2, recibo("NUMCOMPROBANTE"), "16/12/2026", 4, 7, 1, 1, "1", "1", 3, 1, 1, "150000", codigo))
        Dim anulado = Rows("SELECT CODCOBROSANULADOS, NUMCOMPROBANTE, IMPORTERECIBO FROM COBROSANULADOS").Rows(0)
        ' The void row takes the receipt code as its key, along with number 001-1 and the 150.000
        ' amount.
        Assert.Equal({CDec(codigo), "001-1", 150000D}, anulado.ItemArray)
        Dim segundo = Anticipo()
        ' Linking receipt segundo to the voided one sets VUELTOCHE 1 on the old receipt and
        ' CODCOBRANZA_REF on the new one.
        Assert.True(c.EnlaceRecibo(segundo, codigo, 1, 2, 1, "001-2", 1, "16/12/2026", 3))
        Assert.Equal(1D, CDec(Rows("SELECT VUELTOCHE FROM COBRANZAS WHERE CODCOBRANZA = @p0", codigo).Rows(0)(0)))
        Assert.Equal(CDec(codigo), CDec(Rows("SELECT CODCOBRANZA_REF FROM COBRANZAS WHERE CODCOBRANZA = @p0", segundo).Rows(0)(0)))
        Dim auditoria = Rows("SELECT PROCESO, SUCURSAL, MONEDA FROM AUDITORIA").Rows(0)
        ' The audit row names the branch and currency by description rather than by code.
        Assert.Equal({"Enlace de Recibo", "Central", "Guaraníes"}, auditoria.ItemArray)
    End Sub

    <Fact>
    Public Sub anular_voids_the_sale_returns_stock_and_drops_its_instalments()
        Exec("INSERT INTO PRODUCTOSUCURSAL (CODSUCURSAL, CODPRODUCTO, CANTIDAD) VALUES (1, 8, 3)")
        ' Product 8 has 3 in branch 1; returning "2,5" (decimal comma) brings it to 5.5, marks the
        ' sale ESTADO 1 and deletes its instalments.
        Assert.True(New Cobranzas().anular(10, 1, Tabla("Codproducto,cantidad", {8, "2,5"}), Tabla("x", {1})))
        Assert.Equal(5.5D, CDec(Rows("SELECT CANTIDAD FROM PRODUCTOSUCURSAL").Rows(0)(0)))
        Assert.Equal(1D, CDec(Rows("SELECT ESTADO FROM VENTAS").Rows(0)(0)))
        Assert.Empty(Saldos())
    End Sub

    <Fact>
    Public Sub a_promissory_note_payment_and_the_other_methods_are_read_back()
        InsertarPagare()
        Exec("INSERT INTO TIPOTARJETA (CODTARJETA, NUMTIPOTARJE, DESTARJETA) VALUES (6, 'V', 'Visa')")
        Dim nota = CuotaPagare()
        Dim formas = Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal", {"80.000", 1, 1, "1", "1", 80000, 0})
        Dim tarjetas = Tabla("codmoneda,codTipoFP,codTarjeta,importe,numeroTarjeta,cotizacion1,cotizacion2", {1, 1, 6, "10.000", "4111", "7.000", "1"})
        ' The rate "7.000,5" mixes a thousands dot and a decimal comma and is expected to be
        ' stored as 7000.5.
        Dim notas = Tabla("codmoneda,codTipoFP,codTipCom,importe,NroCredito,cotizacion1,cotizacion2", {1, 1, 1, "5.000", "NC-1", "7.000,5", "1"})
        Dim definidos = Tabla("codmoneda,codTipoFP,importe,DesDefinido,cotizacion1,cotizacion2", {1, 1, "1.000", "Canje", "1", "1"})
        Dim c As New Cobranzas
        Dim codigo = c.Insertar(3, 1, 1, 2, "001-3", "1", "16/12/2026", 0, 1, "1", "1", 4, 7, formas, nota, Vacia(), tarjetas, notas, definidos, 0, 0, "16/12/2026")
        ' The 80.000 cash pays the note's whole balance.
        Assert.Equal(0D, CDec(Rows("SELECT SALDOPAGARE FROM PAGARE").Rows(0)(0)))
        Dim pagare As New DataTable
        pagare.Load(c.Cobranzas_PagareAfectado(codigo, 1))
        Assert.Equal(1, pagare.Rows.Count)
        Assert.Equal("4111", c.DsCargarTarjeta(codigo, 1, 1, 1).Tables(0).Rows(0)("NUMTARJETA"))
        Assert.Equal("NC-1", c.DsCargarNCredito(codigo, 1, 1, 1).Tables(0).Rows(0)("NUMNOTACREDITO"))
        Assert.Equal("Canje", c.DsCargarDefinido(codigo, 1, 1, 1).Tables(0).Rows(0)("DESDEFINIDO"))
        Assert.Equal(7000D, CDec(Rows("SELECT COTIZACION1 FROM TARJETA").Rows(0)(0)))
        Assert.Equal(7000.5D, CDec(Rows("SELECT COTIZACION1 FROM NOTACREDITO").Rows(0)(0)))
        Dim aplicados As New DataTable
        aplicados.Load(c.ReciboAplicado_Pagare(codigo, 1))
        ' ReciboAplicado_Pagare returns no rows for a receipt recorded by Insertar.
        Assert.Equal(0, aplicados.Rows.Count)
    End Sub

    <Fact>
    Public Sub a_receipts_retentions()
        Exec("INSERT INTO COBRORETENCION (CODCOMPRARETEN, CODEMPRESA, NUMCOMPRARETEN, FECHA, IMPORTE, RUCCI, RESPONSABLE, CONCEPTO, BASE, MONTO) " &
             "VALUES (30, 1, 'R-30', '16/12/2026', 9000, '80012345-6', 'Gómez', 'IVA', 90000, 9000)")
        Exec("INSERT INTO COBROTIPORETEN (CODCOMPRARETEN, CODEMPRESA, CODTIPORETEN, PORCENTAJE, IMPORTE) VALUES (30, 1, 1, 10, 9000)")
        ' COBRORETEN and TIPORETENCION are not in the constructor's list, so both are emptied
        ' before their rows go in.
        Exec("DELETE FROM COBRORETEN")
        Exec("DELETE FROM TIPORETENCION")
        Exec("INSERT INTO COBRORETEN (CODCOMPRARETEN, CODCOBRANZA, CODMONEDA, CODFORCOBRO) VALUES (30, 1, 1, 5)")
        Exec("INSERT INTO TIPORETENCION (CODTIPORETEN, NUMTIPORETEN, DESTIPORETEN) VALUES (1, 'IVA', 'Retención de IVA')")
        Dim c As New Cobranzas
        ' Retention 30 reaches receipt 1 through the COBRORETEN row, which carries payment type 5.
        Dim recibo = c.DsRecorrerCodigoReten(1, 1).Tables(0).Rows(0)
        Assert.Equal("R-30", recibo("NUMCOMPRARETEN"))
        Assert.Equal(5D, CDec(recibo("CODFORCOBRO")))
        Dim retencion = c.DsRecorrerRetencion(30, 1).Tables(0).Rows(0)
        Assert.Equal("Retención de IVA", retencion("DESTIPORETEN"))
        Assert.Equal(9000D, CDec(retencion("IMPORTE")))
    End Sub

    <Fact>
    Public Sub what_a_customer_owes()
        Dim c As New Cobranzas
        Assert.Equal(1, c.Ventas_Debitos(10, 1).Tables(0).Rows.Count)
        ' The condition is passed as SQL text, with FC as the alias of the instalment table.
        Assert.Equal(2, c.Ventas_Debitos_Cuotas("FC.CODVENTA = 10", 1).Tables(0).Rows.Count)
        InsertarPagare()
        Assert.Equal(1, c.Pagares(245, 1).Tables(0).Rows.Count)
        Assert.Equal(1, c.PAGARE_CUOTAS(245, 1, 1).Tables(0).Rows.Count)
        Dim debitos As New DataTable
        debitos.Load(c.Debitos_Cliente(4, 1, 1))
        ' The two sale instalments come back as "D" and the note instalment as "P"; the latest
        ' FECHA is that of sale instalment 2.
        Assert.Equal({"D", "D", "P"}, debitos.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DEBITO"))).OrderBy(Function(d) d).ToArray())
        Assert.Equal(New Date(2027, 1, 15), debitos.Rows.Cast(Of DataRow).Max(Function(r) CDate(r("FECHA"))))
    End Sub

End Class
