/*
 * Stores and reads payment-method types in the TIPOFORMACOBRO table of a SQL Server database, each
 * tied to a company. Insertar, Modificar and Eliminar each open their own connection through
 * BD.ABD and run inside a named ReadCommitted transaction. On any exception inside their try they
 * roll back and report failure, and they close the connection in finally. When the new value has
 * priority 1, Insertar and Modificar first run the Funcion helper's priority check and update.
 * Modificarpriori clears priority 1 for a whole company. The DsRecorrer methods and ComBoBoxModelo
 * fill and return DataSets from plain queries and let errors reach the caller.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using Microsoft.VisualBasic;

namespace SentFormaCobro
{
    public class formaCobro
    {
        /// <summary>
        /// Fields such as sql, cnn, myTrans and cmd are reassigned by every method that uses them,
        /// so after a call they hold only that call's objects.
        /// </summary>
        string sql;

        Funcion.Funcion max;
        SqlCommand cmd;
        DataSet ds;
        SqlDataReader dr;
        SqlDataAdapter da;
        SqlConnection cnn;
        SqlTransaction myTrans;

        /// <summary>
        /// Used only for the priority check and update in Insertar and Modificar, while max is used
        /// only for fechahora.
        /// </summary>
        Funcion.Funcion sentfuncion;

        string strFecha;
        System.Globalization.CultureInfo formato;
        DateTime fecha;
        DateTime b;

        /// <summary>
        /// Creates the two Funcion helpers and a Paraguay Spanish culture with user overrides
        /// enabled; no connection is opened here.
        /// </summary>
        public formaCobro()
        {
            max = new Funcion.Funcion();
            sentfuncion = new Funcion.Funcion();
            this.formato = new System.Globalization.CultureInfo("es-PY", true);
        }
        /************* INSERTAR REGISTRO *********************/
        public int Insertar(string NUMForCobro, string DESForCobro, string codplancuenta, string prioridad, int cobranzas, int caja, Int32 usugra, Int32 codempresa, string codtpset)
        {
            // Set to -1 when the row was committed and 0 when anything in the try failed, rather
            // than the boolean that Eliminar and Modificar return.
            int retorno;

            cnn = new SqlConnection();
            BD.ABD csabd = new BD.ABD();
            cnn = csabd.Abrir();
            SqlCommand mcomando = cnn.CreateCommand();

            long CodForCobro;

            // A null or empty account code becomes the "NULL" marker, which is later stored as
            // DBNull; unlike in Modificar, "0" is kept as it is.
            if (string.IsNullOrEmpty(codplancuenta))
                codplancuenta = "NULL";

            // A payment-type code of "0" means none and becomes DBNull in the same way.
            if(codtpset == "0")
                codtpset = "NULL";

            // Local time as the day-first text that the server reads; the INSERT uses GETDATE()
            // instead, so strFecha is not written here.
            strFecha = max.fechahora();

            // BeginTransaction runs before the try, so Abrir has to hand back an open connection;
            // the catch block rolls back using this name.
            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "TipoFormaCobroInsertar");

            mcomando.Connection = cnn;
            mcomando.Transaction = myTrans;

            //----- Inicio Bloque Try -----

            try
            {
                //VERIFICAR 
                //SI EXISTE LA PRIORIDAD EN LA COLUMNA

                if (Convert.ToDouble(prioridad) == 1)
                    if (sentfuncion.ExistePrioridad("TipoFormaCobro", "CODFORCOBRO", codempresa, "codempresa", "prioridad") == true)
                        sentfuncion.EstablerPrioridad("TipoFormaCobro", usugra, codempresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", mcomando);

                // The new code is the current maximum plus one, read on this transaction under a
                // lock held until it ends, so two inserts running together get two codes.
                mcomando.CommandText = "SELECT ISNULL(MAX(CODFORCOBRO), 0) + 1 FROM TIPOFORMACOBRO WITH (UPDLOCK, HOLDLOCK)";
                // With codes 1, 2 and 5 present this yields 6, and on an empty table ISNULL gives
                // 0 + 1 = 1.
                CodForCobro = Convert.ToInt64(mcomando.ExecuteScalar());

                sql = "";
                // Only numbers, meaning the new code and the int arguments, are joined into the
                // text; strings go in as parameters, and FECGRA comes from the server clock.
                sql = "INSERT INTO TIPOFORMACOBRO (CODFORCOBRO, NUMFORCOBRO, DESFORCOBRO,COBRANZAS,CAJA,CODUSUARIO, CODEMPRESA, PRIORIDAD, FECGRA, CODPLANCUENTA, CODTIPOPAGODE)  VALUES (" + CodForCobro + ", @numforcobro, @desforcobro, " + cobranzas + ", " + caja + ", " + usugra + "," + codempresa + ",@prioridad, GETDATE (), @codplancuenta, @codtpset)";
                mcomando.CommandText = sql;
                mcomando.Parameters.AddWithValue("@numforcobro", NUMForCobro ?? "");
                mcomando.Parameters.AddWithValue("@desforcobro", DESForCobro ?? "");
                mcomando.Parameters.AddWithValue("@prioridad", prioridad);
                // The "NULL" marker set above maps to DBNull, so the column receives a real NULL
                // rather than the text.
                mcomando.Parameters.AddWithValue("@codplancuenta", codplancuenta == "NULL" ? (object)DBNull.Value : codplancuenta);
                mcomando.Parameters.AddWithValue("@codtpset", codtpset == "NULL" ? (object)DBNull.Value : codtpset);
                mcomando.ExecuteNonQuery();

                // The commit covers the code read, the insert and any priority change made through
                // mcomando.
                myTrans.Commit();

                retorno = -1;
            }
            //----- Fin Blque Try ------------
            catch (Exception ex)
            {
                try
                {
                    // An error from Rollback itself is swallowed so the method still returns 0.
                    myTrans.Rollback("TipoFormaCobroInsertar");
                }
                catch (Exception)
                {
                }
                retorno = 0;
            }

            //----- Inicio Bloque Finally -----
            finally
            {
                //CERRAMOS LA CONEXION A LA BA DE DATOS.
                csabd.Cerrar(ref cnn);
            }
            //----- Fin Bloque Finally -----
            return retorno;

        }

        /******************* METODO ELIMINAR REGISTRO ******************/
        public Boolean Eliminar(string valor_de_la_clave_primaria)
        {
            // Deletes by code alone, with no company filter, in its own named transaction; true
            // means committed and false means the try failed.
            cnn = new SqlConnection();
            Boolean retorno;

            BD.ABD csabd = new BD.ABD();
            cnn = csabd.Abrir();
            SqlCommand mcomando = cnn.CreateCommand();

            strFecha = max.fechahora();

            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "FormaCobroEliminar");
            mcomando.Connection = cnn;
            mcomando.Transaction = myTrans;

            //----- Inicio Bloque Try -----
            try
            {
                sql = ""; sql = "DELETE FROM TIPOFORMACOBRO WHERE codforcobro = @codforcobro";
                mcomando.CommandText = sql;
                // The key is sent as trimmed text for the server to convert to the column type; a
                // null key throws in Trim inside the try, so the method returns false.
                mcomando.Parameters.AddWithValue("@codforcobro", valor_de_la_clave_primaria.Trim());
                // True is returned even when no row had that code, since the affected-row count is
                // not read.
                mcomando.ExecuteNonQuery();

                myTrans.Commit();

                retorno = true;
            }
            //----- Fin Blque Try ------------
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("FormaCobroEliminar");
                }
                catch (Exception)
                {
                }
                retorno = false;
            }

            //----- Inicio Bloque Finally -----
            finally
            {
                //CERRAMOS LA CONEXION A LA BA DE DATOS.
                csabd.Cerrar(ref cnn);
            }
            //----- Fin Bloque Finally -----
            return retorno;
        }
        /****************************** METODO MODIFICAR REGISTRO **********************/
        public Boolean Modificar(int codforcobro, int usugra, int codempresa, string numforcobro, string desforcobro, string codplancuenta, string prioridad, string cobranzas, string caja, string codtpset)
        {
            // Overwrites every editable column of the row with this code, including CODEMPRESA,
            // and stamps FECGRA with GETDATE().
            cnn = new SqlConnection();
            Boolean retorno;

            BD.ABD csabd = new BD.ABD();
            cnn = csabd.Abrir();
            SqlCommand mcomando = cnn.CreateCommand();


            strFecha = max.fechahora();

            myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "FormaCobroModificar");
            mcomando.Connection = cnn;
            mcomando.Transaction = myTrans;

            //----- Inicio Bloque Try -----
            try
            {
                //VERIFICAR 
                //SI EXISTE LA PRIORIDAD EN LA COLUMNA

                if (Convert.ToDouble(prioridad) == 1)
                    if (sentfuncion.ExistePrioridad("TipoFormaCobro", "CODFORCOBRO", codempresa, "codempresa", "prioridad") == true)
                        sentfuncion.EstablerPrioridad("TipoFormaCobro", usugra, codempresa, "CODUSUARIO", "FECGRA", "codempresa", "prioridad", mcomando);

                //Verificar si el plancuenta es 0, poner NULL
                if (codplancuenta == "0")
                    codplancuenta = "NULL";

                // Here "0", not empty, means no account or payment type. DsRecorrerDescripcion
                // reads NULL columns back as 0, so a loaded row saved unchanged keeps its NULLs.
                if (codtpset == "0")
                    codtpset = "NULL";

                sql = "";
                // The WHERE uses only the code, not the company, and the affected-row count is not
                // checked, so a missing code still returns true.
                sql = "UPDATE TIPOFORMACOBRO SET " +
                "NUMFORCOBRO = @numforcobro, DESFORCOBRO = @desforcobro" +
                ", CODUSUARIO= " + usugra + ", CODEMPRESA= " + codempresa +
                ", CODPLANCUENTA = @codplancuenta" +
                " , PRIORIDAD = @prioridad, COBRANZAS = @cobranzas, CAJA = @caja" +
                 ", FECGRA = GETDATE (), CODTIPOPAGODE = @codtpset" + 
                " WHERE CODFORCOBRO = " + codforcobro;

                mcomando.CommandText = sql;
                mcomando.Parameters.AddWithValue("@numforcobro", numforcobro ?? "");
                mcomando.Parameters.AddWithValue("@desforcobro", desforcobro ?? "");
                mcomando.Parameters.AddWithValue("@codplancuenta", codplancuenta == "NULL" ? (object)DBNull.Value : codplancuenta);
                mcomando.Parameters.AddWithValue("@prioridad", prioridad);
                // cobranzas and caja arrive as strings here, unlike the ints that Insertar takes,
                // and go in as text parameters for the server to convert.
                mcomando.Parameters.AddWithValue("@cobranzas", cobranzas);
                mcomando.Parameters.AddWithValue("@caja", caja);
                mcomando.Parameters.AddWithValue("@codtpset", codtpset == "NULL" ? (object)DBNull.Value : codtpset);
                mcomando.ExecuteNonQuery();

                myTrans.Commit();
                retorno = true;
            }
            //----- Fin Blque Try ------------
            catch (Exception ex)
            {
                try
                {
                    myTrans.Rollback("FormaCobroModificar");
                }
                catch (Exception)
                {
                }
                retorno = false;
            }

            //----- Inicio Bloque Finally -----
            finally
            {
                //CERRAMOS LA CONEXION A LA BA DE DATOS.
                csabd.Cerrar(ref cnn);
            }
            //----- Fin Bloque Finally -----
            return retorno;
        }

        /************* DATASET CARGAR COMBOBOX MODELO *********************/
        public DataSet ComBoBoxModelo()
        {
            // Loads all MODELO rows, not filtered by company, into one table; errors from Fill are
            // not caught here.
            cnn = new SqlConnection();
            BD.ABD mabd = new BD.ABD();
            //ABRIR LA CONEXION
            cnn = mabd.Abrir();

            //OBTENER LOS DATOS DE LA TABLA 
            da = new SqlDataAdapter();
            da = new SqlDataAdapter("SELECT CODMODELO, DESMODELO FROM MODELO", cnn);
            ds = new DataSet();
            da.Fill(ds);
            mabd.Cerrar(ref cnn);
            return ds;
        }

        /******* RECORRER FORMAS DE COBRO *******/
        public DataSet DsRecorrerCodigo(long cod_empresa)
        {
            cnn = new SqlConnection();
            BD.ABD csabd = new BD.ABD();
            //ABRIMOS LA CONEXIÓN CON LA BASE DE DATOS
            cnn = csabd.Abrir();

            //TOMAMOS LOS DATOS DE LA BASE DE DATOS
            da = new SqlDataAdapter();
            // Gives one column of codes for the company, in no set order since the query has no
            // ORDER BY; an unknown company gives an empty table.
            da = new SqlDataAdapter("SELECT CODFORCOBRO FROM TIPOFORMACOBRO WHERE CODEMPRESA = " + cod_empresa + "", cnn);
            ds = new DataSet();
            da.Fill(ds);
            csabd.Cerrar(ref cnn);
            return ds;
        }

        /******* CONSULTA SQL RECORRER DESCRIPCION DE FORMA DE COBRO *********/
        public DataSet DsRecorrerDescripcion(long codigo_de_busqueda, long codigo_empresa)
        {
            cnn = new SqlConnection();
            BD.ABD csabd = new BD.ABD();
            //ABRIMOS LA CONEXIÓN CON LA BASE DE DATOS
            cnn = csabd.Abrir();

            //TOMAMOS LOS DATOS DE LA BASE DE DATOS
            da = new SqlDataAdapter();
            // Returns the rows for that code and company, or an empty table. A NULL account
            // becomes 0, and its number and description come from the same company's plancuentas,
            // cast to varchar(40), trimmed, or '' when absent. A row with CODTIPOPAGODE NULL
            // yields CODPAGODE 0 and TIPOPAGODE 'No Asignado' through the LEFT JOIN.
            da = new SqlDataAdapter("SELECT T.CODFORCOBRO, rtrim(T.NUMFORCOBRO) as numforcobro, rtrim(T.DESFORCOBRO) as desforcobro, T.CODUSUARIO, T.CODEMPRESA, isnull(t.codplancuenta, 0) as codplancuenta, isnull(rtrim(cast((SELECT pla.numplancuenta FROM plancuentas pla where pla.codempresa = " + codigo_empresa + " and t.codplancuenta = pla.codplancuenta) as varchar(40))),'')  as NUMPLANCUENTA, isnull(rtrim(cast((SELECT pla.desplancuenta FROM plancuentas pla where pla.codempresa = " + codigo_empresa + " and t.codplancuenta = pla.codplancuenta) as varchar(40))),'')  as DESPLANCUENTA, T.PRIORIDAD, T.COBRANZAS, T.CAJA, T.FECGRA, ISNULL(T.CODTIPOPAGODE ,0) AS CODPAGODE, ISNULL(TD.DESTIPOPAGODE, 'No Asignado' ) AS TIPOPAGODE FROM TIPOFORMACOBRO T LEFT JOIN TIPOPAGODE TD ON TD.CODTIPOPAGODE = T.CODTIPOPAGODE " +
                   "  WHERE T.CODFORCOBRO = " + codigo_de_busqueda +
                   " AND T.CODEMPRESA = " + codigo_empresa + "", cnn);
            ds = new DataSet();
            da.Fill(ds);
            csabd.Cerrar(ref cnn);
            return ds;
        }
        /************* METODO PARA COLOCAR 0 ****************/
        // *** LA PRIORIDAD 
        public bool Modificarpriori(int cod_Usuario, int cod_empresa)
        {

            // Returns true whenever the UPDATE runs, even if no row had priority 1, and false on
            // any exception.
            cnn = new SqlConnection();
            Boolean retorno;

            BD.ABD csabd = new BD.ABD();
            cnn = csabd.Abrir();


            strFecha = max.fechahora();

            // Priority values are written into the statement as quoted text, so the column is
            // matched against '1' and set to '0'.
            string prioridad0, prioridad1;
            prioridad0 = "0";
            prioridad1 = "1";

            try
            {
                sql = "";
                // Clears every top-priority entry of the company in one statement with no
                // transaction, and stamps FECGRA with the local time as day-first text rather
                // than GETDATE().
                sql = "UPDATE TIPOFORMACOBRO SET CODUSUARIO = '" + cod_Usuario + "', FECGRA = '" + strFecha + "', PRIORIDAD = '" + prioridad0 + "' WHERE PRIORIDAD = '" + prioridad1 + "' AND CODEMPRESA = " + cod_empresa + " ";
                cmd = new SqlCommand(sql, cnn);
                // The command has no transaction, so the change takes effect as soon as the
                // statement completes.
                cmd.ExecuteNonQuery();
                retorno = true;
            }
            catch (Exception ex)
            {
                retorno = false;
            }
            finally
            {
                csabd.Cerrar(ref cnn);
            }

            return retorno;
        }
    }
}
