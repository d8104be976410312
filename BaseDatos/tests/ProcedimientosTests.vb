''' <summary>
''' Tests clsSQL's stored-procedure calls, each against its own database from NuevaBase.
''' BaseConProcedimiento builds a table and a procedure with two input and three output parameters,
''' then fills clsSQL's parameter list. The tests call procedures either through that list or
''' through three parallel Collections of names, values and direction words, and read outputs back
''' by name. The list stays between calls until InicializarParametros empties it, and reading a NULL
''' or unknown output gives 0 or "".
''' </summary>
Public Class ProcedimientosTests
    Private Shared Function BaseConProcedimiento(ByVal NombreBase As String) As clsSQL
        Dim Sql As clsSQL = NuevaBase(NombreBase)
        Sql.EjecutarQuery("CREATE TABLE Personal (Legajo int, Nombre nvarchar(50))")
        ' Each call inserts one row, sets @Total to the row count, @Saludo to a greeting and @Nada
        ' to NULL, and returns every row ordered by Legajo, so Tables(0) grows by one row per
        ' call.
        Sql.EjecutarQuery("CREATE PROCEDURE AltaPersonal @Legajo int, @Nombre nvarchar(50), @Total int OUTPUT, @Saludo nvarchar(50) OUTPUT, @Nada int OUTPUT AS " &
                          "INSERT INTO Personal VALUES (@Legajo, @Nombre); SET @Total = (SELECT count(*) FROM Personal); " &
                          "SET @Saludo = 'Hola ' || @Nombre; SET @Nada = NULL; SELECT Legajo, Nombre FROM Personal ORDER BY Legajo")
        ' Clears the list so exactly these five parameters, added in the procedure's declaration
        ' order, are sent.
        Sql.InicializarParametros()
        Sql.AgregarParametro("@Legajo", 7, SqlDbType.Int, ParameterDirection.Input)
        Sql.AgregarParametro("@Nombre", "Ana", ParameterDirection.Input)
        ' Output parameters start with placeholder values that the call overwrites; @Nada starts
        ' at 5 but later reads as 0 because the procedure sets it to NULL.
        Sql.AgregarParametro("@Total", 0, ParameterDirection.Output)
        Sql.AgregarParametro("@Saludo", "-", ParameterDirection.Output)
        Sql.AgregarParametro("@Nada", 5, ParameterDirection.Output)
        Return Sql
    End Function

    <Fact>
    Public Sub LlamarStoredProcedureConLaListaDeParametros()
        Dim Sql As clsSQL = BaseConProcedimiento("ProcedimientoLista")
        Sql.LlamarStoredProcedure("AltaPersonal")

        Assert.Equal(New Object() {7, "Ana"}, Sql.DataSet.Tables(0).Rows(0).ItemArray)
        Assert.Equal(1, Sql.ObtenerValorParametroOutInteger("@Total"))
        Assert.Equal("Hola Ana", Sql.ObtenerValorParametroOutString("@Saludo"))
        ' A NULL output reads as 0 through the integer getter and as "" through the string getter,
        ' the same results as for a name that was never added.
        Assert.Equal(0, Sql.ObtenerValorParametroOutInteger("@Nada"))
        Assert.Equal("", Sql.ObtenerValorParametroOutString("@Nada"))
        Assert.Equal(0, Sql.ObtenerValorParametroOutInteger("@NoExiste"))
        Assert.Equal("", Sql.ObtenerValorParametroOutString("@NoExiste"))
        ' A failed call raises SqlException but leaves the list usable: the next call succeeds and
        ' @Total reaches 2, counting the row from the first call.
        Assert.Throws(Of SqlException)(Sub() Sql.LlamarStoredProcedure("NoExiste"))
        Sql.LlamarStoredProcedure("AltaPersonal")
        Assert.Equal(2, Sql.ObtenerValorParametroOutInteger("@Total"))
    End Sub

    <Fact>
    Public Sub LlamarStoredProcedureConLasTresColecciones()
        Dim Sql As clsSQL = NuevaBase("ProcedimientoColecciones")
        ' The procedure is created under a bracketed, schema-qualified name but is called below by
        ' its plain name.
        Sql.EjecutarQuery("CREATE PROCEDURE [dbo].[Buscar] @Nombre nvarchar(50), @Legajo nvarchar(10), @Resultado nvarchar(50) OUTPUT AS " &
                          "SET @Resultado = @Nombre || ' ' || coalesce(@Legajo, 'sin legajo'); SELECT @Resultado AS Resultado")
        Dim Nombres As New Collection From {"@Nombre", "@Legajo", "@Resultado"}
        ' The empty value for @Legajo arrives as NULL, since coalesce substitutes 'sin legajo' and
        ' the result is "Ana sin legajo".
        Dim Valores As New Collection From {"Ana", "", ""}
        ' Each word sets the direction of the parameter at the same position in the Nombres and
        ' Valores collections.
        Dim Tipos As New Collection From {"IN", "IN", "OUT"}

        Assert.Throws(Of SqlException)(Sub() Sql.LlamarStoredProcedure("NoExiste", Nombres, Valores, Tipos))
        Sql.LlamarStoredProcedure("Buscar", Nombres, Valores, Tipos)
        Assert.Equal("Ana sin legajo", Sql.DataSet.Tables(0).Rows(0)("Resultado"))
        Assert.Equal("Ana sin legajo", Sql.ObtenerValorParametroOutString("@Resultado"))
    End Sub

    <Fact>
    Public Sub LaListaDeParametrosSeModificaYSeConservaEntreLlamadas()
        Dim Sql As clsSQL = BaseConProcedimiento("ProcedimientoReglas")
        ' Adding and then removing @Sobra by name leaves the original five in their original
        ' order, as the name assertion confirms.
        Sql.AgregarParametro("@Sobra", 1, ParameterDirection.Input)
        Sql.EliminarParametro("@Sobra")
        Sql.LlamarStoredProcedure("AltaPersonal")
        ' Changes value and type in place: Parametros(1), which is 1-based, is still @Legajo, now
        ' BigInt.
        Sql.ModificarParametro("@Legajo", 8, SqlDbType.BigInt, ParameterDirection.Input)
        Sql.LlamarStoredProcedure("AltaPersonal")

        Assert.Equal({"@Legajo", "@Nombre", "@Total", "@Saludo", "@Nada"}, Sql.Parametros.Cast(Of clsParametro).Select(Function(P) P.Nombre))
        Assert.Equal(SqlDbType.BigInt, CType(Sql.Parametros(1), clsParametro).Tipo)
        ' The second call inserts Legajo 8, so it sits in Rows(1) after the 7 from the first call,
        ' and @Total is 2.
        Assert.Equal(New Object() {8, "Ana"}, Sql.DataSet.Tables(0).Rows(1).ItemArray)
        Assert.Equal(2, Sql.ObtenerValorParametroOutInteger("@Total"))
        Sql.InicializarParametros()
        Assert.Equal(0, Sql.Parametros.Count)
    End Sub
End Class
