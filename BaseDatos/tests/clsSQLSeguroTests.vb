''' <summary>
''' Tests clsSQLSeguro's screening of user text: Chequear checks one string and ChequearColeccion
''' checks a Collection. Plain text passes, and strings with a quote, percent sign, bracket,
''' underscore, semicolon or a DELETE statement fail. Nothing and an empty collection pass, and a
''' collection check stops at its first failing item.
''' </summary>
Public Class clsSQLSeguroTests
    Private ReadOnly Seguro As New clsSQLSeguro()

    <Fact>
    Public Sub ChequearAceptaTextoComun()
        Dim Parametros As New Collection From {"Juan Perez", "Pabellon 3"}
        Assert.True(Seguro.Chequear("Juan Perez"))
        Assert.True(Seguro.ChequearColeccion(Parametros))
    End Sub

    <Theory>
    <InlineData("O'Brien")>
    <InlineData("100%")>
    <InlineData("[dbo")>
    <InlineData("dbo]")>
    <InlineData("a_b")>
    <InlineData("x; drop table Internos")>
    <InlineData("Delete From Personal")>
    Public Sub ChequearRechazaCaracteresYSentenciasPeligrosas(ByVal Parametro As String)
        Assert.False(Seguro.Chequear(Parametro))
    End Sub

    <Fact>
    Public Sub ChequearDejaPasarNothingYColeccionVacia()
        Assert.True(Seguro.Chequear(Nothing))
        Assert.True(Seguro.ChequearColeccion(New Collection()))
    End Sub

    <Fact>
    Public Sub ChequearColeccionTerminaEnElPrimerFallo()
        ' The third item is not a String, so reaching it would throw.
        Dim Parametros As New Collection From {"Juan", "O'Brien", New Object()}
        Assert.False(Seguro.ChequearColeccion(Parametros))
    End Sub
End Class
