' Reads, for one company, the rows tied to one collection code (CODCOBRANZA): the sales invoices
' and promissory notes it affected or had applied, and its withholding, cheque, credit note, card
' and DEFINIDOS lines. The first four methods build a T-SQL batch that declares the company and
' collection codes as variables, run it, and return an open SqlDataReader. That reader's
' connection closes only when the caller closes the reader. The Ds methods instead fill a new
' DataSet through a SqlDataAdapter and close their connection in a Finally block before returning.
' All methods write the class fields cnn, sql, cmd, dr, da and ds, so each call replaces whatever
' the previous call left there.
Imports System.Data.SqlClient

Partial Public Class Cobranzas
#Region "Cobranzas_FacturaAfectada"
    ''' <summary>
    ''' Returns one row per sale and installment affected by the collection, because the batch
    ''' groups FACTURAAFECTADA by CODCOBRANZA, CODVENTA and CODNUMEROCUOTA. Amounts of rows that
    ''' share those keys are added: two rows for sale 7, installment 1, with IMPORTE 100 and 50,
    ''' come back as one row with IMPORTEDEBITO 150.
    ''' </summary>
    Public Function Cobranzas_FacturaAfectada(ByVal CodCobranza As Int64, ByVal CodEmpresa As Int64) As SqlDataReader
        Me.cnn = New SqlConnection
        Me.cnn = Me.ser.Abrir
        sql = " "
        ' The codes are written into the batch as digits and assigned to NUMERIC variables, so a
        ' company code of ten or more digits, such as 1234567890, overflows NUMERIC(9) in the SET
        ' and the batch fails. CODVENTA is a grouping key, so MAX(FA.CODVENTA) inside each
        ' correlated subquery is simply that group's sale code. Every looked-up value is cast to
        ' VARCHAR(40), so quotations and currency codes reach the caller as text, or '' when
        ' nothing matches, while CODAPLICACION stays numeric and defaults to 0.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & vbCrLf & _
               "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
               "SET @CODCOBRANZA = " & CodCobranza & " " & vbCrLf & _
               " " & vbCrLf & _
                "SELECT ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA, ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA," & vbCrLf & _
               "ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO," & vbCrLf & _
               "ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA, ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA," & vbCrLf & _
               "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE," & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.NUMVENTA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY AP.CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & vbCrLf & _
               "FROM FACTURAAFECTADA FA " & vbCrLf & _
               "WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & vbCrLf & _
               "GROUP BY CODCOBRANZA,  CODVENTA, CODNUMEROCUOTA"

        ' Each scalar subquery must produce at most one row, or SQL Server raises an error while
        ' the batch runs. The COBRANZAS and APLICACIONRECIBO subqueries aggregate and group by the
        ' correlated code, so each yields a single row. Errors such as this one, or an overflow in
        ' SET, surface as a SqlException from ExecuteReader below.
        cmd = New SqlCommand(sql, cnn)

        ' The reader goes back with its connection still open. The caller must read it and close
        ' it, which closes the connection. Until then the connection in Me.cnn stays busy.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' The result is passed back by assigning to the function name, and the field dr keeps the
        ' same reader. When the collection has no FACTURAAFECTADA rows for the company, GROUP BY
        ' yields no groups, so the first Read returns False.
        Cobranzas_FacturaAfectada = dr

    End Function

