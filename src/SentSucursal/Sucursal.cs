/*
 * Inserts, updates, deletes and reads rows of the SUCURSAL table, getting each connection from
 * ABD.Abrir and handing it back to ABD.Cerrar before the method ends. Each write opens its own
 * connection and starts a named ReadCommitted transaction. It then runs one parameterized
 * statement, commits and returns true; on an exception it rolls back and returns false. The two
 * reads put their long arguments straight into the SQL text and fill a new DataSet. The instance
 * fields cnn, myTrans, sql, da and ds are reassigned on every call, so they only hold the objects
 * of the latest call.
 */
namespace SentSucursal
{
    using BD;
    using Microsoft.VisualBasic;
    using System;
    using System.Data;
    using System.Data.SqlClient;
    using System.Globalization;

    public class Sucursal
    {
        private SqlCommand cmd;
        private SqlConnection cnn;
        /// <summary>
        /// Holds the code chosen by the latest Insertar; it keeps that value after the method
        /// returns, even when the insert was rolled back.
        /// </summary>
        private long CodSucursal;
        private DataSet ds;
        private SqlDataAdapter da;
        private SqlDataReader dr;
        private CultureInfo formato;
        private Funcion.Funcion sentFuncion;
        private ABD ser;
        private string sql;
        private string strFecha;
        private SqlTransaction myTrans;

        public Sucursal()
        {
            this.ser = new ABD();
            this.sentFuncion = new Funcion.Funcion();
            this.formato = new CultureInfo("es-PY", true);
        }

        public bool Insertar(string numSucursal, string desSucursal, string Direccion, string codZona, 
            string Telefono, int codUsuario, string codEmpresa)
        {
            this.cnn = new SqlConnection();
            this.cnn = this.ser.Abrir();
            SqlCommand command = this.cnn.CreateCommand();
            // The name given here is passed again to Rollback in the catch block, so the rollback
            // targets this same transaction.
            this.myTrans = this.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarSucursal");
            command.Connection = this.cnn;
            command.Transaction = this.myTrans;
            try
            {
                // The next code is read on this transaction under a lock held until it ends, so
                // two concurrent inserts get two codes; a failure here rolls back and yields false.
                command.CommandText = "SELECT ISNULL(MAX(CODSUCURSAL), 0) + 1 FROM SUCURSAL WITH (UPDLOCK, HOLDLOCK)";
                // With existing codes 1, 2 and 7 this yields 8; on an empty table, ISNULL turns
                // the NULL maximum into 0, giving 1.
                this.CodSucursal = Convert.ToInt64(command.ExecuteScalar());
                this.sql = "";
                this.sql = "INSERT INTO SUCURSAL(CODSUCURSAL, CODUSUARIO, CODEMPRESA, NUMSUCURSAL, DESSUCURSAL,FECGRA, DIRECCION, TELEFONO, CODZONA) VALUES(" +
                    "@CODSUCURSAL, @CODUSUARIO, @CODEMPRESA, @NUMSUCURSAL, @DESSUCURSAL, GETDATE (), @DIRECCION, @TELEFONO, @CODZONA)";
                command.CommandText = this.sql;
                command.Parameters.AddWithValue("@CODSUCURSAL", this.CodSucursal);
                command.Parameters.AddWithValue("@CODUSUARIO", codUsuario);
                command.Parameters.AddWithValue("@CODEMPRESA", codEmpresa);
                // Null text becomes an empty string because a parameter whose value is null counts
                // as not supplied and would make the INSERT fail.
                command.Parameters.AddWithValue("@NUMSUCURSAL", numSucursal ?? "");
                command.Parameters.AddWithValue("@DESSUCURSAL", desSucursal ?? "");
                command.Parameters.AddWithValue("@DIRECCION", Direccion ?? "");
                command.Parameters.AddWithValue("@TELEFONO", Telefono ?? "");
                // Unlike the text fields, codZona is passed as given, so a null zone makes the
                // insert fail, roll back and return false.
                command.Parameters.AddWithValue("@CODZONA", codZona);
                command.ExecuteNonQuery();
                this.myTrans.Commit();
                // The finally block still runs after this return, so the connection is closed on
                // success too.
                return true;
            }
            catch (Exception)
            {
                try
                {
                    this.myTrans.Rollback("InsertarSucursal");
                }
                catch (Exception)
                {
                    // Whether Rollback fails or not, the method returns false, either here or at
                    // the final return below.
                    if (this.myTrans.Connection != null)
                    {
                        return false;
                    }
                }
            }
            finally
            {
                // Runs on every exit path, including the returns inside try and catch, so each
                // call gives back the connection it opened.
                this.ser.Cerrar(ref this.cnn);
            }
            return false;
        }

        public bool Eliminar(string valor_de_la_clave_primaria)
        {
            this.cnn = new SqlConnection();
            this.cnn = this.ser.Abrir();
            SqlCommand command = this.cnn.CreateCommand();
            this.myTrans = this.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarSucursal");
            command.Connection = this.cnn;
            command.Transaction = this.myTrans;
            try
            {
                this.sql = "";
                this.sql = "DELETE FROM SUCURSAL WHERE CODSUCURSAL = @CODSUCURSAL";
                command.CommandText = this.sql;
                // The trimmed text is sent as a string parameter. The row count from
                // ExecuteNonQuery is ignored, so a key that matches no row still commits and
                // returns true.
                command.Parameters.AddWithValue("@CODSUCURSAL", valor_de_la_clave_primaria.Trim());
                command.ExecuteNonQuery();
                this.myTrans.Commit();
                return true;
            }
            catch (Exception)
            {
                try
                {
                    this.myTrans.Rollback("EliminarSucursal");
                }
                catch (Exception)
                {
                    if (this.myTrans.Connection != null)
                    {
                        return false;
                    }
                }
            }
            finally
            {
                this.ser.Cerrar(ref this.cnn);
            }
            return false;
        }

