Imports System.Globalization
Imports System.Threading

''' <summary>Runs one job of each data part, with the es-PY culture, and prints what came back.</summary>
Module Ejemplo

    ''' <summary>
    ''' Prints a header with the row count, then one line per row; Convert.ToString turns DBNull
    ''' into an empty string, so null columns print as blanks between the bars.
    ''' </summary>
    Private Sub Mostrar(titulo As String, t As DataTable)
        Console.WriteLine("== " & titulo & ": " & t.Rows.Count & " fila(s)")
        For Each fila As DataRow In t.Rows
            Console.WriteLine("   " & String.Join(" | ", fila.ItemArray.Select(Function(v) Convert.ToString(v))))
        Next
    End Sub

    Private Function Leer(dr As SqlClient.SqlDataReader) As DataTable
        Dim t As New DataTable
        t.Load(dr)
        Return t
    End Function

    Sub Main()
        ' Culture-sensitive conversions later on this thread, such as ToShortDateString, follow
        ' es-PY.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")
        Const empresa = 1

        Dim departamento As New SentDepartamento.Departamento
        ' The returned code becomes the city's department argument, so the department has to be
        ' inserted before the city.
        Dim codDepartamento = departamento.Insertar(0, 1, empresa, "11", "Central", "1")
        Mostrar("Departamento agregado", departamento.CargarDepartamento(empresa, "1").Tables(0))

        Dim ciudad As New SentCiudad.Ciudad
        ' The department code read back above ties this city to it and also filters the city list.
        Dim codCiudad = ciudad.Insertar(0, 1, empresa, "01", "Asunción", codDepartamento)
        Mostrar("Ciudad agregada", ciudad.CargarCiudad(empresa, "1", codDepartamento).Tables(0))

        Dim sucursal As New SentSucursal.Sucursal
        sucursal.Insertar("01", "Casa central", "Palma 123", "1", "021 555 000", 1, empresa)
        Mostrar("Sucursales", sucursal.DsRecorrerCodigo(empresa).Tables(0))

        Dim librador As New SentLibrador.Librador
        ' The returned code is the key used to read this row back.
        Dim codLibrador = librador.Insertar(0, 1, empresa, "01", "Juan Pérez", "0981 123 456")
        Mostrar("Librador agregado", librador.DsRecorrerDescripcion(codLibrador, empresa).Tables(0))

        Dim tipoEgreso As New SentTipoEgreso.TipoEgreso
        tipoEgreso.Insertar("E1", "Energía eléctrica", "", "1", 1, empresa)
        Mostrar("Tipos de egreso", tipoEgreso.DsRecorrerCodigo(empresa).Tables(0))

        Dim formaCobro As New SentFormaCobro.formaCobro
        formaCobro.Insertar("01", "Efectivo", "", "1", 1, 1, 1, empresa, "0")
        Mostrar("Formas de cobro", formaCobro.DsRecorrerCodigo(empresa).Tables(0))

        Dim numeroRecibo As New SentDetNumeroRecibo.DetNumeroRecibo
        numeroRecibo.Insertar(empresa, 1, "7", 4, 1, 500, 0, 1)
        ' The result is concatenated and printed as it comes back, for collector 7.
        Console.WriteLine("== Rango de recibos del cobrador 7: " & numeroRecibo.ExisteDetRec(7, empresa, 4))

        ' Columns added by name alone are String columns, so every balance value travels as text;
        ' "1.500.000" uses dots as thousand separators.
        Dim saldos As New DataTable
        For Each c In {"CodMoneda", "Cotizacion1", "Cotizacion2", "Importe"}
            saldos.Columns.Add(c)
        Next
        saldos.Rows.Add(1, "1", "1", "1.500.000")
        Dim cierre As New LanteBex.CierreCaja
        ' The date goes as day-first text, and the same text is passed to the check below, so both
        ' calls refer to the same day.
        cierre.RealizarCierre(1, 1, 1, empresa, Today.ToString("dd/MM/yyyy"), saldos)
        Console.WriteLine("== Caja 1 cerrada hoy: " & cierre.VerificarCierreFecha(1, empresa, Today.ToString("dd/MM/yyyy"), "="))
        Mostrar("Cobro de facturas: ingresos de la caja 1", New SentCobroFacturas.CobroFacturas().DsRecorrerCodigo(1, empresa).Tables(0))
        ' Today's date comes first and the date sixty days earlier second, both as es-PY short
        ' dates.
        Mostrar("Cobranzas por cobrador", Leer(New SentCobranzaCobrador.CobranzaCobrador().RecorrerCobranzas(empresa, "0", Today.ToShortDateString, Today.AddDays(-60).ToShortDateString)))
        Mostrar("Cheques: confirmaciones", New SentChequeCaja.ChequeCaja().DsRecorrerCodigoConfirmacion(empresa).Tables(0))
        Mostrar("Recibos", New ZalroRex.Cobranzas().DsRecorrerCodigo(empresa, "0", "9").Tables(0))
    End Sub

End Module
