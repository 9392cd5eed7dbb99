Namespace BD
    ''' <summary>
    ''' Opens the connections of the data layer. The connection string is the calling program's
    ''' setting SENT_CONEXION, read from its environment.
    ''' </summary>
    Public Class ABD
        Public Function Abrir() As SqlClient.SqlConnection
            Dim cnn As New SqlClient.SqlConnection(Environment.GetEnvironmentVariable("SENT_CONEXION"))
            cnn.Open()
            Return cnn
        End Function

        Public Sub Cerrar(ByVal cnn As SqlClient.SqlConnection)
            cnn.Close()
        End Sub
    End Class
End Namespace
