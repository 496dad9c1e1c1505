/*
 * Tests for closing a cash desk and for turning collectors' pending collections into cash income,
 * each run against the tables named to the Db base. The CierreCaja tests cover opening balances
 * carried from the same desk's previous close, rollback on a bad amount, date checks, the latest
 * exchange rates and the checks that block a close. The CobranzaCobrador tests seed two collectors
 * with one collection each and read the pending list. They then confirm rows and check the incomes
 * written, the cheque update, rollback when a row fails, and numbering while another transaction
 * is open.
 */
using System;
using System.Data;
using System.Linq;
using LanteBex;
using SentCobranzaCobrador;
using Xunit;

namespace Tests
{
    public class CierreCajaTests : Db
    {
        public CierreCajaTests() : base("CAJACIERRE", "CAJASALDO", "MONEDA", "COTIZACION", "CAJAFACTURASCREDITO", "COBRANZAS", "VENTAS", "CAJAFACTURASCOBRADAS") { }

        /// <summary>
        /// Builds the balances table that RealizarCierre takes. Every row gets the same two rates,
        /// the second written with a dot for thousands and a comma for decimals, which the first
        /// test reads back as 7350.5.
        /// </summary>
        static DataTable Saldos(params (int moneda, string importe)[] filas)
        {
            var t = new DataTable();
            foreach (var c in new[] { "CodMoneda", "Cotizacion1", "Cotizacion2", "Importe" }) t.Columns.Add(c);
            foreach (var f in filas) t.Rows.Add(f.moneda, "1", "7.350,5", f.importe);
            return t;
        }

        /// <summary>
        /// Reads the stored opening and closing balance of one currency in one close; Single fails
        /// the test if that pair is missing or duplicated.
        /// </summary>
        static decimal[] Saldo(int cierre, int moneda)
        {
            var r = Rows("SELECT SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = @p0 AND CODMONEDA = @p1", cierre, moneda).Rows.Cast<DataRow>().Single();
            return new[] { (decimal)r[0], (decimal)r[1] };
        }

        [Fact]
        public void second_close_opens_with_the_previous_balances_and_carries_forward()
        {
            var c = new CierreCaja();
            // Both closes are for desk 1, so the second one becomes close number 2.
            Assert.True(c.RealizarCierre(1, 7, 3, 1, "15/12/2026", Saldos((1, "1.500.000"), (2, "120,50"))));
            Assert.True(c.RealizarCierre(1, 7, 3, 1, "16/12/2026", Saldos((1, "2.000.000"))));
            // Currency 1 opens close 2 with the 1.500.000 left by close 1 and closes with the new
            // 2.000.000.
            Assert.Equal(new[] { 1500000m, 2000000m }, Saldo(2, 1));
            // Currency 2 is absent from the second close, yet it is still written, with the
            // previous 120,50 as opening and zero as closing.
            Assert.Equal(new[] { 120.5m, 0m }, Saldo(2, 2));
            // The second close opens on the first close's date and closes on its own date.
            var cierre = Rows("SELECT FECAPERTURA, FECCIERRE FROM CAJACIERRE WHERE NUMCIERRE = 2").Rows[0];
            Assert.Equal(new DateTime(2026, 12, 15), cierre[0]);
            Assert.Equal(new DateTime(2026, 12, 16), cierre[1]);
            Assert.Equal(7350.5m, Rows("SELECT COTIZACION2 FROM CAJASALDO WHERE NUMCIERRE = 1 AND CODMONEDA = 1").Rows[0][0]);
        }

        [Fact]
        public void two_desks_closing_in_turn_carry_forward_only_their_own_missing_currencies()
        {
            var c = new CierreCaja();
            // Close numbers are shared across desks: these three calls make closes 1, 2 and 3, and
            // the middle one belongs to desk 2.
            c.RealizarCierre(1, 7, 3, 1, "14/12/2026", Saldos((1, "100"), (2, "50")));
            c.RealizarCierre(2, 8, 3, 1, "14/12/2026", Saldos((1, "10")));
            c.RealizarCierre(1, 7, 3, 1, "15/12/2026", Saldos((1, "300"), (2, "70")));
            // Close 3 takes its openings from desk 1's close 1 and skips desk 2's close 2.
            // Currency 2 opens at 50 even though desk 2 never had it, and currency 1 opens at 100
            // rather than desk 2's 10.
            Assert.Equal(new[] { 50m, 70m }, Saldo(3, 2));
            Assert.Equal(new[] { 100m, 300m }, Saldo(3, 1));
        }

