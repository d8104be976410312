''' <summary>
''' Screens strings before they are placed in SQL text. Chequear returns True only when the string
''' contains none of the characters ' % [ ] _ and contains neither DROP TABLE nor DELETE FROM,
''' ignoring case. ChequearColeccion stops at the first item that fails, passes an empty collection,
''' and needs every item to be a String. For example, O'Brien and a_b fail, while Lopez passes.
''' </summary>
Public Class clsSQLSeguro

    Public Function Chequear(ByVal Parametro As String) As Boolean
        If Not CaracteresPeligrosos(Parametro) And Not SentenciasPeligrosas(Parametro) Then
            Return True
        End If
        Return False
    End Function

    Public Function ChequearColeccion(ByVal Parametros As Collection) As Boolean
        For Each Parametro As String In Parametros
            If Not Me.Chequear(Parametro) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Function CaracteresPeligrosos(ByVal Parametro As String) As Boolean
        If InStr(Parametro, "'") <> 0 Then
            Return True
        End If
        If InStr(Parametro, "%") <> 0 Then
            Return True
        End If
        If InStr(Parametro, "[") <> 0 Then
            Return True
        End If
        If InStr(Parametro, "]") <> 0 Then
            Return True
        End If
        If InStr(Parametro, "_") <> 0 Then
            Return True
        End If
        Return False
    End Function

    Private Function SentenciasPeligrosas(ByVal Parametro As String) As Boolean
        If InStr(UCase(Parametro), "DROP TABLE") <> 0 Then
            Return True
        End If
        If InStr(UCase(Parametro), "DELETE FROM") <> 0 Then
            Return True
        End If
        Return False
    End Function
End Class
