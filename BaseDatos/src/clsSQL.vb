' Wraps a SQL Server connection to run queries and stored procedures, and leaves their results in
' the shared DataSet property with nulls in the first table replaced by default values. Each
' constructor builds the connection string, then opens and closes the connection once so that a
' bad server, database or login fails right away. Every execution method opens the connection,
' fills a new DataAdapter and DataSet, and closes the connection in a Finally block. Parameters
' build up in Parametros across calls until InicializarParametros replaces the collection. The
' last SqlCommand stays in Command so that output values can be read after a procedure has run.
Imports System.Data.SqlClient
Imports System.Data

Public Class clsSQL
    Public Class clsParametro
        Private c_Nombre As String
        Private c_Valor As Object
        Private c_Tipo As SqlDbType
        Private c_Direccion As ParameterDirection

        Public Property Nombre() As String
            Get
                Return c_Nombre
            End Get
            Set(ByVal value As String)
                c_Nombre = value
            End Set
        End Property

        Public Property Valor() As Object
            Get
                Return c_Valor
            End Get
            Set(ByVal value As Object)
                c_Valor = value
            End Set
        End Property

        Public Property Tipo() As SqlDbType
            Get
                Return c_Tipo
            End Get
            Set(ByVal value As SqlDbType)
                c_Tipo = value
            End Set
        End Property

        Public Property Direccion() As ParameterDirection
            Get
                Return c_Direccion
            End Get
            Set(ByVal value As ParameterDirection)
                c_Direccion = value
            End Set
        End Property

    End Class

