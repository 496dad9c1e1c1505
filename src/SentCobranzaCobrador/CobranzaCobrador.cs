/*
 * Reads pending collections (COBRANZAS rows joined to CAJAFACTURASCREDITO rows whose CODINGRESO is
 * still null) inside a date window, with one row per collector, receipt currency and collection.
 * It then turns the rows a user confirmed into CAJAINGRESOS entries and stamps each new CODINGRESO
 * onto the matching CAJAFACTURASCREDITO rows, which takes them out of later reads. Connections
 * come from ser.Abrir and are released with ser.Cerrar, or by closing a returned reader. The
 * connection, command, reader and SQL text are instance fields that each call replaces.
 */
namespace SentCobranzaCobrador
{
    public class CobranzaCobrador
    {
        /// <summary>
        /// Supplies every connection through Abrir and closes it through Cerrar; one instance is
        /// created in the constructor and kept for the object's lifetime.
        /// </summary>
        BD.ABD ser;
        /// <summary>
        /// These fields are shared by all methods and are overwritten on each call, so none of them
        /// keeps state between calls.
        /// </summary>
        System.Data.SqlClient.SqlConnection cnn;
        System.Data.SqlClient.SqlCommand cmd;
        System.Data.SqlClient.SqlCommand cmd1;
        System.Data.DataSet ds;
        System.Data.SqlClient.SqlDataReader dr;
        System.Data.SqlClient.SqlDataAdapter da;
        System.Data.SqlClient.SqlTransaction myTrans;
        string sql, sql1;

        public CobranzaCobrador()
        {
            ser = new BD.ABD();
        }

