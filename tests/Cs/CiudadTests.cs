using SentCiudad;
using Xunit;

namespace Tests
{
    public class CiudadTests : Db
    {
        public CiudadTests() : base("CIUDAD", "DEPARTAMENTO") { }

        [Fact]
        public void Z1_Insertar_numbers_from_one_and_stores_the_date_text()
        {
            var c = new Ciudad();
            Assert.Equal(1, c.Insertar(0, 3, "1", "01", "Asunción", "7"));
            Assert.Equal(2, c.Insertar(0, 3, "1", "02", "Luque", "7"));
            var t = Rows("SELECT DESCIUDAD, FECGRA FROM CIUDAD WHERE CODCIUDAD = 1");
            Assert.Equal("Asunción", t.Rows[0]["DESCIUDAD"]);
            Assert.Equal(System.DateTime.Today, ((System.DateTime)t.Rows[0]["FECGRA"]).Date);
        }
    }
}