#Region "Propiedades"
    ''' <summary>
    ''' Only the constructors copy this value into Connection; setting it later leaves Connection
    ''' unchanged.
    ''' </summary>
    Private c_ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return c_ConnectionString
        End Get
        Set(ByVal value As String)
            c_ConnectionString = value
        End Set
    End Property

    Private c_Connection As SqlConnection
    Public Property Connection() As SqlConnection
        Get
            Return c_Connection
        End Get
        Set(ByVal value As SqlConnection)
            c_Connection = value
        End Set
    End Property

    Private c_da As SqlDataAdapter
    Public Property DataAdapter() As SqlDataAdapter
        Get
            Return c_da
        End Get
        Set(ByVal value As SqlDataAdapter)
            c_da = value
        End Set
    End Property

    ''' <summary>
    ''' Each execution method replaces this, so it always holds the result of the latest call only.
    ''' </summary>
    Private c_ds As DataSet
    Public Property DataSet() As DataSet
        Get
            Return c_ds
        End Get
        Set(ByVal value As DataSet)
            c_ds = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the command from the last LlamarStoredProcedure call. The ObtenerValorParametroOut
    ''' functions read from it, so they must run after that call and before the next one.
    ''' </summary>
    Private c_Command As SqlCommand
    Public Property Command() As SqlCommand
        Get
            Return c_Command
        End Get
        Set(ByVal value As SqlCommand)
            c_Command = value
        End Set
    End Property

    ''' <summary>
    ''' Parameters added by AgregarParametro stay here for every later LlamarStoredProcedure(String)
    ''' call until InicializarParametros replaces the collection.
    ''' </summary>
    Private c_Parametros As Collection
    Public Property Parametros() As Collection
        Get
            Return c_Parametros
        End Get
        Set(ByVal value As Collection)
            c_Parametros = value
        End Set
    End Property

    ''' <summary>
    ''' AgregarParametro points this at each new parameter before adding it, so after a call it
    ''' refers to the last parameter added.
    ''' </summary>
    Private c_Parametro As Global.BaseDatos.clsParametro
    Public Property Parametro() As Global.BaseDatos.clsParametro
        Get
            Return c_Parametro
        End Get
        Set(ByVal value As Global.BaseDatos.clsParametro)
            c_Parametro = value
        End Set
    End Property

#End Region

#Region "Constructores"
    ''' <summary>
    ''' Uses Windows authentication. For example, ("srv", "Ventas") gives Data Source=srv;Initial
    ''' Catalog=Ventas;Integrated Security=True.
    ''' </summary>
    Public Sub New(ByVal DataSource As String, ByVal NombreBase As String)
        Connection = New SqlConnection()
        ConnectionString = "Data Source=" & DataSource & ";Initial Catalog=" & NombreBase & ";Integrated Security=True"
        Connection.ConnectionString = ConnectionString
        Try
            Me.AbrirConexion()
            Me.CerrarConexion()
        Catch ex As Exception
            ' A bare Throw keeps the original exception and its stack, so the caller sees the
            ' error raised by Open.
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Same as the first constructor, but logs in with SQL Server authentication through User ID
    ''' and Password.
    ''' </summary>
    Public Sub New(ByVal DataSource As String, ByVal NombreBase As String, ByVal Usuario As String, ByVal Contraseña As String)
        Connection = New SqlConnection()
        ConnectionString = "Data Source=" & DataSource & ";Initial Catalog=" & NombreBase & ";User ID = " & Usuario & ";Password=" & Contraseña & ";"
        Connection.ConnectionString = ConnectionString
        Try
            Me.AbrirConexion()
            Me.CerrarConexion()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Sub New(ByVal ConnectionString As String)
        Connection = New SqlConnection()
        ' Me. is needed because the parameter has the same name as the property; without it, the
        ' value would be assigned back to the parameter.
        Me.ConnectionString = ConnectionString
        Connection.ConnectionString = Me.ConnectionString
        Try
            Me.AbrirConexion()
            Me.CerrarConexion()
        Catch ex As Exception
            Throw
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' SqlConnection.Open throws if the connection is already open, so a caller must not hold it
    ''' open while calling an execution method, since each one opens it itself.
    ''' </summary>
    Public Sub AbrirConexion()
        Connection.Open()
    End Sub

    Public Sub CerrarConexion()
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Because the connection is opened before Fill, Fill leaves it open. The Finally then closes
    ''' it, including when Fill or the null replacement throws.
    ''' </summary>
    Public Sub EjecutarQuery(ByVal Query As String)
        Me.AbrirConexion()
        Try
            DataAdapter = New SqlDataAdapter(Query, Connection)
            DataSet = New DataSet()
            DataAdapter.Fill(DataSet)
            Me.SacarNulosDataSet(DataSet)
        Finally
            Me.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Drops every parameter added so far; call this before building the set for a different
    ''' procedure.
    ''' </summary>
    Public Sub InicializarParametros()
        Parametros = New Collection
    End Sub

    Public Sub AgregarParametro(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As SqlDbType,
                                ByVal Direccion As ParameterDirection)
        ' Creating the collection on first use makes a prior call to InicializarParametros
        ' optional.
        If Parametros Is Nothing Then
            Parametros = New Collection
        End If
        Parametro = New Global.BaseDatos.clsParametro
        Parametro.Nombre = Nombre
        Parametro.Valor = Valor
        Parametro.Tipo = Tipo
        Parametro.Direccion = Direccion
        Parametros.Add(Parametro)
    End Sub
    ''' <summary>
    ''' Tipo is left at the default value of SqlDbType.
    ''' </summary>
    Public Sub AgregarParametro(ByVal Nombre As String, ByVal Valor As Object, ByVal Direccion As ParameterDirection)
        If Parametros Is Nothing Then
            Parametros = New Collection
        End If
        Parametro = New Global.BaseDatos.clsParametro
        Parametro.Nombre = Nombre
        Parametro.Valor = Valor
        Parametro.Direccion = Direccion
        Parametros.Add(Parametro)
    End Sub


    ''' <summary>
    ''' Removes items by their 1-based position. i only advances past items that stay, so it keeps
    ''' matching the current item's position as the collection shrinks. For example, with a, b, c
    ''' and Nombre b: a moves i to 2, then b is removed at position 2.
    ''' </summary>
    Public Sub EliminarParametro(ByVal Nombre As String)
        Dim i As Integer = 1
        For Each Parametro As Global.BaseDatos.clsParametro In Parametros
            If Parametro.Nombre = Nombre Then
                Parametros.Remove(i)
            Else
                i = i + 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Updates every item whose Nombre matches, and leaves the collection unchanged if none match.
    ''' If Parametros is still Nothing, the For Each throws.
    ''' </summary>
    Public Sub ModificarParametro(ByVal Nombre As String, ByVal NuevoValor As Object, ByVal NuevoTipo As SqlDbType,
                                  ByVal NuevaDireccion As ParameterDirection)
        For Each Parametro As Global.BaseDatos.clsParametro In Parametros
            If Parametro.Nombre = Nombre Then
                Parametro.Valor = NuevoValor
                Parametro.Tipo = NuevoTipo
                Parametro.Direccion = NuevaDireccion
            End If
        Next
    End Sub

    Public Sub LlamarStoredProcedure(ByVal NombreStoredProcedure As String)
        Me.AbrirConexion()
        Try
            Command = New SqlCommand(NombreStoredProcedure, Connection)
            Command.CommandType = CommandType.StoredProcedure

            ' With no parameters added, the procedure is called without any.
            If Parametros Is Nothing Then
                Parametros = New Collection
            End If

            For Each Parametro As Global.BaseDatos.clsParametro In Parametros
                ' AddWithValue takes the SQL type from the .NET type of Valor, and the direction
                ' is then set by looking the parameter up again by its name.
                Command.Parameters.AddWithValue(Parametro.Nombre, Parametro.Valor)
                Command.Parameters(Parametro.Nombre).Direction = Parametro.Direccion
            Next

            DataAdapter = New SqlDataAdapter(Command)
            DataSet = New DataSet()
            DataAdapter.Fill(DataSet)
            Me.SacarNulosDataSet(DataSet)
        Finally
            Me.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Does not use Parametros. The three collections are read by the same 1-based index, so they
    ''' must be in the same order; NombresParametros sets the count, and a shorter ValoresParametros
    ''' or TiposParametros throws.
    ''' </summary>
    Public Sub LlamarStoredProcedure(ByVal NombreStoredProcedure As String, ByVal NombresParametros As Collection,
                                     ByVal ValoresParametros As Collection, ByVal TiposParametros As Collection)
        Me.AbrirConexion()
        Try
            Command = New SqlCommand(NombreStoredProcedure, Connection)
            Command.CommandType = CommandType.StoredProcedure
            For i As Integer = 1 To NombresParametros.Count
                ' Every parameter is sent as NVarChar, an output one as nvarchar(max). A value that
                ' is Nothing or empty is sent as DBNull.
                Command.Parameters.Add(NombresParametros(i), SqlDbType.NVarChar).Value =
                    IIf(String.IsNullOrEmpty(CStr(ValoresParametros(i))), DBNull.Value, ValoresParametros(i))
                ' Any text other than "OUT", including "IN", produces an input parameter.
                If TiposParametros(i) = "IN" Then
                    Command.Parameters(NombresParametros(i)).Direction = ParameterDirection.Input
                ElseIf TiposParametros(i) = "OUT" Then
                    Command.Parameters(NombresParametros(i)).Direction = ParameterDirection.Output
                    Command.Parameters(NombresParametros(i)).Size = -1
                Else
                    Command.Parameters(NombresParametros(i)).Direction = ParameterDirection.Input
                End If
            Next
            DataAdapter = New SqlDataAdapter(Command)
            DataSet = New DataSet()
            DataAdapter.Fill(DataSet)
            Me.SacarNulosDataSet(DataSet)
        Finally
            Me.CerrarConexion()
        End Try
    End Sub



    ''' <summary>
    ''' A DBNull is turned into "" before DirectCast, and "" cannot be cast to Integer. So a DBNull,
    ''' a value not boxed as Integer, an unknown name or a missing Command all end in the empty
    ''' Catch and give 0.
    ''' </summary>
    Public Function ObtenerValorParametroOutInteger(ByVal NombreParametro As String)
        Try
            Return DirectCast(IIf(IsDBNull(Command.Parameters(NombreParametro).Value), "", Command.Parameters(NombreParametro).Value), Integer)
        Catch ex As Exception

        End Try
        Return 0
    End Function

    ''' <summary>
    ''' A DBNull becomes "". A value not boxed as String, an unknown name or a missing Command is
    ''' caught and also gives "".
    ''' </summary>
    Public Function ObtenerValorParametroOutString(ByVal NombreParametro As String)
        Try
            Return DirectCast(IIf(IsDBNull(Command.Parameters(NombreParametro).Value), "", Command.Parameters(NombreParametro).Value), String)
        Catch ex As Exception

        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Examples: "42" gives 42, and "" or Nothing gives DBNull.Value. Text that CInt cannot read,
    ''' such as "abc", throws InvalidCastException.
    ''' </summary>
    Public Function ChequearCadenaVacia(ByVal Valor As String)
        If Valor = "" Then
            Return DBNull.Value
        Else
            Return CInt(Valor)
        End If
    End Function

    ''' <summary>
    ''' DBNull.Value becomes "", and anything else, including Nothing, is returned unchanged.
    ''' </summary>
    Public Function ChequearNull(ByVal Valor As Object)
        If IsDBNull(Valor) Then
            Return ""
        End If
        Return Valor
    End Function

    ''' <summary>
    ''' Sends both statements as one batch through EjecutarQuery: first the recovery model is set to
    ''' SIMPLE, then a full backup is written to Path, which the server resolves. Doubling ] and '
    ''' keeps the name inside its brackets and the path inside its quotes; for example, a]b becomes
    ''' [a]]b].
    ''' </summary>
    Public Sub HacerBackup(ByVal NombreBaseDeDatos As String, ByVal Path As String)
        EjecutarQuery("ALTER database [" & Replace(NombreBaseDeDatos, "]", "]]") & "] SET RECOVERY SIMPLE " & "backup database [" &
                      Replace(NombreBaseDeDatos, "]", "]]") & "] TO DISK = '" & Replace(Path, "'", "''") & "'")
    End Sub

    ''' <summary>
    ''' MOVE finds files by logical name, taken here as NombreBaseDeDatosOrigen for the data file
    ''' and that name plus _log for the log file. The restore therefore fails if the backup uses
    ''' other logical names. PathDestinoMdf is joined directly to the destination name, so it needs
    ''' a trailing separator: D:\Data\ with Ventas2 gives D:\Data\Ventas2.mdf and
    ''' D:\Data\Ventas2_log.ldf.
    ''' </summary>
    Public Sub RestaurarBackup(ByVal NombreBaseDeDatosOrigen As String, ByVal NombreBaseDeDatosDestino As String, ByVal PathArchivoBackUp As String, ByVal PathDestinoMdf As String)
        EjecutarQuery("RESTORE DATABASE [" & Replace(NombreBaseDeDatosDestino, "]", "]]") & "] FROM DISK = '" & Replace(PathArchivoBackUp, "'", "''") &
                      "' With MOVE '" & Replace(NombreBaseDeDatosOrigen, "'", "''") & "' TO '" & Replace(PathDestinoMdf & NombreBaseDeDatosDestino, "'", "''") & ".mdf', MOVE '" & Replace(NombreBaseDeDatosOrigen, "'", "''") & "_log' TO '" & Replace(PathDestinoMdf & NombreBaseDeDatosDestino, "'", "''") & "_log.ldf'")
    End Sub

    ''' <summary>
    ''' Only the first table is processed. In that table, nulls in string columns become "", in date
    ''' columns Date.MinValue, in GUID columns Guid.Empty, in binary columns an empty array and all
    ''' other nulls 0, and any later result sets keep their DBNull values.
    ''' </summary>
    Private Sub SacarNulosDataSet(ByRef DataSet1 As DataSet)
        ' A DataSet with no tables is left as it is. Column types are told apart by the full name
        ' of their .NET type.
        If DataSet1.Tables.Count > 0 Then
            For Each DataRow As DataRow In DataSet1.Tables(0).Rows
                For Each Columna As DataColumn In DataSet1.Tables(0).Columns
                    If IsDBNull(DataRow(Columna)) Then
                        If Columna.DataType.ToString = "System.String" Then
                            DataRow(Columna) = ""
                        ElseIf Columna.DataType.ToString = "System.DateTime" Then
                            DataRow(Columna) = Date.MinValue
                        ElseIf Columna.DataType.ToString = "System.Guid" Then
                            DataRow(Columna) = Guid.Empty
                        ElseIf Columna.DataType.ToString = "System.Byte[]" Then
                            DataRow(Columna) = New Byte() {}
                        Else
                            ' Any other type, such as Int32 or Decimal, receives 0.
                            DataRow(Columna) = 0
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Matches user tables (type U) with this name in any schema, so an unknown name gives an empty
    ''' Collection. The query runs through EjecutarQuery and so replaces DataSet.
    ''' </summary>
    Public Function ObtenerColumnas(ByVal NombreTabla As String) As Collection
        Dim Columnas As New Collection
        Dim ColumnaAux As Columna
        Dim Query As String
        Query = "select sys.columns.name as Columna,sys.types.name as Tipo,sys.columns.is_identity as Identidad " &
                " from sys.objects " & "Join sys.columns " &
                "on sys.objects.object_id = sys.columns.object_id " & "join sys.types" &
                " on sys.types.user_type_id = sys.columns.user_type_id " & "where type = 'U' " &
                "and sys.objects.name = '" & Replace(NombreTabla, "'", "''") & "'"
        Me.EjecutarQuery(Query)
        For Each Fila As DataRow In Me.DataSet.Tables(0).Rows
            ColumnaAux = New Columna
            ColumnaAux.Nombre = Fila.Item("Columna")
            ' Tipo receives the sys.types name, such as int or datetime, which Columna.EsNumerico
            ' and EsFecha compare against.
            ColumnaAux.Tipo = Fila.Item("Tipo")
            ColumnaAux.Autonumerico = Fila.Item("Identidad")
            Columnas.Add(ColumnaAux)
        Next
        Return Columnas
    End Function
End Class
