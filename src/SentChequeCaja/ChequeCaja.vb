Imports BD.ABD
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.DataTable
Imports Funcion

Public Class ChequeCaja
    ''' <summary>
    ''' Shared text buffer for the SQL of whichever method is running; each method resets it before
    ''' building its own statement, so it never carries meaning between calls.
    ''' </summary>
    Dim sql As String

    Dim sentfuncion As New Funcion.Funcion
    Dim auditoria As New SentAuditoria.Auditoria
    ''' <summary>
    ''' Connection helper used by the read and delete methods; the confirm, transfer and modify
    ''' methods declare a local ser that hides this field.
    ''' </summary>
    Dim ser As New BD.ABD

    ''' <summary>
    ''' One command object shared by most methods; each call resets its Connection, Transaction,
    ''' CommandText and Parameters before use, so calls on one instance must not overlap.
    ''' </summary>
    Dim cmd As New SqlCommand
    Dim ds As DataSet
    Dim dr As SqlDataReader
    Dim dar As SqlDataReader
    Dim da As SqlDataAdapter
    ''' <summary>
    ''' Connection of the running write method or reader, opened through ser.Abrir and handed back
    ''' through ser.Cerrar in the Finally blocks.
    ''' </summary>
    Dim cnn As SqlConnection
    ''' <summary>
    ''' Transaction of the running write method; every write method begins it under the name
    ''' ConciliarDebitos and rolls back by that same name.
    ''' </summary>
    Dim myTrans As SqlTransaction

    Dim dtCodigo As DataTable
    Dim i As Integer

    Dim strFecha As String
    Dim formato As New Globalization.CultureInfo("es-PY", True)
    Dim fecha As Date
    Dim b As Date

    ''' <summary>
    ''' Single result table reused by several detail readers: each clears its rows and refills it,
    ''' so a table returned earlier is emptied and refilled by the next such call.
    ''' </summary>
    Dim dtDetalle As New DataTable("DETALLE")

    Dim importe As String

    ''' <summary>
    ''' Public connection used by the detail readers through ser.Abrir(sqlc) and ser.Cerrar(sqlc),
    ''' unlike the methods that take a connection from ser.Abrir().
    ''' </summary>
    Public sqlc As New SqlConnection

    ''' <summary>
    ''' Creates a confirmation header with a fresh code and number, writes one detail row per
    ''' checked cheque, marks those cheques as confirmed in the given caja, and logs an audit entry,
    ''' all in one transaction; returns True on commit and False after any error.
    ''' </summary>
    Public Function ConfirmarChequesCaja(ByVal fecha As String, _
                                     ByVal detalle As DataTable, _
                                     ByVal hastafecha As String, _
                                     ByVal codUsuario As Long, _
                                     ByVal codEmpresa As Long, _
                                     ByVal numcaja As String, _
                                     ByVal sucursal As String, _
                                     ByVal ipmaquina As String, _
                                     ByVal tipocomprobante As String, _
                                     ByVal numcomprobante As String, _
                                     ByVal fechaconfirmacion As String) As Boolean

        Dim Numero As String
        Dim codconfirmacion As Long
        Dim cont As Integer = 0
        Dim ser As New BD.ABD
        ' The local ser hides the class field, so this connection is opened and closed through
        ' this method's own helper instance.
        cnn = ser.Abrir

        ' The shared cmd is bound to this connection and transaction so every later statement, and
        ' the cmd given to the audit call, runs inside the same unit of work.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        sql = ""

        Try
            sql = ""
            ' One batch picks the next header code as MAX+1 (an empty table gives 1), starts the
            ' number at DETPC.ULTIMO+1 for this company, branch, machine IP and voucher type, and
            ' steps it up while a header in a fixed date window already uses it. Example: ULTIMO
            ' 57 tries 58; if 58 is taken it tries 59, and so on. The chosen number is stored as
            ' the new ULTIMO, so the next call starts one higher.
            sql = "DECLARE @EXISTE INTEGER, " & vbCrLf & _
                "@CONDICION INTEGER, " & vbCrLf & _
                "@NUMEROCOMPROBANTE NUMERIC(18), " & vbCrLf & _
                "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                "@CODIGO AS NUMERIC(18) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODCONFIRMACION), 0) + 1 FROM CONFIRMARCHEQUE) " & vbCrLf & _
                "SET @CONDICION = 10 " & vbCrLf & _
                "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                           "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                           "AND D.CODSUCURSAL = @SUCURSAL " & vbCrLf & _
                           "AND D.IP = @IP " & vbCrLf & _
                           "AND D.CODCOMPROBANTE = @COMPROBANTE) " & vbCrLf & _
                "WHILE @CONDICION = 10 " & vbCrLf & _
                    vbTab & "BEGIN " & vbCrLf & _
                    vbTab & vbTab & "SELECT @EXISTE=ISNULL(MAX(CODCONFIRMACION),0) FROM CONFIRMARCHEQUE " & vbCrLf & _
                        "       WHERE NUMCONFIRMACION = @NUMORDEN " & vbCrLf & _
                        "       AND ((YEAR(FECHACONFIRMACION) = '2013' AND MONTH(FECHACONFIRMACION) > '3') " & vbCrLf & _
                        "       OR YEAR(FECHACONFIRMACION) > '2013' ) " & vbCrLf & _
                        "       AND CODCOMPROBANTE = @COMPROBANTE AND CODSUCURSAL = @SUCURSAL " & vbCrLf & _
                        vbTab & vbTab & "IF @EXISTE = 0 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @NUMEROCOMPROBANTE = @NUMORDEN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @CONDICION=20 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "END " & vbCrLf & _
                        vbTab & vbTab & "ELSE " & vbCrLf & _
                            vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @NUMORDEN=@NUMORDEN + 1 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "END " & vbCrLf & _
                        vbTab & vbTab & "END " & vbCrLf & _
                "INSERT INTO CONFIRMARCHEQUE (CODCONFIRMACION, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
                 "NUMCONFIRMACION, FECHACONFIRMACION, " & vbCrLf & _
                 "FECGRA,CODCOMPROBANTE,NUMCAJA) " & vbCrLf & _
                 "VALUES (@CODIGO," & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                 "@SUCURSAL, @NUMEROCOMPROBANTE, @FECHACONFIRMACION, " & vbCrLf & _
                 "GETDATE(), @COMPROBANTE, @NUMCAJA  )" & vbCrLf & _
                "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf & _
                "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND CODSUCURSAL = @SUCURSAL AND CODCOMPROBANTE = @COMPROBANTE " & vbCrLf & _
                "SELECT @CODIGO AS CODCONFIRMACION, @NUMEROCOMPROBANTE AS NUMERO " & vbCrLf

            ' Branch, IP, voucher type, date and caja go in as parameters, and a null string
            ' argument is sent as an empty string.
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
            cmd.Parameters.AddWithValue("@IP", If(ipmaquina, ""))
            cmd.Parameters.AddWithValue("@COMPROBANTE", If(tipocomprobante, ""))
            cmd.Parameters.AddWithValue("@FECHACONFIRMACION", If(fechaconfirmacion, ""))
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            ' The batch ends with a single SELECT of the new code and number; the loop keeps the
            ' values of the last row read.
            dr = cmd.ExecuteReader
            While dr.Read
                codconfirmacion = dr.Item("CODCONFIRMACION")
                Numero = dr.Item("NUMERO")
            End While
            dr.Close()

            ' First pass: one detail INSERT per checked row, each run as its own command.
            For i As Integer = 0 To detalle.Rows.Count - 1
                importe = detalle.Rows(i)("IMPORTE")
                ' Converts a local-format amount to dot-decimal text: "1.234.567,50" loses its
                ' thousands dots to give "1234567,50", then the comma becomes a dot to give
                ' "1234567.50".
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                ' Only rows whose CONFIRMAR column is True are written; unchecked rows are skipped
                ' in this pass and in the next.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    ' The header code read above is placed into the text as a number; TIPO is
                    ' stored in the TABLA column and OBSERVACION in OBS, which is where the detail
                    ' readers later read them back from.
                    sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                        "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                        "DECLARE @FECHA VARCHAR(10) " & _
                        "DECLARE @CANTIDAD NUMERIC(18,5) " & _
                        "INSERT INTO CONFIRMARCHEQUEDETALLE(CODCONFIRMACION,NUMCHEQUE,CODBANCO,FECHAVCTO,IMPORTE, " & _
                        "TABLA,OBS,CODMONEDA,CODCOBRADOR,LIBRADOR ) " & _
                         "VALUES (" & codconfirmacion & ",@NUMCHEQUE, " & _
                           "@CODBANCO, " & "@VENCIMIENTO, @IMPORTE, " & _
                           "@TIPO,@OBSERVACION, " & " " & _
                           "@CODMONEDA, @CODCOBRADOR, @LIBRADOR ) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO", detalle.Rows(i)("CODBANCO"))
                    cmd.Parameters.AddWithValue("@VENCIMIENTO", detalle.Rows(i)("VENCIMIENTO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@TIPO", detalle.Rows(i)("TIPO"))
                    cmd.Parameters.AddWithValue("@OBSERVACION", detalle.Rows(i)("OBSERVACION"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", detalle.Rows(i)("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@CODCOBRADOR", detalle.Rows(i)("CODCOBRADOR"))
                    cmd.Parameters.AddWithValue("@LIBRADOR", detalle.Rows(i)("LIBRADOR"))
                    cmd.ExecuteNonQuery()
                Else

                End If

            Next

            ' Second pass builds one batch of UPDATE statements with one shared @NUMCAJA
            ' parameter, so every cheque is moved with a single round trip.
            sql = ""
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            ' Each checked row gets parameters suffixed with its row index, for example row 2 uses
            ' @NUMCHEQUE2 and @CODBANCO2; skipped rows leave gaps in the suffixes, which is
            ' harmless because the names always match their own statement.
            For i As Integer = 0 To detalle.Rows.Count - 1
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    ' TIPO "CR" selects the CHEQUERECIBIDO table; any other TIPO goes to
                    ' CAJACHEQUESRECIBIDOS. Cheques are matched by number, bank and company.
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If
                    cmd.Parameters.AddWithValue("@NUMCHEQUE" & i, detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO" & i, detalle.Rows(i)("CODBANCO"))

                    ' Counts the checked cheques; the total is passed to the audit entry.
                    cont = cont + 1
                End If

            Next

            ' If no row is checked, sql is still empty here, ExecuteNonQuery throws, and the whole
            ' confirmation is rolled back with False returned.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The audit call gets the shared cmd, which still carries this transaction; Numero is
            ' the number picked by the batch above.
            auditoria.InsertarMovimiento("Confirmar Cheques", "", "Confirmacion = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)

            ' Commit happens only after the header, the details, the cheque updates and the audit
            ' call have all succeeded.
            myTrans.Commit()

            ConfirmarChequesCaja = True
        Catch ex As Exception
            ' Errors are shown to the user as a message box and then turned into a False result.
            MsgBox(ex.ToString)
            Try
                ' A failure of the rollback itself is caught and ignored; the function returns
                ' False either way.
                myTrans.Rollback("ConciliarDebitos")
            Catch ext As Exception
                If Not myTrans.Connection Is Nothing Then
                    ConfirmarChequesCaja = False
                End If
            End Try
            ConfirmarChequesCaja = False
        Finally
            ' Runs on success and on failure, so the connection is always passed back to
            ' ser.Cerrar.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as ConfirmarChequesCaja but for a transfer: header and detail go to the
    ''' TRANSFERENCIA tables, the header also records the destination caja, and the checked cheques
    ''' are moved to that caja with CONFIRMADO set to 0.
    ''' </summary>
    Public Function TransferirChequesCaja(ByVal fecha As String, _
                                    ByVal detalle As DataTable, _
                                    ByVal hastafecha As String, _
                                    ByVal codUsuario As Long, _
                                    ByVal codEmpresa As Long, _
                                    ByVal numcaja As String, _
                                    ByVal sucursal As String, _
                                    ByVal ipmaquina As String, _
                                    ByVal tipocomprobante As String, _
                                    ByVal numcomprobante As String, _
                                    ByVal fechaconfirmacion As String, _
                                    ByVal numcajadestino As String) As Boolean

        Dim Numero As String
        Dim codconfirmacion As Long
        Dim cont As Integer = 0

        Dim ser As New BD.ABD
        cnn = ser.Abrir

        ' Uses the same transaction name as the other write methods so the catch block can roll
        ' back by name.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        sql = ""

        Try
            sql = ""
            ' Same numbering batch as the confirmation, run against TRANSFERENCIACHEQUE and
            ' sharing the DETPC counter for the given voucher type; it returns CODTRANSFERENCIA
            ' and NUMERO.
            sql = "DECLARE @EXISTE INTEGER, " & vbCrLf & _
                "@CONDICION INTEGER, " & vbCrLf & _
                "@NUMEROCOMPROBANTE NUMERIC(18), " & vbCrLf & _
                "@NUMORDEN NUMERIC(18), " & vbCrLf & _
                "@CODIGO AS NUMERIC(18) " & vbCrLf & _
                "SET @CODIGO = (SELECT ISNULL(MAX(CODTRANSFERENCIA), 0) + 1 FROM TRANSFERENCIACHEQUE) " & vbCrLf & _
                "SET @CONDICION = 10 " & vbCrLf & _
                "SET @NUMORDEN = (SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO FROM DETPC D " & vbCrLf & _
                           "WHERE D.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                           "AND D.CODSUCURSAL = @SUCURSAL " & vbCrLf & _
                           "AND D.IP = @IP " & vbCrLf & _
                           "AND D.CODCOMPROBANTE = @COMPROBANTE) " & vbCrLf & _
                "WHILE @CONDICION = 10 " & vbCrLf & _
                    vbTab & "BEGIN " & vbCrLf & _
                    vbTab & vbTab & "SELECT @EXISTE=ISNULL(MAX(CODTRANSFERENCIA),0) FROM TRANSFERENCIACHEQUE " & vbCrLf & _
                        "       WHERE NUMTRANSFERENCIA = @NUMORDEN " & vbCrLf & _
                        "       AND ((YEAR(FECHATRANSFERENCIA) = '2013' AND MONTH(FECHATRANSFERENCIA) > '3') " & vbCrLf & _
                        "       OR YEAR(FECHATRANSFERENCIA) > '2013' ) " & vbCrLf & _
                        "       AND CODCOMPROBANTE = @COMPROBANTE AND CODSUCURSAL = @SUCURSAL " & vbCrLf & _
                        vbTab & vbTab & "IF @EXISTE = 0 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @NUMEROCOMPROBANTE = @NUMORDEN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @CONDICION=20 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "END " & vbCrLf & _
                        vbTab & vbTab & "ELSE " & vbCrLf & _
                            vbTab & vbTab & vbTab & "BEGIN " & vbCrLf & _
                            vbTab & vbTab & vbTab & vbTab & "SET @NUMORDEN=@NUMORDEN + 1 " & vbCrLf & _
                            vbTab & vbTab & vbTab & "END " & vbCrLf & _
                        vbTab & vbTab & "END " & vbCrLf & _
                "INSERT INTO TRANSFERENCIACHEQUE (CODTRANSFERENCIA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & vbCrLf & _
                 "NUMTRANSFERENCIA, FECHATRANSFERENCIA, " & vbCrLf & _
                 "FECGRA,CODCOMPROBANTE,NUMCAJA,NUMCAJADESTINO) " & vbCrLf & _
                 "VALUES (@CODIGO," & codUsuario & ", " & codEmpresa & ", " & vbCrLf & _
                 "@SUCURSAL, @NUMEROCOMPROBANTE, @FECHACONFIRMACION, " & vbCrLf & _
                 "GETDATE(), @COMPROBANTE, @NUMCAJA, @NUMCAJADESTINO )" & vbCrLf & _
                "UPDATE DETPC SET ULTIMO =  @NUMEROCOMPROBANTE " & vbCrLf & _
                "WHERE IP = @IP AND CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                "AND CODSUCURSAL = @SUCURSAL AND CODCOMPROBANTE = @COMPROBANTE " & vbCrLf & _
                "SELECT @CODIGO AS CODTRANSFERENCIA, @NUMEROCOMPROBANTE AS NUMERO " & vbCrLf

            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@SUCURSAL", If(sucursal, ""))
            cmd.Parameters.AddWithValue("@IP", If(ipmaquina, ""))
            cmd.Parameters.AddWithValue("@COMPROBANTE", If(tipocomprobante, ""))
            cmd.Parameters.AddWithValue("@FECHACONFIRMACION", If(fechaconfirmacion, ""))
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            ' The destination caja is written to NUMCAJADESTINO in the header; the source caja
            ' goes to NUMCAJA.
            cmd.Parameters.AddWithValue("@NUMCAJADESTINO", If(numcajadestino, ""))
            dr = cmd.ExecuteReader
            While dr.Read
                codconfirmacion = dr.Item("CODTRANSFERENCIA")
                Numero = dr.Item("NUMERO")
            End While
            dr.Close()

            ' Detail rows are written only for checked cheques, with the same amount conversion as
            ' the confirmation.
            For i As Integer = 0 To detalle.Rows.Count - 1
                importe = detalle.Rows(i)("IMPORTE")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                ' Unchecked rows are left untouched in both passes, so they stay in their current
                ' caja.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                        "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                        "DECLARE @FECHA VARCHAR(10) " & _
                        "DECLARE @CANTIDAD NUMERIC(18,5) " & _
                        "INSERT INTO TRANSFERENCIACHEQUEDETALLE(CODTRANSFERENCIA,NUMCHEQUE,CODBANCO,FECHAVCTO,IMPORTE, " & _
                        "TABLA,OBS,CODMONEDA,CODCOBRADOR,LIBRADOR ) " & _
                         "VALUES (" & codconfirmacion & ",@NUMCHEQUE, " & _
                           "@CODBANCO, " & "@VENCIMIENTO, @IMPORTE, " & _
                           "@TIPO,@OBSERVACION, " & " " & _
                           "@CODMONEDA, @CODCOBRADOR, @LIBRADOR ) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO", detalle.Rows(i)("CODBANCO"))
                    cmd.Parameters.AddWithValue("@VENCIMIENTO", detalle.Rows(i)("VENCIMIENTO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@TIPO", detalle.Rows(i)("TIPO"))
                    cmd.Parameters.AddWithValue("@OBSERVACION", detalle.Rows(i)("OBSERVACION"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", detalle.Rows(i)("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@CODCOBRADOR", detalle.Rows(i)("CODCOBRADOR"))
                    cmd.Parameters.AddWithValue("@LIBRADOR", detalle.Rows(i)("LIBRADOR"))
                    cmd.ExecuteNonQuery()
                Else

                End If

            Next

            ' The batch uses only @NUMCAJADESTINO; the source caja parameter is not needed because
            ' cheques are moved out of it.
            sql = ""
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCAJADESTINO", If(numcajadestino, ""))
            For i As Integer = 0 To detalle.Rows.Count - 1
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    ' A transferred cheque has its caja set to the destination and CONFIRMADO
                    ' reset to 0, so it needs confirming again in the new caja.
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJADESTINO, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJADESTINO, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If
                    ' Row-index suffixes keep each statement's parameters apart inside the single
                    ' batch.
                    cmd.Parameters.AddWithValue("@NUMCHEQUE" & i, detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO" & i, detalle.Rows(i)("CODBANCO"))

                    cont = cont + 1
                End If

            Next

            ' An empty selection leaves sql empty, so this call throws and the transfer is rolled
            ' back.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' Audited as a transfer, with Numero from the batch and cont checked cheques.
            auditoria.InsertarMovimiento("Transferir Cheques", "", "Transferencia = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            ' True is set only after a successful commit; every error path sets False.
            TransferirChequesCaja = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ConciliarDebitos")
            Catch ext As Exception
                If Not myTrans.Connection Is Nothing Then
                    TransferirChequesCaja = False
                End If
            End Try
            TransferirChequesCaja = False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing confirmation: replaces all its detail rows with the checked rows of
    ''' detalle and sets every listed cheque to confirmed or unconfirmed in the given caja. The
    ''' header row itself is not changed.
    ''' </summary>
    Public Function ModificarConfirmacionChequesCaja(ByVal codconfirmacion As String, _
                                             ByVal detalle As DataTable, _
                                             ByVal hastafecha As String, _
                                             ByVal codUsuario As Long, _
                                             ByVal codEmpresa As Long, _
                                             ByVal numcaja As String, _
                                             ByVal sucursal As String, _
                                             ByVal ipmaquina As String, _
                                             ByVal tipocomprobante As String, _
                                             ByVal numcomprobante As String, _
                                             ByVal fechaconfirmacion As String) As Boolean

        ' No new number is generated when modifying; the caller's voucher number is used only in
        ' the audit text.
        Dim Numero As String = numcomprobante
        Dim cont As Integer = 0

        Dim ser As New BD.ABD
        cnn = ser.Abrir

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        sql = ""

        Try
            sql = ""
            ' All old detail rows are removed first so that the checked rows can be reinserted
            ' without duplicates; unchecked rows simply vanish from the detail.
            sql = "DELETE CONFIRMARCHEQUEDETALLE " & _
                  "WHERE CODCONFIRMACION = @CODCONFIRMACION "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
            cmd.ExecuteNonQuery()

            ' Loops on the class field i, so that field holds the last row index after the call.
            For Me.i = 0 To detalle.Rows.Count - 1
                importe = detalle.Rows(i)("IMPORTE")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                ' Reinserts only checked rows, this time with the confirmation code passed as a
                ' parameter rather than placed into the text.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                        "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                        "DECLARE @FECHA VARCHAR(10) " & _
                        "DECLARE @CANTIDAD NUMERIC(18,5) " & _
                        "INSERT INTO CONFIRMARCHEQUEDETALLE(CODCONFIRMACION,NUMCHEQUE,CODBANCO,FECHAVCTO,IMPORTE, " & _
                        "TABLA,OBS,CODMONEDA,CODCOBRADOR,LIBRADOR ) " & _
                         "VALUES (@CODCONFIRMACION,@NUMCHEQUE, " & _
                           "@CODBANCO, " & "@VENCIMIENTO, @IMPORTE, " & _
                           "@TIPO,@OBSERVACION, " & " " & _
                           "@CODMONEDA, @CODCOBRADOR, @LIBRADOR ) "

                    cmd.CommandText = sql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
                    cmd.Parameters.AddWithValue("@NUMCHEQUE", detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO", detalle.Rows(i)("CODBANCO"))
                    cmd.Parameters.AddWithValue("@VENCIMIENTO", detalle.Rows(i)("VENCIMIENTO"))
                    cmd.Parameters.AddWithValue("@IMPORTE", importe)
                    cmd.Parameters.AddWithValue("@TIPO", detalle.Rows(i)("TIPO"))
                    cmd.Parameters.AddWithValue("@OBSERVACION", detalle.Rows(i)("OBSERVACION"))
                    cmd.Parameters.AddWithValue("@CODMONEDA", detalle.Rows(i)("CODMONEDA"))
                    cmd.Parameters.AddWithValue("@CODCOBRADOR", detalle.Rows(i)("CODCOBRADOR"))
                    cmd.Parameters.AddWithValue("@LIBRADOR", detalle.Rows(i)("LIBRADOR"))
                    cmd.ExecuteNonQuery()
                Else

                End If
            Next

            ' The cheque batch covers every row, not only checked ones, so cheques the user
            ' unchecked are returned to an unconfirmed state.
            sql = ""
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            ' Checked rows get CONFIRMADO 1 and unchecked rows get 0; both keep NUMCAJA equal to
            ' the given caja.
            For i = 0 To detalle.Rows.Count - 1
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If
                Else
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If

                End If
                ' Parameters are added for every row here, since every row produced a statement
                ' above.
                cmd.Parameters.AddWithValue("@NUMCHEQUE" & i, detalle.Rows(i)("NUMCHEQUE"))
                cmd.Parameters.AddWithValue("@CODBANCO" & i, detalle.Rows(i)("CODBANCO"))
                ' cont counts all listed rows, checked or not, unlike the create methods.
                cont = cont + 1
            Next

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()
            ' The flag arguments here differ from the create calls (0,1,0 instead of 1,0,0); the
            ' audit is written on the shared cmd inside the transaction.
            auditoria.InsertarMovimiento("Modificar Confirmarcion Cheques", "", "Confirmacion = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 0, 1, 0, codUsuario, codEmpresa, cmd)

            myTrans.Commit()

            ModificarConfirmacionChequesCaja = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ConciliarDebitos")
            Catch ext As Exception
                If Not myTrans.Connection Is Nothing Then
                    ModificarConfirmacionChequesCaja = False
                End If
            End Try
            ModificarConfirmacionChequesCaja = False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites an existing transfer: rebuilds its detail from the checked rows, moves checked
    ''' cheques to the destination caja unconfirmed and returns unchecked ones to the source caja
    ''' confirmed, then logs extra audit entries for removed or added cheques when their numbers are
    ''' passed.
    ''' </summary>
    Public Function ModificarTransferenciaChequesCaja(ByVal codconfirmacion As String, _
                                         ByVal detalle As DataTable, _
                                         ByVal hastafecha As String, _
                                         ByVal codUsuario As Long, _
                                         ByVal codEmpresa As Long, _
                                         ByVal numcaja As String, _
                                         ByVal sucursal As String, _
                                         ByVal ipmaquina As String, _
                                         ByVal tipocomprobante As String, _
                                         ByVal numcomprobante As String, _
                                         ByVal fechaconfirmacion As String, _
                                         ByVal numcajadestino As String, _
                                         Optional ByVal NroChequeEliminado As String = "", _
                                         Optional ByVal NroChequeAgregado As String = "") As Boolean

        ' The transfer keeps its existing number; numcomprobante is used only in the audit text.
        Dim Numero As String = numcomprobante
        Dim cont As Integer = 0

        Dim ser As New BD.ABD
        cnn = ser.Abrir

        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        cmd.Connection = cnn
        cmd.Transaction = myTrans

        sql = ""


        Try
            sql = ""
            ' The caller's code is matched against CODTRANSFERENCIA, so every previous detail row
            ' of this transfer is removed before reinsertion.
            sql = "DELETE TRANSFERENCIACHEQUEDETALLE " & _
                  "WHERE CODTRANSFERENCIA = @CODCONFIRMACION "
            cmd.CommandText = sql
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
            cmd.ExecuteNonQuery()

            For Me.i = 0 To detalle.Rows.Count - 1
                importe = detalle.Rows(i)("IMPORTE")
                importe = importe.Replace(".", "")
                importe = importe.Replace(",", ".")
                sql = ""
                ' Per row, a checked cheque gets a new detail INSERT, while an unchecked one gets
                ' an immediate UPDATE back to the source caja with CONFIRMADO 1.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    sql = "DECLARE @CODPRODUCTO NUMERIC(18) " & _
                        "DECLARE @CODSUCURSAL NUMERIC(18) " & _
                        "DECLARE @FECHA VARCHAR(10) " & _
                        "DECLARE @CANTIDAD NUMERIC(18,5) " & _
                        "INSERT INTO TRANSFERENCIACHEQUEDETALLE(CODTRANSFERENCIA,NUMCHEQUE,CODBANCO,FECHAVCTO,IMPORTE, " & _
                        "TABLA,OBS,CODMONEDA,CODCOBRADOR,LIBRADOR ) " & _
                         "VALUES (@CODCONFIRMACION,@NUMCHEQUE, " & _
                           "@CODBANCO, " & "@VENCIMIENTO, @IMPORTE, " & _
                           "@TIPO,@OBSERVACION, " & " " & _
                           "@CODMONEDA, @CODCOBRADOR, @LIBRADOR ) "

                Else
                    ' The same TIPO rule applies: "CR" uses CHEQUERECIBIDO, anything else
                    ' CAJACHEQUESRECIBIDOS.
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE " & _
                                     " AND CODBANCO = @CODBANCO AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE " & _
                                     " AND CODBANCO = @CODBANCO AND CODEMPRESA = " & codEmpresa & " "
                    End If

                End If

                ' One parameter set serves both statement shapes; each statement references only
                ' the names it needs.
                cmd.CommandText = sql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
                cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
                cmd.Parameters.AddWithValue("@NUMCHEQUE", detalle.Rows(i)("NUMCHEQUE"))
                cmd.Parameters.AddWithValue("@CODBANCO", detalle.Rows(i)("CODBANCO"))
                cmd.Parameters.AddWithValue("@VENCIMIENTO", detalle.Rows(i)("VENCIMIENTO"))
                cmd.Parameters.AddWithValue("@IMPORTE", importe)
                cmd.Parameters.AddWithValue("@TIPO", detalle.Rows(i)("TIPO"))
                cmd.Parameters.AddWithValue("@OBSERVACION", detalle.Rows(i)("OBSERVACION"))
                cmd.Parameters.AddWithValue("@CODMONEDA", detalle.Rows(i)("CODMONEDA"))
                cmd.Parameters.AddWithValue("@CODCOBRADOR", detalle.Rows(i)("CODCOBRADOR"))
                cmd.Parameters.AddWithValue("@LIBRADOR", detalle.Rows(i)("LIBRADOR"))
                cmd.ExecuteNonQuery()
            Next

            ' The second batch sets the final state of each listed cheque, with both caja
            ' parameters present because rows can go either way.
            sql = ""
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            cmd.Parameters.AddWithValue("@NUMCAJADESTINO", If(numcajadestino, ""))
            For i = 0 To detalle.Rows.Count - 1
                ' Checked cheques move to the destination caja with CONFIRMADO 0; unchecked ones
                ' stay in or return to the source caja with CONFIRMADO 1, repeating the values
                ' written in the first loop.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJADESTINO, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJADESTINO, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If
                Else
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If

                End If
                ' Every row adds its suffixed pair, so cont ends equal to the row count of
                ' detalle.
                cmd.Parameters.AddWithValue("@NUMCHEQUE" & i, detalle.Rows(i)("NUMCHEQUE"))
                cmd.Parameters.AddWithValue("@CODBANCO" & i, detalle.Rows(i)("CODBANCO"))
                cont = cont + 1
            Next

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' Main audit entry for the modification, written before the commit on the
            ' transaction-bound cmd.
            auditoria.InsertarMovimiento("Modificar Transferencia Cheques", "", "Transferencia = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 0, 1, 0, codUsuario, codEmpresa, cmd)

            ' The transfer's data is committed here; the optional audit entries below run after
            ' this point.
            myTrans.Commit()

            ' Written only when the caller passes a non-empty removed cheque number, which appears
            ' as an extra argument of the audit entry.
            If NroChequeEliminado <> "" Then
                auditoria.InsertarMovimiento("Eliminar Cheques", "", "Transferencia = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, NroChequeEliminado, "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)
            End If

            ' Same rule for an added cheque number: nothing is logged for it when the argument
            ' keeps its default empty string.
            If NroChequeAgregado <> "" Then
                auditoria.InsertarMovimiento("Agregar Cheques", "", "Transferencia = " & Numero & " ", Numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, NroChequeAgregado, "", cont, 1, 0, 0, codUsuario, codEmpresa, cmd)
            End If

            ModificarTransferenciaChequesCaja = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ConciliarDebitos")
            Catch ext As Exception
                If Not myTrans.Connection Is Nothing Then
                    ModificarTransferenciaChequesCaja = False
                End If
            End Try
            ModificarTransferenciaChequesCaja = False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns all transfer header codes of one company as the first table of a new DataSet.
    ''' </summary>
    Public Function DsRecorrerCodigoTransferencia(ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir

        da = New SqlDataAdapter
        ' The company code is a Long, so only digits reach the SQL text; the connection is closed
        ' right after Fill.
        da = New SqlDataAdapter("SELECT CODTRANSFERENCIA " & _
                                "FROM TRANSFERENCIACHEQUE " & _
                                "WHERE CODEMPRESA = " & cod_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function

    ''' <summary>
    ''' Fills the shared detail table with the cheques of one transfer, joined with bank, currency
    ''' and collector names.
    ''' </summary>
    Public Function DsRecorrerDetalleTransferencia(ByVal codigo_confirmacion As Long) As DataTable
        ser.Abrir(sqlc)
        ' Clearing rows keeps the columns from earlier fills; the same table object is returned by
        ' the other shared-table readers.
        dtDetalle.Rows.Clear()
        sql = ""
        ' The due date is returned as day/month/year text by style 103, TIPO comes from the TABLA
        ' column, and CONFIRMADO is the constant text 'TRUE' so every row appears as checked. The
        ' inner joins drop detail rows whose bank, currency or collector is missing.
        sql = "SELECT RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, CH.CODBANCO AS CODBANCO, RTRIM(B.DESBANCO) AS DESBANCO, " & _
            "RTRIM(CH.LIBRADOR) AS LIBRADOR, CONVERT(VARCHAR(10),CH.FECHAVCTO,103) AS FECHAVCTO, " & _
            "CH.IMPORTE AS IMPORTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CH.CODMONEDA AS CODMONEDA, " & _
            "RTRIM(CH.TABLA) AS TIPO,   CH.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, " & _
            "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, CH.OBS AS OBS, 'TRUE' AS CONFIRMADO " & _
            "FROM TRANSFERENCIACHEQUEDETALLE CH " & _
            " INNER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO " & _
            "INNER JOIN MONEDA M ON M.CODMONEDA = CH.CODMONEDA " & _
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CH.CODCOBRADOR " & _
            "WHERE CODTRANSFERENCIA = " & codigo_confirmacion & " "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            ' The adapter runs on the shared cmd, now pointed at sqlc; any parameters left on cmd
            ' from an earlier call are sent along unused.
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function


    ''' <summary>
    ''' Looks up one cheque, by the number passed in codigo_confirmacion, among collection cheques
    ''' and caja-received cheques, returning a new table on each call.
    ''' </summary>
    Public Function DsRecorrerDetalleTransferenciaNUEVO(ByVal codigo_confirmacion As String) As DataTable
        ser.Abrir(sqlc)
        ' A local table hides the shared field, so this result is not overwritten by the other
        ' detail readers.
        Dim dtDetalle As New DataTable("DETALLE")
        sql = ""
        ' Both halves return the same columns; TIPO is 'CR' for CHEQUERECIBIDO and 'CCR' for
        ' CAJACHEQUESRECIBIDOS, which the modify methods route back to the matching table. Cheques
        ' whose CONFIRMADO is 0 or 2 are excluded. Column names come from the first SELECT, so the
        ' second half's CODIGO column appears as NUMCHEQUE.
        sql = "SELECT 'CR' AS TIPO,RTRIM(CR.NUMCHEQUE) AS NUMCHEQUE, RTRIM(B.DESBANCO) AS DESBANCO, " & _
        "CONVERT(VARCHAR(10),CR.FECHAVCTO,103) AS FECHAVCTO , CR.IMPORTE AS IMPORTE , RTRIM(CR.LIBRADOR) AS LIBRADOR, " & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CR.CODMONEDA AS CODMONEDA, CR.COTIZACION1 AS COTIZACION1, " & _
        "CR.COTIZACION2 AS COTIZACION2,CR.CONFIRMADO,CR.CODBANCO, CR.CODCOBRANZA AS CODCOBRANZA,C.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR,'COB' AS OBS,RTRIM(CR.NUMCHEQUE) AS NUMCODIGO, FECHAVCTO AS DESCRIPCION  " & _
        "FROM CHEQUERECIBIDO CR " & _
        "INNER JOIN BANCO B ON B.CODBANCO = CR.CODBANCO  " & _
        "INNER JOIN MONEDA M ON CR.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN COBRANZAS C ON C.CODCOBRANZA = CR.CODCOBRANZA " & _
        "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = C.CODCOBRADOR " & _
        "WHERE(CONFIRMADO <> 2 And CONFIRMADO <> 0) AND CR.NUMCHEQUE = @NUMCHEQUE " & _
        "GROUP BY NUMCHEQUE, DESBANCO, FECHAVCTO, IMPORTE, LIBRADOR, NUMMONEDA, DESMONEDA,CR.CODMONEDA, CR.COTIZACION1, " & _
        "CR.COTIZACION2, CONFIRMADO, CR.CODBANCO, CR.CODCOBRANZA,C.CODCOBRADOR, CO.NUMCOBRADOR,CO.DESCOBRADOR " & _
        "UNION ALL " & _
        "SELECT 'CCR' AS TIPO,RTRIM(CCR.NUMCHEQUE) AS CODIGO, RTRIM(B.DESBANCO) AS DESBANCO," & _
        "CONVERT(VARCHAR(10),CCR.FECHAVCTO,103) AS FECHAVCTO, CCR.IMPORTE AS IMPORTE, RTRIM(CCR.LIBRADOR) AS LIBRADOR, " & _
        "RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,  CCR.CODMONEDA AS CODMONEDA, CCR.COTIZACION1 AS COTIZACION1, " & _
        "CCR.COTIZACION2 AS COTIZACION2,CCR.CONFIRMADO,CCR.CODBANCO,  0 AS CODCOBRANZA,CO.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, 'VEN' AS OBS, " & _
        "RTRIM(CCR.NUMCHEQUE) AS NUMCODIGO, FECHAVCTO AS DESCRIPCION  " & _
        "FROM CAJACHEQUESRECIBIDOS CCR  " & _
        "INNER JOIN BANCO B ON B.CODBANCO = CCR.CODBANCO " & _
        "INNER JOIN MONEDA M ON CCR.CODMONEDA = M.CODMONEDA " & _
        "INNER JOIN CAJAFACTURASCOBRADAS CFC ON CFC.CODINGRESO = CCR.CODINGRESO " & _
        "INNER JOIN CAJAINGRESOS CI ON CFC.CODINGRESO = CI.CODINGRESO " & _
        "INNER JOIN CAJA CA ON CA.NUMCAJA = CI.NUMCAJA " & _
        "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CA.CODCOBRADOR " & _
        "WHERE CONFIRMADO <> 2 AND CONFIRMADO <> 0 AND CCR.NUMCHEQUE = @NUMCHEQUE " & _
        "GROUP BY NUMCHEQUE, DESBANCO, FECHAVCTO, CCR.IMPORTE, LIBRADOR, NUMMONEDA, " & _
        "DESMONEDA,CCR.CODMONEDA, CCR.COTIZACION1, CCR.COTIZACION2, CONFIRMADO,CCR.CODBANCO, CO.CODCOBRADOR, CO.NUMCOBRADOR,CO.DESCOBRADOR order by fechavcto,desbanco,NUMCHEQUE"
        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            cmd.Parameters.Clear()
            ' The cheque number is the only parameter; the list is cleared first so nothing from
            ' earlier calls remains.
            cmd.Parameters.AddWithValue("@NUMCHEQUE", If(codigo_confirmacion, ""))
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function

    ''' <summary>
    ''' Runs the same query as DsRecorrerDetalleTransferencia into the same shared table, so its
    ''' result replaces that method's rows.
    ''' </summary>
    Public Function DsRecorrerAgregarCheque(ByVal codigo_confirmacion As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        ' Same columns and joins as the transfer detail reader, filtered by transfer code.
        sql = "SELECT RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, CH.CODBANCO AS CODBANCO, RTRIM(B.DESBANCO) AS DESBANCO, " & _
            "RTRIM(CH.LIBRADOR) AS LIBRADOR, CONVERT(VARCHAR(10),CH.FECHAVCTO,103) AS FECHAVCTO, " & _
            "CH.IMPORTE AS IMPORTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CH.CODMONEDA AS CODMONEDA, " & _
            "RTRIM(CH.TABLA) AS TIPO,   CH.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, " & _
            "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, CH.OBS AS OBS, 'TRUE' AS CONFIRMADO " & _
            "FROM TRANSFERENCIACHEQUEDETALLE CH " & _
            " INNER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO " & _
            "INNER JOIN MONEDA M ON M.CODMONEDA = CH.CODMONEDA " & _
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CH.CODCOBRADOR " & _
            "WHERE CODTRANSFERENCIA = " & codigo_confirmacion & " "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function

    ''' <summary>
    ''' Same query as DsRecorrerDetalleTransferencia but on a connection from ser.Abrir() instead of
    ''' sqlc.
    ''' </summary>
    Public Function DsRecorrerDetalleTransferenciaCon(ByVal codigo_confirmacion As Long) As DataTable
        cnn = ser.Abrir
        dtDetalle.Rows.Clear()
        sql = ""
        sql = "SELECT RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, CH.CODBANCO AS CODBANCO, RTRIM(B.DESBANCO) AS DESBANCO, " & _
            "RTRIM(CH.LIBRADOR) AS LIBRADOR, CONVERT(VARCHAR(10),CH.FECHAVCTO,103) AS FECHAVCTO, " & _
            "CH.IMPORTE AS IMPORTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CH.CODMONEDA AS CODMONEDA, " & _
            "RTRIM(CH.TABLA) AS TIPO,   CH.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, " & _
            "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, CH.OBS AS OBS, 'TRUE' AS CONFIRMADO " & _
            "FROM TRANSFERENCIACHEQUEDETALLE CH " & _
            " INNER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO " & _
            "INNER JOIN MONEDA M ON M.CODMONEDA = CH.CODMONEDA " & _
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CH.CODCOBRADOR " & _
            "WHERE CODTRANSFERENCIA = " & codigo_confirmacion & " "

        Try
            ' Replaces the shared cmd with a new command, so any parameters or transaction it held
            ' are dropped; later write methods set their own.
            cmd = New SqlCommand(sql, cnn)

            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)


        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(cnn)
        End Try

        Return dtDetalle

    End Function


    ''' <summary>
    ''' Returns all confirmation header codes of one company as the first table of a new DataSet.
    ''' </summary>
    Public Function DsRecorrerCodigoConfirmacion(ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir

        da = New SqlDataAdapter
        da = New SqlDataAdapter("SELECT CODCONFIRMACION " & _
                                "FROM CONFIRMARCHEQUE " & _
                                "WHERE CODEMPRESA = " & cod_empresa & "", cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function

    ''' <summary>
    ''' Fills the shared table with the cheques of one confirmation, in the same column layout as
    ''' the transfer detail readers.
    ''' </summary>
    Public Function DsRecorrerDetalleConfirmacion(ByVal codigo_confirmacion As Long) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        sql = "SELECT RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, CH.CODBANCO AS CODBANCO, RTRIM(B.DESBANCO) AS DESBANCO, " & _
            "RTRIM(CH.LIBRADOR) AS LIBRADOR, CONVERT(VARCHAR(10),CH.FECHAVCTO,103) AS FECHAVCTO, " & _
            "CH.IMPORTE AS IMPORTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CH.CODMONEDA AS CODMONEDA, " & _
            "RTRIM(CH.TABLA) AS TIPO,   CH.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, " & _
            "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, CH.OBS AS OBS, 'TRUE' AS CONFIRMADO " & _
            "FROM CONFIRMARCHEQUEDETALLE CH " & _
            " INNER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO " & _
            "INNER JOIN MONEDA M ON M.CODMONEDA = CH.CODMONEDA " & _
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CH.CODCOBRADOR " & _
            "WHERE CODCONFIRMACION = " & codigo_confirmacion & " "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function

    ''' <summary>
    ''' Same as DsRecorrerDetalleConfirmacion plus a join to the header and a caller-supplied filter
    ''' appended to the WHERE clause.
    ''' </summary>
    Public Function DsRecorrerDetalleConfirmacionModificar(ByVal codigo_confirmacion As Long, ByVal codempresa As String, ByVal condicion As String) As DataTable
        ser.Abrir(sqlc)
        dtDetalle.Rows.Clear()
        sql = ""
        ' condicion is added as raw SQL right after the code test, so it must be empty or start
        ' with a connector such as AND; it may refer to header columns through the CCH alias.
        sql = "SELECT RTRIM(CH.NUMCHEQUE) AS NUMCHEQUE, CH.CODBANCO AS CODBANCO, RTRIM(B.DESBANCO) AS DESBANCO, " & _
            "RTRIM(CH.LIBRADOR) AS LIBRADOR, CONVERT(VARCHAR(10),CH.FECHAVCTO,103) AS FECHAVCTO, " & _
            "CH.IMPORTE AS IMPORTE, RTRIM(M.NUMMONEDA) AS NUMMONEDA,RTRIM(M.DESMONEDA) AS DESMONEDA,CH.CODMONEDA AS CODMONEDA, " & _
            "RTRIM(CH.TABLA) AS TIPO,   CH.CODCOBRADOR AS CODCOBRADOR, CO.NUMCOBRADOR AS NUMCOBRADOR, " & _
            "RTRIM(CO.DESCOBRADOR) AS DESCOBRADOR, CH.OBS AS OBS, 'TRUE' AS CONFIRMADO " & _
            "FROM CONFIRMARCHEQUEDETALLE CH " & _
            " INNER JOIN BANCO B ON CH.CODBANCO = B.CODBANCO " & _
            "INNER JOIN MONEDA M ON M.CODMONEDA = CH.CODMONEDA " & _
            "INNER JOIN COBRADOR CO ON CO.CODCOBRADOR = CH.CODCOBRADOR " & _
            "INNER JOIN CONFIRMARCHEQUE CCH ON CCH.CODCONFIRMACION = CH.CODCONFIRMACION " & _
            "WHERE CH.CODCONFIRMACION = " & codigo_confirmacion & " " & condicion & " "

        Try
            cmd.CommandText = sql
            cmd.Connection = sqlc
            da = New SqlDataAdapter(cmd)
            da.Fill(dtDetalle)

        Catch ex As Exception
            MsgBox(ex.ToString)
        Finally
            ser.Cerrar(sqlc)
        End Try

        Return dtDetalle

    End Function

    ''' <summary>
    ''' Returns one transfer header with its voucher type and the source and destination caja
    ''' numbers and collectors.
    ''' </summary>
    Public Function DsRecorrerDescripcionTransferencia(ByVal codigo_de_busqueda As Long, ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' CAJA and COBRADOR are each joined twice, once per caja, under different aliases; with
        ' inner joins, a header whose voucher type, caja or collector is missing returns no row.
        sql = "SELECT CH.CODTRANSFERENCIA,RTRIM(CH.NUMTRANSFERENCIA) AS NUMTRANSFERENCIA," & _
            "CONVERT (VARCHAR(10),CH.FECHATRANSFERENCIA,103) AS FECHATRANSFERENCIA, " & _
            "CH.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
            "TP.NUMTIPOCOMPRO AS NUMCOMPROBANTE, " & _
            "RTRIM(TP.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
            "CH.NUMCAJA AS NUMCAJA, C.NUMEROCAJA AS NUMEROCAJA, CB.DESCOBRADOR AS DESCOBRADOR, " & _
            " CH.NUMCAJADESTINO AS NUMCAJADESTINO, CA.NUMEROCAJA AS NUMEROCAJADESTINO, CBA.DESCOBRADOR AS DESCOBRADORDESTINO " & _
            "FROM TRANSFERENCIACHEQUE CH " & _
            "INNER JOIN TIPOCOMPROBANTE TP ON TP.CODCOMPROBANTE = CH.CODCOMPROBANTE " & _
            "INNER JOIN CAJA C ON C.NUMCAJA = CH.NUMCAJA " & _
            "INNER JOIN CAJA CA ON CA.NUMCAJA = CH.NUMCAJADESTINO " & _
            "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
            "INNER JOIN COBRADOR CBA ON CA.CODCOBRADOR = CBA.CODCOBRADOR " & _
            "WHERE(CODTRANSFERENCIA = " & codigo_de_busqueda & " And CH.CODEMPRESA = " & cod_empresa & ") "


        da = New SqlDataAdapter
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function

    ''' <summary>
    ''' Returns one confirmation header with its voucher type, caja number and collector name.
    ''' </summary>
    Public Function DsRecorrerDescripcionConfirmacion(ByVal codigo_de_busqueda As Long, ByVal cod_empresa As Long) As DataSet
        cnn = New SqlConnection
        cnn = ser.Abrir
        sql = ""
        ' Filters by both code and company, so a code from another company returns an empty table.
        sql = "SELECT CH.NUMCONFIRMACION, " & _
            "CONVERT (VARCHAR(10),CH.FECHACONFIRMACION,103) AS FECHACONFIRMACION, " & _
            "CH.CODCOMPROBANTE AS CODCOMPROBANTE, " & _
            "TP.NUMTIPOCOMPRO AS NUMCOMPROBANTE, " & _
            "RTRIM(TP.DESCOMPROBANTE) AS DESCOMPROBANTE, " & _
            "CH.NUMCAJA AS NUMCAJA, C.NUMEROCAJA AS NUMEROCAJA, CB.DESCOBRADOR AS DESCOBRADOR " & _
            "FROM CONFIRMARCHEQUE CH " & _
            "INNER JOIN TIPOCOMPROBANTE TP ON TP.CODCOMPROBANTE = CH.CODCOMPROBANTE " & _
            "INNER JOIN CAJA C ON C.NUMCAJA = CH.NUMCAJA " & _
            "INNER JOIN COBRADOR CB ON C.CODCOBRADOR = CB.CODCOBRADOR " & _
            "WHERE(CODCONFIRMACION = " & codigo_de_busqueda & " And CH.CODEMPRESA = " & cod_empresa & ") "

        da = New SqlDataAdapter
        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)

        Return ds
    End Function

    ''' <summary>
    ''' Undoes a confirmation: every cheque listed in detalle goes back to the given caja with
    ''' CONFIRMADO 0, then the detail and header rows are deleted and the deletion is audited.
    ''' Returns False after any error, without a message box.
    ''' </summary>
    Public Function EliminarConfirmacion(ByVal codconfirmacion As String, ByVal detalle As DataTable, ByVal numcaja As String, ByVal codEmpresa As String, _
        ByVal numero As String, ByVal codusuario As String, ByVal fechaconfirmacion As String) As Boolean
        Dim cont As Long
        cnn = ser.Abrir
        sql = ""
        ' The cheques, the detail, the header and the audit row go together or not at all.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        Try
            ' Every row is included regardless of CONFIRMAR, so detalle must list exactly the
            ' cheques to release.
            For Me.i = 0 To detalle.Rows.Count - 1
                If detalle.Rows(i)("TIPO") = "CR" Then
                    sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                               "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = @CODEMPRESA "
                Else
                    sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                               "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = @CODEMPRESA "
                End If

                cont = cont + 1
            Next

            ' A new command bound to this transaction replaces the shared one; company and caja
            ' are shared parameters for the whole batch.
            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            ' A second loop adds the suffixed parameters with the same indices the statements
            ' used, so @NUMCHEQUE0 pairs with row 0 and so on.
            For j As Integer = 0 To detalle.Rows.Count - 1
                cmd.Parameters.AddWithValue("@NUMCHEQUE" & j, detalle.Rows(j)("NUMCHEQUE"))
                cmd.Parameters.AddWithValue("@CODBANCO" & j, detalle.Rows(j)("CODBANCO"))
            Next
            ' An empty detalle leaves the text empty, which makes this call throw and rolls the
            ' deletion back.
            cmd.ExecuteNonQuery()

            sql = ""
            ' Detail rows are deleted before the header that they refer to.
            sql = "DELETE CONFIRMARCHEQUEDETALLE " & _
                  "WHERE CODCONFIRMACION = @CODCONFIRMACION "
            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
            cmd.ExecuteNonQuery()

            sql = ""
            ' The header is deleted last among the data changes, after its cheques have been
            ' released.
            sql = "DELETE FROM CONFIRMARCHEQUE WHERE CODCONFIRMACION = @CODCONFIRMACION"
            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@CODCONFIRMACION", codconfirmacion)
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' cont equals the number of listed rows, and the delete flags (0,0,1) are passed; cmd
            ' here is the last command, still bound to the transaction.
            auditoria.InsertarMovimiento("Eliminar Confirmarcion Cheques", "", "Confirmacion = " & numero & " ", numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 0, 0, 1, codusuario, codEmpresa, cmd)
            myTrans.Commit()

        Catch ex As Exception
            ' Any error rolls back the cheque updates and both deletes together.
            myTrans.Rollback("ConciliarDebitos")
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Undoes a transfer: every listed cheque goes back to the given caja with CONFIRMADO 1, then
    ''' the transfer's detail and header are deleted and audited, all in one transaction.
    ''' </summary>
    Public Function EliminarTransferencia(ByVal codtransferencia As String, ByVal detalle As DataTable, ByVal numcaja As String, ByVal codEmpresa As String, _
        ByVal numero As String, ByVal codusuario As String, ByVal fechaconfirmacion As String, ByVal numcajadestino As String) As Boolean
        Dim cont As Long
        cnn = ser.Abrir
        sql = ""
        ' The cheques, the detail, the header and the audit row go together or not at all.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        Try
            ' As in EliminarConfirmacion, every row of detalle is updated, checked or not.
            For Me.i = 0 To detalle.Rows.Count - 1
                If detalle.Rows(i)("TIPO") = "CR" Then
                    ' CONFIRMADO is set back to 1, reversing the 0 that a transfer writes to moved
                    ' cheques.
                    sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                               "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = @CODEMPRESA "
                Else
                    sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                               "SET NUMCAJA = @NUMCAJA, CONFIRMADO = 1  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = @CODEMPRESA "
                End If

                cont = cont + 1
            Next

            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@NUMCAJA", If(numcaja, ""))
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            For j As Integer = 0 To detalle.Rows.Count - 1
                cmd.Parameters.AddWithValue("@NUMCHEQUE" & j, detalle.Rows(j)("NUMCHEQUE"))
                cmd.Parameters.AddWithValue("@CODBANCO" & j, detalle.Rows(j)("CODBANCO"))
            Next
            ' Runs all the cheque updates in one round trip; an empty detalle makes it throw and
            ' triggers the rollback.
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE TRANSFERENCIACHEQUEDETALLE " & _
                  "WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA "
            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@CODTRANSFERENCIA", codtransferencia)
            cmd.ExecuteNonQuery()

            sql = ""
            sql = "DELETE FROM TRANSFERENCIACHEQUE WHERE CODTRANSFERENCIA = @CODTRANSFERENCIA"
            cmd = New SqlCommand(sql, cnn, myTrans)
            cmd.Parameters.AddWithValue("@CODTRANSFERENCIA", codtransferencia)
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' Audited as a deletion with the count of listed cheques.
            auditoria.InsertarMovimiento("Eliminar Transferencia Cheques", "", "Transferencia Cheque = " & numero & " ", numero, "", "", "", fechaconfirmacion, Now.ToShortDateString, "", "", cont, 0, 0, 1, codusuario, codEmpresa, cmd)
            myTrans.Commit()

        Catch ex As Exception
            myTrans.Rollback("ConciliarDebitos")
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Moves the checked cheques to another caja with CONFIRMADO 0 without writing any header,
    ''' detail or audit row; returns True on commit.
    ''' </summary>
    Public Function TransferirChequesCajaup(ByVal fecha As String, _
                                    ByVal detalle As DataTable, _
                                    ByVal banco As String, _
                                    ByVal cuenta As String, _
                                    ByVal hastafecha As String, _
                                    ByVal codUsuario As Long, _
                                    ByVal codEmpresa As Long, _
                                    ByVal numcaja As String, _
                                    ByVal numcajatransferencia As String) As Boolean

        Dim cont As Integer = 0

        Dim ser As New BD.ABD
        cnn = ser.Abrir

        ' Even this single batch runs in a transaction so a failure partway through leaves no
        ' cheque moved.
        myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ConciliarDebitos")
        cmd.Connection = cnn
        cmd.Transaction = myTrans
        Try

            sql = ""
            cmd.Parameters.Clear()
            ' The target caja is one shared parameter, and a null argument is sent as an empty
            ' string.
            cmd.Parameters.AddWithValue("@NUMCAJATRANSFERENCIA", If(numcajatransferencia, ""))
            For Me.i = 0 To detalle.Rows.Count - 1
                ' Only checked rows produce a statement and their suffixed parameters.
                If detalle.Rows(i)("CONFIRMAR") = True Then
                    If detalle.Rows(i)("TIPO") = "CR" Then
                        sql = sql + "UPDATE CHEQUERECIBIDO  " & _
                                    "SET NUMCAJA = @NUMCAJATRANSFERENCIA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    Else
                        sql = sql + "UPDATE CAJACHEQUESRECIBIDOS  " & _
                                    "SET NUMCAJA = @NUMCAJATRANSFERENCIA, CONFIRMADO = 0  WHERE NUMCHEQUE = @NUMCHEQUE" & i & " " & _
                                     " AND CODBANCO = @CODBANCO" & i & " AND CODEMPRESA = " & codEmpresa & " "
                    End If
                    cmd.Parameters.AddWithValue("@NUMCHEQUE" & i, detalle.Rows(i)("NUMCHEQUE"))
                    cmd.Parameters.AddWithValue("@CODBANCO" & i, detalle.Rows(i)("CODBANCO"))

                    cont = cont + 1
                End If

            Next

            ' With no checked rows the command text is empty, so this call throws and the method
            ' returns False.
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ' Commits the moves; unlike the other write methods, nothing is audited here.
            myTrans.Commit()

            TransferirChequesCajaup = True
        Catch ex As Exception
            MsgBox(ex.ToString)
            Try
                myTrans.Rollback("ConciliarDebitos")
            Catch ext As Exception
                If Not myTrans.Connection Is Nothing Then
                    TransferirChequesCajaup = False
                End If
            End Try
            TransferirChequesCajaup = False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function


End Class
