/*
 * Tests the Ciudad part against a live database. Each test starts from empty CIUDAD and
 * DEPARTAMENTO tables, cleared by the Db base constructor, plus department 7. It then calls the
 * part's methods and reads the stored rows back with direct SQL through Rows and Exec.
 */
using SentCiudad;
using Xunit;

namespace Tests
{
    public class CiudadTests : Db
    {
        /// <summary>
        /// Db deletes the tables in the order given, so CIUDAD rows go before the DEPARTAMENTO
        /// rows.
        /// </summary>
        public CiudadTests() : base("CIUDAD", "DEPARTAMENTO")
        {
            // Department 7 with number '07' is the one most cities below point to, and
            // DsRecorrerDescripcion returns its NUMDEPARTAMENTO.
            Exec("INSERT INTO DEPARTAMENTO (CODDEPARTAMENTO, CODEMPRESA, CODPAIS, NUMDEPARTAMENTO, DESDEPARTAMENTO) VALUES (7, 1, 1, '07', 'Central')");
        }

        [Fact]
        public void Insertar_numbers_from_one_and_stores_the_date_text()
        {
            var c = new Ciudad();
            // The table was just emptied, so the codes Insertar returns start at 1 and rise by
            // one, giving 1 and then 2.
            Assert.Equal(1, c.Insertar(0, 3, "1", "01", "Asunción", "7"));
            Assert.Equal(2, c.Insertar(0, 3, "1", "02", "Luque", "7"));
            var t = Rows("SELECT DESCIUDAD, FECGRA FROM CIUDAD WHERE CODCIUDAD = 1");
            Assert.Equal("Asunción", t.Rows[0]["DESCIUDAD"]);
            // Only the date part is compared, since FECGRA may also carry a time of day.
            Assert.Equal(System.DateTime.Today, ((System.DateTime)t.Rows[0]["FECGRA"]).Date);
        }

        [Fact]
        public void the_date_is_stamped_whatever_the_machines_culture()
        {
            // Switching from the base's es-PY culture to en-US checks that both Insertar and
            // Modificar still store today's date.
            EnUS();
            var c = new Ciudad();
            Assert.Equal(1, c.Insertar(0, 3, "1", "01", "Asunción", "7"));
            Assert.Equal(System.DateTime.Today, ((System.DateTime)Rows("SELECT FECGRA FROM CIUDAD").Rows[0][0]).Date);
            // Clearing FECGRA makes the next check prove that Modificar writes the date itself
            // rather than keeping the insert's value.
            Exec("UPDATE CIUDAD SET FECGRA = NULL");
            Assert.True(c.Modificar(1, 4, "01", "Asunción", "7"));
            Assert.Equal(System.DateTime.Today, ((System.DateTime)Rows("SELECT FECGRA FROM CIUDAD").Rows[0][0]).Date);
        }

        [Fact]
        public void Eliminar_deletes_only_that_city()
        {
            var c = new Ciudad();
            c.Insertar(0, 3, "1", "01", "Asunción", "7");
            c.Insertar(0, 3, "1", "02", "Luque", "7");
            Assert.True(c.Eliminar("1"));
            var left = Rows("SELECT CODCIUDAD FROM CIUDAD");
            Assert.Single(left.Rows);
            // Numeric columns are read back as decimal, hence 2m rather than 2.
            Assert.Equal(2m, left.Rows[0][0]);
        }

        [Fact]
        public void Modificar_changes_name_and_department()
        {
            var c = new Ciudad();
            c.Insertar(0, 3, "1", "01", "Asunción", "7");
            Assert.True(c.Modificar(1, 4, "11", "Asunción Capital", "8"));
            var row = Rows("SELECT DESCIUDAD, CODDEPARTAMENTO, CODUSUARIO, NUMCIUDAD FROM CIUDAD").Rows[0];
            Assert.Equal("11", row["NUMCIUDAD"]);
            Assert.Equal("Asunción Capital", row["DESCIUDAD"]);
            Assert.Equal(8m, row["CODDEPARTAMENTO"]);
            Assert.Equal(4m, row["CODUSUARIO"]);
        }

        [Fact]
        public void step_through_a_company_cities_with_their_department()
        {
            var c = new Ciudad();
            c.Insertar(0, 3, "1", "01", "Asunción", "7");
            // The third argument differs here ("2"), which keeps this city out of
            // DsRecorrerCodigo(1).
            c.Insertar(0, 3, "2", "02", "Encarnación", "9");
            var codes = c.DsRecorrerCodigo(1).Tables[0];
            Assert.Single(codes.Rows);
            Assert.Equal(1m, codes.Rows[0]["CODCIUDAD"]);
            var row = c.DsRecorrerDescripcion(1, 1).Tables[0].Rows[0];
            Assert.Equal("07", row["NUMDEPARTAMENTO"]);
            Assert.Equal("Asunción", row["DESCIUDAD"]);
        }

        [Fact]
        public void CargarCiudad_lists_only_that_department_cities()
        {
            var c = new Ciudad();
            Exec("INSERT INTO DEPARTAMENTO (CODDEPARTAMENTO, CODEMPRESA, CODPAIS, NUMDEPARTAMENTO, DESDEPARTAMENTO) VALUES (8, 1, 1, '08', 'Cordillera')");
            c.Insertar(0, 3, "1", "01", "Luque", "7");
            c.Insertar(0, 3, "1", "02", "Caacupé", "8");
            var cities = c.CargarCiudad("1", "1", "7").Tables[0];
            Assert.Single(cities.Rows);
            Assert.Equal("Luque", cities.Rows[0]["DESCIUDAD"]);
            // Changing only the second argument to "2" must return no rows.
            Assert.Empty(c.CargarCiudad("1", "2", "7").Tables[0].Rows);
        }
    }
}
