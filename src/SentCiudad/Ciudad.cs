using System;
using System.Data.SqlClient;
using System.Data;
using Microsoft.VisualBasic;
using Funcion;
using BD;
using System.Globalization;

namespace SentCiudad
{
	/// <summary>
	/// All methods share the connection, command and data set fields, so one instance must not be
	/// used from several threads at once.
	/// </summary>
	public class Ciudad
	{
		string sql;
		BD.ABD ser;
		Funcion.Funcion max;
		SqlCommand cmd;
		System.Data.DataSet ds;
		SqlDataReader dr;
		SqlDataAdapter da;
		SqlConnection cnn;
		
		string strFecha;
		CultureInfo formato;
		DateTime fecha;
		DateTime b;
		
		public Ciudad()
		{
			
			ser = new BD.ABD();
			max = new Funcion.Funcion();
			formato = new System.Globalization.CultureInfo("es-PY",true);
			
		}
		
		//Inserta un registro en la tabla ciudad
		public int Insertar(int  codCiudad, int  codUsuario, string  codEmpresa, string  numCiudad, string  desCiudad, string  codDepartamento)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			
			try
			{
				// The next code comes from the current maximum plus one, read before the insert and
				// outside any transaction, so two callers running together can get the same code; the
				// returned value is the one actually inserted.
				codCiudad = Convert.ToInt32(max.MaximoMas1("CODCIUDAD", "CIUDAD", cnn));//obtiene el valor maximo de la columna mas 1 y lo acomoda en el id
				// A result of zero is treated as an empty table, so the first city gets code 1.
				if (codCiudad == 0)
				{
					codCiudad = 1;
				}
				
				//Toma la fecha desde el S.O
				// The timestamp is written as the day-first text that the server reads, whatever
				// the thread's culture.
				strFecha = max.fechahora();
				
				sql = "";
			    sql = ("INSERT INTO CIUDAD(CODCIUDAD, CODUSUARIO, CODEMPRESA, NUMCIUDAD, DESCIUDAD, FECGRA, CODDEPARTAMENTO) " + "VALUES( @codCiudad, @codUsuario, @codEmpresa, @numCiudad, @desCiudad, @fecGra, @codDepartamento)");
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@codCiudad", Convert.ToString(codCiudad));
				cmd.Parameters.AddWithValue("@codUsuario", Convert.ToString(codUsuario));
				cmd.Parameters.AddWithValue("@codEmpresa", codEmpresa ?? "");
				cmd.Parameters.AddWithValue("@numCiudad", numCiudad ?? "");
				cmd.Parameters.AddWithValue("@desCiudad", desCiudad ?? "");
				cmd.Parameters.AddWithValue("@fecGra", strFecha ?? "");
				cmd.Parameters.AddWithValue("@codDepartamento", codDepartamento ?? "");
				cmd.ExecuteNonQuery();
			}
			finally
			{
				// The connection is closed even when the insert throws, and the exception then
				// reaches the caller.
				ser.Cerrar(ref cnn);
			}
			return codCiudad;
		}
		
		//Elimina un registro en la tabla ciudad
		public bool Eliminar(string valor_de_la_clave_primaria)
		{
			cnn = ser.Abrir();
			sql = "";
			try
			{
				sql = "DELETE FROM CIUDAD WHERE CODCIUDAD = @codCiudad";
				cmd = new SqlCommand(sql, cnn);
				// The key is trimmed before sending, so a null argument throws here and the method
				// returns false instead of reaching the database.
				cmd.Parameters.AddWithValue("@codCiudad", valor_de_la_clave_primaria.Trim());
				cmd.ExecuteNonQuery();
				return true;
			}
			catch (Exception e)
			{
				// Any failure, including a missing connection, is reported only as false; deleting
				// a code that does not exist still returns true.
				return false;
			}
			finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		//Modifica un registro en la tabla ciudad
		public bool Modificar(int codCiudad, int codUsuario, string numCiudad, string desCiudad, string codDepartamento)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			
			//Toma la fecha desde el S.O
			strFecha = max.fechahora();
			
			try
			{
				sql = "";
				sql = ("UPDATE CIUDAD SET CODUSUARIO = @codUsuario, NUMCIUDAD = @numCiudad, DESCIUDAD = @desCiudad, FECGRA = @fecGra, " + ("CODDEPARTAMENTO = @codDepartamento") + (" WHERE CODCIUDAD=@codCiudad"));
				
				cmd = new SqlCommand(sql, cnn);
				cmd.Parameters.AddWithValue("@codUsuario", Convert.ToString(codUsuario));
				cmd.Parameters.AddWithValue("@numCiudad", numCiudad ?? "");
				cmd.Parameters.AddWithValue("@desCiudad", desCiudad ?? "");
				cmd.Parameters.AddWithValue("@fecGra", strFecha ?? "");
				cmd.Parameters.AddWithValue("@codDepartamento", codDepartamento ?? "");
				cmd.Parameters.AddWithValue("@codCiudad", Convert.ToString(codCiudad));
				cmd.ExecuteNonQuery();
				return true;
				
			}
			catch (Exception e)
			{
				return false;
			}
			finally
			{
				ser.Cerrar(ref cnn);
			}
		}
		
