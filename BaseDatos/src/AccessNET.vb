' Connects to an Access database file through OLE DB, runs queries into a DataSet and reads the
' table and column schema. The constructor builds the connection string and opens and closes it
' once, so a bad path or missing provider fails at construction. Each operation opens the shared
' connection on entry and closes it on exit. Opening an already open OleDbConnection throws, so
' these operations must not be nested. clsParametro holds a parameter's name, value, type and
' direction.
Imports System.Data.OleDb
Imports System.Data

Public Class clsAccess
    Private c_ConnectionString As String
    Private c_Connection As OleDbConnection
    Private c_da As OleDbDataAdapter
    Private c_ds As DataSet

    Property ConnectionString() As String
        Get
            Return c_ConnectionString
        End Get
        Set(ByVal value As String)
            c_ConnectionString = value
        End Set
    End Property

    Property Connection() As OleDb.OleDbConnection
        Get
            Return c_Connection
        End Get
        Set(ByVal value As OleDb.OleDbConnection)
            c_Connection = value
        End Set
    End Property

    Property DataAdapter() As OleDbDataAdapter
        Get
            Return c_da
        End Get
        Set(ByVal value As OleDbDataAdapter)
            c_da = value
        End Set
    End Property

    Property DataSet() As DataSet
        Get
            Return c_ds
        End Get
        Set(ByVal value As DataSet)
            c_ds = value
        End Set
    End Property

    ''' <summary>
    ''' Access2007 selects the ACE 12.0 provider, which .accdb files need; otherwise the Jet 4.0
    ''' provider is used.
    ''' </summary>
    Sub New(ByVal NombreBase As String, ByVal Access2007 As Boolean)
        Connection = New OleDbConnection()
        If Access2007 Then
            ConnectionString = "Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & NombreBase & ";Persist Security Info=False;"
        Else
            ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & NombreBase & ";Persist Security Info=False;"
        End If
        Connection.ConnectionString = ConnectionString
        ' The open-then-close probe raises connection errors here, and Throw rethrows the original
        ' exception with its stack.
        Try
            AbrirConexion()
            CerrarConexion()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Sub AbrirConexion()
        Connection.Open()
    End Sub

    Sub CerrarConexion()
        Connection.Close()
    End Sub

    ''' <summary>
    ''' Each call replaces the DataSet property. Finally closes the connection even when Fill fails,
    ''' so a bad query leaves it closed for the next call.
    ''' </summary>
    Sub EjecutarQuery(ByVal Query As String)
        AbrirConexion()
        Try
            DataAdapter = New OleDbDataAdapter(Query, Connection)
            DataSet = New DataSet()
            DataAdapter.Fill(DataSet)
            ' Cleanup runs after Fill, so callers can read any cell of Tables(0) without DBNull
            ' checks.
            SacarNulosDataSet(DataSet)
        Finally
            CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Only Tables(0) is scanned, and a DataSet with no tables is left as it is. Column types are
    ''' matched by their full type name.
    ''' </summary>
    Private Sub SacarNulosDataSet(ByRef DataSet1 As DataSet)
        Dim Fila As DataRow
        Dim columna As DataColumn
        If DataSet1.Tables.Count > 0 Then
            For Each Fila In DataSet1.Tables(0).Rows
                For Each columna In DataSet1.Tables(0).Columns
                    ' A null string becomes "", a null date becomes Date.MinValue, a null GUID
                    ' Guid.Empty, a null binary an empty array, and any other type gets 0.
                    If IsDBNull(Fila.Item(columna)) Then
                        If columna.DataType.ToString = "System.String" Then
                            Fila.Item(columna) = ""
                        ElseIf columna.DataType.ToString = "System.DateTime" Then
                            Fila.Item(columna) = Date.MinValue
                        ElseIf columna.DataType.ToString = "System.Guid" Then
                            Fila.Item(columna) = Guid.Empty
                        ElseIf columna.DataType.ToString = "System.Byte[]" Then
                            Fila.Item(columna) = New Byte() {}
                        Else
                            ' The Integer 0 is converted to the column's own type, so a Decimal
                            ' column gets 0D.
                            Fila.Item(columna) = 0
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' The connection is opened once for the whole walk because ObtenerColumnas relies on it
    ''' already being open.
    ''' </summary>
    Function ObtenerTablas() As Collection
        Dim t As DataTable
        Dim Tabs As Collection = New Collection()
        Dim Fila As DataRow
        Dim Param(3) As Object
        Dim Tab As Tabla

        ' The restriction slots are catalog, schema, table name and table type, so setting only
        ' the type to "TABLE" leaves out views and system tables.
        Param(3) = "TABLE"

        AbrirConexion()
        t = Connection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, Param)
        For Each Fila In t.Rows
            Tab = New Tabla()
            Tab.Nombre = Fila("TABLE_NAME").ToString
            Tab.Columnas = ObtenerColumnas(Tab.Nombre)
            Tabs.Add(Tab)
        Next
        CerrarConexion()

        Return Tabs
    End Function

    ''' <summary>
    ''' Expects an open connection. The table name goes in the third restriction slot. Tipo and Flag
    ''' receive the numeric OLE DB type code and column flags as text.
    ''' </summary>
    Function ObtenerColumnas(ByVal NombreTabla As String) As Collection
        Dim t As DataTable
        Dim Cols As Collection = New Collection()
        Dim Col As Columna
        Dim Fila As DataRow

        t = Connection.GetOleDbSchemaTable(OleDbSchemaGuid.Columns, New Object() {Nothing, Nothing, NombreTabla, Nothing})
        For Each Fila In t.Rows
            Col = New Columna()
            Col.Nombre = Fila("COLUMN_NAME").ToString
            Col.Tipo = CStr(Fila("DATA_TYPE"))
            Col.Flag = CStr(Fila("COLUMN_FLAGS"))
            Cols.Add(Col)
        Next

        Return Cols
    End Function

End Class

''' <summary>
''' With the parameterless constructor, Nombre and Valor stay Nothing, Tipo is BigInt (0) and
''' Direccion is 0, which is not a named ParameterDirection value.
''' </summary>
Public Class clsParametro
    Private c_Nombre As String
    Private c_Valor As Object
    Private c_Tipo As SqlDbType
    Private c_Direccion As Data.ParameterDirection

    Property Nombre() As String
        Get
            Return c_Nombre
        End Get
        Set(ByVal value As String)
            c_Nombre = value
        End Set
    End Property

    Property Valor() As Object
        Get
            Return c_Valor
        End Get
        Set(ByVal value As Object)
            c_Valor = value
        End Set
    End Property

    Property Tipo() As SqlDbType
        Get
            Return c_Tipo
        End Get
        Set(ByVal value As SqlDbType)
            c_Tipo = value
        End Set
    End Property

    Property Direccion() As Data.ParameterDirection
        Get
            Return c_Direccion
        End Get
        Set(ByVal value As Data.ParameterDirection)
            c_Direccion = value
        End Set
    End Property

    Sub New(ByVal Nombre As String, ByVal Valor As Object, ByVal Tipo As SqlDbType, ByVal Direccion As Data.ParameterDirection)
        Me.Nombre = Nombre
        Me.Valor = Valor
        Me.Tipo = Tipo
        Me.Direccion = Direccion
    End Sub

    Sub New()
    End Sub
End Class
