/*
 * Insert, update, delete and lookup tests for the catalogue classes: expense types, collection
 * methods, branches, cheque drawers and receipt-number ranges. Each test creates a class fresh,
 * drives it through its public calls, and checks the result through its own DsRecorrer readers or
 * through direct queries via the Db base. Separate tests cover the one-preferred-entry rule,
 * FECGRA stamping after EnUS(), and calls the database refuses coming back as false instead of
 * throwing.
 */
using System;
using System.Data;
using SentDetNumeroRecibo;
using SentFormaCobro;
using SentLibrador;
using SentSucursal;
using SentTipoEgreso;
using Xunit;

namespace Tests
{
    public class TipoEgresoTests : Db
    {
        public TipoEgresoTests() : base("TIPOEGRESO", "PLANCUENTAS") { }

        /// <summary>
        /// Reads one expense type of company 1 by code, together with its account description.
        /// </summary>
        static DataRow Read(long code) => new TipoEgreso().DsRecorrerDescripcion(code, 1).Tables[0].Rows[0];

        [Fact]
        public void Insertar_then_step_through()
        {
            var t = new TipoEgreso();
            Exec("INSERT INTO PLANCUENTAS (CODPLANCUENTA, CODEMPRESA, NUMPLANCUENTA, DESPLANCUENTA) VALUES (9, 1, '1.1', 'Caja')");
            // The third argument is the account code as text; "9" links the type to the seeded
            // account.
            Assert.True(t.Insertar("E1", "Luz", "9", "0", 3, 1));
            Assert.True(t.Insertar("E2", "Agua", "", "0", 3, 1));
            var codes = t.DsRecorrerCodigo(1).Tables[0];
            // Codes are handed out in insert order, starting at 1.
            Assert.Equal(new object[] { 1m, 2m }, new[] { codes.Rows[0][0], codes.Rows[1][0] });
            var first = Read(1);
            Assert.Equal("Luz", first["DESTIPOEGRESO"]);
            Assert.Equal("Caja", first["DESPLANCUENTA"]);
            // The type inserted with an empty account reads back with CODPLANCUENTA 0.
            Assert.Equal(0m, Read(2)["CODPLANCUENTA"]);
        }

        [Fact]
        public void only_one_preferred_type_per_company()
        {
            var t = new TipoEgreso();
            t.Insertar("E1", "Luz", "0", "1", 3, 1);
            // Marking a second type as preferred clears the first one's flag within company 1;
            // PRIORIDAD reads back as text here.
            t.Insertar("E2", "Agua", "0", "1", 3, 1);
            Assert.Equal("0", Read(1)["PRIORIDAD"]);
            Assert.Equal("1", Read(2)["PRIORIDAD"]);
        }

        [Fact]
        public void Modificar_by_number_within_the_company_and_Eliminar()
        {
            var t = new TipoEgreso();
            t.Insertar("E1", "Luz", "0", "0", 3, 1);
            t.Insertar("E1", "Luz (empresa 2)", "0", "0", 3, 2);
            // Modificar finds the row by number and company, so only company 1's E1 changes and
            // company 2's keeps its text and priority.
            Assert.True(t.Modificar("E1", "Luz y fuerza", "0", "1", 1, 3));
            Assert.Equal("Luz y fuerza", Read(1)["DESTIPOEGRESO"]);
            var other = t.DsRecorrerDescripcion(2, 2).Tables[0].Rows[0];
            Assert.Equal("Luz (empresa 2)", other["DESTIPOEGRESO"]);
            Assert.Equal("0", other["PRIORIDAD"]);
            Assert.True(t.Eliminar(1));
            // Company 2's row has code 2, so company 1's list is empty once code 1 is deleted.
            Assert.Empty(t.DsRecorrerCodigo(1).Tables[0].Rows);
        }
    }

    public class FormaCobroTests : Db
    {
        public FormaCobroTests() : base("TIPOFORMACOBRO", "TIPOPAGODE", "MODELO") { }

        static DataRow Read(long code) => new formaCobro().DsRecorrerDescripcion(code, 1).Tables[0].Rows[0];

