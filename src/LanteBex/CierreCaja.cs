/*
 * Records cash box closes in SQL Server and runs the checks done around a close. RealizarCierre
 * writes one CAJACIERRE header and one CAJASALDO row per currency inside a single transaction.
 * Each opening balance comes from the close with the highest number below the new one for the same
 * box and company, and nonzero balances of currencies left out of this close are carried forward.
 * The Verificar and Validar methods each open their own connection through ser, run one query,
 * reduce it to a bool and close the connection; an error shows a message box and comes back as
 * false. RecorrerCotizacion instead hands back an open reader, and every method reuses the
 * instance fields sql and cnn.
 */
using Microsoft.VisualBasic;
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;

namespace LanteBex
{
    public class CierreCaja
    {
        /// <summary>
        /// Supplies connections: Abrir returns the open connection each method works on, and
        /// Cerrar(ref cnn) ends it in the finally blocks.
        /// </summary>
        BD.ABD ser;
        /// <summary>
        /// Provides the number for a new close through MaximoMas1 in RealizarCierre.
        /// </summary>
        Funcion.Funcion max = new Funcion.Funcion();
        /// <summary>
        /// Holds the statement being built. Every method overwrites it, and RealizarCierre also
        /// uses it to collect the batch of carry-forward inserts.
        /// </summary>
        string sql;
        SqlTransaction myTrans;
        SqlCommand cmd;
        DataSet ds;
        SqlDataReader dr;
        SqlDataAdapter da;
        /// <summary>
        /// Replaced by the result of ser.Abrir() at the start of each database call and handed to
        /// ser.Cerrar at the end, so its value matters only during one call.
        /// </summary>
        SqlConnection cnn = new SqlConnection();


        string strFecha;
        CultureInfo formato = new CultureInfo("es-PY", true);
        DateTime fecha;
        DateTime b;

        /// <summary>
        /// Scratch strings for RealizarCierre, rewritten for each balance row before they go into
        /// an insert; i is that method's loop index.
        /// </summary>
        string cotizacion1 = "";
        string cotizacion2 = "";
        string importe = "";
        int i;
        public CierreCaja()
        {
            ser = new BD.ABD();
        }

