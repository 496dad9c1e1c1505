Imports SentCobroFacturas

Public Class CobroFacturasTests
    Inherits Db

    Public Sub New()
        ' These tables are emptied before every test, so any table a test writes to must be listed
        ' here or its rows carry over into the next test.
        MyBase.New("CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJANOTACREDITO",
                   "VENTAS", "VENTASDETALLE", "CLIENTES", "MONEDA", "TIPOCOMPROBANTE", "TIPOFORMACOBRO", "BANCO", "TIPOTARJETA",
                   "ZONA", "CIUDAD", "VENDEDOR", "PRODUCTOS", "IVA", "UNIDADMEDIDA", "COTIZACION", "LIBRADOR")
        Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (1, 1, 'GS', 'Guaraníes')")
        Exec("INSERT INTO CLIENTES (CODCLIENTE, CODEMPRESA, NUMCLIENTE, APELLIDO, NOMBRE, CODZONA, CODVENDEDOR) VALUES (4, 1, 'C4', 'Gómez', 'Luis', 1, 2)")
        Exec("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (1, 1, 'FC', 'Factura')")
        ' Both sales belong to client 4 and are worth 100000 each, and NUMVENTA becomes "001-10"
        ' or "001-11" through @p1. invoice_print_data later reads FECGRA's 14:35:10 back as
        ' "14:35" and IMPDESC 1 back as "SI".
        For Each venta In {10, 11}
            Exec("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODCOMPROBANTE, NUMVENTA, CODCLIENTE, CODMONEDA, CODVENDEDOR, COTIZACION1, COTIZACION2, " &
                 "TOTALEXENTA, TOTALGRAVADA, TOTALIVA, TOTALDESCUENTO, FECHAVENTA, FECGRA, IMPDESC, MODALIDADPAGO) " &
                 "VALUES (@p0, 1, 1, @p1, 4, 1, 2, 1, 1, 0, 100000, 9091, 0, '16/12/2026', '16/12/2026 14:35:10', 1, 0)", venta, "001-" & venta)
        Next
        Exec("INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, CODEMPRESA, NUMFORCOBRO, DESFORCOBRO) VALUES (1, 1, 'EF', 'Efectivo'), (2, 1, 'CH', 'Cheque'), (3, 1, 'TJ', 'Tarjeta')")
        Exec("INSERT INTO BANCO (CODBANCO, NUMBANCO, DESBANCO) VALUES (5, 'B5', 'Banco Uno')")
        Exec("INSERT INTO TIPOTARJETA (CODTARJETA, NUMTIPOTARJE, DESTARJETA) VALUES (6, 'V', 'Visa')")
    End Sub

    ''' <summary>
    ''' The default amount is valid, while text that is not a number makes Insertar fail, which the
    ''' rollback test relies on.
    ''' </summary>
    Private Shared Function Cobrar(Optional importeCheque As String = "50.000,00") As Boolean
        Dim formas = Tabla("Linea,CodForCobro,CodMoneda,Cotizacion1,Cotizacion2,ImporteFormaCobro",
                           {1, 1, 1, "1", "1", "100.000,00"}, {2, 2, 1, "1", "1", importeCheque}, {3, 3, 1, "1", "1", "50.000,00"})
        ' Linea is the key, and the cheque row and card row name their payment line by it, 2 and
        ' 3.
        formas.PrimaryKey = {formas.Columns("Linea")}
        Dim facturas = Tabla("CodVenta", {10}, {11})
        ' CodLibrador 0 together with a written drawer name is read back as CODLIBRADOR 0.
        Dim cheques = Tabla("Linea,CodBanco,Numero,CodEstado,CodLibrador,Vencimiento,Librador", {2, 5, "CH-77", 0, 0, "30/12/2026", "Ana Díaz"})
        Dim tarjetas = Tabla("Linea,CodTarjeta,Numero", {3, 6, "4111"})
        Dim notas = Tabla("Linea,Numero")
        ' The 2 here is the same number the tests pass to DsRecorrerCodigo and expect as NUMCAJA
        ' on the stored cheque.
        Return New CobroFacturas().Insertar("16/12/2026", 1, "1", "1", "0", facturas, formas, cheques, tarjetas, notas, 2, 1, 3, 1)
    End Function

    ''' <summary>
    ''' Load reads the reader to its end; the last test step then expects the part's connection to
    ''' be closed.
    ''' </summary>
    Private Shared Function Leer(dr As SqlDataReader) As DataTable
        Dim t As New DataTable
        t.Load(dr)
        Return t
    End Function

    <Fact>
    Public Sub a_cash_payment_of_two_invoices_is_read_back_through_each_reader()
        Assert.True(Cobrar())
        Dim c As New CobroFacturas
        ' The new payment's code is found with the same pair of numbers that Cobrar passed to
        ' Insertar.
        Dim ingreso = CLng(c.DsRecorrerCodigo(2, 1).Tables(0).Rows(0)("CODINGRESO"))
        Assert.Equal("16/12/2026", c.DsRecorrerDescripcion(ingreso, 1).Tables(0).Rows(0)("FECHAINGRESO"))
        Dim facturas = Leer(c.DsRecorrerFacturasCobradas(ingreso))
        Assert.Equal(2, facturas.Rows.Count)
        ' The reader joins the client as "Apellido, Nombre", here "Gómez, Luis".
        Assert.Equal("Gómez, Luis", facturas.Rows(0)("CLIENTE"))
        Dim formas = Leer(c.DsRecorrerFormasCobro(ingreso))
        ' Amounts come back in line order: cash 100000, then cheque and card 50000 each.
        Assert.Equal({100000D, 50000D, 50000D}, formas.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("IMPORTEFORMACOBRO"))).ToArray())
        Dim cheque = Leer(c.DsRecorrerCheque(ingreso)).Rows(0)
        Assert.Equal("CH-77", cheque("NUMCHEQUE"))
        Assert.Equal("30/12/2026", cheque("VENCIMIENTO"))
        Assert.Equal(0D, cheque("CODLIBRADOR"))
        ' NUMCAJA is read straight from the table, because the cheque reader's columns are not
        ' used for it.
        Assert.Equal(2D, CDec(Rows("SELECT NUMCAJA FROM CAJACHEQUESRECIBIDOS").Rows(0)(0)))
        Assert.Equal("Visa", Leer(c.DsRecorrerTarjeta(ingreso)).Rows(0)("DESTARJETA"))
        Assert.Equal(0, Leer(c.DsRecorrerNotaCredito(ingreso)).Rows.Count)
        ' Conexion reads the private cnn field by reflection; after the reads it must be closed.
        Assert.Equal(ConnectionState.Closed, Conexion(c).State)
    End Sub

    <Fact>
    Public Sub a_bad_amount_rolls_back_everything_and_returns_False()
        ' "cincuenta" cannot be parsed as an amount, so neither the payment header nor its
        ' invoices may remain.
        Assert.False(Cobrar("cincuenta"))
        Assert.Equal(0, Rows("SELECT CODINGRESO FROM CAJAINGRESOS").Rows.Count)
        Assert.Equal(0, Rows("SELECT CODVENTA FROM CAJAFACTURASCOBRADAS").Rows.Count)
    End Sub

    <Fact>
    Public Sub Eliminar_removes_the_payment_and_its_lines()
        Cobrar()
        Dim c As New CobroFacturas
        Dim ingreso = CLng(c.DsRecorrerCodigo(2, 1).Tables(0).Rows(0)("CODINGRESO"))
        Assert.True(c.Eliminar(ingreso))
        ' CAJANOTACREDITO is left out because Cobrar adds no credit notes.
        For Each nombre In {"CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS"}
            Assert.Equal(0, Rows("SELECT CODINGRESO FROM " & nombre).Rows.Count)
        Next
    End Sub

    <Fact>
    Public Sub latest_exchange_rates()
        Exec("INSERT INTO COTIZACION (CODMONEDA, FACTORCOBRO, FACTORVENTA, FECHAMOVIMIENTO) VALUES (1, 1, 1, '15/12/2026')")
        Dim t = Leer(New CobroFacturas().RecorrerCotizacion(1))
        Assert.Equal("Guaraníes", t.Rows(0)("DESMONEDA"))
        ' The movement date comes back as dd/MM/yyyy text under the FECHA column.
        Assert.Equal("15/12/2026", t.Rows(0)("FECHA"))
    End Sub

    <Fact>
    Public Sub invoice_print_data()
        Exec("INSERT INTO ZONA (CODZONA, CODCIUDAD, DESZONA) VALUES (1, 1, 'Centro')")
        Exec("INSERT INTO CIUDAD (CODCIUDAD, DESCIUDAD) VALUES (1, 'Asunción')")
        Exec("INSERT INTO VENDEDOR (CODVENDEDOR, NUMVENDEDOR) VALUES (2, 'V2')")
        Exec("INSERT INTO IVA (CODIVA, COHEFICIENTE) VALUES (1, 11)")
        Exec("INSERT INTO UNIDADMEDIDA (CODMEDIDA, NUMMEDIDA) VALUES (1, 'UN')")
        Exec("INSERT INTO PRODUCTOS (CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODMONEDA, CODIVA, CODMEDIDA) VALUES (8, '779', 'Yerba', 1, 1, 1)")
        ' The line is 2 units at a gross 15000 with DESC 10: 15000 less 10% gives 13500, and 2 ×
        ' 13500 gives 27000, as asserted below.
        Exec("INSERT INTO VENTASDETALLE (CODVENTA, CODPRODUCTO, LINEANUMERO, CANTIDADVENTA, PRECIOVENTABRUTO, [DESC]) VALUES (10, 8, 1, 2, 15000, 10)")
        Dim c As New CobroFacturas
        Dim cabecera = c.DtImpCabeceraVenta(10).Rows(0)
        Assert.Equal("SI", cabecera("IMPDESC"))
        Assert.Equal("14:35", cabecera("FECGRA"))
        ' The header gives the client as "Gómez Luis", with no comma, unlike the paid-invoices
        ' reader.
        Assert.Equal("Gómez Luis", cabecera("CLIENTE"))
        Assert.Equal("Centro", cabecera("DESZONA"))
        Dim detalle = c.DtImpDetalleVenta(10).Rows(0)
        Assert.Equal("Yerba", detalle("DESPRODUCTO"))
        Assert.Equal(13500D, CDec(detalle("PRECIOSANYCER")))
        Assert.Equal(27000D, CDec(detalle("TOTALPRECIOSANYCER")))
    End Sub

End Class