        [Fact]
        public void a_bad_amount_rolls_the_close_back_and_returns_false()
        {
            // An amount that cannot be read as a number makes RealizarCierre return false instead
            // of throwing.
            Assert.False(new CierreCaja().RealizarCierre(1, 7, 3, 1, "15/12/2026", Saldos((1, "mil"))));
            // The close header is not kept either, so nothing of the failed close remains.
            Assert.Empty(Rows("SELECT NUMCIERRE FROM CAJACIERRE").Rows);
        }

        [Fact]
        public void dates_are_checked_against_the_desks_closes()
        {
            var c = new CierreCaja();
            // With no close on record, the check returns false.
            Assert.False(c.VerificarCierre(1, 1, "16/12/2026", "<="));
            c.RealizarCierre(1, 7, 3, 1, "15/12/2026", Saldos((1, "1")));
            // After a close, a date before it passes the "<=" check, while a later date does not.
            Assert.True(c.VerificarCierre(1, 1, "14/12/2026", "<="));
            Assert.False(c.VerificarCierre(1, 1, "16/12/2026", "<="));
            Assert.True(c.VerificarCierreFecha(1, 1, "15/12/2026", "="));
            // The same date with 2 as the first argument finds no close.
            Assert.False(c.VerificarCierreFecha(2, 1, "15/12/2026", "="));
        }

        [Fact]
        public void latest_rate_per_currency()
        {
            Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (2, 1, 'US$', 'Dólar')");
            // Two rates for currency 2 on consecutive days; only the later one must come back.
            Exec("INSERT INTO COTIZACION (CODMONEDA, FACTORCOBRO, FACTORVENTA, FECHAMOVIMIENTO) VALUES (2, 7300, 7400, '14/12/2026')");
            Exec("INSERT INTO COTIZACION (CODMONEDA, FACTORCOBRO, FACTORVENTA, FECHAMOVIMIENTO) VALUES (2, 7310, 7410, '15/12/2026')");
            var c = new CierreCaja();
            // RecorrerCotizacion returns an open reader, and the final assertion expects the
            // connection seen through Conexion(c) to be closed once that reader is disposed.
            using (var dr = c.RecorrerCotizacion(1))
            {
                Assert.True(dr.Read());
                Assert.Equal("Dólar", dr["DESMONEDA"]);
                Assert.Equal(7310m, dr["FACTORCOBRO"]);
                // The date comes back as day/month/year text, not as a DateTime.
                Assert.Equal("15/12/2026", dr["FECHA"]);
                Assert.False(dr.Read());
            }
            Assert.Equal(ConnectionState.Closed, Conexion(c).State);
        }

        [Fact]
        public void pending_collections_and_unpaid_cash_sales_block_the_close()
        {
            var c = new CierreCaja();
            // A true result means something is still pending; with empty tables there is nothing.
            Assert.False(c.ValidarRendicionCobranza("16/12/2026", 1, 1));
            Exec("INSERT INTO COBRANZAS (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODEMPRESA, CODSUCURSAL, FECHAPROCESO) VALUES (5, 1, 1, 1, 1, '16/12/2026')");
            Exec("INSERT INTO CAJAFACTURASCREDITO (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (5, 1, 1)");
            // With the collection and its CAJAFACTURASCREDITO row on that date, the check reports
            // it as pending.
            Assert.True(c.ValidarRendicionCobranza("16/12/2026", 1, 1));
            Assert.False(c.ValidarCobroFacturas("16/12/2026", 1, 1));
            // A sale on that date with no CAJAFACTURASCOBRADAS row makes ValidarCobroFacturas
            // report it.
            Exec("INSERT INTO VENTAS (CODVENTA, CODEMPRESA, CODSUCURSAL, FECHAVENTA, MODALIDADPAGO, ESTADO) VALUES (9, 1, 1, '16/12/2026', 0, 0)");
            Assert.True(c.ValidarCobroFacturas("16/12/2026", 1, 1));
            // Linking the sale to an income in CAJAFACTURASCOBRADAS clears the report again.
            Exec("INSERT INTO CAJAFACTURASCOBRADAS (CODINGRESO, CODVENTA) VALUES (1, 9)");
            Assert.False(c.ValidarCobroFacturas("16/12/2026", 1, 1));
        }
    }

