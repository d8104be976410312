using System;
using System.Configuration;
using System.Data.SqlClient;
using System.IO;
using BaseDatos;
using SqlServerStandIn;
using Xunit;

namespace ConversorSintiaAccessSQL.Tests
{
    public class SistemaTests
    {
        /// <summary>
        /// The DataSource must have the form host,port, or the Split in the static constructor
        /// fails.
        /// </summary>
        static readonly string Conexion = ConfigurationManager.ConnectionStrings["Sintia"].ConnectionString;

        static SistemaTests()
        {
            // Takes the part after the comma; for example, host,14330 gives 14330.
            string puerto = new SqlConnectionStringBuilder(Conexion).DataSource.Split(',')[1];
            // A new GUID folder means no .mdf file exists yet, so the databases start empty.
            new ServidorTds(int.Parse(puerto), Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).Iniciar();
        }

        // Fresh SQL tables, and two small Access files made through clsAccess.
        static string[] Preparar()
        {
            // The DROP statements reset state between tests. Personal on the SQL side has no Turno
            // column, and Internos has an IDENTITY Id plus an Observaciones column that Access
            // lacks.
            new clsSQL(Conexion).EjecutarQuery(
                "DROP TABLE IF EXISTS Personal; DROP TABLE IF EXISTS Internos; " +
                "CREATE TABLE Personal (Legajo int PRIMARY KEY, Nombre nvarchar(50), Ingreso datetime, Sueldo money, Activo bit); " +
                "CREATE TABLE Internos (Id int IDENTITY(1,1) PRIMARY KEY, Nombre nvarchar(50), Celda smallint, Peso real, Observaciones nvarchar(100))");
            // Visitas has no SQL table, so PasarTablas skips it. Luis's row leaves Ingreso, Sueldo
            // and Activo unset.
            string personal = AccessNuevo("CREATE TABLE Personal (Legajo LONG, Nombre TEXT(50), Ingreso DATETIME, Sueldo CURRENCY, Activo YESNO, Turno TEXT(10))",
                "INSERT INTO Personal VALUES (1, 'Ana', '2010-03-01', 1500.5, 1, 'Noche')",
                "INSERT INTO Personal (Legajo, Nombre) VALUES (2, 'Luis')",
                "CREATE TABLE Visitas (Id LONG)");
            string internos = AccessNuevo("CREATE TABLE Internos (Id LONG, Nombre TEXT(50), Celda SHORT, Peso SINGLE)",
                "INSERT INTO Internos VALUES (5, 'Juan', 12, 70.5)",
                "INSERT INTO Internos VALUES (9, 'Pedro', 3, NULL)");
            return new[] { personal, internos };
        }

        /// <summary>
        /// Creates an empty file at a unique temp path, then runs each statement on it through
        /// clsAccess in the given order, so every CREATE TABLE precedes its INSERTs.
        /// </summary>
        static string AccessNuevo(params string[] sentencias)
        {
            string ruta = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".mdb");
            File.WriteAllBytes(ruta, new byte[0]);
            clsAccess access = new clsAccess(ruta, false);
            foreach (string sentencia in sentencias)
            {
                access.EjecutarQuery(sentencia);
            }
            return ruta;
        }

        /// <summary>
        /// Returns the first column of the first row of the result.
        /// </summary>
        static object Consultar(string query)
        {
            clsSQL sql = new clsSQL(Conexion);
            sql.EjecutarQuery(query);
            return sql.DataSet.Tables[0].Rows[0][0];
        }

        [Fact]
        public void PasarTablasCargaLasFilasDeAmbosArchivos()
        {
            string[] rutas = Preparar();
            Sistema.getInstancia.OMITIRMENSAJE = false;
            Sistema.getInstancia.PasarTablas(rutas[0], rutas[1], false);

            // Turno is absent from the expected text because it never reaches SQL.
            Assert.Equal("1|Ana|1500.5|True;2|Luis|0|False", Consultar("SELECT group_concat(Legajo || '|' || Nombre || '|' || Sueldo || '|' || CASE Activo WHEN 1 THEN 'True' ELSE 'False' END, ';') FROM Personal"));
            // Luis had no Ingreso in Access, so his SQL value must be NULL.
            Assert.Equal(1L, Consultar("SELECT count(*) FROM Personal WHERE Ingreso IS NULL AND Legajo = 2"));
            // Ids 5 and 9 arrive as they were written in Access, through the IDENTITY_INSERT
            // prefix. Observaciones is not part of the insert.
            Assert.Equal("5|Juan|12|70.5;9|Pedro|3|0.0", Consultar("SELECT group_concat(Id || '|' || Nombre || '|' || Celda || '|' || Peso, ';') FROM Internos"));
        }

        [Fact]
        public void PasarTablasConOmitirMensajePasaPorAltoLosDuplicados()
        {
            string[] rutas = Preparar();
            // This flag stays set on the shared instance, which is why the other test resets it to
            // false.
            Sistema.getInstancia.OMITIRMENSAJE = true;
            Sistema.getInstancia.PasarTablas(rutas[0], rutas[1], true);
            // Every row is a duplicate now; a message would need a display, which the tests don't have.
            Sistema.getInstancia.PasarTablas(rutas[0], rutas[1], true);

            // The counts stay at 2 because every insert in the second pass fails on its primary
            // key and is skipped silently.
            Assert.Equal(2L, Consultar("SELECT count(*) FROM Personal"));
            Assert.Equal(2L, Consultar("SELECT count(*) FROM Internos"));
        }
    }
}
