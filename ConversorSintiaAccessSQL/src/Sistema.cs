/*
 * Copies Access data into SQL Server one table at a time. Each Access table is read whole through
 * clsAccess, and its rows are sent one by one as parameterized INSERTs over a clsSQL connection
 * built from the "Sintia" connection string. For each table the list of shared columns is built
 * once and drives both the INSERT text and the parameter values, so column names and @p positions
 * stay in step. Callers reach PasarTablas through the single getInstancia object and set
 * OMITIRMENSAJE on it first.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Windows.Forms;
using BaseDatos;

namespace ConversorSintiaAccessSQL
{
    public class Sistema
    {
        /// <summary>
        /// Made on the first read of getInstancia and kept from then on, so an OMITIRMENSAJE value
        /// set once stays in force for later calls.
        /// </summary>
        private static Sistema instancia;

        // When set, a row that can't be inserted is passed over without a message.
        public bool OMITIRMENSAJE;

        public static Sistema getInstancia
        {
            get { return instancia ?? (instancia = new Sistema()); }
        }

        // Passes the rows of each Access table into the SQL table of the same name, over the
        // columns that both have. A table that the SQL database lacks is passed over.
        public void PasarTablas(string RutaPersonal, string RutaInternos, bool Access2007)
        {
            // One clsSQL serves both files, and its connection is opened and closed around each
            // table.
            clsSQL sql = new clsSQL(ConfigurationManager.ConnectionStrings["Sintia"].ConnectionString);
            foreach (string ruta in new[] { RutaPersonal, RutaInternos })
            {
                clsAccess access = new clsAccess(ruta, Access2007);
                foreach (Tabla tabla in access.ObtenerTablas())
                {
                    // Columns are taken from the SQL side in its order and kept only when the
                    // Access table has one of the same name, ignoring case. For example, Access
                    // Legajo, Nombre, Turno against SQL Legajo, Nombre yields two columns, and
                    // Turno is dropped.
                    List<Columna> columnas = sql.ObtenerColumnas(tabla.Nombre).Cast<Columna>()
                        .Where(c => tabla.Columnas.Cast<Columna>().Any(a => string.Equals(a.Nombre, c.Nombre, StringComparison.OrdinalIgnoreCase)))
                        .ToList();
                    if (columnas.Count == 0)
                    {
                        continue;
                    }
                    // Brackets the name and doubles any ']' inside it, so a]b becomes [a]]b].
                    string nombre = "[" + tabla.Nombre.Replace("]", "]]") + "]";
                    // The IDENTITY_INSERT prefix is part of the same command text, so it is
                    // already in effect on this connection when the insert runs. Each column gets
                    // a parameter named @p followed by its index in columnas.
                    string insert = (columnas.Any(c => c.Autonumerico) ? "SET IDENTITY_INSERT " + nombre + " ON; " : "") +
                        "INSERT INTO " + nombre + " (" + string.Join(", ", columnas.Select(c => "[" + c.Nombre.Replace("]", "]]") + "]")) +
                        ") VALUES (" + string.Join(", ", columnas.Select((c, i) => "@p" + i)) + ")";
                    access.EjecutarQuery("SELECT * FROM [" + tabla.Nombre + "]");
                    sql.AbrirConexion();
                    try
                    {
                        foreach (DataRow fila in access.DataSet.Tables[0].Rows)
                        {
                            SqlCommand command = new SqlCommand(insert, sql.Connection);
                            for (int i = 0; i < columnas.Count; i++)
                            {
                                // The DataRow is indexed by the SQL-side name.
                                // DataColumnCollection falls back to a case-insensitive match,
                                // which fits the case-insensitive filter above.
                                object valor = fila[columnas[i].Nombre];
                                // DateTime.MinValue is sent as DBNull, so it is stored as NULL.
                                command.Parameters.AddWithValue("@p" + i, valor.Equals(DateTime.MinValue) ? DBNull.Value : valor);
                            }
                            // Only SqlException is caught, so a failing row, such as a duplicate
                            // key, is skipped and the next row still runs. Any other exception
                            // leaves the method, and the finally block still closes the
                            // connection.
                            try
                            {
                                command.ExecuteNonQuery();
                            }
                            catch (SqlException ex)
                            {
                                if (!OMITIRMENSAJE)
                                {
                                    MessageBox.Show("Tabla " + tabla.Nombre + ": " + ex.Message);
                                }
                            }
                        }
                    }
                    finally
                    {
                        sql.CerrarConexion();
                    }
                }
            }
        }
    }
}
