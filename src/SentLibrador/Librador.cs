/*
 * Reads and writes rows of the LIBRADOR table in SQL Server, using a connection that ABD opens
 * with Abrir and closes with Cerrar. Insertar gets a new code from Funcion.MaximoMas1 and adds a
 * row. Modificar rewrites a row by its code and Eliminar deletes one. Both writers put the current
 * time from fechahora in FECGRA and store a null or empty phone as a database null.
 * DsRecorrerCodigo lists a company's codes, and DsRecorrerDescripcion loads one row for a code and
 * company. Connections, commands and results are kept in instance fields that each method assigns
 * again.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BD;
using Funcion;
using System.Globalization;

namespace SentLibrador
{
    public class Librador
    {
        string sql;
        ABD ser;

        Funcion.Funcion max;

        SqlCommand cmd;
        DataSet ds;
        SqlDataReader dr;
        SqlDataAdapter da;

        SqlConnection cnn;

        string strFecha;

        CultureInfo formato;
        DateTime fecha;
        DateTime b;

        public Librador()
        {
            ser = new ABD();
            max = new Funcion.Funcion();
            formato = new CultureInfo("es-PY", true);

        }

        public int Insertar(Int32 codLibrador, Int32 codUsuario, string codEmpresa, string numLibrador, string desLibrador, string Telefono)
        {
            cnn = new SqlConnection();
            cnn = ser.Abrir();


            // The codLibrador argument is overwritten here, so the caller's value has no effect.
            // The code comes from MaximoMas1 on CODLIBRADOR of LIBRADOR, read over the open
            // connection, and a result of 0 becomes 1.
            codLibrador = Convert.ToInt32(max.MaximoMas1("CODLIBRADOR", "LIBRADOR", cnn));
            if (codLibrador == 0) codLibrador = 1;

            String  Tel;
            // An empty or null phone becomes the marker "NULL", which the parameter below turns
            // into a database null, so the lookup's ISNULL reads it back as an empty phone.
            if (string.IsNullOrEmpty(Telefono)) Tel = "NULL";
            else Tel = Telefono;


            // FECGRA receives the current time as the day-first text that the server reads,
            // whatever the thread's culture.
            strFecha = max.fechahora();

            // There is no catch. A failing insert passes its exception to the caller once finally
            // has closed the connection, so a code is returned only after ExecuteNonQuery
            // completes.
            try
            {
                sql = "";
                sql = "INSERT INTO LIBRADOR(CODLIBRADOR, CODUSUARIO, CODEMPRESA, NUMLIBRADOR, DESLIBRADOR, FECGRA, TELEFONO) VALUES(@codLibrador, @codUsuario, @codEmpresa, @numLibrador, @desLibrador, @fecgra, @telefono)";
                cmd = new SqlCommand(sql, cnn);
                // The integer codes are passed as strings, so these parameters are sent as text
                // rather than as integers.
                cmd.Parameters.AddWithValue("@codLibrador", Convert.ToString(codLibrador));
                cmd.Parameters.AddWithValue("@codUsuario", Convert.ToString(codUsuario));
                // Null text arguments become empty strings rather than database nulls, unlike the
                // phone.
                cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa ?? "");
                cmd.Parameters.AddWithValue("@numLibrador", numLibrador ?? "");
                cmd.Parameters.AddWithValue("@desLibrador", desLibrador ?? "");
                cmd.Parameters.AddWithValue("@fecgra", strFecha);
                cmd.Parameters.AddWithValue("@telefono", Tel == "NULL" ? (object)DBNull.Value : Tel);
                cmd.ExecuteNonQuery();
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            return codLibrador;


        }

        public bool Eliminar(string valor_de_la_clave_primaria)
        {

            cnn = ser.Abrir();
            sql = "";



            try
            {
                sql = "DELETE FROM LIBRADOR WHERE CODLIBRADOR = @codLibrador";
                cmd = new SqlCommand(sql, cnn);
                // The key is trimmed, so " 12 " matches code 12. A null key throws inside the try
                // and so makes the method return false.
                cmd.Parameters.AddWithValue("@codLibrador", valor_de_la_clave_primaria.Trim());
                // The affected row count is ignored, so a code with no row still returns true.
                // Only an exception gives false.
                cmd.ExecuteNonQuery();

            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }

            return true;

        }

        /// <summary>
        /// The user, number, description, date and phone are updated. No company filter is
        /// applied, so the code alone picks the row.
        /// </summary>
        public bool Modificar(int codLibrador, int codUsuario, string numLibrador, string desLibrador, string telefono)
        {
            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();


            strFecha = max.fechahora();

            String Telf;
            // Uses the same "NULL" marker rule as Insertar, so an edited drawer with no phone
            // matches a newly added one.
            if (string.IsNullOrEmpty(telefono)) Telf = "NULL";
            else Telf = telefono;

            try
            {
                sql = "";
                sql = "UPDATE LIBRADOR SET CODUSUARIO = @codUsuario, NUMLIBRADOR = @numLibrador, DESLIBRADOR = @desLibrador, FECGRA = @fecgra, TELEFONO  = @telefono  WHERE CODLIBRADOR = @codLibrador";
                cmd = new SqlCommand(sql, cnn);
                cmd.Parameters.AddWithValue("@codUsuario", Convert.ToString(codUsuario));
                cmd.Parameters.AddWithValue("@numLibrador", numLibrador ?? "");
                cmd.Parameters.AddWithValue("@desLibrador", desLibrador ?? "");
                cmd.Parameters.AddWithValue("@fecgra", strFecha);
                cmd.Parameters.AddWithValue("@telefono", Telf == "NULL" ? (object)DBNull.Value : Telf);
                cmd.Parameters.AddWithValue("@codLibrador", Convert.ToString(codLibrador));
                // As in Eliminar, a code that matches no row still counts as success, because only
                // an exception returns false.
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                return false;
            }
            finally
            {
                ser.Cerrar(ref cnn);
            }
            return true;

        }

        public DataSet DsRecorrerCodigo(Int64 cod_empresa)
        {
            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();
            da = new SqlDataAdapter();
            // The company number is written straight into the query text. For cod_empresa 7 the
            // query ends in WHERE CODEMPRESA = 7. The filled DataSet holds one table with one
            // CODLIBRADOR column.
            da = new SqlDataAdapter("SELECT CODLIBRADOR FROM LIBRADOR WHERE CODEMPRESA = " + Convert.ToString(cod_empresa) + "", cnn);
            ds = new DataSet();
            da.Fill(ds);
            ser.Cerrar(ref cnn);
            return (ds);
        }

        public DataSet DsRecorrerDescripcion(Int64 codigo_de_busqueda, Int64 cod_empresa)
        {

            cnn = new System.Data.SqlClient.SqlConnection();
            cnn = ser.Abrir();
            sql = "";

            // Both numbers go into the text. For code 15 of company 2 the query ends in WHERE
            // L.CODLIBRADOR = 15 AND L.CODEMPRESA = 2, so a code that belongs to another company
            // gives an empty table. RTRIM strips trailing spaces from the returned text.
            sql = "SELECT L.CODLIBRADOR, RTRIM(L.DESLIBRADOR) AS DESLIBRADOR, RTRIM(L.NUMLIBRADOR) AS NUMLIBRADOR, ISNULL(RTRIM(L.TELEFONO),'')AS TELEFONO FROM LIBRADOR L WHERE L.CODLIBRADOR = " + Convert.ToString(codigo_de_busqueda) + " AND L.CODEMPRESA = " + Convert.ToString(cod_empresa) + "";

            da = new SqlDataAdapter();
            da = new SqlDataAdapter(sql, cnn);
            ds = new DataSet();

            da.Fill(ds);
            ser.Cerrar(ref cnn);
            return (ds);
        }

    }
}
