' Stand-in for the Access database engine (Jet 4.0 / ACE 12.0 over OLE DB), which does not exist
' off Windows. It does not read the Jet/ACE file format: each Access database is a SQLite file at
' the connection string's Data Source, and its SQL goes to SQLite through Mono.Data.Sqlite. Only
' the members that clsAccess calls are here. BaseDatos.vbproj compiles it when not built on Windows.
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("6a1d2c8e-0000-4000-8000-000000000001")
        Public Shared ReadOnly Columns As New Guid("6a1d2c8e-0000-4000-8000-000000000002")
    End Class

    Public Class OleDbConnection
        Private c_Sqlite As SqliteConnection

        Property ConnectionString As String

        Friend ReadOnly Property Sqlite() As SqliteConnection
            Get
                Return c_Sqlite
            End Get
        End Property

        Sub Open()
            If c_Sqlite IsNot Nothing Then
                Throw New InvalidOperationException("The connection is already open.")
            End If
            Dim Builder As New Common.DbConnectionStringBuilder()
            Builder.ConnectionString = ConnectionString
            Dim Ruta As String = CStr(Builder("Data Source"))
            If Not File.Exists(Ruta) Then
                Throw New FileNotFoundException("Could not find file '" & Ruta & "'.", Ruta)
            End If
            c_Sqlite = New SqliteConnection("Data Source=" & Ruta)
            c_Sqlite.Open()
        End Sub

        Sub Close()
            If c_Sqlite IsNot Nothing Then
                c_Sqlite.Close()
                c_Sqlite = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Tables: TABLE_NAME and TABLE_TYPE ("TABLE" or "VIEW"), restriction 3 filters the type.
        ''' Columns: COLUMN_NAME, DATA_TYPE and COLUMN_FLAGS of the table in restriction 2.
        ''' </summary>
        Function GetOleDbSchemaTable(ByVal Schema As Guid, ByVal Restrictions As Object()) As DataTable
            Dim Resultado As New DataTable()
            If Schema = OleDbSchemaGuid.Tables Then
                Resultado.Columns.Add("TABLE_NAME", GetType(String))
                Resultado.Columns.Add("TABLE_TYPE", GetType(String))
                Using Lector = Consultar("SELECT name, upper(type) FROM sqlite_master WHERE type IN ('table', 'view') AND name NOT LIKE 'sqlite!_%' ESCAPE '!' ORDER BY name")
                    While Lector.Read()
                        If Restrictions(3) Is Nothing OrElse Lector.GetString(1) = CStr(Restrictions(3)) Then
                            Resultado.Rows.Add(Lector.GetString(0), Lector.GetString(1))
                        End If
                    End While
                End Using
            Else
                Resultado.Columns.Add("COLUMN_NAME", GetType(String))
                Resultado.Columns.Add("DATA_TYPE", GetType(Integer))
                Resultado.Columns.Add("COLUMN_FLAGS", GetType(Long))
                Using Lector = Consultar("PRAGMA table_info(""" & Replace(CStr(Restrictions(2)), """", """""") & """)")
                    While Lector.Read()
                        Dim Tipo As Integer = TipoOleDb(Lector.GetString(2))
                        ' DBCOLUMNFLAGS: ISFIXEDLENGTH 0x10, ISNULLABLE 0x20, MAYBENULL 0x40.
                        Dim Flags As Long = If(Tipo = 130, 0, &H10) Or If(Lector.GetInt64(3) = 0, &H60, 0)
                        Resultado.Rows.Add(Lector.GetString(1), Tipo, Flags)
                    End While
                End Using
            End If
            Return Resultado
        End Function

        Friend Function Consultar(ByVal Query As String) As SqliteDataReader
            Return New SqliteCommand(Query, c_Sqlite).ExecuteReader()
        End Function

        ''' <summary>
        ''' The OLE DB type number for a declared column type; text, memo and unknown types are 130.
        ''' </summary>
        Friend Shared Function TipoOleDb(ByVal Declarado As String) As Integer
            Select Case UCase(Split(Split(Trim(Declarado), "(")(0), " ")(0))
                Case "LONG", "INTEGER", "INT", "COUNTER", "AUTOINCREMENT" : Return 3
                Case "SHORT", "SMALLINT" : Return 2
                Case "BYTE", "TINYINT" : Return 17
                Case "SINGLE", "REAL" : Return 4
                Case "DOUBLE", "FLOAT" : Return 5
                Case "CURRENCY", "MONEY" : Return 6
                Case "DATE", "DATETIME", "TIME" : Return 7
                Case "YESNO", "BIT", "LOGICAL" : Return 11
                Case "DECIMAL", "NUMERIC" : Return 131
                Case Else : Return 130
            End Select
        End Function
    End Class

    Public Class OleDbDataAdapter
        Private ReadOnly c_Query As String
        Private ReadOnly c_Connection As OleDbConnection

        Sub New(ByVal Query As String, ByVal Connection As OleDbConnection)
            c_Query = Query
            c_Connection = Connection
        End Sub

        ''' <summary>
        ''' Runs the query on the open connection; a result set becomes the table "Table", typed as
        ''' its declared column types say, with nulls left as DBNull.
        ''' </summary>
        Function Fill(ByVal DataSet As DataSet) As Integer
            Using Lector = c_Connection.Consultar(c_Query)
                If Lector.FieldCount = 0 Then Return 0
                Dim Tabla As DataTable = DataSet.Tables.Add("Table")
                For i As Integer = 0 To Lector.FieldCount - 1
                    Tabla.Columns.Add(Lector.GetName(i), TipoClr(Lector.GetDataTypeName(i), Lector, i))
                Next
                While Lector.Read()
                    Dim Fila As DataRow = Tabla.NewRow()
                    For i As Integer = 0 To Lector.FieldCount - 1
                        If Not Lector.IsDBNull(i) Then
                            Fila(i) = Convert.ChangeType(Lector.GetValue(i), Tabla.Columns(i).DataType, CultureInfo.InvariantCulture)
                        End If
                    Next
                    Tabla.Rows.Add(Fila)
                End While
                Return Tabla.Rows.Count
            End Using
        End Function

        Private Shared Function TipoClr(ByVal Declarado As String, ByVal Lector As SqliteDataReader, ByVal i As Integer) As Type
            If String.IsNullOrEmpty(Declarado) Then Return Lector.GetFieldType(i)
            Select Case OleDbConnection.TipoOleDb(Declarado)
                Case 3 : Return GetType(Integer)
                Case 2 : Return GetType(Short)
                Case 17 : Return GetType(Byte)
                Case 4 : Return GetType(Single)
                Case 5 : Return GetType(Double)
                Case 6, 131 : Return GetType(Decimal)
                Case 7 : Return GetType(DateTime)
                Case 11 : Return GetType(Boolean)
                Case Else : Return GetType(String)
            End Select
        End Function
    End Class

End Namespace
