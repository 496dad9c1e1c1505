' Records a cash receipt against sold invoices in a SQL Server database and reads it back.
' Insertar takes a new receipt key and, in one transaction, writes the header, the invoices paid
' and each payment line, then the check, card and credit-note details tied to those lines by their
' Linea value. Eliminar removes the same tables in one transaction, child tables first. The read
' methods return DataSets, DataTables or open SqlDataReaders for a receipt and its parts, for
' current exchange rates, and for a sale's header and detail. The connection, SQL text,
' transaction, adapter and scratch strings live in shared fields that every call overwrites, so
' calls on one instance must not overlap.
Option Explicit On

Imports System.Data.SqlClient

Public Class CobroFacturas

    ''' <summary>
    ''' Every method gets its connection from ser.Abrir and hands it back through ser.Cerrar.
    ''' </summary>
    Dim ser As New BD.ABD
    ''' <summary>
    ''' This SQL text is shared by most methods, and each one rebuilds it before use.
    ''' DsRecorrerDescripcion declares its own local sql instead.
    ''' </summary>
    Private sql As String
    ''' <summary>
    ''' This holds the transaction of the Insertar or Eliminar call in progress, and the next such
    ''' call replaces it.
    ''' </summary>
    Dim myTrans As SqlTransaction

    ''' <summary>
    ''' Returns True only after the commit; a caught error shows its message and returns False with
    ''' nothing written. dtFormaCobro needs a primary key on Linea, because the check, card and
    ''' credit-note rows find their payment line through Rows.Find. The header values cotizacion1,
    ''' cotizacion2, vuelto and fechaIngreso are passed as strings exactly as given, without the
    ''' decimal-separator rewrite used for the payment lines.
    ''' </summary>
    Public Function Insertar(ByVal fechaIngreso As String, ByVal codMoneda As Long, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal vuelto As String, ByRef dtFacturasCobradas As DataTable, ByRef dtFormaCobro As DataTable, ByRef dtCheque As DataTable, ByVal dtTarjeta As DataTable, ByVal dtNotaCredito As DataTable, ByVal numCaja As Long, ByVal codSucursal As Long, ByVal codUsuario As Long, ByVal codEmpresa As Long) As Boolean

        Dim i As Integer
        Dim f As Integer
        Dim drwCheque As DataRow
        Dim strLibrador As String
        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        ' BeginTransaction comes right after this call, so Abrir must return an open connection.
        ' The empty connection created on the line before is discarded.
        cnn = ser.Abrir()

        ' This value becomes the key of the receipt header and of every child row inserted below.
        ' It is read first thing in the Try, on the transaction, under a lock held until it ends.
        Dim codIngreso As Long

        ' The name given here is passed again to Rollback in the Catch block.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try
            ' With no rows, MAX is NULL and ISNULL yields 0, so the first receipt gets key 0. When
            ' the highest key is 41, the new key is 42.
            cmd.CommandText = "SELECT ISNULL(MAX(CODINGRESO) + 1, 0) FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK)"
            ' ExecuteScalar returns an Object, and it is converted implicitly to Long here.
            codIngreso = cmd.ExecuteScalar

            sql = ""
            ' Header rows written here are always TIPOINGRESO 0, which is the type
            ' DsRecorrerCodigo filters on. FECGRA takes the server clock, while FECINGRESO takes
            ' the caller's date string.
            sql = "INSERT INTO CAJAINGRESOS(CODINGRESO, TIPOINGRESO, CODUSUARIO, CODEMPRESA, NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, VUELTO, FECINGRESO, FECGRA, OBSERVACION) VALUES(" & codIngreso & ", 0, " & codUsuario & ", " & codEmpresa & ", " & numCaja & ", " & codMoneda & ", @Cotizacion1, @Cotizacion2, @Vuelto, " & "@FechaIngreso, GETDATE(), '')"
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@Cotizacion1", "" & cotizacion1)
            cmd.Parameters.AddWithValue("@Cotizacion2", "" & cotizacion2)
            cmd.Parameters.AddWithValue("@Vuelto", "" & vuelto)
            cmd.Parameters.AddWithValue("@FechaIngreso", "" & fechaIngreso)
            cmd.ExecuteNonQuery()

            ' Each invoice row adds one link between this receipt and its CodVenta. An empty table
            ' adds none, and the receipt is still saved.
            For i = 0 To dtFacturasCobradas.Rows.Count - 1

                sql = ""
                sql = "INSERT INTO CAJAFACTURASCOBRADAS(CODINGRESO, CODVENTA) VALUES(" & codIngreso & ", " & dtFacturasCobradas.Rows(i).Item("CodVenta") & ")"
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next

            ' The Linea value of each payment line becomes its CODFORMACOBRO. The check, card and
            ' credit-note loops use that same number to find their parent line, so Linea must be
            ' unique within dtFormaCobro.
            For i = 0 To dtFormaCobro.Rows.Count - 1
                strCotizacion1 = dtFormaCobro.Rows(i).Item("Cotizacion1")
                strCotizacion2 = dtFormaCobro.Rows(i).Item("Cotizacion2")
                strImporte = dtFormaCobro.Rows(i).Item("ImporteFormaCobro")

                ' These replacements turn text with a dot as thousands separator and a comma for
                ' decimals into plain decimal text. For example, "1.234,50" becomes "1234,50" and
                ' then "1234.50". Text that already uses a dot for decimals would lose it: "12.5"
                ' becomes "125".
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                sql = ""
                sql = "INSERT INTO CAJAFORMACOBRO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE) VALUES(" & dtFormaCobro.Rows(i).Item("Linea") & ", " & codIngreso & ", " & dtFormaCobro.Rows(i).Item("CodForCobro") & ", " & "" & dtFormaCobro.Rows(i).Item("CodMoneda") & ", @Cotizacion1, @Cotizacion2, @Importe)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Cotizacion1", "" & strCotizacion1)
                cmd.Parameters.AddWithValue("@Cotizacion2", "" & strCotizacion2)
                cmd.Parameters.AddWithValue("@Importe", "" & strImporte)
                cmd.ExecuteNonQuery()

            Next


            ' Each check row points by Linea to a payment line, and that line supplies its amount,
            ' rates and currency. The check row itself supplies the bank, number, state, due date
            ' and drawer.
            For i = 0 To dtCheque.Rows.Count - 1

                f = dtCheque.Rows(i).Item("Linea")
                ' Rows.Find throws when dtFormaCobro has no primary key. When no line matches, it
                ' returns Nothing, the next line throws, and the whole receipt rolls back.
                drwCheque = dtFormaCobro.Rows.Find(f)
                strCotizacion1 = drwCheque("Cotizacion1")
                strCotizacion2 = drwCheque("Cotizacion2")
                strImporte = drwCheque("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                ' A missing or zero CodLibrador puts the SQL literal NULL into the statement. Any
                ' other value is spliced in as text, so 17 becomes 17 in the VALUES list.
                If IsDBNull(dtCheque.Rows(i).Item("CodLibrador")) Then
                    strLibrador = "NULL"
                Else
                    If dtCheque.Rows(i).Item("CodLibrador") = 0 Then
                    strLibrador = "NULL"
                    Else
                    strLibrador = dtCheque.Rows(i).Item("CodLibrador")
                    End If
                End If

                sql = ""
                ' NUMCAJA is the cash desk given in numCaja, and CONFIRMADO is always 1. LIBRADOR holds the free-text name, and CODLIBRADOR holds the literal
                ' built above.
                sql = "INSERT INTO CAJACHEQUESRECIBIDOS(CODFORMACOBRO, CODINGRESO, CODBANCO, NUMCHEQUE, CODMONEDA, CODSUCURSAL, CODESTADO, CODUSUARIO, CODEMPRESA, FECHAVCTO, IMPORTE, COTIZACION1, COTIZACION2, FECGRA, LIBRADOR, NUMCAJA, CONFIRMADO, CODLIBRADOR) VALUES(" & f & ", " & codIngreso & ", " & dtCheque.Rows(i).Item("CodBanco") & ", " & "@Numero, " & "" & drwCheque("CodMoneda") & ", " & codSucursal & ", " & dtCheque.Rows(i).Item("CodEstado") & ", " & "" & codUsuario & ", " & codEmpresa & ", @Vencimiento, @Importe, @Cotizacion1, @Cotizacion2, GETDATE(), " & "@Librador, " & numCaja & ", 1, " & strLibrador & ")"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Importe", "" & strImporte)
                cmd.Parameters.AddWithValue("@Cotizacion1", "" & strCotizacion1)
                cmd.Parameters.AddWithValue("@Cotizacion2", "" & strCotizacion2)
                cmd.Parameters.AddWithValue("@Numero", "" & dtCheque.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@Vencimiento", "" & dtCheque.Rows(i).Item("Vencimiento"))
                cmd.Parameters.AddWithValue("@Librador", "" & dtCheque.Rows(i).Item("Librador"))
                cmd.ExecuteNonQuery()

            Next

            ' Card rows take their amount, rates and currency from the linked payment line, and
            ' every card row is written with ESTADO 0.
            For i = 0 To dtTarjeta.Rows.Count - 1

                f = dtTarjeta.Rows(i).Item("Linea")
                drwCheque = dtFormaCobro.Rows.Find(f)
                strCotizacion1 = drwCheque("Cotizacion1")
                strCotizacion2 = drwCheque("Cotizacion2")
                strImporte = drwCheque("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                sql = ""
                sql = "INSERT CAJATARJETAS(CODFORMACOBRO, CODINGRESO, CODTARJETA, NUMTARJETA, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & f & ", " & codIngreso & ", " & dtTarjeta.Rows(i).Item("CodTarjeta") & ", @Numero, @Importe, 0, " & drwCheque("CodMoneda") & ", @Cotizacion1, @Cotizacion2)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Numero", "" & dtTarjeta.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@Importe", "" & strImporte)
                cmd.Parameters.AddWithValue("@Cotizacion1", "" & strCotizacion1)
                cmd.Parameters.AddWithValue("@Cotizacion2", "" & strCotizacion2)
                cmd.ExecuteNonQuery()

            Next

            ' Credit-note rows copy CODFORCOBRO and the currency from the linked payment line, and
            ' they are written with ESTADO 0.
            For i = 0 To dtNotaCredito.Rows.Count - 1

                f = dtNotaCredito.Rows(i).Item("Linea")
                drwCheque = dtFormaCobro.Rows.Find(f)
                strCotizacion1 = drwCheque("Cotizacion1")
                strCotizacion2 = drwCheque("Cotizacion2")
                strImporte = drwCheque("ImporteFormaCobro")
                strCotizacion1 = strCotizacion1.Replace(".", "")
                strCotizacion1 = strCotizacion1.Replace(",", ".")
                strCotizacion2 = strCotizacion2.Replace(".", "")
                strCotizacion2 = strCotizacion2.Replace(",", ".")
                strImporte = strImporte.Replace(".", "")
                strImporte = strImporte.Replace(",", ".")

                sql = ""
                sql = "INSERT CAJANOTACREDITO(CODFORMACOBRO, CODINGRESO, CODFORCOBRO, NUMNOTACREDITO, IMPORTE, ESTADO, CODMONEDA, COTIZACION1, COTIZACION2) VALUES(" & f & ", " & codIngreso & ", " & drwCheque("CodForCobro") & ", @Numero, @Importe, 0, " & drwCheque("CodMoneda") & ", @Cotizacion1, @Cotizacion2)"
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@Numero", "" & dtNotaCredito.Rows(i).Item("Numero"))
                cmd.Parameters.AddWithValue("@Importe", "" & strImporte)
                cmd.Parameters.AddWithValue("@Cotizacion1", "" & strCotizacion1)
                cmd.Parameters.AddWithValue("@Cotizacion2", "" & strCotizacion2)
                cmd.ExecuteNonQuery()

            Next


            ' The commit happens only after every insert has succeeded. Any exception before it
            ' leaves no header or child rows behind.
            myTrans.Commit()

            Return True

        Catch ex As Exception
            Try
                ' Passing the name given to BeginTransaction rolls back the whole transaction.
                myTrans.Rollback("InsertarIngreso")
            Catch exIn As Exception
                ' If the rollback itself throws while the transaction still has a connection,
                ' False is returned without the message being shown. Otherwise the original error
                ' message is displayed below.
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try

            MsgBox(ex.Message)

            Return False
        Finally
            ' This runs on every exit, including the Return statements, so the connection is
            ' handed back each time.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns True after the commit, even when no receipt had that key, because deletes that match
    ''' no rows raise no error. Every child table is cleared before the CAJAINGRESOS header row, and
    ''' any failure rolls back all six deletes.
    ''' </summary>
    Public Function Eliminar(ByVal codIngreso As Long) As Boolean

        Dim cmd As New SqlClient.SqlCommand
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir()

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarIngreso")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        Try

            sql = ""
            ' Checks, credit notes and cards go first, then payment lines, then invoice links, and
            ' the header last. This is the reverse of the order Insertar writes them.
            sql = "DELETE FROM CAJACHEQUESRECIBIDOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJANOTACREDITO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJATARJETAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFORMACOBRO WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAFACTURASCOBRADAS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM CAJAINGRESOS WHERE CODINGRESO = " & codIngreso & " "
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()

            ' Nothing is removed unless all six statements succeed.
            myTrans.Commit()

            Return True

        Catch ex As Exception
            Try
                myTrans.Rollback("EliminarIngreso")
            Catch exIn As Exception
                If myTrans.Connection IsNot Nothing Then
                    Return False
                End If
            End Try

            MsgBox(ex.Message)

            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' These fields are shared by all the methods. cnn is replaced on each call, so a reader
    ''' returned earlier keeps its own connection object.
    ''' </summary>
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim da As SqlDataAdapter
    Dim cnn As SqlClient.SqlConnection

    ''' <summary>
    ''' Lists receipt keys of type 0 for one company and cash desk, in no set order. Errors from
    ''' Fill reach the caller after the connection is closed.
    ''' </summary>
    Public Function DsRecorrerCodigo(ByVal numcaja As Long, ByVal codEmpresa As Long) As System.Data.DataSet
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        sql = ""
        ' Insertar writes only type 0 rows, so every receipt it creates for this company and cash
        ' desk is listed here.
        sql = "SELECT CODINGRESO AS CODINGRESO FROM CAJAINGRESOS WHERE CODEMPRESA = " & codEmpresa & " AND NUMCAJA = " & numcaja & "  AND TIPOINGRESO = 0"
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet

        Try
            da.Fill(ds)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Dates come back as dd/mm/yyyy text (style 103). The outer joins keep the receipt when its
    ''' cash desk or collector is missing. A receipt whose currency is not found returns no row.
    ''' On error, the message is shown and Nothing is returned.
    ''' </summary>
    Public Function DsRecorrerDescripcion(ByVal CodigoIngreso As Long, ByVal codEmpresa As Long) As System.Data.dataset
        Dim sql As String
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        da = New SqlDataAdapter
        ' COBRADOR joins the trimmed cash-desk number and the collector name with a space. A
        ' missing desk gives "0", and a missing collector leaves the text after the space empty.
        sql = "" : sql = "SELECT I.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & _
                     "RTRIM(M.DESMONEDA) AS DESMONEDA, " & _
                     "ISNULL(I.COTIZACION1, 0) AS COTIZACION1, ISNULL(I.COTIZACION2, 0) AS COTIZACION2, " & _
                     "CONVERT(VARCHAR(10), I.FECINGRESO, 103) AS FECHAINGRESO, " & _
                      "RTRIM(LTRIM(ISNULL(C.NUMEROCAJA,0))) + ' ' + RTRIM(LTRIM(ISNULL(CO.DESCOBRADOR,'')))AS COBRADOR " & _
                     "FROM CAJAINGRESOS I INNER JOIN MONEDA M ON I.CODMONEDA = M.CODMONEDA " & _
                     "LEFT JOIN CAJA C ON C.NUMCAJA = I.NUMCAJA LEFT JOIN COBRADOR CO ON CO.USUARIO = I.CODUSUARIO " & _
                     "WHERE  I.CODINGRESO = " & CodigoIngreso & " AND I.CODEMPRESA = " & codEmpresa & ""
        Try
            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        Finally
            ser.Cerrar(cnn)
        End Try
        Return ds
    End Function

    ''''DATAREADER''''

    Private strFecha As String
    Private formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha As Date
    Private b As Date

    ''' <summary>
    ''' The connection stays open after return because the reader still needs it; closing the
    ''' reader, left to whoever holds it, closes the connection too. On error, the connection is
    ''' closed, the message is shown and Nothing is returned. The same applies to the other reader
    ''' methods below.
    ''' </summary>
    Public Function DsRecorrerFacturasCobradas(ByVal CodigoIngreso As Long) As system.data.sqlclient.sqlDataReader

        Dim cmd As New SqlClient.SqlCommand
        Dim drPedidos As SqlDataReader

        ' The inner joins leave out an invoice link whose sale, currency, client or voucher type
        ' is missing. CLIENTE is shown as "APELLIDO, NOMBRE", and a null TOTALANTICIPO comes back
        ' as 0.
        sql = "" : sql = "SELECT FC.CODVENTA AS CODVENTA, V.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(TC.NUMTIPOCOMPRO) AS NUMCOMPROBANTE, RTRIM(V.NUMVENTA) AS NUMVENTA, V.CODCLIENTE AS CODCLIENTE, " & _
                     "(RTRIM(CL.APELLIDO) + ', ' + RTRIM(CL.NOMBRE)) AS CLIENTE, RTRIM(M.NUMMONEDA) AS MONEDA, V.COTIZACION1 AS COTIZACION1, V.COTIZACION2 AS COTIZACION2, " & _
                     "V.TOTALEXENTA AS TOTALEXENTA, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, V.TOTALDESCUENTO AS TOTALDESCUENTO, ISNULL(V.TOTALANTICIPO,0) AS TOTALANTICIPO " & _
                     "FROM CAJAFACTURASCOBRADAS FC INNER JOIN VENTAS V ON FC.CODVENTA = V.CODVENTA " & _
                     "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & _
                     "INNER JOIN TIPOCOMPROBANTE TC ON V.CODCOMPROBANTE = TC.CODCOMPROBANTE WHERE FC.CODINGRESO = " & CodigoIngreso & ""
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)

            Return drPedidos

        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    Public Function DsRecorrerFormasCobro(ByVal CodigoIngreso As Long) As SqlDataReader

        Dim cmd As New SqlClient.SqlCommand

        Dim drPedidos As SqlDataReader

        ' Rows come back in CODFORMACOBRO order, which follows the Linea numbers Insertar stored.
        ' The amount is aliased IMPORTEFORMACOBRO, the same name Insertar reads from dtFormaCobro.
        ' The inner joins drop any line whose payment type or currency is missing.
        sql = "" : sql = "SELECT FC.CODFORMACOBRO AS CODFORMACOBRO, FC.CODFORCOBRO AS CODFORCOBRO, RTRIM(TF.NUMFORCOBRO) AS NUMFORCOBRO, " & _
                     "FC.CODMONEDA AS CODMONEDA, RTRIM(M.NUMMONEDA) AS MONEDA, FC.IMPORTE AS IMPORTEFORMACOBRO, " & _
                      "COTIZACION1 AS COTIZACION1, COTIZACION2 AS COTIZACION2 FROM CAJAFORMACOBRO FC " & _
                     "INNER JOIN TIPOFORMACOBRO TF ON FC.CODFORCOBRO = TF.CODFORCOBRO INNER JOIN MONEDA M ON FC.CODMONEDA = M.CODMONEDA " & _
                     "WHERE FC.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return drPedidos
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    Public Function DsRecorrerCheque(ByVal CodigoIngreso As Long) As SqlDataReader

        Dim cmd As New SqlClient.SqlCommand

        Dim drPedidos As SqlDataReader

        ' A CODLIBRADOR stored as NULL, which Insertar writes when the drawer code is 0 or
        ' missing, reads back as 0 with empty drawer texts. The LEFT OUTER JOIN keeps checks that
        ' have no drawer record, but the inner join on BANCO drops checks whose bank is missing.
        ' VENCIMIENTO is dd/mm/yyyy text.
        sql = "" : sql = "SELECT C.CODFORMACOBRO AS CODFORMACOBRO, C.CODBANCO AS CODBANCO, " & _
                         " RTRIM(B.NUMBANCO) AS NUMBANCO, RTRIM(B.DESBANCO)AS DESBANCO, RTRIM(C.NUMCHEQUE) AS NUMCHEQUE, " & _
                         " ISNULL(C.CODLIBRADOR, 0) AS CODLIBRADOR, ISNULL(LB.NUMLIBRADOR, '') AS NUMLIBRADOR, " & _
                         " ISNULL(LB.DESLIBRADOR, '') AS DESLIBRADOR, C.CODESTADO AS CODESTADO, " & _
                         " RTRIM(C.LIBRADOR) AS LIBRADOR,CONVERT(VARCHAR(10), C.FECHAVCTO, 103) AS VENCIMIENTO " & _
                         " FROM CAJACHEQUESRECIBIDOS C " & _
                         " INNER JOIN BANCO B ON C.CODBANCO = B.CODBANCO " & _
                         " LEFT OUTER JOIN LIBRADOR LB ON LB.CODLIBRADOR = C.CODLIBRADOR " & _
                         " WHERE C.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return drPedidos
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    Public Function DsRecorrerTarjeta(ByVal CodigoIngreso As Long) As SqlDataReader

        Dim cmd As New SqlClient.SqlCommand

        Dim drPedidos As SqlDataReader

        ' Cards whose type is missing from TIPOTARJETA are left out. Only the type, description
        ' and card number are returned, so the amounts must come from DsRecorrerFormasCobro by
        ' CODFORMACOBRO.
        sql = "" : sql = "SELECT CT.CODFORMACOBRO AS CODFORMACOBRO, CT.CODTARJETA AS CODTARJETA, RTRIM(T.DESTARJETA) AS DESTARJETA, RTRIM(CT.NUMTARJETA) AS NUMTARJETA FROM CAJATARJETAS CT " & _
                     "INNER JOIN TIPOTARJETA T ON CT.CODTARJETA = T.CODTARJETA WHERE CT.CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return drPedidos
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    Public Function DsRecorrerNotaCredito(ByVal CodigoIngreso As Long) As SqlDataReader

        Dim cmd As New SqlClient.SqlCommand

        Dim drPedidos As SqlDataReader

        ' Credit notes are read with no join, so every note of the receipt is returned, ordered by
        ' its payment line.
        sql = "" : sql = "SELECT NC.CODFORMACOBRO, NC.NUMNOTACREDITO FROM CAJANOTACREDITO NC WHERE CODINGRESO = " & CodigoIngreso & " ORDER BY CODFORMACOBRO"
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return drPedidos
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Insertar uses these fields as scratch space while it rewrites each payment line's amount and
    ''' rates.
    ''' </summary>
    Private strCotizacion1 As String
    Private strCotizacion2 As String
    Private strImporte As String

    ''' <summary>
    ''' For each currency of the company, the correlated subquery keeps the rate row with the latest
    ''' FECHAMOVIMIENTO. If two rows share that date, both are returned, and a currency with no rate
    ''' rows is left out. Null factors come back as 0.
    ''' </summary>
    Public Function RecorrerCotizacion(ByVal codigo_empresa As Integer) As SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim drPedidos As SqlDataReader

        sql = "" : sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') AS FECHA " & _
                            "FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " & codigo_empresa & " " & _
                            "AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)"
        Dim strAux As String
        Try
            cnn = New SqlClient.SqlConnection
            cnn = ser.Abrir
            cmd.Connection = cnn

            cmd.CommandText = sql
            drPedidos = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return drPedidos
        Catch ex As Exception
            ser.Cerrar(cnn)
            MsgBox(ex.ToString)
        Finally
        End Try
    End Function

    Dim dt As DataTable
    Dim cmd As SqlCommand

    ''' <summary>
    ''' Returns a one-row table for a sale, or an empty table when the sale or any of its joined
    ''' client, zone, city, currency or seller rows is missing. On error, the message is shown and
    ''' Nothing is returned, after the connection has been closed.
    ''' </summary>
    Public Function DtImpCabeceraVenta(ByVal codventa As Long) As Data.DataTable

        dt = New DataTable
        dt.Rows.Clear()
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' IMPDESC is 'SI' only when the stored flag is 1, and a null flag gives 'NO'. FECGRA uses
        ' style 108 cut to five characters, so a time of 14:35:10 comes back as "14:35".
        sql = "SELECT V.CODVENTA AS CODVENTA, " & vbCrLf & _
                "V.NUMVENTA AS NUMERO,CASE WHEN (ISNULL(V.IMPDESC,0) = 1) THEN 'SI' ELSE 'NO'END AS IMPDESC, " & vbCrLf & _
                "V.COTIZACION1 AS COTIZACION, " & vbCrLf & _
                "V.PORCENTAJEDESCUENTO, V.CODMONEDA, " & vbCrLf & _
                "CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & vbCrLf & _
                "CONVERT(VARCHAR(5), V.FECGRA, 108) AS FECGRA, " & vbCrLf & _
                "V.MODALIDADPAGO AS MODALIDADPAGO, " & vbCrLf & _
                "RTRIM(M.DESMONEDA) AS DESMONEDA,RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                "RTRIM(CL.NUMCLIENTE) AS NUMCLIENTE, " & vbCrLf & _
                "RTRIM(CL.APELLIDO) + ' ' + RTRIM(CL.NOMBRE) AS CLIENTE, " & vbCrLf & _
                "RTRIM(V.DIRENVIO) AS DIRENVIO, " & vbCrLf & _
                "RTRIM(CL.RUC) AS RUC, " & vbCrLf & _
                "RTRIM(CL.NUMCEDULA) AS NUMCEDULA, " & vbCrLf & _
                "RTRIM(CL.DIRECCION) AS DIRECCION, " & vbCrLf & _
                "RTRIM(VD.NUMVENDEDOR) AS NUMVENDEDOR, " & vbCrLf & _
                "RTRIM(CL.TELEFONO) AS TELEFONO, " & vbCrLf & _
                "CL.CODVENDEDOR AS CODVENCLI, " & vbCrLf & _
                "RTRIM(V.CONDICIONVENTA) AS CONDICIONVENTA,ISNULL(V.TIPOVENTANETA,0) AS TIPOVENTANETA, " & vbCrLf & _
                "RTRIM(Z.DESZONA) AS DESZONA, " & vbCrLf & _
                "RTRIM(CI.DESCIUDAD) AS DESCIUDAD " & vbCrLf & _
                "FROM VENTAS V INNER JOIN CLIENTES CL ON V.CODCLIENTE = CL.CODCLIENTE " & vbCrLf & _
                "INNER JOIN ZONA Z ON Z.CODZONA = CL.CODZONA " & vbCrLf & _
                "INNER JOIN CIUDAD CI ON CI.CODCIUDAD = Z.CODCIUDAD " & vbCrLf & _
                "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                "INNER JOIN VENDEDOR VD ON V.CODVENDEDOR = VD.CODVENDEDOR " & vbCrLf & _
                "WHERE V.CODVENTA = " & codventa & ""
        Try

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            ' CommandTimeout is in seconds, so this query may run for a very long time before
            ' timing out.
            cmd.CommandTimeout = 150000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            cnn.Close()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return dt
    End Function

    Dim dtDet As DataTable

    ''' <summary>
    ''' Returns the sale's lines in LINEANUMERO order, with the same empty-table and
    ''' Nothing-on-error behaviour as DtImpCabeceraVenta. A line whose product, tax rate or unit of
    ''' measure is missing is dropped by the inner joins.
    ''' </summary>
    Public Function DtImpDetalleVenta(ByVal codventa As Long) As Data.DataTable

        dtDet = New DataTable
        dtDet.Rows.Clear()
        cnn = New SqlClient.SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' r is never assigned, so it is 0, and every ROUND in the query below rounds to whole
        ' units.
        Dim r As Integer
        ' PRECIOSANYCER rounds the discount before subtracting it, while TOTALPRECIOSANYCER rounds
        ' only after subtracting. With a decimal DESC of 15 and a gross price of 10, the discount
        ' 1.5 rounds to 2 and PRECIOSANYCER is 8. The total path instead rounds 8.5 to 9, so a
        ' quantity of 3 gives 27, not 24.
        sql = "SELECT VD.CODVENTA, " & vbCrLf & _
                "VD.CODPRODUCTO, " & vbCrLf & _
                "VD.CANTIDADVENTA, " & vbCrLf & _
                "ISNULL(VD.COSTOPROMEDIO,0) AS COSTOPROMEDIO, " & vbCrLf & _
                "VD.PRECIOVENTABRUTO, " & vbCrLf & _
                "ROUND( VD.PRECIOVENTABRUTO -(ROUND(VD.PRECIOVENTABRUTO *  (VD.[DESC]/100), " & r & ")), /*0*/" & r & " )as PRECIOSANYCER, " & vbCrLf & _
                "(VD.CANTIDADVENTA* ROUND( VD.PRECIOVENTABRUTO -(VD.PRECIOVENTABRUTO *  (VD.[DESC]/100)), /*0*/" & r & " )) as TOTALPRECIOSANYCER,VD.PRECIOVENTANETO, " & vbCrLf & _
                "VD.PRECIOVENTALISTA, " & vbCrLf & _
                "VD.COSTOULTIMO, " & vbCrLf & _
                "VD.IVA, " & vbCrLf & _
                "VD.[DESC] AS PORCENDESCUENTO, " & vbCrLf & _
                "VD.PORCENCOMI, " & vbCrLf & _
                "RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, " & vbCrLf & _
                "ISNULL(RTRIM(P.DESPRODUCTO),'') AS DESPRODUCTO, " & vbCrLf & _
                "P.CODMONEDA, " & vbCrLf & _
                "P.CODIVA, " & vbCrLf & _
                "V.NUMVENTA, " & vbCrLf & _
                "V.CODCLIENTE, " & vbCrLf & _
                "V.FECHAVENTA, " & vbCrLf & _
                "V.TIPOVENTA,  " & vbCrLf & _
                "V.CODMONEDA, " & vbCrLf & _
                "RTRIM(M.NUMMONEDA) AS NUMMONEDA, " & vbCrLf & _
                "RTRIM(M.DESMONEDA) AS DESMONEDA, " & vbCrLf & _
                "V.TOTALEXENTA, " & vbCrLf & _
                "V.TOTALGRAVADA, " & vbCrLf & _
                "V.TOTALDESCUENTO, " & vbCrLf & _
                "V.TOTALIVA, " & vbCrLf & _
                "I.COHEFICIENTE, " & vbCrLf & _
                "RTRIM(U.NUMMEDIDA) AS NUMMEDIDA" & vbCrLf & _
                "FROM VENTAS V INNER JOIN VENTASDETALLE VD ON V.CODVENTA = VD.CODVENTA " & vbCrLf & _
                "INNER JOIN PRODUCTOS P ON VD.CODPRODUCTO = P.CODPRODUCTO " & vbCrLf & _
                "INNER JOIN MONEDA M ON V.CODMONEDA = M.CODMONEDA " & vbCrLf & _
                "INNER JOIN IVA I ON P.CODIVA = I.CODIVA " & vbCrLf & _
                "INNER JOIN UNIDADMEDIDA U ON P.CODMEDIDA = U.CODMEDIDA " & vbCrLf & _
                "WHERE VD.CODVENTA = " & codventa & " " & vbCrLf & _
                "ORDER BY " & _
                " VD.LINEANUMERO "
        Try

            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandType = CommandType.Text
            cmd.CommandTimeout = 150000
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDet)
            cnn.Close()

        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        Finally
            cnn.Close()
            ser.Cerrar(cnn)
        End Try
        Return dtDet
    End Function


End Class