#End Region
#Region "ReciboAplicado_Facturas"
    ''' <summary>
    ''' Like Cobranzas_FacturaAfectada, but keeps only the invoice rows linked through CODAFECTADA
    ''' to an APLICACIONRECIBO row whose TIPOAFECTADO is 0. Grouping on the application code splits
    ''' one sale and installment into one row per application.
    ''' </summary>
    Public Function ReciboAplicado_Facturas(ByVal CodCobranza As Int64, ByVal CodEmpresa As Int64) As SqlDataReader
        Me.cnn = New SqlConnection
        Me.cnn = Me.ser.Abrir
        sql = " "
        ' CODAPLICADA is the application that owns the row, taken from the joined AP row.
        ' CODAPLICACION is the highest application of the whole collection. For a collection with
        ' applications 3 and 5, rows of application 3 carry CODAPLICADA 3 and CODAPLICACION 5. The
        ' inner join means an affected invoice with no matching application row does not appear.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & vbCrLf & _
               "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
               "SET @CODCOBRANZA = " & CodCobranza & " " & vbCrLf & _
               " " & vbCrLf & _
                "SELECT ISNULL(MAX(FA.CODAFECTADA),0) AS CODAFECTADA, ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA," & vbCrLf & _
               "ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO, " & vbCrLf & _
               "ISNULL(MAX(FA.CODNUMEROCUOTA),0) AS CODNUMEROCUOTA, ISNULL(MAX(FA.CODVENTA),0) AS CODVENTA, " & vbCrLf & _
               "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEDEBITO, ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA," & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, VENTAS V WHERE V.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESCOMPROBANTE," & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.NUMVENTA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMVENTA, " & vbCrLf & _
                "isnull(rtrim(cast((SELECT V.COTIZACION1  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & vbCrLf & _
                "isnull(rtrim(cast((SELECT V.COTIZACION2  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & vbCrLf & _
                "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDA," & vbCrLf & _
               "isnull(rtrim(cast((SELECT V.CODMONEDA  FROM VENTAS V WHERE V.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS CODMONEDADEBITO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, VENTAS V WHERE V.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODVENTA)= V.CODVENTA) AS VARCHAR(40))),'') AS DESMONEDADEB, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & vbCrLf & _
               "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY AP.CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & vbCrLf & _
               "FROM FACTURAAFECTADA FA, APLICACIONRECIBO AP " & vbCrLf & _
               "WHERE FA.CODAFECTADA = AP.CODAFECTADA " & vbCrLf & _
               "AND AP.TIPOAFECTADO = 0 " & vbCrLf & _
               "AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & vbCrLf & _
               "GROUP BY AP.CODAPLICACION, FA.CODVENTA, FA.CODNUMEROCUOTA "

        cmd = New SqlCommand(sql, cnn)

        ' The reader comes back on the same terms as in Cobranzas_FacturaAfectada: the caller
        ' reads it and closes it, and closing it closes the connection.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ReciboAplicado_Facturas = dr

    End Function

#End Region

#Region "ReciboAplicado_Pagare"
    ''' <summary>
    ''' Counterpart of ReciboAplicado_Facturas for promissory notes. It reads FACTURAAFECTADA2 and
    ''' keeps only application rows whose TIPOAFECTADO is not 0, so every applied row falls in
    ''' exactly one of the two readers. CODAFECTADA2 and NUMEROCUOTA are aliased to CODAFECTADA and
    ''' CODNUMEROCUOTA so callers use the same column names as for invoices. The amount column is
    ''' IMPORTEPAGARE and the document key is CODPAGARE.
    ''' </summary>
    Public Function ReciboAplicado_Pagare(ByVal CodCobranza As Int64, ByVal CodEmpresa As Int64) As SqlDataReader
        Me.cnn = New SqlConnection
        Me.cnn = Me.ser.Abrir
        sql = " "
        ' AP.CODAFECTADA is matched against FACTURAAFECTADA2.CODAFECTADA2 here and against
        ' FACTURAAFECTADA.CODAFECTADA in the invoice reader, with TIPOAFECTADO telling the two
        ' apart. CODPAGARE is a grouping key, so MAX(FA.CODPAGARE) in each subquery is that
        ' group's note, and the PAGARE, MONEDA and TIPOCOMPROBANTE lookups resolve for that note.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & vbCrLf & _
             "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
             "SET @CODCOBRANZA = " & CodCobranza & vbCrLf & _
             " " & vbCrLf & _
              "SELECT ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA, ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA," & vbCrLf & _
             "ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO," & vbCrLf & _
             "ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA, ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE," & vbCrLf & _
             "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE, ISNULL(MAX(AP.CODAPLICACION),0) AS CODAPLICADA, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS CODMONEDADEBITO, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & vbCrLf & _
             "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & vbCrLf & _
             "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY AP.CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & vbCrLf & _
             "FROM FACTURAAFECTADA2 FA, APLICACIONRECIBO AP " & vbCrLf & _
             "WHERE FA.CODAFECTADA2 = AP.CODAFECTADA " & vbCrLf & _
             "AND AP.TIPOAFECTADO <> 0 " & vbCrLf & _
             "AND FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & vbCrLf & _
             "GROUP BY  AP.CODAPLICACION, FA.CODCOBRANZA, FA.CODPAGARE, FA.NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)

        ' The caller owns the returned reader. Leaving it unclosed leaves its connection open.
        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ReciboAplicado_Pagare = dr

    End Function

