''' <summary>
''' Tests clsSQL, each test on a database name of its own. It covers opening by server, database and
''' credentials or by a full connection string, and query results with NULLs replaced by defaults.
''' It also covers column metadata, backup and restore under a new name, and the ChequearCadenaVacia
''' and ChequearNull value helpers.
''' </summary>
Public Class clsSQLTests
    <Fact>
    Public Sub NewAbreLaBaseOFalla()
        Dim Sql As clsSQL = NuevaBase("Abrir")
        Sql.EjecutarQuery("CREATE TABLE Personal (Legajo int)")
        ' The connection-string constructor reaches the same "Abrir" database and sees the table
        ' the first instance created; the count comes back as a Long 0.
        Dim PorCadena As New clsSQL("Data Source=" & DataSource & ";Initial Catalog=Abrir;User ID=sa;Password=clave;")
        PorCadena.EjecutarQuery("SELECT count(*) AS Cantidad FROM Personal")
        Assert.Equal(0L, PorCadena.DataSet.Tables(0).Rows(0)("Cantidad"))
        ' Port 1 with a 2-second Connect Timeout makes the constructor itself throw, because
        ' opening happens in New.
        Assert.ThrowsAny(Of Exception)(Function() New clsSQL("Data Source=127.0.0.1,1;Initial Catalog=Abrir;User ID=sa;Password=clave;Connect Timeout=2"))
    End Sub

    <Fact>
    Public Sub EjecutarQueryDevuelveLasFilasSinNulos()
        Dim Sql As clsSQL = NuevaBase("Consultas")
        ' "]]" escapes a closing bracket, so the table is named "Internos] A", and every statement
        ' must double the bracket the same way.
        Sql.EjecutarQuery("CREATE TABLE [Internos]] A] (Id int, Nombre nvarchar(50), Ingreso datetime, Activo bit)")
        ' Two statements run in one call; 'O''Brien' stores a single quote, and the second row
        ' gets only Id, so it reads back as "", Date.MinValue and False.
        Sql.EjecutarQuery("INSERT INTO [Internos]] A] VALUES (1, 'O''Brien', '2015-04-01 10:30:00', 1); INSERT INTO [Internos]] A] (Id) VALUES (2)")
        Sql.EjecutarQuery("SELECT * FROM [Internos]] A] ORDER BY Id")

        Dim Filas As DataRowCollection = Sql.DataSet.Tables(0).Rows
        Assert.Equal(New Object() {1, "O'Brien", New Date(2015, 4, 1, 10, 30, 0), True}, Filas(0).ItemArray)
        Assert.Equal(New Object() {2, "", Date.MinValue, False}, Filas(1).ItemArray)
        Assert.Throws(Of SqlException)(Sub() Sql.EjecutarQuery("SELECT * FROM NoExiste"))
        ' After the SqlException the same object still runs queries, and the new result replaces
        ' the DataSet.
        Sql.EjecutarQuery("SELECT Id FROM [Internos]] A]")
        Assert.Equal(2, Sql.DataSet.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ObtenerColumnasDaNombreTipoYAutonumerico()
        Dim Sql As clsSQL = NuevaBase("Columnas")
        ' Only the IDENTITY column reports Autonumerico True. EsNumerico holds for int and bit,
        ' and EsFecha only for datetime.
        Sql.EjecutarQuery("CREATE TABLE Internos (Id int IDENTITY(1,1) PRIMARY KEY, Nombre nvarchar(50), Ingreso datetime, Activo bit)")

        Dim Columnas As List(Of Columna) = Sql.ObtenerColumnas("Internos").Cast(Of Columna).ToList()
        Assert.Equal({"Id|int|True", "Nombre|nvarchar|False", "Ingreso|datetime|False", "Activo|bit|False"},
                     Columnas.Select(Function(C) C.Nombre & "|" & C.Tipo & "|" & C.Autonumerico))
        Assert.Equal({True, False, False, True}, Columnas.Select(Function(C) C.EsNumerico()))
        Assert.Equal({False, False, True, False}, Columnas.Select(Function(C) C.EsFecha()))
    End Sub

    <Fact>
    Public Sub HacerBackupYRestaurarloConOtroNombre()
        Dim Sql As clsSQL = NuevaBase("Origen")
        Sql.EjecutarQuery("CREATE TABLE Personal (Legajo int); INSERT INTO Personal VALUES (7)")
        ' The backup file sits in the server's own folder, and its name contains an apostrophe.
        Dim Archivo As String = Path.Combine(Servidor.Carpeta, "Origen's.bak")

        Sql.HacerBackup("Origen", Archivo)
        ' The target folder is passed with a trailing separator.
        Sql.RestaurarBackup("Origen", "Destino", Archivo, Servidor.Carpeta & Path.DirectorySeparatorChar)

        Dim Restaurada As clsSQL = NuevaBase("Destino")
        Restaurada.EjecutarQuery("SELECT Legajo FROM Personal")
        Assert.Equal(7, Restaurada.DataSet.Tables(0).Rows(0)("Legajo"))
    End Sub

    <Fact>
    Public Sub ChequearCadenaVaciaYChequearNull()
        Dim Sql As clsSQL = NuevaBase("Valores")
        Assert.Equal(DBNull.Value, Sql.ChequearCadenaVacia(""))
        Assert.Equal(DBNull.Value, Sql.ChequearCadenaVacia(Nothing))
        ' Non-empty text is converted to a number: "12" gives 12, while "doce" throws
        ' InvalidCastException.
        Assert.Equal(12, Sql.ChequearCadenaVacia("12"))
        Assert.Throws(Of InvalidCastException)(Function() Sql.ChequearCadenaVacia("doce"))
        ' ChequearNull maps DBNull to "" and passes any other value through unchanged.
        Assert.Equal("", Sql.ChequearNull(DBNull.Value))
        Assert.Equal(5, Sql.ChequearNull(5))
    End Sub
End Class