        [Fact]
        public void Insertar_returns_minus_one_and_steps_through()
        {
            var f = new formaCobro();
            Exec("INSERT INTO TIPOPAGODE (CODTIPOPAGODE, DESTIPOPAGODE) VALUES (2, 'Contado')");
            // Insertar reports success with -1, not with the new code; the last argument is the
            // TIPOPAGODE code, here the seeded 2.
            Assert.Equal(-1, f.Insertar("01", "Efectivo", "", "0", 1, 1, 3, 1, "2"));
            Assert.Equal(-1, f.Insertar("02", "Cheque", "0", "0", 1, 0, 3, 1, "0"));
            Assert.Equal(2, f.DsRecorrerCodigo(1).Tables[0].Rows.Count);
            Assert.Equal("Contado", Read(1)["TIPOPAGODE"]);
            // A TIPOPAGODE code with no matching row reads back as No Asignado.
            Assert.Equal("No Asignado", Read(2)["TIPOPAGODE"]);
            // Unlike TipoEgreso, an empty account is stored here as NULL.
            Assert.Equal(DBNull.Value, Rows("SELECT CODPLANCUENTA FROM TIPOFORMACOBRO WHERE CODFORCOBRO = 1").Rows[0][0]);
        }

        [Fact]
        public void preferred_method_is_moved_and_cleared()
        {
            var f = new formaCobro();
            f.Insertar("01", "Efectivo", "", "1", 1, 1, 3, 1, "0");
            f.Insertar("02", "Cheque", "", "1", 1, 1, 3, 1, "0");
            // PRIORIDAD is a decimal here; the second preferred insert took the flag from the
            // first.
            Assert.Equal(0m, Read(1)["PRIORIDAD"]);
            Assert.Equal(1m, Read(2)["PRIORIDAD"]);
            // Modificarpriori(4, 1) leaves company 1 with no preferred method.
            Assert.True(f.Modificarpriori(4, 1));
            Assert.Equal(0m, Read(2)["PRIORIDAD"]);
        }

        [Fact]
        public void the_preferred_method_is_cleared_whatever_the_machines_culture()
        {
            var f = new formaCobro();
            f.Insertar("01", "Efectivo", "", "1", 1, 1, 3, 1, "0");
            // FECGRA is cleared first, so the later assertion can only pass if Modificarpriori
            // writes it after EnUS().
            Exec("UPDATE TIPOFORMACOBRO SET FECGRA = NULL");
            EnUS();
            Assert.True(f.Modificarpriori(4, 1));
            Assert.Equal(0m, Read(1)["PRIORIDAD"]);
            Assert.Equal(DateTime.Today, ((DateTime)Read(1)["FECGRA"]).Date);
        }

        [Fact]
        public void Modificar_Eliminar_and_models()
        {
            var f = new formaCobro();
            Exec("INSERT INTO MODELO (CODMODELO, DESMODELO) VALUES (1, 'Recibo')");
            f.Insertar("01", "Efectivo", "", "0", 1, 1, 3, 1, "0");
            // Modificar can change the number too: "01" becomes "11".
            Assert.True(f.Modificar(1, 4, 1, "11", "Efectivo Gs", "0", "0", "0", "1", "0"));
            Assert.Equal("Efectivo Gs", Read(1)["desforcobro"]);
            Assert.Equal("11", Read(1)["numforcobro"]);
            Assert.Equal("Recibo", f.ComBoBoxModelo().Tables[0].Rows[0]["DESMODELO"]);
            Assert.True(f.Eliminar("1"));
            Assert.Empty(f.DsRecorrerCodigo(1).Tables[0].Rows);
        }
    }

    public class SucursalTests : Db
    {
        public SucursalTests() : base("SUCURSAL") { }

        [Fact]
        public void Insertar_Modificar_step_through_Eliminar()
        {
            var s = new Sucursal();
            Assert.True(s.Insertar("01", "Central", "Palma 123", "1", "021 555", 3, "1"));
            Assert.True(s.Insertar("02", "Luque", "Ruta 2", "1", "", 3, "1"));
            Assert.Equal(2, s.DsRecorrerCodigo(1).Tables[0].Rows.Count);
            Assert.True(s.Modificar(2, "02", "Luque Centro", "Ruta 2 km 5", "1", "021 666", 3, 1));
            // The update made through code 2 shows up through DsRecorrerDescripcion for company 1.
            Assert.Equal("Luque Centro", s.DsRecorrerDescripcion(2, 1).Tables[0].Rows[0]["DESSUCURSAL"]);
            Assert.True(s.Eliminar("1"));
            Assert.Single(s.DsRecorrerCodigo(1).Tables[0].Rows);
        }

        [Fact]
        public void a_null_zone_fails_the_insert()
        {
            // Without a zone, the insert reports false rather than throwing.
            Assert.False(new Sucursal().Insertar("01", "Central", "Palma", null, "", 3, "1"));
        }
    }

    public class LibradorTests : Db
    {
        public LibradorTests() : base("LIBRADOR") { }