    public class CobranzaCobradorTests : Db
    {
        public CobranzaCobradorTests() : base("CAJAFACTURASCREDITO", "COBRANZAS", "COBRADOR", "MONEDA", "CAJAINGRESOS", "CHEQUERECIBIDO") { }

        /// <summary>
        /// Seeds one collection dated before the query date, together with its CAJAFACTURASCREDITO
        /// row under the same currency and collection method.
        /// </summary>
        static void Cobranza(int codigo, int cobrador, int forma, string importe)
        {
            Exec("INSERT INTO COBRANZAS (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO, CODCOBRADOR, MONEDARECIBO, COTIZACION1MR, COTIZACION2MR, IMPORTERECIBO, CODEMPRESA, FECHAPROCESO) " +
                 "VALUES (@p0, 1, @p1, @p2, 1, 1, 1, @p3, 1, '10/12/2026')", codigo, forma, cobrador, importe);
            Exec("INSERT INTO CAJAFACTURASCREDITO (CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES (@p0, 1, @p1)", codigo, forma);
        }

        /// <summary>
        /// Two collectors with one collection each under different collection methods, plus a
        /// cheque on the second collection with NUMCAJA and CONFIRMADO at 0.
        /// </summary>
        static void Setup()
        {
            Exec("INSERT INTO MONEDA (CODMONEDA, CODEMPRESA, NUMMONEDA, DESMONEDA) VALUES (1, 1, 'GS', 'Guaraníes')");
            Exec("INSERT INTO COBRADOR (CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR) VALUES (7, 1, '07', 'Carlos'), (8, 1, '08', 'Rosa')");
            Cobranza(1, 7, 1, "150000");
            Cobranza(2, 8, 2, "90000");
            Exec("INSERT INTO CHEQUERECIBIDO (CODCOBRANZA, NUMCHEQUE, NUMCAJA, CONFIRMADO, FECHAVCTO) VALUES (2, 'A1', 0, 0, '20/12/2026')");
        }

        /// <summary>
        /// Loads the pending list for company 1 into a DataTable. excluidos is passed through as a
        /// list of quoted collector codes.
        /// </summary>
        static DataTable Pendientes(string excluidos)
        {
            var t = new DataTable();
            t.Load(new CobranzaCobrador().RecorrerCobranzas(1, excluidos, "16/12/2026", "17/10/2026"));
            return t;
        }

        [Fact]
        public void pending_collections_per_collector_with_exclusions()
        {
            Setup();
            // Rows come one per collector, in code order, and the codes read back as decimals.
            Assert.Equal(new object[] { 7m, 8m }, Pendientes("").Rows.Cast<DataRow>().Select(r => r["CODCOBRADOR"]));
            // Excluding '7' leaves only collector 8.
            Assert.Equal(new object[] { 8m }, Pendientes("'7'").Rows.Cast<DataRow>().Select(r => r["CODCOBRADOR"]));
            var t = new DataTable();
            // RecorrerCobranzasOriginal26082019 lists the same two collectors, each with its name
            // and total collected.
            t.Load(new CobranzaCobrador().RecorrerCobranzasOriginal26082019(1, "16/12/2026", "17/10/2026"));
            Assert.Equal(2, t.Rows.Count);
            Assert.Equal("Carlos", t.Rows[0]["DESCOBRADOR"]);
            Assert.Equal(150000m, t.Rows[0]["TOTALCOBRADO"]);
        }

