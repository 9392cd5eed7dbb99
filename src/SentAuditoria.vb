Namespace SentAuditoria
    ''' <summary>
    ''' Keeps no state: each call works only through the command handed in, which must already have
    ''' its connection and, if there is one, the caller's transaction set.
    ''' </summary>
    Public Class Auditoria
        ''' <summary>
        ''' Writes one row of the audit trail through the caller's command, so that it commits or rolls
        ''' back with the caller's transaction. The three flags tell an entry, an edit or a removal.
        ''' </summary>
        Public Sub InsertarMovimiento(ByVal modulo As String, ByVal sucursal As String, ByVal descripcion As String, ByVal documento As String, ByVal moneda As String, ByVal cotizacion1 As String, ByVal cotizacion2 As String, ByVal fechaDocumento As Date, ByVal fechaVencimiento As Date, ByVal observacion As String, ByVal importe As String, ByVal cuotas As Integer, ByVal alta As Integer, ByVal modificacion As Integer, ByVal baja As Integer, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal cmd As SqlClient.SqlCommand)
            ' CommandText is replaced, so after this call cmd still holds the audit INSERT; any
            ' parameters left on cmd beforehand are sent with it.
            cmd.CommandText = "INSERT INTO AUDITORIA (MODULO, SUCURSAL, DESCRIPCION, DOCUMENTO, MONEDA, COTIZACION1, COTIZACION2, FECHADOCUMENTO, FECHAVENCIMIENTO, OBSERVACION, IMPORTE, CUOTAS, ALTA, MODIFICACION, BAJA, CODUSUARIO, CODEMPRESA, FECGRA) " & _
            "VALUES (@MODULO, @SUCURSAL, @DESCRIPCION, @DOCUMENTO, @MONEDA, @COTIZACION1, @COTIZACION2, @FECHADOCUMENTO, @FECHAVENCIMIENTO, @OBSERVACION, @IMPORTE, @CUOTAS, @ALTA, @MODIFICACION, @BAJA, @CODUSUARIO, @CODEMPRESA, GETDATE())"
            cmd.Parameters.AddWithValue("@MODULO", modulo)
            cmd.Parameters.AddWithValue("@SUCURSAL", sucursal)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            ' If(documento, "") stores an empty string when documento is Nothing; the other text
            ' arguments are passed as given.
            cmd.Parameters.AddWithValue("@DOCUMENTO", If(documento, ""))
            cmd.Parameters.AddWithValue("@MONEDA", moneda)
            cmd.Parameters.AddWithValue("@COTIZACION1", cotizacion1)
            cmd.Parameters.AddWithValue("@COTIZACION2", cotizacion2)
            ' Both dates are sent as DateTime values, and FECGRA takes the server's GETDATE(), so
            ' FECGRA records when the row was written rather than the document date.
            cmd.Parameters.AddWithValue("@FECHADOCUMENTO", fechaDocumento)
            cmd.Parameters.AddWithValue("@FECHAVENCIMIENTO", fechaVencimiento)
            cmd.Parameters.AddWithValue("@OBSERVACION", observacion)
            cmd.Parameters.AddWithValue("@IMPORTE", importe)
            cmd.Parameters.AddWithValue("@CUOTAS", cuotas)
            cmd.Parameters.AddWithValue("@ALTA", alta)
            cmd.Parameters.AddWithValue("@MODIFICACION", modificacion)
            cmd.Parameters.AddWithValue("@BAJA", baja)
            cmd.Parameters.AddWithValue("@CODUSUARIO", codUsuario)
            cmd.Parameters.AddWithValue("@CODEMPRESA", codEmpresa)
            ' If this throws, the exception leaves before Clear, so the parameters stay on cmd.
            cmd.ExecuteNonQuery()
            ' Emptying the collection lets the caller put its own parameters on the same command
            ' for its next statement.
            cmd.Parameters.Clear()
        End Sub
    End Class
End Namespace
