Namespace Funcion
    ''' <summary>
    ''' Lookups shared by the data classes. Column, table and condition names come from the callers
    ''' as SQL text, and may carry further conditions; the value searched for goes as a parameter.
    ''' </summary>
    Public Class Funcion
        Private ser As New BD.ABD

        ''' <summary>The next code, the highest campo of tabla plus one, read through the caller's
        ''' connection.</summary>
        Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal cnn As SqlClient.SqlConnection) As Long
            Return New SqlClient.SqlCommand("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla, cnn).ExecuteScalar()
        End Function

        ''' <summary>The campo of the company's row whose campoBusqueda equals valor, 0 when there is
        ''' none.</summary>
        Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoBusqueda As String, ByVal valor As Object, ByVal empresa As String) As Long
            Dim v As Object = Buscar(campo, tabla, campoBusqueda, valor, empresa)
            Return If(v Is Nothing, 0, v)
        End Function

        ''' <summary>The same lookup as text, "" when there is none. campo may be an expression.</summary>
        Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoBusqueda As String, ByVal valor As Object, ByVal empresa As String) As String
            Dim v As Object = Buscar(campo, tabla, campoBusqueda, valor, empresa)
            Return If(v Is Nothing, "", v.ToString)
        End Function

        ''' <summary>The highest campo of tabla, 0 when there is none. tabla may carry a WHERE.</summary>
        Public Function Maximo(ByVal campo As String, ByVal tabla As String) As Long
            Dim cnn As SqlClient.SqlConnection = ser.Abrir
            Try
                Return New SqlClient.SqlCommand("SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla, cnn).ExecuteScalar()
            Finally
                ser.Cerrar(cnn)
            End Try
        End Function

        Private Function Buscar(ByVal campo As String, ByVal tabla As String, ByVal campoBusqueda As String, ByVal valor As Object, ByVal empresa As String) As Object
            Dim cnn As SqlClient.SqlConnection = ser.Abrir
            Try
                Dim cmd As New SqlClient.SqlCommand("SELECT " & campo & " FROM " & tabla & " WHERE " & campoBusqueda & " = @VALOR AND CODEMPRESA = " & empresa, cnn)
                cmd.Parameters.AddWithValue("@VALOR", valor)
                Dim v As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(v), Nothing, v)
            Finally
                ser.Cerrar(cnn)
            End Try
        End Function
    End Class

    ''' <summary>String helpers of the ERP. FacturaAPagar only creates one, so it has no members here.</summary>
    Public Class Cadenas
    End Class
End Namespace