        public bool Modificar(int codSucursal, string NumSucursal, string desSucursal, string Direccion, string codZona,
           string Telefono, int codUsuario, int codEmpresa)
        {
            this.cnn = new SqlConnection();
            this.cnn = this.ser.Abrir();
            SqlCommand objDML = this.cnn.CreateCommand();
            this.myTrans = this.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarSucursal");
            objDML.Connection = this.cnn;
            objDML.Transaction = this.myTrans;
            try
            {
                this.sql = "";
                // FECGRA is reset to the server time on every update. As with Eliminar, an UPDATE
                // that matches no CODSUCURSAL still counts as success.
                this.sql = "UPDATE SUCURSAL SET CODUSUARIO = @CODUSUARIO, NUMSUCURSAL = @NUMSUCURSAL, DESSUCURSAL = @DESSUCURSAL, FECGRA = GETDATE()" +
                        ", CODZONA = @CODZONA, DIRECCION = @DIRECCION, TELEFONO = @TELEFONO WHERE CODSUCURSAL = @CODSUCURSAL";
                objDML.CommandText = this.sql;
                objDML.Parameters.AddWithValue("@CODUSUARIO", codUsuario);
                objDML.Parameters.AddWithValue("@NUMSUCURSAL", NumSucursal ?? "");
                objDML.Parameters.AddWithValue("@DESSUCURSAL", desSucursal ?? "");
                // Here a null zone becomes an empty string, while Insertar passes codZona
                // unchanged.
                objDML.Parameters.AddWithValue("@CODZONA", codZona ?? "");
                objDML.Parameters.AddWithValue("@DIRECCION", Direccion ?? "");
                objDML.Parameters.AddWithValue("@TELEFONO", Telefono ?? "");
                objDML.Parameters.AddWithValue("@CODSUCURSAL", codSucursal);
                objDML.ExecuteNonQuery();
                this.myTrans.Commit();
                return true;
            }
            catch (Exception)
            {
                try
                {
                    this.myTrans.Rollback("ModificarSucursal");
                }
                catch (Exception)
                {
                    if (this.myTrans.Connection != null)
                    {
                        return false;
                    }
                }
            }
            finally
            {
                // Closes the connection after commit, after rollback, and after a failed rollback
                // alike.
                this.ser.Cerrar(ref this.cnn);
            }
            return false;
        }

        public DataSet DsRecorrerCodigo(long cod_empresa)
        {
            this.cnn = new SqlConnection();
            this.cnn = this.ser.Abrir();
            this.da = new SqlDataAdapter();
            this.sql = "";
            // The company code is a long joined into the SQL text, so the result is one table
            // holding only the CODSUCURSAL values of that company.
            this.da = new SqlDataAdapter("SELECT CODSUCURSAL FROM SUCURSAL WHERE CODEMPRESA = " + cod_empresa, this.cnn);
            this.ds = new DataSet();
            // Fill opens and closes a closed connection by itself, but here the connection comes
            // already open, so it stays open until Cerrar, which also runs when Fill throws.
            try { this.da.Fill(this.ds); }
            finally { this.ser.Cerrar(ref this.cnn); }
            return this.ds;
        }

        public DataSet DsRecorrerDescripcion(long codigo_de_busqueda, long codigo_empresa)
        {
            this.cnn = new SqlConnection();
            this.cnn = this.ser.Abrir();
            this.da = new SqlDataAdapter();
            this.sql = "";
            // The LEFT OUTER JOIN keeps branches with no zone or an unmatched zone, and ISNULL
            // turns their zone columns into 0 and empty strings; for example, a branch with
            // CODZONA NULL comes back with CODZONA 0 and NUMZONA ''. A code not found for that
            // company gives an empty table, not null.
            this.sql = "SELECT ISNULL(S.CODZONA, 0) AS CODZONA, ISNULL(RTRIM(Z.NUMZONA), '') AS NUMZONA, ISNULL(RTRIM(Z.DESZONA), '') AS DESZONA, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, " +
                       "RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, S.CODSUCURSAL, RTRIM(S.DIRECCION) AS DIRECCION, RTRIM(S.TELEFONO) AS TELEFONO FROM SUCURSAL S LEFT OUTER JOIN ZONA Z " +
                       "ON S.CODZONA = Z.CODZONA WHERE S.CODSUCURSAL = " + codigo_de_busqueda + " AND S.CODEMPRESA = " + codigo_empresa;
            this.da = new SqlDataAdapter(this.sql, this.cnn);
            this.ds = new DataSet();
            // As in DsRecorrerCodigo, Cerrar runs even when Fill throws, and the exception still
            // reaches the caller.
            try { this.da.Fill(this.ds); }
            finally { this.ser.Cerrar(ref this.cnn); }
            return this.ds;
        }
    }
}
