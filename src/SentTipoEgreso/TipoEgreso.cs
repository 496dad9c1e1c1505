/*
 * Reads and writes expense-type rows (table TIPOEGRESO) for a company in SQL Server. Insertar,
 * Modificar and Eliminar each open a connection through ABD and run their statements on one named
 * ReadCommitted transaction. They commit, close the connection in finally, and report success as a
 * bool instead of throwing. Insertar and Modificar may first clear the company's current preferred
 * row through Funcion helpers, passing their own command so that change joins the same
 * transaction. The two DsRecorrer methods each fill and return a new DataSet. The connection,
 * transaction, adapter, DataSet and SQL fields are replaced on every call, so they only describe
 * the most recent call.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using BD;
using Funcion;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace SentTipoEgreso
{
	public class TipoEgreso
	{

		private string sql;
		private ABD ser;
		private Funcion.Funcion sentFuncion;
		private SqlCommand cmd;
		private DataSet ds;
		private SqlDataReader dr;
		private SqlDataAdapter da;
		private SqlConnection cnn;
		private SqlTransaction myTrans;
		/// <summary>
		/// Key that Insertar generates; it stays set after the call returns.
		/// </summary>
		private long CodTipoEgreso;

		public TipoEgreso()
		{
			ser = new ABD();
			sentFuncion = new Funcion.Funcion();
		}
		public bool Insertar(string NumTipoEgreso, string DesTipoEgreso, string codPlanCuenta, string prioridad, long CodigoUsuario, long CodigoEmpresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			bool Insertar = false;
			SqlCommand cmdAux = cnn.CreateCommand();

			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarTipoEgreso");
			cmdAux.Connection = cnn;
			cmdAux.Transaction = myTrans;

			try {
				// The new key is one above the value Maximo returns, so a maximum of 41 gives 42;
				// the check below turns a sum of 0 into 1.
				CodTipoEgreso = Convert.ToInt64(sentFuncion.Maximo("CODTIPOEGRESO", "TIPOEGRESO") + 1);
				if (CodTipoEgreso == 0)
					CodTipoEgreso = 1;
				// Conversion.Val reads only the leading number, so empty, non-numeric or "0" text
				// all become the "NULL" marker, which is sent to the database as a null.
				if (Conversion.Val(codPlanCuenta) == 0)
					codPlanCuenta = "NULL";

				if (Conversions.ToDouble(prioridad) == 1)
				{
					// Marking this type preferred first clears the existing preferred one of the
					// company, on this transaction, so it is undone if the insert below rolls back.
					if (sentFuncion.ExistePrioridad("TIPOEGRESO", "CODTIPOEGRESO", Convert.ToInt32(CodigoEmpresa), "codempresa", "prioridad") == true)
					{
						sentFuncion.EstablerPrioridad("TIPOEGRESO", Convert.ToInt32(CodigoUsuario), Convert.ToInt32(CodigoEmpresa), "CODUSUARIO", "FECGRA", "codempresa", "prioridad", cmdAux);
					}
				}

				sql = "";
				// Key, user and company are written into the text as numbers, and the rest go in
				// as parameters; FECGRA takes the server's clock.
				sql = "INSERT INTO TIPOEGRESO (CODTIPOEGRESO, NUMTIPOEGRESO,DESTIPOEGRESO, CODPLANCUENTA, PRIORIDAD, CODUSUARIO,CODEMPRESA, FECGRA) VALUES ( " + CodTipoEgreso + " , @NumTipoEgreso , @DesTipoEgreso , @CodPlanCuenta , @Prioridad , " + CodigoUsuario + "," + CodigoEmpresa + ", GETDATE())";
				cmdAux.CommandText = sql;
				cmdAux.Parameters.AddWithValue("@NumTipoEgreso", (object)NumTipoEgreso ?? DBNull.Value);
				cmdAux.Parameters.AddWithValue("@DesTipoEgreso", (object)DesTipoEgreso ?? DBNull.Value);
				cmdAux.Parameters.AddWithValue("@CodPlanCuenta", codPlanCuenta == "NULL" ? (object)DBNull.Value : codPlanCuenta);
				cmdAux.Parameters.AddWithValue("@Prioridad", (object)prioridad ?? DBNull.Value);
				cmdAux.ExecuteNonQuery();
				myTrans.Commit();
				Insertar = true;

			} catch (Exception excep) {
				// The error is shown before the rollback, and the caller only sees false.
				Interaction.MsgBox(excep.Message, MsgBoxStyle.OkOnly, null);

				try {
					// Rolls back by the name given to BeginTransaction. If this throws while the
					// connection is still set, the method returns false at once, and finally still
					// closes the connection.
					myTrans.Rollback("InsertarTipoEgreso");
				} catch (Exception exSQL) {
					if (myTrans.Connection != null) {
						Insertar = false;
						return Insertar;
					}
				}
				Insertar = false;


			} finally {
				ser.Cerrar(ref cnn);
			}

			return Insertar;

		}
		public bool Eliminar(long CODTIPOEGRESO)
		{
			bool Eliminar = false;
			SqlCommand cmdAux = new SqlCommand();

			cnn = new SqlConnection();
			cnn = ser.Abrir();

			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarTipoEgreso");
			cmdAux.Connection = cnn;
			cmdAux.Transaction = myTrans;

			try {
				sql = "";
				// Matches by generated key only, with no company filter. The affected-row count is
				// ignored, so a key that matches nothing still returns true.
				sql = "DELETE FROM TIPOEGRESO WHERE CODTIPOEGRESO = " + CODTIPOEGRESO + " ";
				cmdAux.CommandText = sql;
				cmdAux.ExecuteNonQuery();
				myTrans.Commit();
				Eliminar = true;

			} catch (Exception excep) {
				try {
					myTrans.Rollback("EliminarTipoEgreso");
				} catch (Exception exSQL) {
					if (myTrans.Connection != null) {
						Eliminar = false;
						return Eliminar;

					}
				}
				// Reached only if the rollback succeeded or the connection was already gone, so a
				// failed rollback skips the message.
				Interaction.MsgBox(excep.Message, MsgBoxStyle.OkOnly, null);
				Eliminar = false;


			} finally {
				ser.Cerrar(ref cnn);
			}
			return Eliminar;

		}
		/// <summary>
		/// CodigoEmpresa comes before CodigoUsuario here, the reverse of Insertar. The user code is
		/// only passed to EstablerPrioridad; the UPDATE does not write it.
		/// </summary>
		public bool Modificar(string NumTipoEgreso, string DesTipoEgreso, string codPlanCuenta, string prioridad, long CodigoEmpresa, long CodigoUsuario)
		{
			bool Modificar = false;
			SqlCommand cmdAux = new SqlCommand();

			cnn = new SqlConnection();
			cnn = ser.Abrir();

			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarTipoEgreso");
			cmdAux.Connection = cnn;
			cmdAux.Transaction = myTrans;

			try {
				if (Conversion.Val(codPlanCuenta) == 0)
					codPlanCuenta = "NULL";
				// Same ordering as in Insertar: the previous preferred type is cleared before the
				// update, on its transaction.
				if (Conversions.ToDouble(prioridad) == 1)
				{
					if (sentFuncion.ExistePrioridad("TIPOEGRESO", "CODTIPOEGRESO", Convert.ToInt32(CodigoEmpresa), "codempresa", "prioridad") == true)
					{
						sentFuncion.EstablerPrioridad("TIPOEGRESO", Convert.ToInt32(CodigoUsuario), Convert.ToInt32(CodigoEmpresa), "CODUSUARIO", "FECGRA", "codempresa", "prioridad", cmdAux);
					}
				}

				sql = "";
				// Rows are matched by the type number within the given company, not by its
				// generated key.
				sql = "UPDATE TIPOEGRESO SET   DESTIPOEGRESO = @DesTipoEgreso, CODPLANCUENTA = @CodPlanCuenta, PRIORIDAD = @Prioridad, FECGRA = GETDATE ()  WHERE NumTIPOEGRESO = @NumTipoEgreso AND CODEMPRESA = @CodEmpresa ";
				cmdAux.CommandText = sql;
				cmdAux.Parameters.AddWithValue("@DesTipoEgreso", (object)DesTipoEgreso ?? DBNull.Value);
				cmdAux.Parameters.AddWithValue("@CodPlanCuenta", codPlanCuenta == "NULL" ? (object)DBNull.Value : codPlanCuenta);
				cmdAux.Parameters.AddWithValue("@Prioridad", (object)prioridad ?? DBNull.Value);
				cmdAux.Parameters.AddWithValue("@NumTipoEgreso", (object)NumTipoEgreso ?? DBNull.Value);
				cmdAux.Parameters.AddWithValue("@CodEmpresa", CodigoEmpresa);
				cmdAux.ExecuteNonQuery();
				myTrans.Commit();
				Modificar = true;

			} catch (Exception excep) {
				try {
					myTrans.Rollback("ModificarTipoEgreso");
				} catch (Exception exSQL) {
					if (myTrans.Connection != null) {
						Modificar = false;
						return Modificar;

					}
				}
				// Unlike the other writers, a failure here shows no message.
				Modificar = false;


			} finally {
				ser.Cerrar(ref cnn);
			}
			return Modificar;

		}
		public DataSet DsRecorrerCodigo(long Codigo_De_Empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();

			sql = "";
			// Codes of the company's types in ascending order; the connection is closed once the
			// fill is done.
			sql = "SELECT CODTIPOEGRESO FROM TIPOEGRESO WHERE CODEMPRESA = " + Codigo_De_Empresa + " ORDER BY CODTIPOEGRESO";
			da = new SqlDataAdapter(sql, cnn);

			ds = new DataSet();
			da.Fill(ds);

			ser.Cerrar(ref cnn);
			return ds;
		}
		public DataSet DsRecorrerDescripcion(long CodigoTipoEgreso, long CODEMPRESA)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();

			sql = "";
			// Trims the text columns and turns a null account into 0. It takes the account number
			// and description from the same company's PLANCUENTAS, each cast to varchar(40), and
			// returns an empty string when no account matches. The result table is empty when no
			// row has this key.
			sql = "SELECT RTRIM(T.NUMTIPOEGRESO) AS NUMTIPOEGRESO, RTRIM(T.DESTIPOEGRESO) AS DESTIPOEGRESO, ISNULL(T.CODPLANCUENTA, 0) AS CODPLANCUENTA, ISNULL(RTRIM(CAST((SELECT PLA.NUMPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " + CODEMPRESA + " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS NUMPLANCUENTA, ISNULL(RTRIM(CAST((SELECT PLA.DESPLANCUENTA FROM PLANCUENTAS PLA WHERE PLA.CODEMPRESA = " + CODEMPRESA + " AND T.CODPLANCUENTA = PLA.CODPLANCUENTA) AS VARCHAR(40))),'')  AS DESPLANCUENTA, RTRIM (T.PRIORIDAD) AS PRIORIDAD FROM TIPOEGRESO T WHERE  T.CODTIPOEGRESO = " + CodigoTipoEgreso + " ";
			da = new SqlDataAdapter(sql, cnn);

			ds = new DataSet();
			da.Fill(ds);

			ser.Cerrar(ref cnn);
			return ds;
		}

	}
}
