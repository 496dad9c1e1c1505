/*
 * Reads and maintains rows of the NUMERORECIBO table, which hold a receipt-number range (RANGO1 to
 * RANGO2) and the last number used (ULTIMO) per company, branch, collector and voucher type. It
 * also looks up voucher types in TIPOCOMPROBANTE. Every public method gets a connection from
 * ser.Abrir(), builds its SQL, runs it, and closes the connection before returning. The insert,
 * delete and update methods run a single statement inside a named ReadCommitted transaction and
 * report success as a bool instead of throwing. The connection, adapter, reader, transaction and
 * SQL text live in instance fields that each call reassigns, so calls on one instance share that
 * state.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using Microsoft.VisualBasic;
using BD;

namespace SentDetNumeroRecibo
{
	public class DetNumeroRecibo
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
		private string strFecha;
		private System.Globalization.CultureInfo formato;
		private DateTime fecha;
		private DateTime b;
		public DetNumeroRecibo()
		{
			ser = new ABD();
			sentFuncion = new Funcion.Funcion();
			formato = new System.Globalization.CultureInfo("es-PY", true);
		}
		/// <summary>
		/// Returns the trimmed code and description of each voucher type in the given company whose
		/// NUMTIPOCOMPRO equals the search text. A null search text is sent as DBNull, and an
		/// equality test against NULL in SQL matches no rows, so the DataSet comes back empty.
		/// </summary>
		public DataSet DsRecorrerDescripcion(string codigo_de_busqueda, int codigo_empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();
			sql = "";
			sql = "SELECT RTRIM(CODCOMPROBANTE) AS CODCOMPROBANTE, rtrim(DESCOMPROBANTE) as DESCOMPROBANTE " + " FROM TIPOCOMPROBANTE " + " WHERE NUMTIPOCOMPRO = @numtipocompro AND CODEMPRESA = " + Convert.ToString(codigo_empresa);
			da = new SqlDataAdapter(sql, cnn);
			da.SelectCommand.Parameters.AddWithValue("@numtipocompro", (object)codigo_de_busqueda ?? DBNull.Value);
			ds = new DataSet();
			da.Fill(ds);
			ser.Cerrar(ref cnn);
			return ds;
		}
		/// <summary>
		/// Adds one range row and stamps FECGRA with the text from sentFuncion.fechahora(). Returns
		/// true only after the commit succeeds and false after any exception.
		/// </summary>
		public bool Insertar(long Codigo_Empresa, long Codigo_Sucursal, string Codigo_cob, long Codigo_Comprobante, long Rango1, long Rango2, long ultimonumero, long Codigo_Usuario)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			bool funcionRetorno;
			SqlCommand command = cnn.CreateCommand();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarDetMon");
			command.Connection = cnn;
			command.Transaction = myTrans;
			try
			{
				sql = "";
				// Only the collector code travels as a parameter, and a null collector becomes
				// DBNull. The branch is written as a quoted literal, while the other numbers are
				// written bare.
				sql = "INSERT INTO NUMERORECIBO(CODCOBRADOR,CODEMPRESA,CODUSUARIO,CODSUCURSAL,CODCOMPROBANTE, RANGO1, RANGO2, ULTIMO,FECGRA) " + "VALUES ( @codcobrador, " + Convert.ToString(Codigo_Empresa) + ", " + Convert.ToString(Codigo_Usuario) + ", '" + Convert.ToString(Codigo_Sucursal) + "', " + Convert.ToString(Codigo_Comprobante) + " ," + Convert.ToString(Rango1) + ", " + Convert.ToString(Rango2) + "," + Convert.ToString(ultimonumero) + ",'" + sentFuncion.fechahora() + "'" + ")";
				command.CommandText = sql;
				command.Parameters.AddWithValue("@codcobrador", (object)Codigo_cob ?? DBNull.Value);
				command.ExecuteNonQuery();
				myTrans.Commit();
				funcionRetorno = true;
			}
			catch (Exception ex)
			{
				// The rollback names the transaction. If the rollback itself throws a SqlException
				// while the transaction still has a connection, the method returns false at once;
				// the finally block still closes the connection.
				try
				{
					myTrans.Rollback("InsertarDetMon");
				}
				catch (SqlException ex2)
				{
					if (myTrans.Connection != null)
					{
						funcionRetorno = false;
						return funcionRetorno;
					}
				}
				funcionRetorno = false;
			}
			finally
			{
				cnn.Close();
			}
			return funcionRetorno;
		}
		/// <summary>
		/// Counts matching rows in SQL, and the CASE turns the count into the text 'True' or
		/// 'False'. For example, a count of 3 gives 'True' and a count of 0 gives 'False'. The
		/// method also replaces ser with a new ABD before opening the connection.
		/// </summary>
		public bool ExisteDetRec(long Codigo_cob, long Codigo_Empresa, long Codigo_Comprobante)
		{
			bool funcionRetorno = false;
			ser = new ABD();
			cnn = ser.Abrir();
			sql = "";
			sql = "select case when (SELECT count(*) as cantidad FROM NUMERORECIBO where codempresa = " + Convert.ToString(Codigo_Empresa) + " and CODCOBRADOR = " + Convert.ToString(Codigo_cob) + " and CODCOMPROBANTE = " + Convert.ToString(Codigo_Comprobante) + ") <= 0  then 'False'" + " when (SELECT count(*) as cantidad FROM NUMERORECIBO where codempresa = " + Convert.ToString(Codigo_Empresa) + " and CODCOBRADOR = " + Convert.ToString(Codigo_cob) + " and CODCOMPROBANTE = " + Convert.ToString(Codigo_Comprobante) + ") > 0  then 'True'" + " end as Existe ";
			cmd = new SqlCommand(sql, cnn);
			dr = cmd.ExecuteReader();
			try
			{
				dr.Read();
				// dr["Existe"] is an object, so the check passes only when it holds exactly the
				// string "True". Any exception while reading is swallowed, and the result stays
				// false.
				if (!"True".Equals(dr["Existe"]))
				{
					funcionRetorno = false;
					// Returning here still runs the finally block, which closes both the reader
					// and the connection.
					return funcionRetorno;
				}
				funcionRetorno = true;
			}
			catch (Exception ex)
			{
			}
			finally
			{
				dr.Close();
				cnn.Close();
			}
			return funcionRetorno;
		}
		/// <summary>
		/// Deletes every row that matches the company, branch, voucher type and collector. The
		/// affected-row count is not checked, so the method returns true even when nothing matched.
		/// </summary>
		public bool Eliminar(long Codigo_Empresa, long Codigo_Sucursal, string Codigo_cob, long Codigo_Comprobante)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			bool funcionRetorno;
			SqlCommand command = cnn.CreateCommand();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "EliminarDetMon");
			command.Connection = cnn;
			command.Transaction = myTrans;
			try
			{
				sql = "";
				sql = "DELETE FROM NUMERORECIBO " + " WHERE CODCOMPROBANTE = " + Convert.ToString(Codigo_Comprobante) + " AND CODEMPRESA = " + Convert.ToString(Codigo_Empresa) + " AND CODSUCURSAL = " + Convert.ToString(Codigo_Sucursal) + " AND CODCOBRADOR = @codcobrador";
				command.CommandText = sql;
				command.Parameters.AddWithValue("@codcobrador", (object)Codigo_cob ?? DBNull.Value);
				command.ExecuteNonQuery();
				myTrans.Commit();
				funcionRetorno = true;
			}
			catch (Exception ex)
			{
				try
				{
					myTrans.Rollback("EliminarDetMon");
				}
				catch (SqlException ex2)
				{
					if (myTrans.Connection != null)
					{
						funcionRetorno = false;
						return funcionRetorno;
					}
				}
				funcionRetorno = false;
			}
			finally
			{
				cnn.Close();
			}
			return funcionRetorno;
		}
		/// <summary>
		/// Rewrites the range and last number and refreshes FECGRA. The collector and branch are
		/// compared as quoted text, and no parameters are used. As with Eliminar, the method
		/// returns true even when zero rows match.
		/// </summary>
		public bool Modificar(long Codigo_Empresa, long Codigo_cob, long Codigo_Comprobante, long Rango1, long Rango2, long ultimonumero, long Codigo_Usuario, long codigo_sucursal)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			bool funcionRetorno;
			SqlCommand command = cnn.CreateCommand();
			myTrans = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "ModificarMoneda");
			command.Connection = cnn;
			command.Transaction = myTrans;
			try
			{
				sql = "";
				sql = "UPDATE NUMERORECIBO" + " SET FECGRA = '" + sentFuncion.fechahora() + "', RANGO1 = " + Convert.ToString(Rango1) + ", RANGO2 = " + Convert.ToString(Rango2) + ", ULTIMO = " + Convert.ToString(ultimonumero) + " WHERE CODCOBRADOR = '" + Convert.ToString(Codigo_cob) + "' AND CODSUCURSAL = '" + Convert.ToString(codigo_sucursal) + " ' AND CODEMPRESA = " + Convert.ToString(Codigo_Empresa) + " AND CODCOMPROBANTE = " + Convert.ToString(Codigo_Comprobante) + "";
				command.CommandText = sql;
				command.ExecuteNonQuery();
				myTrans.Commit();
				funcionRetorno = true;
			}
			catch (Exception ex)
			{
				try
				{
					myTrans.Rollback("ModificarMoneda");
				}
				catch (SqlException ex2)
				{
					if (myTrans.Connection != null)
					{
						funcionRetorno = false;
						return funcionRetorno;
					}
				}
				funcionRetorno = false;
			}
			finally
			{
				cnn.Close();
			}
			return funcionRetorno;
		}
		/// <summary>
		/// Joins NUMERORECIBO to TIPOCOMPROBANTE and COBRADOR through WHERE conditions, so only
		/// rows whose collector exists in COBRADOR are returned.
		/// </summary>
		public DataSet CargarDetNumeroRecibo(long Codigo_empresa, long Codigo_cob)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			da = new SqlDataAdapter();
			sql = "";
			sql = "SELECT NR.CODCOMPROBANTE AS CODCOMPROBANTE, RTRIM(T.NUMTIPOCOMPRO) AS NUMTIPOCOMPRO, RTRIM(T.DESCOMPROBANTE) AS DESCOMPROBANTE, NR.RANGO1 AS RANGO1, NR.RANGO2 AS RANGO2, NR.ULTIMO AS ULTIMO, NR.CODSUCURSAL AS CODSUCURSAL, NR.CODCOBRADOR " + " FROM NUMERORECIBO NR, TIPOCOMPROBANTE T, COBRADOR C" + " WHERE NR.CODCOBRADOR = C.CODCOBRADOR " + "AND NR.CODCOMPROBANTE = T.CODCOMPROBANTE" + " AND  NR.CODEMPRESA = " + Convert.ToString(Codigo_empresa) + "  AND NR.CODCOBRADOR = " + Convert.ToString(Codigo_cob) + "";
			try
			{
				da = new SqlDataAdapter(sql, cnn);
				ds = new DataSet();
				da.Fill(ds);
			}
			catch (Exception ex)
			{
				// On failure, the exception text is shown in a message box and the method returns
				// whatever the ds field already held. That may be the DataSet from an earlier call
				// or null.
				Interaction.MsgBox(ex.ToString(), MsgBoxStyle.OkOnly);
			}
			finally
			{
				cnn.Close();
			}
			return ds;
		}
	}
}