        /// <summary>
        /// dtSaldo needs the columns CodMoneda, Cotizacion1, Cotizacion2 and Importe, and its
        /// amounts are converted on the assumption of '.' thousands and ',' decimals. Returns true
        /// only after the commit. The number lookup and BeginTransaction run before the try, so a
        /// failure there reaches the caller as an exception rather than false.
        /// </summary>
        public bool RealizarCierre(long numCaja, long codCobrador, long codUsuario, long codEmpresa, string fechaCierre, System.Data.DataTable dtSaldo)
        {

            bool result = false;
            long numCierre = 0;
            SqlCommand cmd = new SqlCommand();
            cnn = new SqlConnection();
            cnn = ser.Abrir();
            // Taken on the connection before the transaction starts; a result of 0 is turned into
            // 1, so the first close gets number 1.
            numCierre = max.MaximoMas1("NUMCIERRE", "CAJACIERRE", cnn);
            if (numCierre == 0)
                numCierre = 1;
            // Every statement below runs on cmd inside this transaction, so the header and all
            // balance rows are committed or rolled back together.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "CierreCaja");
            cmd.Connection = cnn;
            cmd.Transaction = myTrans;
            try
            {
                sql = "";
                // @ULTIMAFECHA is read before the insert, so it holds the closing date of the
                // latest existing close for this box and company, and that date becomes
                // FECAPERTURA. With no earlier close, ISNULL uses the closing date itself. Style
                // 103 produces dd/mm/yyyy text, which is assigned back to DATETIME.
                sql = "DECLARE @ULTIMAFECHA AS DATETIME SET @ULTIMAFECHA = (SELECT CONVERT(VARCHAR(10), CC.FECCIERRE, 103) " +
                    " FROM CAJACIERRE CC WHERE CC.NUMCIERRE = (SELECT MAX(CCI.NUMCIERRE) FROM CAJACIERRE CCI " +
                    " WHERE CCI.NUMCAJA = " + numCaja + " AND CCI.CODEMPRESA = " + codEmpresa + "))" +
                    " INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODUSUARIO, CODEMPRESA, CODCOBRADOR, FECAPERTURA, " +
                    " FECCIERRE, FECGRA) VALUES(" + numCierre + ", " + numCaja + ", " + codUsuario + ", " + codEmpresa + ", " +
                    "" + codCobrador + ", ISNULL(@ULTIMAFECHA, @FECHACIERRE), @FECHACIERRE, GETDATE()) ";
                cmd.CommandText = sql;
                // The date travels as text and the server converts it to DATETIME; a null is sent
                // as an empty string.
                cmd.Parameters.AddWithValue("@FECHACIERRE", fechaCierre ?? "");
                cmd.ExecuteNonQuery();

                for (i = 0; i <= dtSaldo.Rows.Count - 1; i++)
                {

                    cotizacion1 = Convert.ToString(dtSaldo.Rows[i]["Cotizacion1"]);
                    // Turns locale-formatted text into a plain decimal: dots are dropped as
                    // thousands separators, then the comma becomes the decimal point, so
                    // '1.234,50' becomes '1234,50' and then '1234.50'. Swapping the two replaces
                    // would also remove the decimal point.
                    cotizacion1 = cotizacion1.Replace(".", "");
                    cotizacion1 = cotizacion1.Replace(",", ".");

                    cotizacion2 = Convert.ToString(dtSaldo.Rows[i]["Cotizacion2"]);
                    cotizacion2 = cotizacion2.Replace(".", "");
                    cotizacion2 = cotizacion2.Replace(",", ".");


                    importe = Convert.ToString(dtSaldo.Rows[i]["Importe"]);
                    importe = importe.Replace(".", "");
                    importe = importe.Replace(",", ".");


                    sql = "";
                    // SALDOINICIAL is the SALDOCIERRE of the same currency in the close with the
                    // highest number below numCierre for this box and company. It falls back to 0
                    // when there is no earlier close or that close lacks the currency, and the
                    // entered amount becomes SALDOCIERRE.
                    sql = "DECLARE @SALDOINICIAL NUMERIC(18,5) SET @SALDOINICIAL = ISNULL((SELECT CS.SALDOCIERRE " +
                        " AS SALDOINICIAL FROM CAJACIERRE C, CAJASALDO CS WHERE C.NUMCIERRE = CS.NUMCIERRE " +
                        " AND C.CODEMPRESA = " + codEmpresa + " AND C.NUMCIERRE = ((SELECT MAX(CCI.NUMCIERRE) FROM " +
                        " CAJACIERRE CCI WHERE CCI.NUMCAJA = " + numCaja + "  AND CCI.CODEMPRESA = " + codEmpresa + " AND CCI.NUMCIERRE < " + numCierre + " )) " +
                        " AND CS.CODMONEDA = @CODMONEDA ), 0) " +
                        "INSERT INTO CAJASALDO(NUMCIERRE,CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE)" +
                        "VALUES(" + numCierre + ", @CODMONEDA, @COTIZACION1" +
                        ", @COTIZACION2, " + " @SALDOINICIAL, @IMPORTE)";
                    cmd.CommandText = sql;
                    // Drops the previous row's values, and the @FECHACIERRE of the header insert,
                    // before this row's four parameters are added.
                    cmd.Parameters.Clear();
                    cmd.Parameters.AddWithValue("@CODMONEDA", dtSaldo.Rows[i]["CodMoneda"]);
                    cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1);
                    cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2);
                    cmd.Parameters.AddWithValue("@IMPORTE", importe);
                    cmd.ExecuteNonQuery();
                }
                sql = "";
                // Carries forward each currency that had a nonzero closing balance in the previous
                // close of this cash box but was not entered in this close. It goes in with that
                // balance as its opening balance and a closing balance of 0. The NOT IN subquery
                // looks at the rows already written for the new close.
                sql = "SELECT CS.CODMONEDA, CS.COTIZACION1, CS.COTIZACION2, CS.SALDOCIERRE " +
                    " AS SALDOINICIAL FROM CAJACIERRE C, CAJASALDO CS WHERE(C.NUMCIERRE = CS.NUMCIERRE)" +
                    "AND C.CODEMPRESA = " + codEmpresa + " AND C.NUMCIERRE = ((SELECT MAX(CCI.NUMCIERRE) FROM " +
                    "CAJACIERRE CCI WHERE CCI.NUMCAJA = " + numCaja + " AND CCI.CODEMPRESA = " + codEmpresa +
                    "AND CCI.NUMCIERRE < " + numCierre + " )) AND CS.CODMONEDA NOT IN" +
                    "(SELECT CODMONEDA FROM CAJASALDO WHERE NUMCIERRE = " + numCierre + ") AND CS.SALDOCIERRE <> 0 ";
                cmd.CommandText = sql;
                // The reader runs on the same connection and transaction. It is closed in the
                // finally below, which frees the connection before the batch command is executed
                // on it.
                dr = cmd.ExecuteReader();
                try
                {

                    sql = "";
                    // Each row adds one INSERT to sql, with values written straight into the text
                    // after the same dot and comma conversion. An opening balance of '1.500,00'
                    // goes in as 1500.00, and its closing balance is 0.
                    while (dr.Read())
                    {

                        cotizacion1 = Convert.ToString(dr["COTIZACION1"]);
                        cotizacion1 = cotizacion1.Replace(".", "");
                        cotizacion1 = cotizacion1.Replace(",", ".");

                        cotizacion2 = Convert.ToString(dr["COTIZACION2"]);
                        cotizacion2 = cotizacion2.Replace(".", "");
                        cotizacion2 = cotizacion2.Replace(",", ".");


                        importe = Convert.ToString(dr["SALDOINICIAL"]);
                        importe = importe.Replace(".", "");
                        importe = importe.Replace(",", ".");

                        sql = sql + "INSERT INTO CAJASALDO(NUMCIERRE,CODMONEDA, COTIZACION1, COTIZACION2, " +
                            "SALDOINICIAL, SALDOCIERRE) VALUES(" + numCierre + ", "
                            + dr["CODMONEDA"] + ", " + cotizacion1 +
                            ", " + cotizacion2 + ", " + "" + importe + ", 0) " + "\r\n";
                    }
                }
                catch (Exception ex)
                {
                    // A read error is shown here and not rethrown, so the method goes on to run
                    // whatever inserts were built before it and then commits.
                    Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                }
                finally
                {
                    dr.Close();
                }
                // sql was reset before the read loop, so it stays empty when no currency needs
                // carrying forward, and then no batch is sent.
                if (sql != "")
                {
                    cmd.CommandText = sql;
                    cmd.ExecuteNonQuery();
                }
                myTrans.Commit();
                result = true;

            }
            catch (Exception ex)
            {
                // If the rollback itself throws while the transaction still reports a connection,
                // the message box is skipped; otherwise the original error is shown. The method
                // returns false either way.
                bool mostrarError = true;
                try
                {
                    myTrans.Rollback("CierreCaja");
                }
                catch (Exception)
                {
                    if (myTrans.Connection != null)
                    {
                        mostrarError = false;
                    }
                }
                if (mostrarError)
                {
                    Interaction.MsgBox(ex.Message, MsgBoxStyle.OkOnly, null);
                }
                result = false;
            }
            finally
            {
                // Runs on success and on failure, after the commit or rollback.
                ser.Cerrar(ref cnn);
            }
            return result;
        }///fin realizar cierre

        /// <summary>
        /// forma is placed in the SQL text as the comparison operator between the given date and
        /// the latest FECCIERRE of the box. That condition does not depend on the row, so the query
        /// returns either every close of the box or none. With a latest close on 10/05 and a date
        /// of 09/05, '&lt;=' gives true. With no closes, MAX is NULL, nothing matches and the
        /// result is false.
        /// </summary>
        public bool VerificarCierre(long numCaja, long codEmpresa, string fechaCierre, string forma)
        {
            SqlDataReader dr = null;
            bool result = false;
            SqlCommand cmd = new SqlCommand();
            sql = "";
            sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " + numCaja + " AND C.CODEMPRESA = " +
                codEmpresa + " AND ( CAST(@FECHACIERRE AS DATETIME) " + forma + " (SELECT MAX(CC.FECCIERRE) FROM CAJACIERRE CC " +
                " WHERE CC.NUMCAJA = " + numCaja + " AND CC.CODEMPRESA = " + codEmpresa + " )) ";
            cmd.Parameters.AddWithValue("@FECHACIERRE", fechaCierre ?? "");

            try
            {
                cnn = new SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                if (dr.HasRows == true)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                result = false;


            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref cnn);

            }
            return result;
        }///fin verificar cierre

        /// <summary>
        /// Returns the reader still open on its connection. The caller has to read it and close it,
        /// which closes the connection too. After an error the method returns null.
        /// </summary>
        public SqlDataReader RecorrerCotizacion(int codigo_empresa)
        {
            SqlDataReader dr = null;
            SqlDataReader result = null;
            SqlCommand cmd = new SqlCommand();
            sql = "";
            // Lists, for each currency of the company, the quote rows whose FECHAMOVIMIENTO is the
            // latest for that currency. A currency without any quote is left out by the join, two
            // quotes on the same latest date both appear, and null factors come back as 0.
            sql = "SELECT RTRIM(M.DESMONEDA) AS DESMONEDA, ISNULL(C.FACTORCOBRO, 0) AS FACTORCOBRO, " +
                "ISNULL(C.FACTORVENTA, 0) AS FACTORVENTA, ISNULL(CONVERT(VARCHAR(10), C.FECHAMOVIMIENTO, 103), '') " +
                "AS FECHA FROM MONEDA M, COTIZACION C WHERE(M.CODMONEDA = C.CODMONEDA) AND M.CODEMPRESA = " + codigo_empresa +
                " AND C.FECHAMOVIMIENTO = (SELECT MAX(CO.FECHAMOVIMIENTO) FROM COTIZACION CO WHERE CO.CODMONEDA = M.CODMONEDA)";
            try
            {
                cnn = new System.Data.SqlClient.SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader(CommandBehavior.CloseConnection);
                result = dr;
            }
            catch (Exception ex)
            {
                // No reader exists at this point to close the connection, so it is closed
                // directly.
                ser.Cerrar(ref cnn);
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
            }
            return result;
        }


        //verificar que no se realize el cierre de caja a menos que se halla realizado  la rendicion de la cobranzas a crediito

        public bool ValidarRendicionCobranza(string fecha, long codEmpresa, long codSucursal)
        {

            bool result = false;
            SqlDataReader dr = null;
            SqlCommand cmd = new SqlCommand();
            sql = "";
            sql = "SELECT COUNT(*) AS CANTIDAD FROM CAJAFACTURASCREDITO C INNER JOIN COBRANZAS CO ON" +
                " C.CODCOBRANZA = CO.CODCOBRANZA AND C.MON_CODMONEDA = CO.MON_CODMONEDA AND C.CODFORCOBRO = CO.CODFORCOBRO " +
                " WHERE C.CODINGRESO IS NULL AND CO.CODEMPRESA = " + codEmpresa +
                "  AND CO.CODSUCURSAL = " + codSucursal + "AND CO.FECHAPROCESO = CAST(@FECHA AS DATETIME) ";
            cmd.Parameters.AddWithValue("@FECHA", fecha ?? "");

            try
            {
                cnn = new SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                // COUNT(*) yields exactly one row, so the loop body runs once and its test decides
                // the result.
                while (dr.Read())
                {

                    if (Convert.ToInt64(dr["CANTIDAD"]) > 0)
                    {
                        result = true;
                    }
                    else
                    {
                        result = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                result = false;

            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref cnn);

            }
            return result;
        }

        //COBRO DE FACTURAS
        public bool ValidarCobroFacturas(string fecha, long codEmpresa, long codSucursal)
        {
            bool result = false;
            SqlDataReader dr = null;
            SqlCommand cmd = new SqlCommand();
            sql = "";
            sql = "SELECT COUNT(*) AS CANTIDAD FROM VENTAS V WHERE V.CODVENTA NOT IN(SELECT CODVENTA FROM CAJAFACTURASCOBRADAS) " +
                "AND V.CODEMPRESA = " + codEmpresa + " AND V.CODSUCURSAL = " + codSucursal +
                " AND V.FECHAVENTA = CAST(@FECHA AS DATETIME) AND V.MODALIDADPAGO = 0 AND V.ESTADO = 0";
            cmd.Parameters.AddWithValue("@FECHA", fecha ?? "");

            try
            {
                cnn = new SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                while (dr.Read())
                {

                    if (Convert.ToInt64(dr["CANTIDAD"]) > 0)
                    { result = true; }

                    else
                    {
                        result = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                result = false;

            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref cnn);

            }
            return result;
        }

        /// <summary>
        /// Returns true when the box has a close whose FECCIERRE equals the converted date, time
        /// part included. A date text without a time converts to midnight, so it matches only a
        /// close stored at midnight.
        /// </summary>
        public bool VerificarCierreFecha(long numCaja, long codEmpresa, string fechaCierre, string forma)
        {
            SqlDataReader dr = null;
            bool result = false;
            SqlCommand cmd = new SqlCommand();
            sql = "";
            sql = "SELECT C.NUMCIERRE FROM CAJACIERRE C WHERE C.NUMCAJA = " + numCaja + " AND C.CODEMPRESA = " +
                codEmpresa + " AND C.FECCIERRE = CAST(@FECHACIERRE AS DATETIME) ";
            cmd.Parameters.AddWithValue("@FECHACIERRE", fechaCierre ?? "");

            try
            {
                cnn = new SqlConnection();
                cnn = ser.Abrir();
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                dr = cmd.ExecuteReader();
                if (dr.HasRows == true)
                {
                    result = true;
                }
                else
                {
                    result = false;
                }
            }
            catch (Exception ex)
            {
                Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly, null);
                result = false;


            }
            finally
            {
                if (dr != null)
                    dr.Close();
                ser.Cerrar(ref cnn);

            }
            return result;
        }///fin verificar cierre fecha

    }///fin de la clase
}///fin de los namespaces
