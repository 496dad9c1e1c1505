Imports SentChequeCaja

''' <summary>
''' Exercises ChequeCaja's cash-desk cheque workflow against a database seeded by the constructor.
''' The workflow covers confirming received cheques into a desk, modifying and deleting
''' confirmations, transferring confirmed cheques to another desk, and reading back headers, details
''' and audit rows. Each test builds grid rows with Detalle, drives ChequeCaja through the Confirmar
''' and Transferir helpers, and checks each cheque's NUMCAJA and CONFIRMADO pair with Cheque.
''' Transfer tests call Confirmar before Transferir. Desks 1 and 2 belong to collectors 7 and 8,
''' which is why descriptions name Carlos or Rosa.
''' </summary>
Public Class ChequeCajaTests
    Inherits Db

    Public Sub New()
        ' The tables named here are the ones these tests read or write, handed to the base
        ' constructor before any seed row is inserted.
        MyBase.New("CONFIRMARCHEQUE", "CONFIRMARCHEQUEDETALLE", "TRANSFERENCIACHEQUE", "TRANSFERENCIACHEQUEDETALLE", "CHEQUERECIBIDO",
                   "CAJACHEQUESRECIBIDOS", "BANCO", "MONEDA", "COBRADOR", "CAJA", "TIPOCOMPROBANTE", "DETPC", "AUDITORIA", "COBRANZAS",
                   "CAJAINGRESOS", "CAJAFACTURASCOBRADAS")
        Exec("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (5, 'B5', 'Banco Uno')")
        Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (1, 1, 'GS', 'Guaraníes')")
        Exec("INSERT INTO COBRADOR (CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR) VALUES (7, 1, '07', 'Carlos'), (8, 1, '08', 'Rosa')")
        Exec("INSERT INTO CAJA (NUMCAJA, NUMEROCAJA, CODCOBRADOR, CODEMPRESA) VALUES (1, 1, 7, 1), (2, 2, 8, 1)")
        Exec("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (4, 1, 'CC', 'Movimiento de cheques')")
        ' The DETPC row for machine PC-CAJA and voucher type 4 starts at ULTIMO 0; the first test
        ' expects confirmation numbers to be taken from it, leaving it at 2.
        Exec("INSERT INTO DETPC (CODEMPRESA, CODSUCURSAL, IP, CODCOMPROBANTE, ULTIMO) VALUES (1, 1, 'PC-CAJA', 4, 0)")
        Exec("INSERT INTO COBRANZAS (CODCOBRANZA, CODCOBRADOR, CODEMPRESA) VALUES (1, 7, 1)")
        ' A1 comes from a collection (CHEQUERECIBIDO) and B2 from a desk income
        ' (CAJACHEQUESRECIBIDOS); both start at NUMCAJA 0 and CONFIRMADO 0, so any later desk or
        ' flag was written by the code under test.
        Exec("INSERT INTO CHEQUERECIBIDO (NUMCHEQUE, CODBANCO, CODEMPRESA, CODMONEDA, CODCOBRANZA, IMPORTE, FECHAVCTO, NUMCAJA, CONFIRMADO) VALUES ('A1', 5, 1, 1, 1, 100000, '30/12/2026', 0, 0)")
        Exec("INSERT INTO CAJACHEQUESRECIBIDOS (NUMCHEQUE, CODBANCO, CODEMPRESA, CODMONEDA, CODINGRESO, IMPORTE, FECHAVCTO, NUMCAJA, CONFIRMADO) VALUES ('B2', 5, 1, 1, 3, 250000, '31/12/2026', 0, 0)")
    End Sub

    ''' <summary>
    ''' A1 is always marked CONFIRMAR while B2 follows confirmarB2. Amounts are dotted-thousands
    ''' text, so importeA1 can carry an unreadable value to force a failure.
    ''' </summary>
    Private Shared Function Detalle(Optional confirmarB2 As Boolean = True, Optional importeA1 As String = "100.000") As DataTable
        Dim t As New DataTable
        For Each c In "CONFIRMAR,TIPO,NUMCHEQUE,CODBANCO,IMPORTE,VENCIMIENTO,OBSERVACION,CODMONEDA,CODCOBRADOR,LIBRADOR".Split(","c)
            t.Columns.Add(c, If(c = "CONFIRMAR", GetType(Boolean), GetType(String)))
        Next
        t.Rows.Add(True, "CR", "A1", "5", importeA1, "30/12/2026", "cobranza", "1", "7", "Juan Pérez")
        t.Rows.Add(confirmarB2, "CCR", "B2", "5", "250.000", "31/12/2026", "venta", "1", "7", "Ana Díaz")
        Return t
    End Function

    ''' <summary>
    ''' Uses machine PC-CAJA and voucher type 4, matching the seeded DETPC row; the first test shows
    ''' both cheques ending in desk 1.
    ''' </summary>
    Private Shared Function Confirmar(Optional d As DataTable = Nothing) As Boolean
        Return New ChequeCaja().ConfirmarChequesCaja("16/12/2026", If(d, Detalle()), "16/12/2026", 3, 1, "1", "1", "PC-CAJA", "4", "", "16/12/2026")
    End Function

    ''' <summary>
    ''' Same arguments as Confirmar plus a trailing "2"; the transfer test expects both cheques to
    ''' move to NUMCAJA 2.
    ''' </summary>
    Private Shared Function Transferir() As Boolean
        Return New ChequeCaja().TransferirChequesCaja("16/12/2026", Detalle(), "16/12/2026", 3, 1, "1", "1", "PC-CAJA", "4", "", "16/12/2026", "2")
    End Function

    ''' <summary>PROCESO|COMPROBANTE|NUMERO of the audit rows that match the condition, by PROCESO.</summary>
    Private Shared Function Auditados(condicion As String) As String()
        ' Ordering by PROCESO gives the expected arrays a fixed order; the condition is
        ' concatenated into the SQL as given.
        Return Rows("SELECT PROCESO, COMPROBANTE, NUMERO FROM AUDITORIA WHERE " & condicion & " ORDER BY PROCESO").Rows.Cast(Of DataRow) _
            .Select(Function(r) String.Join("|", r.ItemArray)).ToArray()
    End Function

    Private Shared Function Cheque(tabla As String, numero As String) As Object()
        ' The table name is concatenated while the cheque number goes in as parameter @p0; only
        ' the first matching row is returned.
        Return Rows("SELECT NUMCAJA, CONFIRMADO FROM " & tabla & " WHERE NUMCHEQUE = @p0", numero).Rows(0).ItemArray
    End Function

    <Fact>
    Public Sub confirming_numbers_from_DETPC_skipping_used_numbers_and_marks_the_cheques()
        ' Code 9 with number 1 already exists for the same company, branch and voucher, so the new
        ' confirmation must take code 10 and number 2, moving DETPC.ULTIMO to 2.
        Exec("INSERT INTO CONFIRMARCHEQUE (CODCONFIRMACION, CODEMPRESA, CODSUCURSAL, CODCOMPROBANTE, NUMCONFIRMACION, FECHACONFIRMACION) VALUES (9, 1, 1, 4, 1, '01/12/2026')")
        Assert.True(Confirmar())
        Dim c As New ChequeCaja
        Dim cabecera = Rows("SELECT CODCONFIRMACION, NUMCONFIRMACION, NUMCAJA FROM CONFIRMARCHEQUE WHERE CODCONFIRMACION = 10").Rows(0)
        Assert.Equal({10D, 2D, 1D}, cabecera.ItemArray)
        Assert.Equal(2D, CDec(Rows("SELECT ULTIMO FROM DETPC").Rows(0)(0)))
        Assert.Equal({1D, 1D}, Cheque("CHEQUERECIBIDO", "A1"))
        Assert.Equal({1D, 1D}, Cheque("CAJACHEQUESRECIBIDOS", "B2"))
        Assert.Equal("Confirmar Cheques", Rows("SELECT PROCESO FROM AUDITORIA").Rows(0)(0))
        ' Two confirmations exist for company 1: the pre-inserted code 9 and the new code 10.
        Assert.Equal(2, c.DsRecorrerCodigoConfirmacion(1).Tables(0).Rows.Count)
        Dim descripcion = c.DsRecorrerDescripcionConfirmacion(10, 1).Tables(0).Rows(0)
        Assert.Equal("16/12/2026", descripcion("FECHACONFIRMACION"))
        Assert.Equal("Carlos", descripcion("DESCOBRADOR"))
        Dim detalle = c.DsRecorrerDetalleConfirmacion(10)
        Assert.Equal({"A1", "B2"}, detalle.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NUMCHEQUE"))).OrderBy(Function(n) n).ToArray())
        ' The extra condition narrows the detail to the CR row, leaving only A1.
        Assert.Equal(1, c.DsRecorrerDetalleConfirmacionModificar(10, "1", "AND CH.TABLA = 'CR'").Rows.Count)
    End Sub

    <Fact>
    Public Sub an_unconfirmed_row_is_left_out_and_a_bad_amount_rolls_back()
        ' With B2 unchecked only A1 is confirmed, so B2 keeps desk 0 and flag 0 and the detail
        ' holds a single row.
        Assert.True(Confirmar(Detalle(confirmarB2:=False)))
        Assert.Equal({0D, 0D}, Cheque("CAJACHEQUESRECIBIDOS", "B2"))
        Assert.Equal(1, Rows("SELECT NUMCHEQUE FROM CONFIRMARCHEQUEDETALLE").Rows.Count)
        ' "cien mil" cannot be read as an amount, so the call returns False and its header is
        ' rolled back, leaving one confirmation.
        Assert.False(Confirmar(Detalle(importeA1:="cien mil")))
        Assert.Equal(1, Rows("SELECT CODCONFIRMACION FROM CONFIRMARCHEQUE").Rows.Count)
    End Sub

    <Fact>
    Public Sub modifying_and_deleting_a_confirmation_puts_cheques_back()
        Confirmar()
        Dim c As New ChequeCaja
        ' Modifying confirmation 1 with B2 unchecked clears B2's flag and drops it from the
        ' detail, while B2 keeps NUMCAJA 1.
        Assert.True(c.ModificarConfirmacionChequesCaja("1", Detalle(confirmarB2:=False), "16/12/2026", 3, 1, "1", "1", "PC-CAJA", "4", "1", "16/12/2026"))
        Assert.Equal({1D, 0D}, Cheque("CAJACHEQUESRECIBIDOS", "B2"))
        Assert.Equal(1, c.DsRecorrerDetalleConfirmacion(1).Rows.Count)
        Assert.Equal({"Modificar Confirmarcion Cheques|Confirmacion = 1 |1"}, Auditados("MODIFICACION = 1"))
        ' Deleting the confirmation returns A1 to desk 0 unconfirmed and leaves no confirmation
        ' for company 1.
        Assert.True(c.EliminarConfirmacion("1", Detalle(), "0", "1", "1", "3", "16/12/2026"))
        Assert.Equal({0D, 0D}, Cheque("CHEQUERECIBIDO", "A1"))
        Assert.Equal(0, c.DsRecorrerCodigoConfirmacion(1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub a_transfer_moves_the_cheques_and_is_stepped_through()
        Confirmar()
        Assert.True(Transferir())
        ' After the transfer both cheques sit in desk 2 with CONFIRMADO back at 0.
        Assert.Equal({2D, 0D}, Cheque("CHEQUERECIBIDO", "A1"))
        Assert.Equal({2D, 0D}, Cheque("CAJACHEQUESRECIBIDOS", "B2"))
        Dim c As New ChequeCaja
        Assert.Equal(1D, c.DsRecorrerCodigoTransferencia(1).Tables(0).Rows(0)(0))
        Dim descripcion = c.DsRecorrerDescripcionTransferencia(1, 1).Tables(0).Rows(0)
        Assert.Equal("Rosa", descripcion("DESCOBRADORDESTINO"))
        Assert.Equal(2, c.DsRecorrerDetalleTransferencia(1).Rows.Count)
        Assert.Equal(2, c.DsRecorrerAgregarCheque(1).Rows.Count)
        Assert.Equal(2, c.DsRecorrerDetalleTransferenciaCon(1).Rows.Count)
        ' After the read methods above, the connection reached through Conexion(c) is expected to
        ' be Closed.
        Assert.Equal(ConnectionState.Closed, Conexion(c).State)
        ' TransferirChequesCajaup with "2" is expected to move A1 back to desk 1, unconfirmed.
        Assert.True(c.TransferirChequesCajaup("16/12/2026", Detalle(), "", "", "16/12/2026", 3, 1, "2", "1"))
        Assert.Equal({1D, 0D}, Cheque("CHEQUERECIBIDO", "A1"))
    End Sub

    <Fact>
    Public Sub a_cheque_confirmed_into_a_desk_is_found_by_number()
        ' Desk income 3 belongs to desk 1 and is tied to sale 1; B2 was seeded with CODINGRESO 3.
        Exec("INSERT INTO CAJAINGRESOS (CODINGRESO, NUMCAJA) VALUES (3, 1)")
        Exec("INSERT INTO CAJAFACTURASCOBRADAS (CODINGRESO, CODVENTA) VALUES (3, 1)")
        Confirmar()
        Dim c As New ChequeCaja
        Dim a1 = c.DsRecorrerDetalleTransferenciaNUEVO("A1")
        ' A1, from a collection, is reported with OBS "COB" and B2, from a desk income, with
        ' "VEN"; the due date comes back as day/month/year text.
        Assert.Equal("COB", a1.Rows(0)("OBS"))
        Assert.Equal("30/12/2026", a1.Rows(0)("FECHAVCTO"))
        Assert.Equal("VEN", New ChequeCaja().DsRecorrerDetalleTransferenciaNUEVO("B2").Rows(0)("OBS"))
        Dim detalle = c.DsRecorrerDetalleConfirmacion(1)
        Assert.Equal(2, detalle.Rows.Count)
        ' The confirmation detail must not carry a COTIZACION1 column.
        Assert.DoesNotContain("COTIZACION1", detalle.Columns.Cast(Of DataColumn).Select(Function(col) col.ColumnName))
    End Sub

    <Fact>
    Public Sub modifying_a_transfer_keeps_its_cheques_at_the_destination_and_deleting_returns_them()
        Confirmar()
        Transferir()
        Dim c As New ChequeCaja
        ' Transfer 1 is modified with B2 unchecked and named last; B2 returns to desk 1 confirmed
        ' while A1 stays in desk 2.
        Assert.True(c.ModificarTransferenciaChequesCaja("1", Detalle(confirmarB2:=False), "16/12/2026", 3, 1, "1", "1", "PC-CAJA", "4", "2", "16/12/2026", "2", "B2"))
        Assert.Equal({2D, 0D}, Cheque("CHEQUERECIBIDO", "A1"))
        Assert.Equal({1D, 1D}, Cheque("CAJACHEQUESRECIBIDOS", "B2"))
        Assert.Equal(1, c.DsRecorrerDetalleTransferencia(1).Rows.Count)
        ' Two audit rows are expected: one naming cheque B2 in DETALLE and one flagged as a
        ' modification.
        Assert.Equal({"Eliminar Cheques|Transferencia = 2 |2", "Modificar Transferencia Cheques|Transferencia = 2 |2"},
                     Auditados("MODIFICACION = 1 OR DETALLE = 'B2'"))
        ' Deleting the transfer returns A1 to desk 1 confirmed and removes the transfer header.
        Assert.True(c.EliminarTransferencia("1", Detalle(), "1", "1", "1", "3", "16/12/2026", "2"))
        Assert.Equal({1D, 1D}, Cheque("CHEQUERECIBIDO", "A1"))
        Assert.Equal(0, Rows("SELECT CODTRANSFERENCIA FROM TRANSFERENCIACHEQUE").Rows.Count)
    End Sub

End Class
