''' <summary>
''' clsSQL.ObtenerColumnas fills this from sys.columns and sys.types, clsAccess.ObtenerColumnas
''' from the OLE DB schema.
''' </summary>
Public Class Columna
    Private c_Nombre As String
    Property Nombre() As String
        Get
            Return c_Nombre
        End Get
        Set(ByVal value As String)
            c_Nombre = value
        End Set
    End Property
    Private c_Tipo As String
    Public Property Tipo() As String
        Get
            Return c_Tipo
        End Get
        Set(ByVal value As String)
            c_Tipo = value
        End Set
    End Property

    ''' <summary>
    ''' clsSQL.ObtenerColumnas never sets Flag; clsAccess.ObtenerColumnas puts COLUMN_FLAGS in it.
    ''' </summary>
    Private c_Flag As String
    Public Property Flag() As String
        Get
            Return c_Flag
        End Get
        Set(ByVal value As String)
            c_Flag = value
        End Set
    End Property
    ''' <summary>
    ''' clsSQL.ObtenerColumnas sets this from sys.columns.is_identity, so it is True for identity
    ''' columns.
    ''' </summary>
    Private c_Autonumerico As Boolean
    Public Property Autonumerico() As Boolean
        Get
            Return c_Autonumerico
        End Get
        Set(ByVal value As Boolean)
            c_Autonumerico = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when Tipo exactly equals one of eleven SQL Server type names. That means
    ''' bit counts as numeric, a name such as nvarchar gives False, and a Tipo of Nothing gives
    ''' False.
    ''' </summary>
    Public Function EsNumerico() As Boolean
        If Tipo = "tinyint" Or Tipo = "smallint" Or Tipo = "int" Or Tipo = "real" Or Tipo = "money" Or
            Tipo = "float" Or Tipo = "bit" Or Tipo = "decimal" Or Tipo = "numeric" Or Tipo = "smallmoney" Or
            Tipo = "bigint" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only smalldatetime and datetime count as dates here; date, datetime2, time and
    ''' datetimeoffset all give False.
    ''' </summary>
    Public Function EsFecha() As Boolean
        If Tipo = "smalldatetime" Or Tipo = "datetime" Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
