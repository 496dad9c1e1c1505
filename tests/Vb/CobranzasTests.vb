Imports ZalroRex

Public Class CobranzasTests
    Inherits Db

    Public Sub New()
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
        Exec("INSERT INTO FACTURACOBRAR (CODVENTA, CODEMPRESA, CODNUMEROCUOTA, IMPORTECUOTA, SALDOCUOTA, FECHAVCTO) VALUES " &
             "(10, 1, 1, 100000, 100000, '15/12/2026'), (10, 1, 2, 50000, 50000, '15/01/2027')")
    End Sub

    Friend Shared Function Tabla(columnas As String, ParamArray filas()() As Object) As DataTable
        Dim t As New DataTable
        For Each c In columnas.Split(","c)
            t.Columns.Add(c)
        Next
        For Each f In filas
            t.Rows.Add(f)
        Next
        Return t
    End Function

    Private Shared Function Formas() As DataTable
        Return Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal",
                     {"60.000", 1, 1, "1", "1", 60000, 0}, {"90.000", 1, 2, "1", "1", 90000, 0})
    End Function

    Private Shared Function Cuotas() As DataTable
        Return Tabla("CODMONEDA,COTIZACIONDEBITO,Importe,SALDOMONEDAPRINCIPAL,CUOTA,CotizacionDia,CantidadDecimales,Codventa,CodPagare,impRecibo",
                     {1, 1, 100000, 100000, 1, 1, 0, 10, 0, 100000}, {1, 1, 50000, 50000, 2, 1, 0, 10, 0, 50000})
    End Function

    Private Shared Function Cheques() As DataTable
        Return Tabla("codmoneda,codTipoFP,codbanco,importe,numerocheque,Vencimiento,cotizacion1,cotizacion2,librador,CodLibrador",
                     {1, 2, 5, "90.000", "CH-1", "30/12/2026", "1", "1", "Ana Díaz", 0})
    End Function

    Private Shared Function Vacia() As DataTable
        Return New DataTable
    End Function

    Private Shared Function Saldos() As Decimal()
        Return Rows("SELECT SALDOCUOTA FROM FACTURACOBRAR ORDER BY CODNUMEROCUOTA").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray()
    End Function

    Private Shared Function Insertar(Optional formas As DataTable = Nothing) As Long
        Return New Cobranzas().Insertar(3, 1, 1, 2, "001-1", "1", "16/12/2026", 0, 1, "1", "1", 4, 7, If(formas, CobranzasTests.Formas()), Cuotas(),
                                         Cheques(), Vacia(), Vacia(), Vacia(), 0, 0, "16/12/2026")
    End Function

    <Fact>
    Public Sub C1_a_receipt_with_two_payment_lines_pays_two_instalments()
        Assert.Equal(1L, Insertar())
        Assert.Equal({0D, 0D}, Saldos())
        Dim lineas = Rows("SELECT CODFORCOBRO, IMPORTECOBRO FROM COBRANZAS WHERE CODCOBRANZA = 1 ORDER BY CODFORCOBRO")
        Assert.Equal({60000D, 90000D}, lineas.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))).ToArray())
        Assert.Equal(3, Rows("SELECT CODAFECTADA FROM FACTURAAFECTADA WHERE CODCOBRANZA = 1").Rows.Count)
        Dim cheque = Rows("SELECT CODESTADO, IMPORTE, FECHAVCTO FROM CHEQUERECIBIDO WHERE CODCOBRANZA = 1").Rows(0)
        Assert.Equal({3D, 90000D, New Date(2026, 12, 30)}, cheque.ItemArray)
        Assert.Equal(2L, Insertar(Tabla("importe,CodMoneda,CodTipoCobro,cotizacion1,cotizacion2,importeMonedaPrincipal,DecimalMonedaPrincipal")))
    End Sub

    <Fact>
    Public Sub C1_an_error_rolls_back_and_returns_zero()
        Dim formas = CobranzasTests.Formas()
        formas.Rows(1)("importe") = "noventa mil"
        Assert.Equal(0L, WithMsgBox(Function() Insertar(formas)))
        Assert.Equal({100000D, 50000D}, Saldos())
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM COBRANZAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub C5_Eliminar_gives_the_amounts_back()
        Insertar()
        Dim pagadas = Tabla("Importe,CodPagare,Codventa,Cuota", {"100000", 0, 10, 1}, {"50000", 0, 10, 2})
        Assert.True(New Cobranzas().Eliminar("1", pagadas))
        Assert.Equal({100000D, 50000D}, Saldos())
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM COBRANZAS").Rows.Count)
        Assert.Equal(0, Rows("SELECT CODCOBRANZA FROM CHEQUERECIBIDO").Rows.Count)
    End Sub

    <Fact>
    Public Sub C10_C12_receipts_are_stepped_through_with_what_they_paid()
        Insertar()
        Exec("INSERT INTO CAJAFACTURASCREDITO (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (1, 1, 1)")
        Dim c As New Cobranzas
        Assert.Equal(1D, c.DsRecorrerCodigo(1, "0", "9").Tables(0).Rows(0)("CODCOBRANZA"))
        Dim recibo = c.DsRecorrerDescripcion(1, 1).Tables(0).Rows(0)
        Assert.Equal("Gómez, Luis", recibo("NOMBRECLIENTE"))
        Dim formas As New DataTable
        formas.Load(c.Cobranzas_FormaCobro(1, 1))
        Assert.Equal(2, formas.Rows.Count)
        Dim facturas As New DataTable
        facturas.Load(c.Cobranzas_FacturaAfectada(1, 1))
        Assert.Equal(2, facturas.Rows.Count)
        Dim cheques = c.DsCargarCheque(1, 1, 2, 1).Tables(0)
        Assert.Equal("CH-1", cheques.Rows(0)("NUMCHEQUE"))
    End Sub

End Class
