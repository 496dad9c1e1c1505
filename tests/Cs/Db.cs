using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Globalization;
using System.Threading;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Tests
{
    /// <summary>Test rows and checks go through the same setting and SqlClient as the parts.</summary>
    public abstract class Db
    {
        /// <summary>The parts show a MsgBox on their error paths; a thread closes each one, as a user would.</summary>
        static Db()
        {
            new Thread(() =>
            {
                while (true)
                {
                    foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
                        f.Invoke((Action)f.Close);
                    Thread.Sleep(50);
                }
            }) { IsBackground = true }.Start();
        }

        protected Db(params string[] tables)
        {
            Thread.CurrentThread.CurrentCulture = new CultureInfo("es-PY");
            foreach (var t in tables) Exec("DELETE FROM " + t);
        }

        protected static int Exec(string sql, params object[] values)
        {
            using (var cnn = new BD.ABD().Abrir())
            using (var cmd = new SqlCommand(sql, cnn))
            {
                for (int i = 0; i < values.Length; i++) cmd.Parameters.AddWithValue("@p" + i, values[i]);
                return cmd.ExecuteNonQuery();
            }
        }

        /// <summary>The connection that a part's last call left in its cnn field.</summary>
        protected static SqlConnection Conexion(object parte) =>
            (SqlConnection)parte.GetType().GetField("cnn", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(parte);

        /// <summary>Runs the part as a machine whose culture writes dates month first would.</summary>
        protected static void EnUS() => Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");

        protected static DataTable Rows(string sql, params object[] values)
        {
            using (var cnn = new BD.ABD().Abrir())
            using (var da = new SqlDataAdapter(sql, cnn))
            {
                for (int i = 0; i < values.Length; i++) da.SelectCommand.Parameters.AddWithValue("@p" + i, values[i]);
                var t = new DataTable();
                da.Fill(t);
                return t;
            }
        }
    }
}