        /// <summary>
        /// Runs the same query as RecorrerCobranzas without the collector exclusion list, with the
        /// same open-reader result and null on failure.
        /// </summary>
        public System.Data.SqlClient.SqlDataReader RecorrerCobranzasOriginal26082019(long codEmpresa, string fecha, string _strfecha60)
        {
            System.Data.SqlClient.SqlDataReader _retorno = null;
            cnn = new System.Data.SqlClient.SqlConnection();
            // A fresh command per call keeps parameters from an earlier call from being sent
            // again.
            cmd = new System.Data.SqlClient.SqlCommand();
            cnn = ser.Abrir();

            sql = "";

            // Grouping by collector, receipt currency and collection gives one row per collection,
            // and the MAX calls only pick that group's values. ENLAZADO is 0 when CODCOBRANZA_REF
            // is null or 0 and VUELTOCHE is 2; it is 5 when there is no reference and VUELTOCHE is
            // null or 0; any other case, such as CODCOBRANZA_REF 15, gives 1.
            sql = " SELECT \r\n" +
                " MAX(CB.CODCOBRADOR) AS CODCOBRADOR, \r\n" +
                " MAX(RTRIM(C.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(C.DESCOBRADOR)) AS DESCOBRADOR, \r\n" +
                " MAX(CB.MONEDARECIBO) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, \r\n" +
                " MAX(CB.COTIZACION1MR) AS COTIZACION1, MAX(CB.COTIZACION2MR) AS COTIZACION2, \r\n" +
                " MAX(CB.IMPORTERECIBO) AS TOTALCOBRADO, \r\n" +
                " CASE WHEN ISNULL(MAX(CB.CODCOBRANZA_REF),0)=0 AND ISNULL(MAX(CB.VUELTOCHE),0)=2 THEN 0 \r\n" +
                " WHEN ISNULL(MAX(CB.CODCOBRANZA_REF),0)=0 AND ISNULL(MAX(CB.VUELTOCHE),0)=0 THEN 5 ELSE 1 END AS ENLAZADO\r\n" +
                " FROM CAJAFACTURASCREDITO CFC, COBRANZAS CB, COBRADOR C, MONEDA M \r\n" +
                " WHERE  CB.CODCOBRANZA = CFC.CODCOBRANZA \r\n" +
                " AND CB.MON_CODMONEDA = CFC.MON_CODMONEDA \r\n" +
                " AND CB.CODFORCOBRO = CFC.CODFORCOBRO \r\n" +
                " AND CB.CODCOBRADOR = C.CODCOBRADOR \r\n" +
                " AND CB.MONEDARECIBO = M.CODMONEDA \r\n" +
                " AND CB.CODEMPRESA = " + codEmpresa + " \r\n" +
                " AND CB.FECHAPROCESO <= CAST(@fecha AS DATETIME) \r\n" +
                " AND CB.FECHAPROCESO >= CAST(@fecha60 AS DATETIME) \r\n" +
                " AND CFC.CODINGRESO IS NULL \r\n" +
                " GROUP BY CB.CODCOBRADOR, MONEDARECIBO, CB.CODCOBRANZA \r\n" +
                " ORDER BY CB.CODCOBRADOR, MONEDARECIBO, CB.CODCOBRANZA ";

            try
            {
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                // A null date becomes an empty string so the parameter is always supplied to the
                // server.
                cmd.Parameters.AddWithValue("@fecha", fecha ?? "");
                cmd.Parameters.AddWithValue("@fecha60", _strfecha60 ?? "");
                // With CloseConnection, closing the returned reader also closes cnn, so the
                // connection stays open until the caller is done.
                dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                _retorno = dr;
            }
            catch (System.Exception ex1)
            {
                // On failure the connection is closed here and null is returned, so callers must
                // check for null before reading.
                ser.Cerrar(ref cnn);
                
            }
            return _retorno;
        }
        /// <summary>
        /// This returns an open reader with one row per pending collection (no CODINGRESO yet)
        /// whose FECHAPROCESO lies between fecha60 and fecha inclusive. The caller must close the
        /// reader, which closes the connection too. If the query fails, the result is null.
        /// </summary>
        public System.Data.SqlClient.SqlDataReader RecorrerCobranzas(long codEmpresa, string condiciones, string fecha, string _strfecha60)
        {
            System.Data.SqlClient.SqlDataReader _retorno = null;
            cnn = new System.Data.SqlClient.SqlConnection();
            // The command must exist before the SQL text is built, because building it calls
            // AgregarParametrosLista, which adds the @cond parameters to this command.
            cmd = new System.Data.SqlClient.SqlCommand();
            cnn = ser.Abrir();

            sql = "";

            // The exclusion list turns condiciones such as "'3', '7'" into parameters @cond0 and
            // @cond1 and the clause CB.CODCOBRADOR NOT IN (@cond0, @cond1). A null or empty list
            // adds no filter at all.
            sql = " SELECT \r\n" +
                " MAX(CB.CODCOBRADOR) AS CODCOBRADOR, \r\n" +
                " MAX(RTRIM(C.NUMCOBRADOR)) AS NUMCOBRADOR, MAX(RTRIM(C.DESCOBRADOR)) AS DESCOBRADOR, \r\n" +
                " MAX(CB.MONEDARECIBO) AS CODMONEDA, MAX(RTRIM(M.NUMMONEDA)) AS NUMMONEDA, \r\n" +
                " MAX(CB.COTIZACION1MR) AS COTIZACION1, MAX(CB.COTIZACION2MR) AS COTIZACION2, \r\n" +
                " MAX(CB.IMPORTERECIBO) AS TOTALCOBRADO, \r\n" +
                " CASE WHEN ISNULL(MAX(CB.CODCOBRANZA_REF),0)=0 AND ISNULL(MAX(CB.VUELTOCHE),0)=2 THEN 0 \r\n" +
                " WHEN ISNULL(MAX(CB.CODCOBRANZA_REF),0)=0 AND ISNULL(MAX(CB.VUELTOCHE),0)=0 THEN 5 ELSE 1 END AS ENLAZADO\r\n" +
                " FROM CAJAFACTURASCREDITO CFC, COBRANZAS CB, COBRADOR C, MONEDA M \r\n" +
                " WHERE  CB.CODCOBRANZA = CFC.CODCOBRANZA \r\n" +
                " AND CB.MON_CODMONEDA = CFC.MON_CODMONEDA \r\n" +
                " AND CB.CODFORCOBRO = CFC.CODFORCOBRO \r\n" +
                " AND CB.CODCOBRADOR = C.CODCOBRADOR \r\n" +
                " AND CB.MONEDARECIBO = M.CODMONEDA \r\n" +
                " AND CB.CODEMPRESA = " + codEmpresa + (AgregarParametrosLista(cmd, "cond", condiciones) is var lista && lista != "" ? " AND CB.CODCOBRADOR NOT IN (" + lista + ")" : "") + " \r\n" +
                " AND CB.FECHAPROCESO <= CAST(@fecha AS DATETIME) \r\n" +
                " AND CB.FECHAPROCESO >= CAST(@fecha60 AS DATETIME) \r\n" +
                " AND CFC.CODINGRESO IS NULL \r\n" +
                " GROUP BY CB.CODCOBRADOR, MONEDARECIBO, CB.CODCOBRANZA \r\n" +
                " ORDER BY CB.CODCOBRADOR, MONEDARECIBO, CB.CODCOBRANZA ";

            try
            {
                cmd.Connection = cnn;
                cmd.CommandText = sql;
                cmd.Parameters.AddWithValue("@fecha", fecha ?? "");
                cmd.Parameters.AddWithValue("@fecha60", _strfecha60 ?? "");
                dr = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                _retorno = dr;
            }
            catch (System.Exception ex1)
            {
                ser.Cerrar(ref cnn);

            }
            return _retorno;
        }
        private static string AgregarParametrosLista(System.Data.SqlClient.SqlCommand comando, string prefijo, string lista)
        {
            System.Collections.Generic.List<string> nombres = new System.Collections.Generic.List<string>();
            if (lista != null)
            {
                foreach (string item in lista.Split(','))
                {
                    string valor = item.Trim().Trim('\'').Trim();
                    if (valor.Length == 0)
                        continue;
                    string nombre = "@" + prefijo + nombres.Count;
                    comando.Parameters.AddWithValue(nombre, valor);
                    nombres.Add(nombre);
                }
            }
            return string.Join(", ", nombres);
        }
        /// <summary>
        /// Returns true once the batch is committed. Any exception, including a bad number format
        /// or a failed lookup, rolls the transaction back and returns false.
        /// </summary>
        public bool InsertarCobranzasIngresos(long codEmpresa, long codUsuario, string fechaIngreso, long numCaja, System.Data.DataTable dtCobranza, string fechaIngreso60)
        {
            bool _retorno;
            long nuCodigoIngreso, nuCodCobrador, nuCodMoneda;
            string strCotizacion1, strCotizacion2, strTotalCobrado;
            int i;
            string strobservacion = "RENDICION DE COBRANZAS POR COBRADOR";
                    System.Data.SqlClient.SqlCommand cmd1 = new System.Data.SqlClient.SqlCommand();

            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();
            // The transaction is named so that the rollback below can refer to the same name.
            myTrans = cnn.BeginTransaction(System.Data.IsolationLevel.ReadCommitted, "InsertarIngreso");
            try
            {
                cmd1.Connection = cnn;
                cmd1.Transaction = myTrans;
                // The first CODINGRESO is read on the transaction, under a lock held until it
                // ends, so two runs at the same time get different numbers. Every confirmed row
                // then takes the next consecutive value.
                cmd1.CommandText = "SELECT ISNULL(MAX(CODINGRESO) + 1, 0) FROM CAJAINGRESOS WITH (UPDLOCK, HOLDLOCK)";
                nuCodigoIngreso = System.Convert.ToInt64(cmd1.ExecuteScalar());
                // These parameters are added once and reused. The date parameters serve both the
                // per-row lookups and the final batch, whose INSERT reads @fechaIngreso. The
                // collector and currency parameters start as DBNull and are set for each row.
                cmd1.Parameters.AddWithValue("@fechaIngreso", fechaIngreso ?? "");
                cmd1.Parameters.AddWithValue("@fechaIngreso60", fechaIngreso60 ?? "");
                cmd1.Parameters.AddWithValue("@codCobrador", System.DBNull.Value);
                cmd1.Parameters.AddWithValue("@codMoneda", System.DBNull.Value);

                sql = "";

                for (i = 0; i <= (dtCobranza.Rows.Count - 1); i++)
                {
                    // Only rows whose CONFIRMAR column is exactly "Si" are recorded; every other
                    // row is skipped.
                    if (System.Convert.ToString(dtCobranza.Rows[i]["CONFIRMAR"]) == "Si")
                    {
                        // The CODTIPOEGRESO column feeds the INSERT, while the lookup below
                        // filters on the row's CODCOBRADOR column.
                        nuCodCobrador = System.Convert.ToInt64(dtCobranza.Rows[i]["CODTIPOEGRESO"]);
                        nuCodMoneda = System.Convert.ToInt64(dtCobranza.Rows[i]["CODMONEDA"]);
                        strCotizacion1 = System.Convert.ToString(dtCobranza.Rows[i]["COTIZACION1"]);
                        // Converts grid text to an invariant decimal literal, for example
                        // "1.234,56" becomes "1234,56", then "1234.56". Text that will not parse
                        // throws and ends in rollback.
                        strCotizacion1 = strCotizacion1.Replace(".", "");
                        strCotizacion1 = strCotizacion1.Replace(",", ".");
                        strCotizacion1 = System.Decimal.Parse(strCotizacion1, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture);
                        strCotizacion2 = System.Convert.ToString(dtCobranza.Rows[i]["COTIZACION2"]);
                        strCotizacion2 = strCotizacion2.Replace(".", "");
                        strCotizacion2 = strCotizacion2.Replace(",", ".");
                        strCotizacion2 = System.Decimal.Parse(strCotizacion2, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture);
                        strTotalCobrado = System.Convert.ToString(dtCobranza.Rows[i]["TOTALCOBRADO"]);
                        strTotalCobrado = strTotalCobrado.Replace(".", "");
                        strTotalCobrado = strTotalCobrado.Replace(",", ".");
                        strTotalCobrado = System.Decimal.Parse(strTotalCobrado, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture);

                        // Records where this row's INSERT starts, so it can be cut off again if
                        // the lookup finds nothing.
                        int inicioFila = sql.Length;
                        // TIPOINGRESO is fixed at 1. FECINGRESO comes from the parameter, and
                        // FECGRA is the server time at execution.
                        sql = sql + "INSERT INTO CAJAINGRESOS" + "(CODINGRESO, TIPOINGRESO, CODTIPOEGRESO, CODUSUARIO, CODEMPRESA, " + "NUMCAJA, CODMONEDA, COTIZACION1, COTIZACION2, IMPORTE, FECINGRESO, FECGRA, OBSERVACION) " + "VALUES(" + nuCodigoIngreso + ", 1, " + nuCodCobrador + ", " + codUsuario + ", " + codEmpresa + ", " + numCaja + ", " + nuCodMoneda + ", " + strCotizacion1 + ", " + strCotizacion2 + ", " + strTotalCobrado + ", @fechaIngreso, GETDATE(), '" + strobservacion + "')\r\n";

                        sql1 = "";

                        // Uses the same date window as the reading methods and returns one row per
                        // collection and payment form for this collector and receipt currency.
                        sql1 = "SELECT MAX(CB.CODCOBRANZA) AS CODCOBRANZA, MAX(CB.MON_CODMONEDA) AS MON_CODMONEDA, MAX(CB.CODFORCOBRO) AS CODFORCOBRO, MAX(CB.MONEDARECIBO) " + "FROM CAJAFACTURASCREDITO CFC, COBRANZAS CB " + "WHERE CFC.CODCOBRANZA = CB.CODCOBRANZA AND CFC.MON_CODMONEDA = CB.MON_CODMONEDA " + "AND CFC.CODFORCOBRO = CB.CODFORCOBRO AND CFC.CODINGRESO IS NULL AND CB.CODCOBRADOR = @codCobrador" + " " + "AND CB.MONEDARECIBO = @codMoneda" + " " + "AND CB.FECHAPROCESO <= CAST(@fechaIngreso AS DATETIME)" + "AND CB.FECHAPROCESO >= CAST(@fechaIngreso60 AS DATETIME)" + "GROUP BY CB.CODCOBRANZA,CB.CODFORCOBRO";
                        cmd1.Parameters["@codCobrador"].Value = dtCobranza.Rows[i]["CODCOBRADOR"];
                        cmd1.Parameters["@codMoneda"].Value = dtCobranza.Rows[i]["CODMONEDA"];
                        try
                        {
                            cmd1.CommandText = sql1;
                            // The reader runs on the transaction's connection and must be closed
                            // before cmd1 runs another command, which the finally block below
                            // ensures.
                            dr = cmd1.ExecuteReader();

                            // A confirmed row whose lookup finds no pending collection drops its
                            // own INSERT from the batch; earlier rows keep theirs.
                            if (dr.HasRows != true)
                                sql = sql.Substring(0, inicioFila);

                            while (dr.Read())
                            {
                                // Stamps this CODINGRESO on all CAJAFACTURASCREDITO rows of the
                                // collection, since the filter is only by CODCOBRANZA.
                                sql = sql + "UPDATE CAJAFACTURASCREDITO SET CODINGRESO = " + nuCodigoIngreso + " WHERE CODCOBRANZA = " + dr["CODCOBRANZA"] + "  " + "\r\n";

                                // Only collections with CODFORCOBRO 2 also update their
                                // CHEQUERECIBIDO rows, which move to this cash desk.
                                if (System.Convert.ToInt32(dr["CODFORCOBRO"]) == 2)
                                    sql = sql + "UPDATE CHEQUERECIBIDO SET NUMCAJA = " + numCaja + " , CONFIRMADO = 1, FECHAVCTO = CONVERT(VARCHAR,FECHAVCTO,103)  WHERE CODCOBRANZA = " + dr["CODCOBRANZA"] + " " + "\r\n";
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // A failed lookup shows a message box, then fails the whole run, so
                            // nothing is committed without its collections.
                            Microsoft.VisualBasic.Interaction.MsgBox(ex.ToString(), Microsoft.VisualBasic.MsgBoxStyle.OkOnly, null);
                            throw;
                        }
                        finally
                        {
                            dr.Close();
                        }
                        // The code advances for each confirmed row, even one whose INSERT was cut
                        // off, so that value stays unused.
                        nuCodigoIngreso = nuCodigoIngreso + 1;
                    }
                }
                // With no confirmed rows, nothing is executed, but the empty transaction is still
                // committed and true is returned.
                if (sql != "")
                {
                    cmd1.CommandText = sql;
                    // All INSERT and UPDATE statements run as one batch inside the transaction, so
                    // they are committed or rolled back together.
                    cmd1.ExecuteNonQuery();
                }

                myTrans.Commit();
                _retorno = true;
            }
            catch (System.Exception ex)
            {
                try
                {
                    // If the rollback itself throws while the transaction still has a connection,
                    // false is returned at once; the finally block still closes the connection.
                    myTrans.Rollback("InsertarIngreso");
                }
                catch (System.Exception ex2)
                {
                    if (myTrans.Connection != null)
                    {
                        _retorno = false;
                        return _retorno;
                    }
                }
                _retorno = false;
            }
            finally
            {
                // Runs on every path, including the early return, so the connection is always
                // handed back through Cerrar.
                ser.Cerrar(ref cnn);
            }
            return _retorno;
        }
    }
}
