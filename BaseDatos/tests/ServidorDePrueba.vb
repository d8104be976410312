''' <summary>
''' The SQL Server stand-in that the clsSQL tests talk to, started once on a free port.
''' </summary>
Friend Module ServidorDePrueba
    Friend ReadOnly Servidor As SqlServerStandIn.ServidorTds = Iniciar()

    Private Function Iniciar() As SqlServerStandIn.ServidorTds
        Dim Nuevo As New SqlServerStandIn.ServidorTds(0, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))
        Nuevo.Iniciar()
        Return Nuevo
    End Function

    Friend ReadOnly Property DataSource() As String
        Get
            Return "127.0.0.1," & Servidor.Puerto
        End Get
    End Property

    Friend Function NuevaBase(ByVal NombreBase As String) As clsSQL
        Return New clsSQL(DataSource, NombreBase, "sa", "clave")
    End Function
End Module
