// Stand-in for Microsoft SQL Server, which can't be had here. It listens on a loopback TCP port,
// answers Mono's SqlClient over TDS 7.4 (no encryption, SQL logins not checked) and hands all SQL
// to SQLite through Mono.Data.Sqlite: each database is the file <data folder>/<name>.mdf, made when
// missing. It does only what BaseDatos and the converter need: batches, the sys catalog views that
// clsSQL reads, IDENTITY_INSERT, BACKUP and RESTORE as file copies.
// Run: mono SqlServer.exe [port (1433)] [data folder (the current one)]
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public class ServidorTds
    {
        const string Parte = @"(?:\[(?:[^\]]|\]\])*\]|\w+)", Nombre = "(" + Parte + @"(?:\." + Parte + ")*)";
        const string Literal = @"('(?:[^']|'')*')";
        static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 };
        readonly TcpListener escucha;
        public string Carpeta { get; }
        public int Puerto => ((IPEndPoint)escucha.LocalEndpoint).Port;

        public ServidorTds(int puerto, string carpeta)
        {
            Carpeta = Path.GetFullPath(carpeta);
            Directory.CreateDirectory(Carpeta);
            escucha = new TcpListener(IPAddress.Loopback, puerto);
        }

        public static void Main(string[] args)
        {
            var servidor = new ServidorTds(args.Length > 0 ? int.Parse(args[0]) : 1433, args.Length > 1 ? args[1] : ".");
            servidor.Iniciar();
            Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + servidor.Puerto + ", databases in " + servidor.Carpeta);
            Thread.Sleep(Timeout.Infinite);
        }

        public void Iniciar()
        {
            escucha.Start();
            new Thread(() => { while (true) { var c = escucha.AcceptTcpClient(); new Thread(() => Atender(c)) { IsBackground = true }.Start(); } }) { IsBackground = true }.Start();
        }

        void Atender(TcpClient cliente)
        {
            using (cliente)
            using (var s = cliente.GetStream())
            {
                SqliteConnection db = null;
                try
                {
                    byte tipo;
                    byte[] m;
                    while ((m = LeerMensaje(s, out tipo)) != null)
                    {
                        var w = new BinaryWriter(new MemoryStream());
                        var r = new BinaryReader(new MemoryStream(m));
                        if (tipo == 0x12) Prelogin(w);
                        else if (tipo == 0x10) db = Login(m, w);
                        else if (tipo == 0x06) Done(w, 0xFD, 0x20, 0);
                        else if (tipo == 0x01 || tipo == 0x03)
                        {
                            r.ReadBytes(r.ReadInt32() - 4); // ALL_HEADERS
                            if (tipo == 0x01) Lote(db, Encoding.Unicode.GetString(r.ReadBytes(m.Length - (int)r.BaseStream.Position)), w);
                            else Rpc(db, r, w);
                        }
                        Enviar(s, ((MemoryStream)w.BaseStream).ToArray());
                    }
                }
                catch (IOException) { }
                finally { db?.Dispose(); }
            }
        }

        static byte[] LeerMensaje(Stream s, out byte tipo)
        {
            var mensaje = new MemoryStream();
            byte estado;
            tipo = 0;
            do
            {
                var h = new byte[8];
                if (!LeerTodo(s, h)) return null;
                tipo = h[0];
                estado = h[1];
                var datos = new byte[(h[2] << 8 | h[3]) - 8];
                if (!LeerTodo(s, datos)) return null;
                mensaje.Write(datos, 0, datos.Length);
            } while ((estado & 1) == 0);
            return mensaje.ToArray();
        }

        static bool LeerTodo(Stream s, byte[] b)
        {
            for (int n = 0, k; n < b.Length; n += k)
                if ((k = s.Read(b, n, b.Length - n)) == 0) return false;
            return true;
        }

        static void Enviar(Stream s, byte[] datos)
        {
            byte id = 1;
            for (int i = 0; ; i += 4088)
            {
                int n = Math.Min(4088, datos.Length - i);
                bool ultimo = i + n >= datos.Length;
                s.Write(new byte[] { 0x04, (byte)(ultimo ? 1 : 0), (byte)((n + 8) >> 8), (byte)(n + 8), 0, 0, id++, 0 }, 0, 8);
                s.Write(datos, i, n);
                if (ultimo) return;
            }
        }

        static void Prelogin(BinaryWriter w)
        {
            // VERSION 11.0, ENCRYPTION not supported, INSTOPT accepted, MARS off.
            w.Write(new byte[] { 0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, 0xFF,
                11, 0, 0, 0, 0, 0, 2, 0, 0 });
        }

        SqliteConnection Login(byte[] m, BinaryWriter w)
        {
            string baseDatos = Encoding.Unicode.GetString(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 70) * 2);
            var db = new SqliteConnection("Data Source=" + Path.Combine(Carpeta, (baseDatos == "" ? "master" : baseDatos) + ".mdf") + ";Default Timeout=10");
            db.Open();
            // The catalog here differs from SQL Server's. system_type_id and user_type_id hold
            // type names such as int instead of numeric ids, and sys.objects lists only tables,
            // each with type U.
            Ejecutar(db, "ATTACH ':memory:' AS sys; CREATE TABLE sys.objects (object_id int, name nvarchar, type nvarchar); " +
                "CREATE TABLE sys.columns (object_id int, name nvarchar, system_type_id nvarchar, user_type_id nvarchar, is_identity bit); " +
                "CREATE TABLE sys.types (system_type_id nvarchar, user_type_id nvarchar PRIMARY KEY, name nvarchar)");
            const string programa = "SQL Server stand-in";
            w.Write((byte)0xAD);
            w.Write((short)(1 + 4 + 1 + 2 * programa.Length + 4));
            w.Write((byte)1);
            w.Write(new byte[] { 0x74, 0, 0, 4 });
            BVarChar(w, programa);
            w.Write(new byte[] { 11, 0, 0, 0 });
            w.Write((byte)0xE3); // ENVCHANGE: the collation that SqlClient writes with string parameters
            w.Write((short)8);
            w.Write((byte)7);
            w.Write((byte)5);
            w.Write(Collation);
            w.Write((byte)0);
            Done(w, 0xFD, 0, 0);
            return db;
        }

        void Lote(SqliteConnection db, string sql, BinaryWriter w)
        {
            try
            {
                Ejecutar(db, sql, new Dictionary<string, object>(), w, 0xFD);
                Done(w, 0xFD, 0, 0);
            }
            catch (Exception e) { Error(w, e, 0xFD); }
        }

        // An RPC request: a stored procedure, or sp_executesql for a command with parameters. The
        // OUTPUT parameters go back with their last values, in the type they came in.
        void Rpc(SqliteConnection db, BinaryReader r, BinaryWriter w)
        {
            int largo = r.ReadUInt16();
            string proc = largo == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "") : SinCorchetes(Encoding.Unicode.GetString(r.ReadBytes(largo * 2)));
            r.ReadUInt16();
            var parametros = new List<(string Nombre, bool Salida, byte[] Tipo, object Valor)>();
            var valores = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            while (r.BaseStream.Position < r.BaseStream.Length)
            {
                string nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                bool salida = (r.ReadByte() & 1) != 0;
                object valor = LeerValor(r, out var tipo);
                parametros.Add((nombre, salida, tipo, valor));
                valores[nombre] = valor;
            }
            try
            {
                string cuerpo = null;
                if (proc.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase)) cuerpo = (string)parametros[0].Valor;
                else
                    try { using (var cmd = new SqliteCommand("SELECT cuerpo FROM __procedimientos WHERE nombre = @nombre", db)) { cmd.Parameters.AddWithValue("@nombre", proc); cuerpo = cmd.ExecuteScalar() as string; } }
                    catch (SqliteException) { }
                if (cuerpo == null) throw new Exception("Could not find stored procedure '" + proc + "'.");
                Ejecutar(db, cuerpo, valores, w, 0xFF);
                for (int i = 0; i < parametros.Count; i++)
                {
                    if (!parametros[i].Salida) continue;
                    w.Write((byte)0xAC);
                    w.Write((short)i);
                    BVarChar(w, parametros[i].Nombre);
                    w.Write((byte)1);
                    w.Write(0);
                    w.Write((short)1);
                    w.Write(parametros[i].Tipo);
                    Valor(w, parametros[i].Tipo, valores[parametros[i].Nombre]);
                }
                Done(w, 0xFE, 0, 0);
            }
            catch (Exception e) { Error(w, e, 0xFE); }
        }

        // Reads a parameter's TYPE_INFO (kept as its bytes) and its value.
        static object LeerValor(BinaryReader r, out byte[] tipo)
        {
            byte t = r.ReadByte();
            bool cadena = t == 0xE7 || t == 0xEF || t == 0xA7 || t == 0xAF;
            tipo = new byte[cadena ? 8 : t == 0x6A || t == 0x6C ? 4 : 2];
            tipo[0] = t;
            r.Read(tipo, 1, tipo.Length - 1);
            if (cadena)
            {
                var b = new MemoryStream();
                if (tipo[1] == 0xFF && tipo[2] == 0xFF)
                {
                    if (r.ReadUInt64() == ulong.MaxValue) return DBNull.Value;
                    for (int n; (n = r.ReadInt32()) > 0;) b.Write(r.ReadBytes(n), 0, n);
                }
                else
                {
                    int n = r.ReadUInt16();
                    if (n == 0xFFFF) return DBNull.Value;
                    b.Write(r.ReadBytes(n), 0, n);
                }
                return (t >= 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetString(b.ToArray());
            }
            int largo = r.ReadByte();
            if (largo == 0) return DBNull.Value;
            var d = r.ReadBytes(largo);
            switch (t)
            {
                case 0x26: return largo == 1 ? d[0] : largo == 2 ? BitConverter.ToInt16(d, 0) : largo == 4 ? BitConverter.ToInt32(d, 0) : (object)BitConverter.ToInt64(d, 0);
                case 0x68: return d[0] != 0;
                case 0x6D: return largo == 4 ? BitConverter.ToSingle(d, 0) : (object)BitConverter.ToDouble(d, 0);
                case 0x6F: return Base1900.AddDays(BitConverter.ToInt32(d, 0)).AddMilliseconds(BitConverter.ToInt32(d, 4) / 0.3);
                case 0x6E: return (largo == 4 ? BitConverter.ToInt32(d, 0) : (long)BitConverter.ToInt32(d, 0) << 32 | BitConverter.ToUInt32(d, 4)) / 10000m;
                default:
                    Array.Resize(ref d, 17);
                    return new decimal(BitConverter.ToInt32(d, 1), BitConverter.ToInt32(d, 5), BitConverter.ToInt32(d, 9), d[0] == 0, tipo[3]);
            }
        }

        /// <summary>
        /// Every error is sent as number 50000, class 16, state 1. SQL Server instead reports each
        /// error under its own number, for example 2627 for a duplicate key.
        /// </summary>
        static void Error(BinaryWriter w, Exception e, byte done)
        {
            string mensaje = e.Message;
            var b = new BinaryWriter(new MemoryStream());
            b.Write(50000);
            b.Write((byte)1);
            b.Write((byte)16);
            b.Write((short)mensaje.Length);
            b.Write(Encoding.Unicode.GetBytes(mensaje));
            BVarChar(b, "");
            BVarChar(b, "");
            b.Write(1);
            var datos = ((MemoryStream)b.BaseStream).ToArray();
            w.Write((byte)0xAA);
            w.Write((short)datos.Length);
            w.Write(datos);
            Done(w, done, 0x02, 0);
        }

        // Runs a batch or a procedure's body: first the T-SQL that SQLite lacks, then each
        // statement in turn, with the parameters bound by name.
        void Ejecutar(SqliteConnection db, string sql, Dictionary<string, object> valores, BinaryWriter w, byte done)
        {
            var crear = Regex.Match(sql, @"^\s*CREATE\s+PROC(?:EDURE)?\s+" + Nombre + @".*?\bAS\b(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
            if (crear.Success)
            {
                Ejecutar(db, "CREATE TABLE IF NOT EXISTS __procedimientos (nombre TEXT PRIMARY KEY COLLATE NOCASE, cuerpo TEXT); " +
                    "INSERT OR REPLACE INTO __procedimientos VALUES (@nombre, @cuerpo)", "@nombre", SinCorchetes(crear.Groups[1].Value), "@cuerpo", crear.Groups[2].Value);
                sql = "";
            }
            // SET IDENTITY_INSERT is removed and does nothing. Unlike SQL Server, which refuses
            // explicit values in an identity column while it is OFF, this stub accepts them either
            // way.
            sql = Regex.Replace(sql, @"SET\s+IDENTITY_INSERT\s+" + Nombre + @"\s+(ON|OFF)|ALTER\s+DATABASE\s+" + Nombre + @"\s+SET\s+RECOVERY\s+\w+", "", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"BACKUP\s+DATABASE\s+" + Nombre + @"\s+TO\s+DISK\s*=\s*" + Literal, a =>
            {
                File.Copy(Path.Combine(Carpeta, SinCorchetes(a.Groups[1].Value) + ".mdf"), SinComillas(a.Groups[2].Value), true);
                return "";
            }, RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"RESTORE\s+DATABASE\s+" + Nombre + @"\s+FROM\s+DISK\s*=\s*" + Literal + @"(?:\s+WITH\s+MOVE\s+" + Literal + @"\s+TO\s+" + Literal + @")?(?:\s*,\s*MOVE\s+" + Literal + @"\s+TO\s+" + Literal + ")*", a =>
            {
                File.Copy(SinComillas(a.Groups[2].Value), a.Groups[4].Success ? SinComillas(a.Groups[4].Value) : Path.Combine(Carpeta, SinCorchetes(a.Groups[1].Value) + ".mdf"), true);
                return "";
            }, RegexOptions.IgnoreCase);
            // is_identity is true only when the declared type contains IDENTITY. Such a column
            // generates no values, because SQLite makes only a column declared exactly INTEGER
            // PRIMARY KEY a rowid alias; SQL Server would number the omitted column.
            if (sql.IndexOf("sys.", StringComparison.OrdinalIgnoreCase) >= 0)
                Ejecutar(db, "DELETE FROM sys.objects; DELETE FROM sys.columns; DELETE FROM sys.types; " +
                    "INSERT INTO sys.objects SELECT rowid, name, 'U' FROM main.sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite!_%' ESCAPE '!' AND name <> '__procedimientos'; " +
                    "INSERT INTO sys.columns SELECT object_id, name, tipo, tipo, identidad FROM (SELECT o.object_id, c.name, " +
                    "lower(substr(c.type, 1, min(instr(c.type || ' ', ' '), instr(c.type || '(', '(')) - 1)) AS tipo, " +
                    "instr(upper(c.type), 'IDENTITY') > 0 AS identidad FROM sys.objects o JOIN pragma_table_info(o.name) c); " +
                    // As on SQL Server, sysname shares its system_type_id with nvarchar.
                    "INSERT INTO sys.types SELECT DISTINCT system_type_id, system_type_id, system_type_id FROM sys.columns " +
                    "UNION SELECT 'nvarchar', 'sysname', 'sysname'");
            foreach (var sentencia in Sentencias(sql))
            {
                var set = Regex.Match(sentencia, @"^SET\s+(@\w+)\s*=(.*)$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                using (var cmd = new SqliteCommand(set.Success ? "SELECT " + set.Groups[2].Value : sentencia, db))
                {
                    foreach (Match p in Regex.Matches(cmd.CommandText, @"@\w+"))
                        if (!cmd.Parameters.Contains(p.Value))
                            cmd.Parameters.AddWithValue(p.Value, valores.TryGetValue(p.Value, out var v) ? v : DBNull.Value);
                    if (set.Success) { valores[set.Groups[1].Value] = cmd.ExecuteScalar(); continue; }
                    using (var r = cmd.ExecuteReader())
                        Done(w, done, 0x11, r.FieldCount > 0 ? Resultados(r, w) : Math.Max(r.RecordsAffected, 0));
                }
            }
        }

        static void Ejecutar(SqliteConnection db, string sql, params object[] parametros)
        {
            using (var cmd = new SqliteCommand(sql, db))
            {
                for (int i = 0; i < parametros.Length; i += 2) cmd.Parameters.AddWithValue((string)parametros[i], parametros[i + 1]);
                cmd.ExecuteNonQuery();
            }
        }

        // Splits on ';' outside literals, and turns [name] (with ]] inside) into "name" for SQLite.
        static IEnumerable<string> Sentencias(string sql)
        {
            var actual = new StringBuilder();
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (c == '\'' || c == '"')
                {
                    int fin = i;
                    while (++fin < sql.Length && (sql[fin] != c || (fin + 1 < sql.Length && sql[fin + 1] == c && ++fin > 0))) { }
                    actual.Append(sql, i, Math.Min(fin + 1, sql.Length) - i);
                    i = fin;
                }
                else if (c == '[')
                {
                    var nombre = Regex.Match(sql.Substring(i), @"^\[((?:[^\]]|\]\])*)\]");
                    actual.Append('"').Append(nombre.Groups[1].Value.Replace("]]", "]").Replace("\"", "\"\"")).Append('"');
                    i += nombre.Length - 1;
                }
                else if (c == ';') { if (actual.ToString().Trim() != "") yield return actual.ToString().Trim(); actual.Clear(); }
                else actual.Append(c);
            }
            if (actual.ToString().Trim() != "") yield return actual.ToString().Trim();
        }

        static string SinCorchetes(string nombre)
        {
            nombre = nombre.Substring(nombre.LastIndexOf('.') + 1);
            return nombre.StartsWith("[") ? nombre.Substring(1, nombre.Length - 2).Replace("]]", "]") : nombre;
        }

        static string SinComillas(string literal) => literal.Substring(1, literal.Length - 2).Replace("''", "'");

        // Sends COLMETADATA and the rows; the types follow each column's declared type, or its values.
        static long Resultados(SqliteDataReader r, BinaryWriter w)
        {
            var filas = new List<object[]>();
            while (r.Read())
            {
                var fila = new object[r.FieldCount];
                r.GetValues(fila);
                filas.Add(fila);
            }
            w.Write((byte)0x81);
            w.Write((short)r.FieldCount);
            var tipos = new byte[r.FieldCount][];
            for (int i = 0; i < r.FieldCount; i++)
            {
                object ejemplo = filas.Find(f => !(f[i] is DBNull))?[i];
                tipos[i] = TipoTds(r.GetDataTypeName(i), ejemplo);
                w.Write(0);
                w.Write((short)1);
                w.Write(tipos[i]);
                BVarChar(w, r.GetName(i));
            }
            foreach (var fila in filas)
            {
                w.Write((byte)0xD1);
                for (int i = 0; i < fila.Length; i++) Valor(w, tipos[i], fila[i]);
            }
            return filas.Count;
        }

        static byte[] TipoTds(string declarado, object ejemplo)
        {
            string tipo = Regex.Match(declarado ?? "", @"^\w*").Value.ToLowerInvariant();
            if (tipo == "" && ejemplo != null)
                tipo = ejemplo is long ? "bigint" : ejemplo is double ? "float" : "";
            switch (tipo)
            {
                case "tinyint": return new byte[] { 0x26, 1 };
                case "smallint": return new byte[] { 0x26, 2 };
                case "int": case "integer": return new byte[] { 0x26, 4 };
                case "bigint": return new byte[] { 0x26, 8 };
                case "bit": return new byte[] { 0x68, 1 };
                // Decimal, numeric, money and smallmoney columns go back as float. SQL Server
                // sends them as decimal or money types, which SqlClient reads as decimal.
                case "float": case "real": case "decimal": case "numeric": case "money": case "smallmoney": return new byte[] { 0x6D, 8 };
                // Date and smalldatetime columns go back as datetime, unlike SQL Server, which
                // sends each in its own type.
                case "datetime": case "smalldatetime": case "date": return new byte[] { 0x6F, 8 };
                default: return new byte[] { 0xE7, 0xFF, 0xFF, Collation[0], Collation[1], Collation[2], Collation[3], Collation[4] }; // nvarchar(max)
            }
        }

        static readonly DateTime Base1900 = new DateTime(1900, 1, 1);

        // Writes a value in the TDS type given by its TYPE_INFO bytes.
        static void Valor(BinaryWriter w, byte[] tipo, object v)
        {
            bool nulo = v == null || v is DBNull;
            var c = CultureInfo.InvariantCulture;
            if (tipo[0] == 0xE7 || tipo[0] == 0xEF || tipo[0] == 0xA7 || tipo[0] == 0xAF)
            {
                byte[] b = nulo ? null : (tipo[0] >= 0xE7 ? Encoding.Unicode : Encoding.GetEncoding(1252)).GetBytes(Convert.ToString(v, c));
                if (tipo[1] == 0xFF && tipo[2] == 0xFF)
                {
                    w.Write(nulo ? ulong.MaxValue : (ulong)b.Length);
                    if (nulo) return;
                    if (b.Length > 0) { w.Write(b.Length); w.Write(b); }
                    w.Write(0);
                }
                else
                {
                    w.Write(nulo ? ushort.MaxValue : (ushort)b.Length);
                    if (!nulo) w.Write(b);
                }
                return;
            }
            if (nulo) { w.Write((byte)0); return; }
            byte[] datos;
            switch (tipo[0])
            {
                case 0x26: datos = BitConverter.GetBytes(Convert.ToInt64(v, c)); Array.Resize(ref datos, tipo[1]); break;
                case 0x68: datos = new[] { (byte)(Convert.ToBoolean(v, c) ? 1 : 0) }; break;
                case 0x6D: datos = tipo[1] == 4 ? BitConverter.GetBytes(Convert.ToSingle(v, c)) : BitConverter.GetBytes(Convert.ToDouble(v, c)); break;
                case 0x6F:
                    var d = Convert.ToDateTime(v, c);
                    datos = new byte[8];
                    BitConverter.GetBytes((d.Date - Base1900).Days).CopyTo(datos, 0);
                    BitConverter.GetBytes((int)Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)).CopyTo(datos, 4);
                    break;
                case 0x6E:
                    long unidades = (long)Math.Round(Convert.ToDecimal(v, c) * 10000);
                    datos = tipo[1] == 4 ? BitConverter.GetBytes((int)unidades) : BitConverter.GetBytes(unidades << 32 | (unidades >> 32 & 0xFFFFFFFF));
                    break;
                default: // decimal and numeric, at the scale of their TYPE_INFO
                    var bits = decimal.GetBits(Math.Round(Convert.ToDecimal(v, c), tipo[3]) + new decimal(0, 0, 0, false, tipo[3]));
                    datos = new byte[17];
                    datos[0] = (byte)(bits[3] < 0 ? 0 : 1);
                    for (int i = 0; i < 3; i++) BitConverter.GetBytes(bits[i]).CopyTo(datos, 1 + 4 * i);
                    break;
            }
            w.Write((byte)datos.Length);
            w.Write(datos);
        }

        static void BVarChar(BinaryWriter w, string s)
        {
            w.Write((byte)s.Length);
            w.Write(Encoding.Unicode.GetBytes(s));
        }

        static void Done(BinaryWriter w, byte token, short estado, long filas)
        {
            w.Write(token);
            w.Write(estado);
            w.Write((short)0);
            w.Write(filas);
        }
    }
}