        [Fact]
        public void Insertar_Modificar_step_through_Eliminar()
        {
            var l = new Librador();
            // Insertar returns the code it assigned, 1 and then 2.
            Assert.Equal(1, l.Insertar(0, 3, "1", "01", "Juan Pérez", "0981 123"));
            Assert.Equal(2, l.Insertar(0, 3, "1", "02", "Ana Díaz", ""));
            Assert.Equal(2, l.DsRecorrerCodigo(1).Tables[0].Rows.Count);
            // An empty phone is stored as an empty string, not NULL, and an update with an empty
            // phone keeps it that way.
            Assert.Equal("", l.DsRecorrerDescripcion(2, 1).Tables[0].Rows[0]["TELEFONO"]);
            Assert.True(l.Modificar(1, 3, "11", "Juan P. Pérez", ""));
            var row = l.DsRecorrerDescripcion(1, 1).Tables[0].Rows[0];
            Assert.Equal("Juan P. Pérez", row["DESLIBRADOR"]);
            Assert.Equal("11", row["NUMLIBRADOR"]);
            Assert.Equal("", row["TELEFONO"]);
            Assert.True(l.Eliminar("2"));
            Assert.Single(l.DsRecorrerCodigo(1).Tables[0].Rows);
        }

        [Fact]
        public void the_date_is_stamped_whatever_the_machines_culture()
        {
            EnUS();
            var l = new Librador();
            Assert.Equal(1, l.Insertar(0, 3, "1", "01", "Juan Pérez", ""));
            // FECGRA gets today's date after EnUS(), both on insert and again when the cleared row
            // is modified.
            Assert.Equal(DateTime.Today, ((DateTime)Rows("SELECT FECGRA FROM LIBRADOR").Rows[0][0]).Date);
            Exec("UPDATE LIBRADOR SET FECGRA = NULL");
            Assert.True(l.Modificar(1, 3, "01", "Juan Pérez", ""));
            Assert.Equal(DateTime.Today, ((DateTime)Rows("SELECT FECGRA FROM LIBRADOR").Rows[0][0]).Date);
        }
    }

    public class ErrorPathTests : Db
    {
        public ErrorPathTests() : base("SUCURSAL", "LIBRADOR", "TIPOFORMACOBRO") { }

        [Fact]
        public void Eliminar_and_Modificar_return_false_when_the_database_refuses_them()
        {
            // "uno" is not a numeric code, and each Eliminar reports the refusal as false instead
            // of throwing.
            Assert.False(new Sucursal().Eliminar("uno"));
            Assert.False(new Librador().Eliminar("uno"));
            Assert.False(new formaCobro().Eliminar("uno"));
            new Sucursal().Insertar("01", "Central", "Palma", "1", "", 3, "1");
            Assert.False(new Sucursal().Modificar(1, "01", "Central", "Palma", "zona uno", "", 3, 1));
            // The refused update leaves the zone at 1.
            Assert.Equal("1", Rows("SELECT CODZONA FROM SUCURSAL").Rows[0][0].ToString());
        }
    }

    public class DetNumeroReciboTests : Db
    {
        public DetNumeroReciboTests() : base("NUMERORECIBO", "TIPOCOMPROBANTE", "COBRADOR") { }

        [Fact]
        public void ranges_added_found_modified_listed_deleted()
        {
            Exec("INSERT INTO TIPOCOMPROBANTE (CODCOMPROBANTE, CODEMPRESA, NUMTIPOCOMPRO, DESCOMPROBANTE) VALUES (4, 1, 'REC', 'Recibo')");
            Exec("INSERT INTO COBRADOR (CODCOBRADOR, CODEMPRESA, NUMCOBRADOR, DESCOBRADOR) VALUES (7, 1, '07', 'Carlos')");
            var d = new DetNumeroRecibo();
            // ExisteDetRec is false before any range exists for collector 7 and voucher type 4.
            Assert.False(d.ExisteDetRec(7, 1, 4));
            Assert.True(d.Insertar(1, 5, "7", 4, 1, 500, 0, 3));
            Assert.True(d.ExisteDetRec(7, 1, 4));
            // Voucher types are also found by their number, REC, within company 1.
            Assert.Equal("Recibo", d.DsRecorrerDescripcion("REC", 1).Tables[0].Rows[0]["DESCOMPROBANTE"]);
            // After Modificar with 501 and 1000, the range read back for collector 7 starts at
            // 501.
            Assert.True(d.Modificar(1, 7, 4, 501, 1000, 500, 3, 5));
            var range = d.CargarDetNumeroRecibo(1, 7).Tables[0].Rows[0];
            Assert.Equal(501m, range["RANGO1"]);
            // Deleting with the same collector and voucher type removes the range again.
            Assert.True(d.Eliminar(1, 5, "7", 4));
            Assert.False(d.ExisteDetRec(7, 1, 4));
        }
    }
}
