Imports BD
Imports System.Data.SqlClient
Imports SentAuditoria.Auditoria


Partial Public Class Cobranzas

    ''' <summary>
    ''' Loads the sale matching the code and company into a new DataSet, adding currency, client and
    ''' installment figures through correlated subqueries. The shared ser field must already be
    ''' assigned. cnn, da and ds are class fields replaced on every call, so the DataSet returned is
    ''' the one left in ds.
    ''' </summary>
    Public Function Ventas_Debitos(ByVal CodVenta As Long, ByVal CodigoEmpresa As Integer) As DataSet

        cnn = New SqlConnection
        ' Abrir supplies the connection actually used. The SqlConnection created just above is
        ' replaced before it is ever opened.
        cnn = ser.Abrir
        da = New SqlDataAdapter
        Me.sql = ""

        ' Both codes are concatenated into the batch. CodVenta goes in as a quoted literal that
        ' SQL Server converts to numeric(18) when it is assigned. Each installment figure falls
        ' back to 0 when the sale has no FACTURACOBRAR rows. Take installments 1, 2 and 3 with
        ' balances 0, 50 and 100: SALDO is 150, CUOTACONSALDO is 2 (the lowest number with a
        ' positive balance) and CANTIDADCUOTA is 3. Text columns are trimmed, cut to 40 characters
        ' and default to an empty string. The client name is built as surname, comma, first name.
        Me.sql = "Declare @empre numeric(5), @codventa numeric(18) " & vbCrLf & _
        "Set @empre    = " & CodigoEmpresa & " " & vbCrLf & _
        "set @codventa = " & "'" & CodVenta & "'" & " " & vbCrLf & _
        " " & vbCrLf & _
        "select  v.codventa, v.codcliente, v.codmoneda, v.cotizacion1, v.cotizacion2,V.CODCOMPROBANTE, V.NUMVENTA," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE, " & vbCrLf & _
        "isnull((SELECT MAX(FC.CODVENTA) AS DEBITO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS CODDEBITO," & vbCrLf & _
        "isnull((SELECT SUM(FC.SALDOCUOTA) AS SALDO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS SALDO," & vbCrLf & _
        "isnull((SELECT SUM(FC.IMPORTECUOTA) AS IMPORTE FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS IMPORTE," & vbCrLf & _
        "isnull((SELECT MIN(FC.CODNUMEROCUOTA) AS CUOTACONSALDO FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE AND FC.SALDOCUOTA > 0),0) AS CUOTACONSALDO, " & vbCrLf & _
        "isnull((SELECT MAX(FC.CODNUMEROCUOTA) AS CANTIDADCUOTA FROM FACTURACOBRAR FC WHERE V.CODVENTA = FC.CODVENTA AND FC.CODEMPRESA = @EMPRE),0) AS CANTIDADCUOTA " & vbCrLf & _
        "FROM VENTAS V " & vbCrLf & _
        "WHERE V.CODVENTA = @CODVENTA AND V.CODEMPRESA = @EMPRE"

        da = New SqlDataAdapter(Me.sql, cnn)
        ds = New DataSet
        Try
            ' If Fill throws, the Finally still closes the connection. The exception then reaches
            ' the caller and no DataSet is returned.
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the installments of one or more sales in the company, with each row's sale number,
    ''' date, rates and currency looked up from VENTAS. CodVenta is not a code but a SQL condition
    ''' placed verbatim inside parentheses after the company filter, such as FC.CODVENTA = 5 OR
    ''' FC.CODVENTA = 8. An empty string produces AND (), which the server rejects.
    ''' </summary>
    Public Function Ventas_Debitos_Cuotas(ByVal CodVenta As String, ByVal CodigoEmpresa As Integer) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir
        Me.sql = ""

        ' When the sale is not found in the company, the lookups fall back to NUMVENTA 0, FECHAMOV
        ' '', rates of 1, CODMONEDA 0 and SALDOMONEDAPRINCIPAL 1. Otherwise SALDOMONEDAPRINCIPAL
        ' is the installment balance times COTIZACION1, so a balance of 200 at a rate of 3 gives
        ' 600. FECHAVCTO is text in style 103, dd/mm/yyyy. Rows are sorted only by sale code.
        Me.sql = "Declare @empre numeric(5) " & vbCrLf & _
        "Set @empre    = " & CodigoEmpresa & " " & vbCrLf & _
        " " & vbCrLf & _
        "select FC.CODVENTA, FC.CODNUMEROCUOTA, FC.IMPORTECUOTA, FC.SALDOCUOTA, CONVERT(VARCHAR(10),FC.FECHAVCTO,103) AS FECHAVCTO, " & vbCrLf & _
        "ISNULL((SELECT (V.NUMVENTA) AS NUMVENTA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),0)AS NUMVENTA," & vbCrLf & _
        "ISNULL((SELECT (V.FECHAVENTA) AS FECHAVENTA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),'')AS FECHAMOV," & vbCrLf & _
        "ISNULL((SELECT (V.COTIZACION1) AS COTIZACION1 FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION1," & vbCrLf & _
        "ISNULL((SELECT (V.COTIZACION2) AS COTIZACION1 FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1)AS COTIZACION2," & vbCrLf & _
        "ISNULL((SELECT (V.CODMONEDA) AS CODMONEDA FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),0)AS CODMONEDA," & vbCrLf & _
        "ISNULL((SELECT (V.COTIZACION1*FC.SALDOCUOTA) AS SALDOCUOTAMONEDAPRIN FROM VENTAS V WHERE V.CODVENTA = FC.CODVENTA AND V.CODEMPRESA = @EMPRE),1) AS  SALDOMONEDAPRINCIPAL " & vbCrLf & _
        "from FACTURACOBRAR FC " & vbCrLf & _
        "WHERE FC.CODEMPRESA = @EMPRE " & " AND (" & CodVenta & ")" & " ORDER BY FC.CODVENTA"

        da = New SqlDataAdapter(Me.sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Loads the pagare matching the code and company, with its currency and client descriptions
    ''' and its balance converted by COTIZACION1. It also returns the lowest installment number in
    ''' PAGARECUOTAS that still carries a positive balance, or 0 when none does.
    ''' </summary>
    Public Function Pagares(ByVal CodPagare As Long, ByVal CodEmpresa As Long) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir
        Me.sql = ""

        ' SALDOMONEDAPRINCIPAL is SALDOPAGARE times COTIZACION1 and becomes 0 when either is null,
        ' so a balance of 150 at a rate of 2 gives 300. Both dates come back as dd/mm/yyyy text
        ' rather than as date values.
        Me.sql = "Declare @empre numeric(9), @codpagare numeric(18) " & vbCrLf & _
        "Set @empre    = " & CodEmpresa & " " & vbCrLf & _
        "set @codpagare = " & CodPagare & " " & vbCrLf & _
        " " & vbCrLf & _
        "select P.CODPAGARE, P.CODSUCURSAL, P.CODOPERACION, P.NUMPAGARE, P.CODCLIENTE, P.CODCOMPROBANTE," & vbCrLf & _
        "CONVERT(VARCHAR(10),P.FECHAVCTO,103) AS FECHAVCTO,CONVERT(VARCHAR(10),P.FECHAEMISION,103) AS FECHAEMISION," & vbCrLf & _
        "P.IMPORTE, P.SALDOPAGARE, P.CODMONEDA, P.COTIZACION1, P.COTIZACION2," & vbCrLf & _
        "ISNULL(P.SALDOPAGARE*P.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & vbCrLf & _
        "isnull((SELECT MIN(PC.NUMEROCUOTA) AS CUOTACONSALDO FROM PAGARECUOTAS PC WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE AND PC.SALDO > 0),0) AS CUOTACONSALDO, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(C.NUMCLIENTE) AS NUMCLIENTE FROM CLIENTES C WHERE P.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMCLIENTE, " & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(RTRIM(C.APELLIDO)+', '+ RTRIM(C.NOMBRE)) AS NOMBRECLIENTE FROM CLIENTES C WHERE P.CODCLIENTE = C.CODCLIENTE AND C.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NOMBRECLIENTE " & vbCrLf & _
        "FROM PAGARE P " & vbCrLf & _
        "WHERE P.CODEMPRESA = @EMPRE AND P.CODPAGARE = @CODPAGARE"

        da = New SqlDataAdapter(Me.sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Returns the installment matching the pagare code and installment number. The company code
    ''' only scopes the PAGARE lookups of rates and currency. Those lookups default to 1, 1 and 0
    ''' when the pagare is not found in that company.
    ''' </summary>
    Public Function PAGARE_CUOTAS(ByVal CodPagare As Long, ByVal CodCuota As Long, ByVal CodEmpresa As Long) As DataSet

        cnn = New SqlConnection
        cnn = ser.Abrir
        Me.sql = ""

        Me.sql = "DECLARE @EMPRE NUMERIC(9), @CODPAGARE NUMERIC(18), @CODCUOTA NUMERIC(9) " & vbCrLf & _
        "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
        "SET @CODPAGARE = " & CodPagare & " " & vbCrLf & _
        "SET @CODCUOTA = " & CodCuota & " " & vbCrLf & _
        " " & vbCrLf & _
        "SELECT PC.CODPAGARE, PC.NUMEROCUOTA, PC.IMPORTE, PC.SALDO, " & vbCrLf & _
        "CONVERT(VARCHAR(10),PC.FECVENCIMIENTO,103) AS FECHAVCTO," & vbCrLf & _
        "ISNULL((SELECT (P.COTIZACION1) AS COTIZACION1 FROM PAGARE P WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),1)AS COTIZACION1," & vbCrLf & _
        "ISNULL((SELECT (P.COTIZACION2) AS COTIZACION1 FROM PAGARE P WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),1)AS COTIZACION2," & vbCrLf & _
        "ISNULL((SELECT (P.CODMONEDA) AS CODMONEDA FROM PAGARE P WHERE P.CODPAGARE = PC.CODPAGARE AND P.CODEMPRESA = @EMPRE),0)AS CODMONEDA " & vbCrLf & _
        "FROM PAGARECUOTAS PC " & vbCrLf & _
        "WHERE PC.CODPAGARE = @CODPAGARE AND PC.NUMEROCUOTA = @CODCUOTA"

        da = New SqlDataAdapter(Me.sql, cnn)
        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Lists the client's installments whose balance is nonzero, negative ones included, in the
    ''' receipt currency and company. Sale installments (DEBITO 'D') and pagare installments (DEBITO
    ''' 'P') come back as one result ordered by due date.
    ''' </summary>
    Public Function Debitos_Cliente(ByVal CodCliente As Long, ByVal CodEmpresa As Long, ByVal MonedaRecibo As Long) As SqlDataReader

        cnn = New SqlConnection
        cnn = ser.Abrir
        Me.sql = " "

        ' UNION ALL takes its column names from the first SELECT. For 'P' rows, CODVENTA therefore
        ' holds the pagare code, IMPORTECUOTA and SALDOCUOTA hold the installment amount and
        ' balance, FECHAVENTA holds the issue date and NUMVENTA holds the pagare number. FECHA is
        ' the due date as a datetime, so ORDER BY FECHA interleaves both kinds by date: a pagare
        ' installment due before a sale installment is read first. MonedaRecibo is concatenated
        ' into both branches.
        Me.sql = "DECLARE @EMPRE NUMERIC(9), @CODCLIENTE  NUMERIC(18) " & vbCrLf & _
        "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
        "SET @CODCLIENTE = " & CodCliente & " " & vbCrLf & _
        " " & vbCrLf & _
        "select 'D' as DEBITO, FA.CODVENTA, FA.IMPORTECUOTA, FA.SALDOCUOTA, V.CODMONEDA, " & vbCrLf & _
        "V.COTIZACION1, V.COTIZACION2, V.CODCLIENTE, V.FECHAVENTA, FA.FECHAVCTO," & vbCrLf & _
        "CONVERT(DATETIME, FA.FECHAVCTO, 103) AS FECHA," & vbCrLf & _
        "FA.CODNUMEROCUOTA, V.NUMVENTA, V.CODCOMPROBANTE,CONVERT(VARCHAR(10),V.FECHAVENTA,103) AS FECHAEMISION," & vbCrLf & _
        "CONVERT(VARCHAR(10),FA.FECHAVCTO,103) AS FECHAVENCIMIENTO," & vbCrLf & _
        "ISNULL(FA.SALDOCUOTA*V.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE " & vbCrLf & _
        "FROM FACTURACOBRAR FA, VENTAS V " & vbCrLf & _
        "WHERE FA.CODVENTA = V.CODVENTA " & vbCrLf & _
        "AND FA.SALDOCUOTA <> 0 " & vbCrLf & _
        "AND V.CODMONEDA = " & MonedaRecibo & " " & vbCrLf & _
        "AND V.CODCLIENTE = @CODCLIENTE " & vbCrLf & _
        "AND V.CODEMPRESA = @EMPRE " & vbCrLf & _
        "UNION ALL " & vbCrLf & _
        "select 'P' as DEBITO, PC.CODPAGARE, PC.IMPORTE, PC.SALDO, P.CODMONEDA, " & vbCrLf & _
        "P.COTIZACION1, P.COTIZACION2, P.CODCLIENTE,P.FECHAEMISION, PC.FECVENCIMIENTO, " & vbCrLf & _
        "CONVERT(DATETIME, PC.FECVENCIMIENTO, 103) AS FECHA," & vbCrLf & _
        "PC.NUMEROCUOTA, P.NUMPAGARE, P.CODCOMPROBANTE,CONVERT(VARCHAR(10),P.FECHAEMISION,103) AS FECHAEMISION," & vbCrLf & _
        "CONVERT(VARCHAR(10),PC.FECVENCIMIENTO,103) AS FECHAVENCIMIENTO," & vbCrLf & _
        "ISNULL(PC.SALDO*P.COTIZACION1,0) AS SALDOMONEDAPRINCIPAL," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMMONEDA," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESMONEDA," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO," & vbCrLf & _
        "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE) AS VARCHAR(40))),'') AS DESCOMPROBANTE " & vbCrLf & _
        "FROM PAGARECUOTAS PC, PAGARE P " & vbCrLf & _
        "WHERE PC.CODPAGARE = P.CODPAGARE " & vbCrLf & _
        "AND PC.SALDO <> 0 " & vbCrLf & _
        "AND P.CODCLIENTE = @CODCLIENTE " & vbCrLf & _
        "AND P.CODMONEDA = " & MonedaRecibo & " " & vbCrLf & _
        "AND P.CODEMPRESA = @EMPRE " & vbCrLf & _
        "ORDER BY FECHA"

        cmd = New SqlCommand(Me.sql, cnn)
        ' The reader is returned open, and CloseConnection makes closing it also close cnn.
        ' Nothing here closes it, so the caller must close the reader to release the connection.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)

        Return dr
    End Function

End Class
