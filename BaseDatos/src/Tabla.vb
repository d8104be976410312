''' <summary>
''' Holds a table's name and its columns. Columnas is a Visual Basic Collection, which is indexed
''' from 1 and stores untyped items, so readers must cast each item.
''' </summary>
Public Class Tabla

#Region "Propiedades"

    Private c_Nombre As String
    Public Property Nombre() As String
        Get
            Return c_Nombre
        End Get
        Set(ByVal value As String)
            c_Nombre = value
        End Set
    End Property

    Private c_Columnas As Collection
    Public Property Columnas() As Collection
        Get
            Return c_Columnas
        End Get
        Set(ByVal value As Collection)
            c_Columnas = value
        End Set
    End Property

#End Region

End Class
