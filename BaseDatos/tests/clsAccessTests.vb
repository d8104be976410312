Imports System.IO

Public Class clsAccessTests
    ' An empty file is an empty Access database for the engine stand-in; clsAccess itself fills it.
    Private Shared Function NuevaBase(ByVal Access2007 As Boolean) As clsAccess
        ' Access2007 picks the .accdb or .mdb extension and is also passed to the constructor, so
        ' each theory runs once per format.
        Dim Ruta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & If(Access2007, ".accdb", ".mdb"))
        File.WriteAllBytes(Ruta, New Byte() {})
        Dim Base As New clsAccess(Ruta, Access2007)
        Base.EjecutarQuery("CREATE TABLE Internos (Id INTEGER PRIMARY KEY, Nombre TEXT(50), Ingreso DATETIME, Celda SHORT)")
        Base.EjecutarQuery("INSERT INTO Internos VALUES (1, 'Juan', '2015-04-01 10:30:00', 12)")
        Return Base
    End Function

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub EjecutarQueryDevuelveLasFilasSinNulos(ByVal Access2007 As Boolean)
        Dim Base As clsAccess = NuevaBase(Access2007)
        ' Only Id is given, so the other columns are NULL; the second row assertion shows them
        ' read back as "", Date.MinValue and 0.
        Base.EjecutarQuery("INSERT INTO Internos (Id) VALUES (2)")
        Base.EjecutarQuery("SELECT * FROM [Internos] ORDER BY Id")

        Dim Filas As DataRowCollection = Base.DataSet.Tables(0).Rows
        Assert.Equal({1, "Juan", New Date(2015, 4, 1, 10, 30, 0), CShort(12)}, Filas(0).ItemArray)
        Assert.Equal({2, "", Date.MinValue, CShort(0)}, Filas(1).ItemArray)
        Assert.ThrowsAny(Of Exception)(Sub() Base.EjecutarQuery("SELECT * FROM NoExiste"))
        ' After the failed query the same object still works, and the new result replaces the
        ' DataSet: Tables(0) now has 2 rows.
        Base.EjecutarQuery("SELECT Id FROM Internos")
        Assert.Equal(2, Base.DataSet.Tables(0).Rows.Count)
        ' Construction opens the database, so a missing file fails at New rather than at the first
        ' query.
        Assert.ThrowsAny(Of Exception)(Function() New clsAccess(Path.Combine(Path.GetTempPath(), "NoExiste.mdb"), Access2007))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub ObtenerTablasDaLasTablasConSusColumnas(ByVal Access2007 As Boolean)
        Dim Base As clsAccess = NuevaBase(Access2007)
        Base.EjecutarQuery("CREATE TABLE Personal (Legajo LONG NOT NULL, Activo YESNO)")
        ' The view must not appear in ObtenerTablas, which returns only Internos and Personal.
        Base.EjecutarQuery("CREATE VIEW VistaInternos AS SELECT Nombre FROM Internos")

        Dim Tablas As Collection = Base.ObtenerTablas()
        Assert.Equal({"Internos", "Personal"}, Tablas.Cast(Of Tabla).Select(Function(T) T.Nombre))
        ' Tablas is a 1-based Collection, so Tablas(1) is Internos, with type codes 3, 130, 7 and
        ' 2. In the next assertion Legajo's 16 is the fixed-length bit alone because it is NOT
        ' NULL, and Activo's 112 is 0x10 plus 0x60.
        Assert.Equal({"Id|3", "Nombre|130", "Ingreso|7", "Celda|2"},
                     CType(Tablas(1), Tabla).Columnas.Cast(Of Columna).Select(Function(C) C.Nombre & "|" & C.Tipo))
        ' COLUMN_FLAGS: fixed length 0x10, nullable 0x60.
        Assert.Equal({"Legajo|3|16", "Activo|11|112"},
                     CType(Tablas(2), Tabla).Columnas.Cast(Of Columna).Select(Function(C) C.Nombre & "|" & C.Tipo & "|" & C.Flag))
    End Sub
End Class