#End Region

#Region "Cobranzas_PagareAfectado"
    ''' <summary>
    ''' Lists every FACTURAAFECTADA2 row of the collection, one row per note and installment,
    ''' whether or not it has an application, because APLICACIONRECIBO appears only inside a
    ''' subquery and is not joined. Two rows for note 12, installment 2, with IMPORTE 40 and 60,
    ''' come back as one row with IMPORTEPAGARE 100.
    ''' </summary>
    Public Function Cobranzas_PagareAfectado(ByVal CodCobranza As Int64, ByVal CodEmpresa As Int64) As SqlDataReader
        Me.cnn = New SqlConnection
        Me.cnn = Me.ser.Abrir
        sql = " "
        ' When the collection has no APLICACIONRECIBO rows, the CODAPLICACION subquery returns no
        ' row, ISNULL turns the resulting NULL into 0, and callers can test for 0 to see that
        ' nothing was applied yet.
        sql = "DECLARE @EMPRE NUMERIC(9), @CODCOBRANZA  NUMERIC(18) " & vbCrLf & _
              "SET @EMPRE = " & CodEmpresa & " " & vbCrLf & _
              "SET @CODCOBRANZA = " & CodCobranza & vbCrLf & _
              " " & vbCrLf & _
               "SELECT ISNULL(MAX(FA.CODAFECTADA2),0) AS CODAFECTADA, ISNULL(MAX(FA.CODCOBRANZA),0) AS CODCOBRANZA," & vbCrLf & _
              "ISNULL(MAX(FA.CODMONEDA),0) AS CODMONEDA, ISNULL(MAX(FA.CODFORCOBRO),0) AS CODFORCOBRO," & vbCrLf & _
              "ISNULL(MAX(FA.NUMEROCUOTA),0) AS CODNUMEROCUOTA, ISNULL(MAX(FA.CODPAGARE),0) AS CODPAGARE," & vbCrLf & _
              "ISNULL(SUM(FA.IMPORTE),0) AS IMPORTEPAGARE," & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMTIPOCOMPRO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE FROM TIPOCOMPROBANTE T, PAGARE P WHERE P.CODCOMPROBANTE = T.CODCOMPROBANTE AND T.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)=P.CODPAGARE) AS VARCHAR(40))),'') AS DESCOMPROBANTE, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT P.NUMPAGARE  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMPAGARE, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT P.COTIZACION1  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION1DEBITO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT P.COTIZACION2  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS COTIZACION2DEBITO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT P.CODMONEDA  FROM PAGARE P WHERE P.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS CODMONEDADEBITO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.NUMMONEDA) AS NUMMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS NUMMONEDADEB, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT RTRIM(M.DESMONEDA) AS DESMONEDA FROM MONEDA M, PAGARE P WHERE P.CODMONEDA = M.CODMONEDA AND M.CODEMPRESA = @EMPRE AND MAX(FA.CODPAGARE)= P.CODPAGARE) AS VARCHAR(40))),'') AS DESMONEDADEB, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT MAX(CO.MONEDARECIBO) AS MONEDARECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS CODMONEDARECIBO," & vbCrLf & _
              "isnull(rtrim(cast((SELECT MAX(CO.COTIZACION1MR) AS COTIZACIONRECIBO FROM COBRANZAS CO WHERE CO.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= CO.CODCOBRANZA GROUP BY CO.CODCOBRANZA) AS VARCHAR(40))),'') AS COTIZACIONRECIBO, " & vbCrLf & _
              "isnull(rtrim(cast((SELECT MAX(AP.CODAPLICACION) AS CODAPLICACION FROM APLICACIONRECIBO AP WHERE AP.CODEMPRESA = @EMPRE AND MAX(FA.CODCOBRANZA)= AP.CODCOBRANZA GROUP BY AP.CODCOBRANZA) AS NUMERIC(9))),0) AS CODAPLICACION " & vbCrLf & _
              "FROM FACTURAAFECTADA2 FA " & vbCrLf & _
              "WHERE FA.CODCOBRANZA  = @CODCOBRANZA AND FA.CODEMPRESA = @EMPRE " & vbCrLf & _
              "GROUP BY CODCOBRANZA,  CODPAGARE, NUMEROCUOTA"

        cmd = New SqlCommand(sql, cnn)

        dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
        ' Same ownership rule as the other readers: the caller must close the reader, and closing
        ' it closes its connection.
        Cobranzas_PagareAfectado = dr

    End Function