        [Fact]
        public void confirmed_collections_become_cash_income()
        {
            Setup();
            var pendientes = Pendientes("");
            // The pending list lacks the confirm flag and the expense type, so both are added
            // under the names Confirmados uses.
            pendientes.Columns.Add("CONFIRMAR");
            pendientes.Columns.Add("CODTIPOEGRESO");
            foreach (DataRow r in pendientes.Rows) { r["CONFIRMAR"] = "Si"; r["CODTIPOEGRESO"] = 3; }
            // Rates and totals are turned into formatted strings to match the text columns
            // Confirmados passes.
            foreach (var c in new[] { "COTIZACION1", "COTIZACION2", "TOTALCOBRADO" })
                foreach (DataRow r in pendientes.Rows) r[c] = ((decimal)r[c]).ToString("N2");
            // The fourth argument, 2, is the desk number that later shows up on the cheque.
            Assert.True(new CobranzaCobrador().InsertarCobranzasIngresos(1, 3, "16/12/2026", 2, pendientes, "17/10/2026"));
            var ingresos = Rows("SELECT CODINGRESO, IMPORTE, TIPOINGRESO FROM CAJAINGRESOS ORDER BY CODINGRESO");
            // One income is written per collector: 150000, then 90000.
            Assert.Equal(new object[] { 150000m, 90000m }, ingresos.Rows.Cast<DataRow>().Select(r => r["IMPORTE"]));
            Assert.Empty(Pendientes("").Rows);
            var cheque = Rows("SELECT NUMCAJA, CONFIRMADO, FECHAVCTO FROM CHEQUERECIBIDO").Rows[0];
            // The cheque is moved to desk 2 and confirmed, while its due date stays as stored.
            Assert.Equal(new object[] { 2m, 1m, new DateTime(2026, 12, 20) }, cheque.ItemArray);
        }

        /// <summary>
        /// A one-row confirmation for collector 7, with the amount as text using a dot for
        /// thousands.
        /// </summary>
        static DataTable Confirmados()
        {
            var t = new DataTable();
            foreach (var c in new[] { "CONFIRMAR", "CODTIPOEGRESO", "CODCOBRADOR", "CODMONEDA", "COTIZACION1", "COTIZACION2", "TOTALCOBRADO" }) t.Columns.Add(c);
            t.Rows.Add("Si", 3, 7, 1, "1", "1", "150.000");
            return t;
        }

        [Fact]
        public void a_collector_with_nothing_pending_leaves_the_others_collections_in()
        {
            Setup();
            var filas = Confirmados();
            // Collector 9 has no pending collections; its row is passed over rather than failing
            // the run.
            filas.Rows.Add("Si", 3, 9, 1, "1", "1", "10.000");
            Assert.True(new CobranzaCobrador().InsertarCobranzasIngresos(1, 3, "16/12/2026", 1, filas, "17/10/2026"));
            Assert.Equal(150000m, Rows("SELECT IMPORTE FROM CAJAINGRESOS").Rows.Cast<DataRow>().Single()[0]);
            // Collector 8 was not in the table, so its collection stays pending.
            Assert.Equal(new object[] { 8m }, Pendientes("").Rows.Cast<DataRow>().Select(r => r["CODCOBRADOR"]));
        }

        [Fact]
        public void a_failed_lookup_fails_the_whole_run()
        {
            Setup();
            var filas = Confirmados();
            // No collections can be found for this row's collector code, and the run returns
            // false.
            filas.Rows.Add("Si", 3, "", 1, "1", "1", "10.000");
            Assert.False(new CobranzaCobrador().InsertarCobranzasIngresos(1, 3, "16/12/2026", 1, filas, "17/10/2026"));
            // The valid first row's income is not kept either.
            Assert.Empty(Rows("SELECT CODINGRESO FROM CAJAINGRESOS").Rows);
        }

        [Fact]
        public void two_runs_at_the_same_time_take_different_numbers()
        {
            Setup();
            // A second connection holds an uncommitted income numbered 5 and commits it from
            // another thread after 700 ms.
            using (var cnn = new BD.ABD().Abrir())
            using (var tx = cnn.BeginTransaction())
            {
                new System.Data.SqlClient.SqlCommand("INSERT INTO CAJAINGRESOS (CODINGRESO, TIPOINGRESO) VALUES (5, 1)", cnn, tx).ExecuteNonQuery();
                var otro = new System.Threading.Thread(() => { System.Threading.Thread.Sleep(700); tx.Commit(); });
                otro.Start();
                // Getting 6 shows that the run numbered its income after the other transaction's 5
                // was committed.
                Assert.True(new CobranzaCobrador().InsertarCobranzasIngresos(1, 3, "16/12/2026", 1, Confirmados(), "17/10/2026"));
                otro.Join();
            }
            Assert.Equal(new object[] { 5m, 6m }, Rows("SELECT CODINGRESO FROM CAJAINGRESOS ORDER BY CODINGRESO").Rows.Cast<DataRow>().Select(r => r[0]));
        }
    }

}