		//Devuelve un dataset de los codigos de las ciudades de esa empresa
		//param codigo_empresa : codigo de empresa a usar en el predicado where
		//Devuelve un dataset
		public System.Data.DataSet DsRecorrerCodigo(long cod_empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			
			da = new SqlDataAdapter();
			
			// The company code is concatenated into the text; it is a long, so the text holds only
			// digits and an optional minus sign.
			da = new SqlDataAdapter("SELECT CODCIUDAD FROM CIUDAD " + "WHERE CODEMPRESA = " + Convert.ToString(cod_empresa), cnn);
			
			ds = new DataSet();
			try { da.Fill(ds); }
			finally { ser.Cerrar(ref cnn); }
			return ds;
		}
		
		//Devuelve un dataset con la descripcíon de las ciudades de esa empresa
		//param codigo_de_busca: Codigo de la ciudad a busca
		//param codigo_empresa : Codigo de la empresa a usar en el predicado WHERE
		//Devuelve un dataset
		public System.Data.DataSet DsRecorrerDescripcion(long codigo_de_busqueda, long codigo_empresa)
		{
			cnn = new SqlConnection();
			cnn = ser.Abrir();
			
			da = new SqlDataAdapter();
			
			sql = "";
			// Both codes are longs placed as digits in the text. The company filter applies to the
			// department only, and the city is matched by code alone.
			sql = ("SELECT RTRIM(D.NUMDEPARTAMENTO) AS NUMDEPARTAMENTO, RTRIM(C.NUMCIUDAD) AS NUMCIUDAD, RTRIM(C.DESCIUDAD) " + "AS DESCIUDAD, C.CODCIUDAD FROM DEPARTAMENTO D, CIUDAD C WHERE C.CODCIUDAD = " + Convert.ToString(codigo_de_busqueda) + " AND D.CODEMPRESA = " + Convert.ToString(codigo_empresa) + " AND " + "C.CODDEPARTAMENTO = D.CODDEPARTAMENTO");
			da = new SqlDataAdapter(sql, cnn);
			
			ds = new DataSet();
			try { da.Fill(ds); }
			finally { ser.Cerrar(ref cnn); }
			return ds;
		}

		public System.Data.DataSet CargarCiudad(string codigo_empresa,string codpais, string coddepartamento) 
		{ 
			cnn = new SqlConnection(); 
			cnn = ser.Abrir();
			sql =""; 
			sql = "SELECT C.CODCIUDAD, RTRIM(C.DESCIUDAD) AS DESCIUDAD "; 
			sql += "FROM CIUDAD C "; 
			sql += "INNER JOIN DEPARTAMENTO D ON C.CODDEPARTAMENTO = D.CODDEPARTAMENTO "; 	
			// All three values are sent as strings; a null argument becomes an empty string, which
			// matches no row unless a code is stored as empty.
			sql += "WHERE C.CODEMPRESA = @codEmpresa and C.CODdepartamento = @codDepartamento AND D.CODPAIS = @codPais ";			
			da = new SqlDataAdapter(sql, cnn);			
			da.SelectCommand.Parameters.AddWithValue("@codEmpresa", codigo_empresa ?? "");
			da.SelectCommand.Parameters.AddWithValue("@codDepartamento", coddepartamento ?? "");
			da.SelectCommand.Parameters.AddWithValue("@codPais", codpais ?? "");
			ds = new DataSet();
			try { da.Fill(ds); }
			finally { ser.Cerrar(ref cnn); }
			return ds; } 

	}
}