#End Region

#Region "DsRecorrerCodigoReten"
    ''' <summary>
    ''' Loads the withholding headers of a collection. Each row pairs COBRORETENCION data with the
    ''' currency and payment form stored in COBRORETEN. The CODCOMPRARETEN values returned are the
    ''' keys that DsRecorrerRetencion filters on.
    ''' </summary>
    Public Function DsRecorrerCodigoReten(ByVal codcobranza As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        ' This local ser hides the field Me.ser for the rest of the method, so the connection is
        ' both opened and handed back through this new BD.ABD instance.
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        sql = ""

        ' Inner join on CODCOMPRARETEN: a COBRORETENCION row with no COBRORETEN partner for the
        ' collection is left out. The company filter applies to the COBRORETENCION side.
        sql = "SELECT CRT.CODCOMPRARETEN, " & vbNewLine & _
              "CRT.FECHA, CRT.CONCEPTO, CRT.VALORRENTA, CRT.VALORRENTA2, CRT.VALORIVA, " & vbNewLine & _
              "CRT.MONTO, CRT.BASE, CRT.IMPORTE, CRT.RESPONSABLE, CRT.RUCCI, CRT.NUMCOMPRARETEN, " & vbNewLine & _
              "CR.CODMONEDA, CR.CODFORCOBRO FROM COBRORETENCION CRT, COBRORETEN CR " & vbNewLine & _
              "WHERE CRT.CODCOMPRARETEN = CR.CODCOMPRARETEN AND CR.CODCOBRANZA = " & codcobranza & " " & vbNewLine & _
              "AND CRT.CODEMPRESA = " & empcodigo & " "

        da = New SqlDataAdapter(sql, cnn)

        ds = New DataSet
        Try
            ' Fill opens a closed connection and closes it again, but leaves an already-open one
            ' as it found it. The Finally block therefore closes the connection itself, and does
            ' so whether Fill succeeds or throws.
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        ' With no table name given, Fill puts the rows in a table named "Table". When nothing
        ' matches, that table still has its columns but no rows. Each call creates a new DataSet,
        ' so a DataSet returned earlier is not changed by a later call.
        Return ds
    End Function

#End Region

#Region "DsRecorrerRetencion"
    ''' <summary>
    ''' Returns the withholding types within one withholding header, with the amount and percentage
    ''' of each. Every COBROTIPORETEN row must match a TIPORETENCION code, or the inner join drops
    ''' it.
    ''' </summary>
    Public Function DsRecorrerRetencion(ByVal codcomprareten As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        ' The query is passed straight to the adapter constructor, so the field sql still holds
        ' whatever text the previous method left in it.
        da = New SqlDataAdapter("SELECT CTR.CODCOMPRARETEN, CTR.CODTIPORETEN, RTRIM(TR.NUMTIPORETEN) AS NUMTIPORETEN, " & vbNewLine & _
                                "RTRIM(TR.DESTIPORETEN) AS DESTIPORETEN, CTR.IMPORTE, CTR.PORCENTAJE " & vbNewLine & _
                                "FROM COBROTIPORETEN CTR, TIPORETENCION TR " & vbNewLine & _
                                "WHERE CTR.CODEMPRESA = " & empcodigo & " " & vbNewLine & _
                                "AND CTR.CODCOMPRARETEN = " & codcomprareten & " " & vbNewLine & _
                                "AND CTR.CODTIPORETEN = TR.CODTIPORETEN ", cnn)

        ds = New DataSet
        Try
            ' Same connection handling as DsRecorrerCodigoReten: the connection closes in Finally
            ' even if Fill throws.
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

#End Region

#Region "DsCargarCheque"
    ''' <summary>
    ''' Returns the cheques received in a collection for the company, with the trimmed bank and
    ''' currency codes and names and the cheque's quotations and due date.
    ''' </summary>
    Public Function DsCargarCheque(ByVal codcobranza As Int64, ByVal codmoneda As Int64, _
    ByVal codforcobro As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        ' Cheques are inner-joined to BANCO and MONEDA, so a cheque whose bank or currency code
        ' has no match is not returned. The drawer columns come from subqueries keyed on
        ' CODLIBRADOR only. A NULL or unmatched CODLIBRADOR gives CODLIBRADOR 0 and an empty
        ' number and name. Each subquery must find at most one LIBRADOR row, or the query fails.
        da = New SqlDataAdapter("SELECT CH.NUMCHEQUE, CH.CODBANCO, " & vbNewLine & _
                                "RTRIM(BA.NUMBANCO) AS NUMBANCO, RTRIM(BA.DESBANCO) AS DESBANCO, " & vbNewLine & _
                                "CH.CODMONEDA, RTRIM(MO.NUMMONEDA) AS NUMMONEDA, RTRIM(MO.DESMONEDA) AS DESMONEDA, " & vbNewLine & _
                                "CH.FECHAVCTO, CH.IMPORTE, CH.COTIZACION1, CH.COTIZACION2, CH.LIBRADOR, CH.CODFORCOBRO, " & vbNewLine & _
                                "ISNULL(CH.CODLIBRADOR, 0) AS CODLIBRADOR, " & vbNewLine & _
                                "ISNULL((SELECT NUMLIBRADOR FROM LIBRADOR WHERE CODLIBRADOR = CH.CODLIBRADOR), '') AS NUMLIBRADOR, " & vbNewLine & _
                                "ISNULL((SELECT DESLIBRADOR FROM LIBRADOR WHERE CODLIBRADOR = CH.CODLIBRADOR), '') AS DESLIBRADOR " & vbNewLine & _
                                "FROM CHEQUERECIBIDO CH, BANCO BA, MONEDA MO " & vbNewLine & _
                                "WHERE CH.CODEMPRESA = " & empcodigo & " " & vbNewLine & _
                                "AND CH.CODCOBRANZA = " & codcobranza & " " & vbNewLine & _
                                "AND CH.CODBANCO = BA.CODBANCO " & vbNewLine & _
                                "AND CH.CODMONEDA = MO.CODMONEDA ", cnn)


        ds = New DataSet
        Try
            ' The connection is closed in Finally, so a failing query still releases it before the
            ' exception reaches the caller.
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

#End Region

#Region "DsCargarNCredito"
    ''' <summary>
    ''' Returns the credit notes of a collection with the trimmed code and name of their voucher
    ''' type. Rows are chosen by collection code alone and joined to TIPOCOMPROBANTE on
    ''' CODCOMPROBANTE.
    ''' </summary>
    Public Function DsCargarNCredito(ByVal codcobranza As Int64, ByVal codmoneda As Int64, _
        ByVal codforcobro As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        ' A credit note whose CODCOMPROBANTE has no TIPOCOMPROBANTE row is dropped by the join. If
        ' a voucher code appears in several TIPOCOMPROBANTE rows, the note is returned once per
        ' match.
        da = New SqlDataAdapter("SELECT NC.NUMNOTACREDITO, NC.CODCOMPROBANTE, " & vbNewLine & _
                                "RTRIM(TC.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(TC.DESCOMPROBANTE) AS DESCOMPROBANTE, " & vbNewLine & _
                                "NC.CODCOBRANZA, NC.CODFORCOBRO, NC.CODMONEDA " & vbNewLine & _
                                "FROM NOTACREDITO NC, TIPOCOMPROBANTE TC " & vbNewLine & _
                                "WHERE NC.CODCOBRANZA = " & codcobranza & " " & vbNewLine & _
                                "AND NC.CODCOMPROBANTE = TC.CODCOMPROBANTE ", cnn)

        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

#End Region

#Region "DsCargarTarjeta"
    ''' <summary>
    ''' Returns the card payments of a collection with the trimmed code and description of the card
    ''' type. As with credit notes, rows are chosen by collection code alone.
    ''' </summary>
    Public Function DsCargarTarjeta(ByVal codcobranza As Int64, ByVal codmoneda As Int64, _
    ByVal codforcobro As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        ' The join to TIPOTARJETA on CODTARJETA drops card rows with an unknown card type, and
        ' repeats a row for each duplicate type entry.
        da = New SqlDataAdapter("SELECT TA.NUMTARJETA, TA.CODTARJETA, " & vbNewLine & _
                                "RTRIM(TT.NUMTIPOTARJE) AS NUMTIPOTARJE, RTRIM(TT.DESTARJETA) AS DESTARJETA, " & vbNewLine & _
                                "TA.CODCOBRANZA, TA.CODFORCOBRO, TA.CODMONEDA " & vbNewLine & _
                                "FROM TARJETA TA, TIPOTARJETA TT " & vbNewLine & _
                                "WHERE TA.CODCOBRANZA = " & codcobranza & " " & vbNewLine & _
                                "AND TA.CODTARJETA = TT.CODTARJETA ", cnn)

        ds = New DataSet
        Try
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

#End Region

#Region "DsCargarDefinido"
    ''' <summary>
    ''' Returns the DEFINIDOS rows of a collection: the trimmed description plus the collection,
    ''' payment form and currency codes. It reads a single table, so every row with the collection
    ''' code comes back.
    ''' </summary>
    Public Function DsCargarDefinido(ByVal codcobranza As Int64, ByVal codmoneda As Int64, _
    ByVal codforcobro As Int64, ByVal empcodigo As Int64) As DataSet
        cnn = New SqlConnection
        Dim ser As New BD.ABD
        cnn = ser.Abrir
        da = New SqlDataAdapter

        ' CODFORCOBRO and CODMONEDA are returned with each row, so the caller can match these
        ' lines to the payment forms and currencies it already holds.
        da = New SqlDataAdapter("SELECT RTRIM(D.DESDEFINIDO) AS DESDEFINIDO, " & vbNewLine & _
                                "D.CODCOBRANZA, D.CODFORCOBRO, D.CODMONEDA " & vbNewLine & _
                                "FROM DEFINIDOS D " & vbNewLine & _
                                "WHERE D.CODCOBRANZA = " & codcobranza & " ", cnn)

        ds = New DataSet
        Try
            ' The DataSet stays usable after the connection closes in Finally, because Fill has
            ' already copied every row into it.
            da.Fill(ds)
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

#End Region

End Class
